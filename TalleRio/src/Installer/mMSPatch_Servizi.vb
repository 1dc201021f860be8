''' <summary>
''' The patches that fill the catalogue of the services ("ServiziGeCo": Valore = service code, Descrizione_Breve = the
''' service's folder name) and of the resellers ("Rivenditori"). Entries already present are kept.
''' </summary>
Partial Public Module mMSPatch

    ''' <summary>
    ''' Each row of pServizi is one service: column 0 is the code, column 1 the description. The
    ''' code is passed twice to CatalogoGlobale_Crea, as the key and again as the eighth argument.
    ''' The result is True only when no row's CatalogoGlobale_Crea returns Nothing.
    ''' </summary>
    Private Function CreaServiziCatalogo(pServizi(,) As String, vCheckList As CheckedListBox) As Boolean
        Dim lOk As Boolean = True
        ' GetUpperBound(0) is the last row index, so 9 rows run from 0 to 8. An array with no rows
        ' gives -1, the loop does not run, and the result is True.
        For lIndice As Integer = 0 To pServizi.GetUpperBound(0)
            Dim lCodice As String = pServizi(lIndice, 0)
            Dim lCatalogo As CCatalogo = CatalogoGlobale_Crea("ServiziGeCo", lCodice, pServizi(lIndice, 1), True, Nothing, True, False, lCodice, "", 0, True)
            ' A failed row does not stop the loop. Later rows are still created, and the False is
            ' kept to the end.
            If lCatalogo Is Nothing Then lOk = False
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' The base services are created first and the resellers second. Both steps always run, and one
    ''' failing step is enough to return False.
    ''' </summary>
    Public Function PatchCreaCatalogoGestoreServizi_GeCo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The first two codes come from constants of the licence and fee classes rather than from
        ' literals.
        Dim lOk As Boolean = CreaServiziCatalogo(New String(,) {
            {CGestoreServizi_LicenzaGeCo.CODICE_LICENZA, "Licenza del programma"},
            {CGestoreServizi_CanoneGeCo.CODICE_CANONE, "Canone di assistenza"},
            {"PDL", "Postazione di lavoro"},
            {"770", "Modello 770"},
            {"CU", "Certificazione unica"},
            {"CAFI", "Cassetto fiscale"},
            {"ONL", "Sito condominiale"},
            {"PRI", "Informativa privacy online"},
            {"BAK", "Backup online"}}, vCheckList)
        ' Every eRivenditore value becomes a "Rivenditori" entry. Its key and description are the
        ' member name, and its eighth argument is the numeric value as text: a member worth 3
        ' gives "3".
        For Each lRivenditore As eRivenditore In [Enum].GetValues(GetType(eRivenditore))
            ' NonDefinito gets no catalogue entry.
            If lRivenditore = eRivenditore.NonDefinito Then Continue For
            If CatalogoGlobale_Crea("Rivenditori", lRivenditore.ToString, lRivenditore.ToString, True, Nothing, True, False, CStr(CInt(lRivenditore)), "", 0, True) Is Nothing Then lOk = False
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' The later patches only add their own codes through the same helper, so each one returns
    ''' False only if one of its codes could not be created.
    ''' </summary>
    Public Function PatchCreaCatalogoServizi2018_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {{"APP", "App per i condomini"}}, vCheckList)
    End Function

    Public Function PatchCreaCatalogoServizi2018_EFATT(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {
            {"EFATT", "Fatturazione elettronica"},
            {"ADEFT", "Indirizzo telematico per le fatture elettroniche"},
            {"MDEFATT", "Fatture elettroniche tramite postalizzazione"}}, vCheckList)
    End Function

    Public Function PatchCreaCatalogoServizi2019(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {
            {"CIR", "Comunicazione interventi di recupero"},
            {"CS", "Certificazione spese straordinarie"},
            {"ADE", "Servizi Agenzia delle Entrate"},
            {"ADECAFI", "Cassetto fiscale tramite Agenzia delle Entrate"},
            {"DURC", "DURC dei fornitori"},
            {"TBRD", "T-Board"},
            {"TBOX", "Server T-Box"},
            {"POSTMD", "Postalizzazione Multidialogo"},
            {"POSTDP", "Postalizzazione Documenti Postali"},
            {"COMPL", "Auguri di compleanno"},
            {"GECOCAN", "Passaggio di consegne"},
            {"SIN", "Schede lavori e sinistri"},
            {"VDC", "Verifica dati catastali"}}, vCheckList)
    End Function

    Public Function PatchFixServizioVMeet(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {{"VMEET", "Assemblee in videoconferenza"}}, vCheckList)
    End Function

    Public Function PatchFixServizi2021_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {
            {"DEB", "Deblattizzazione"},
            {"DER", "Derattizzazione"},
            {"DEF", "Deformicazione"},
            {"DIS", "Disinfestazione zanzare"}}, vCheckList)
    End Function

    Public Function PatchFixServizi2021_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {
            {"S360", "Condominio 360"},
            {"S360NQT", "Condominio 360 senza quota"},
            {"PRVPLUS", "Privacy plus"},
            {"ADEINC", "Incarichi Agenzia delle Entrate"}}, vCheckList)
    End Function

    Public Function PatchCreaCatalogoServizioVariazioneDatiCondominiali(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return CreaServiziCatalogo(New String(,) {{"VARDATI", "Variazione dati condominiali"}}, vCheckList)
    End Function

    ''' <summary>The online backup service is called "Backup online" (entries with another name are renamed).</summary>
    Public Function PatchCambiaNomeServizioGecoBackupOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Because entries already present are kept, the returned entry may be an old one that
        ' still carries a different description.
        Dim lCatalogo As CCatalogo = CatalogoGlobale_Crea("ServiziGeCo", "BAK", "Backup online", True, Nothing, True, False, "BAK", "", 0, True)
        If lCatalogo Is Nothing Then Return False
        ' Only a differing description is rewritten and saved. An entry already named "Backup
        ' online" returns True without writing anything.
        If lCatalogo.Descrizione <> "Backup online" Then
            lCatalogo.Descrizione = "Backup online"
            lCatalogo.DescrizionePlurale = "Backup online"
            ' The singular and plural descriptions are both set. The result is True only when
            ' Persisti reports srOk.
            Return lCatalogo.Persisti(False, False, True, Nothing, False, True, True) = SqlRisultato.srOk
        End If
        Return True
    End Function

End Module
