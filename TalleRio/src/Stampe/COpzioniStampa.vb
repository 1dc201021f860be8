''' <summary>
''' Le opzioni di una stampa: il report, i parametri da passargli (memorizzati per nome del report
''' nella tabella Parametri, Gruppo "OpzioniStampa"), il condominio e l'esercizio di riferimento,
''' i dati per allegare il documento, il titolo di esportazione e i file esportati.
''' </summary>
Public Class COpzioniStampa
    Inherits CPerElement

    Public Const GRUPPO_PARAMETRI As String = "OpzioniStampa"

    Private mParametri As CPerDetails
    ' Parametri validi solo per questa stampa (non memorizzati con le opzioni).
    Private ReadOnly mParametriNonMemorizzati As New List(Of CParametroSistema)
    Private mReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Private mLinkCondominio As CCondominio
    Private mLinkEsercizio As CEsercizio
    Private mTitoloEsportazione As String = ""
    Private ReadOnly mFileEsportati As New List(Of String)
    Private ReadOnly mDatiAllegato As New CDatiAllegato

    ''' <summary>A che cosa si allega il documento stampato, e con quale tipo.</summary>
    Public Class CDatiAllegato
        Public Property LinkAllegaA As CPerElement
        Public Property LinkTipoAllegato As CCatalogo
        Public Property AllegaConPrecedenzaAllaPersona As Boolean
    End Class

    Public Sub New()
        MyBase.New()
        NomeTabella = "OpzioniStampa"
        DescrizioneTabella = "Opzioni di stampa"
        NomeSingolo = "Opzioni di stampa"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampo("Nome_Report", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Nome_Padre_Oggetto", Me.getCampo("Nome_Report")))
        Dim lDettagli As CPerDetails = DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CParametroSistema), lJoins, "Parametri")
        lDettagli.ListaCondizioni.AggiungiFiltro("", "Gruppo", " = ", "'" & GRUPPO_PARAMETRI & "'")
    End Sub

    Public Property NomeReport As String
        Get
            Return getCampo("Nome_Report").AsString
        End Get
        Set(value As String)
            getCampo("Nome_Report").AsString = value
        End Set
    End Property

    ''' <summary>I parametri memorizzati con le opzioni (righe di Parametri legate dal nome del report).</summary>
    Public ReadOnly Property Parametri As CPerDetails
        Get
            Me.ElencoDettagli.Carica(mParametri, GetType(CParametroSistema))
            Return mParametri
        End Get
    End Property

    Public Property Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Get
            Return mReport
        End Get
        Set(value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
            mReport = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return mLinkCondominio
        End Get
        Set(value As CCondominio)
            mLinkCondominio = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return mLinkEsercizio
        End Get
        Set(value As CEsercizio)
            mLinkEsercizio = value
        End Set
    End Property

    Public ReadOnly Property DatiAllegato As CDatiAllegato
        Get
            Return mDatiAllegato
        End Get
    End Property

    ''' <summary>I percorsi dei file scritti dalle esportazioni di questa stampa.</summary>
    Public ReadOnly Property FileEsportati As List(Of String)
        Get
            Return mFileEsportati
        End Get
    End Property

    ''' <summary>Nei file personali, un file per condominio oltre che per destinatario (opzione memorizzata).</summary>
    Public Property EsportaPDFSeparandoCondomini As Boolean
        Get
            Return CBool(TrovaParametroPerNomeProprietà("p_EsportaPDFSeparandoCondomini", True, False, True).ValoreStringa)
        End Get
        Set(value As Boolean)
            TrovaParametroPerNomeProprietà("p_EsportaPDFSeparandoCondomini", True, False, True).ValoreStringa = CStr(value)
        End Set
    End Property

    Public Sub SetTitoloEsportazione(pTitolo As String)
        mTitoloEsportazione = If(pTitolo, "")
    End Sub

    ''' <summary>Il titolo dato con SetTitoloEsportazione; senza, il titolo del report o il suo nome.</summary>
    Public Function GetTitoloEsportazione() As String
        If mTitoloEsportazione <> "" Then Return mTitoloEsportazione
        Dim lTitolo As CParametroSistema = TrovaParametro("TitoloReport")
        If lTitolo IsNot Nothing AndAlso lTitolo.ValoreStringa <> "" Then Return lTitolo.ValoreStringa
        Return NomeReport
    End Function

    ''' <summary>Il condominio e l'esercizio a cui si riferisce la stampa ("" se nessuno).</summary>
    Public Function GetDescrizioneRiferimento() As String
        Dim r As String = ""
        If FunzioniFrameWorkMS.AssignedAndSet(mLinkCondominio) Then r = mLinkCondominio.CreaDescrizioneBreve()
        If FunzioniFrameWorkMS.AssignedAndSet(mLinkEsercizio) Then r = Txt_ConcatenaStringa(r, mLinkEsercizio.Nome, " - ", False)
        Return r
    End Function

    ''' <summary>
    ''' Il nome (senza cartella né estensione) del file da esportare: il nome di pNomeFileBase
    ''' seguito dal riferimento (condominio, esercizio), reso valido come nome di file; con
    ''' pLunghezzaMassima maggiore di 0 viene troncato a quella lunghezza.
    ''' </summary>
    Public Function SuggerisciNomeFileDaEsportare(pNomeFileBase As String, pLunghezzaMassima As Integer) As String
        Dim r As String = System.IO.Path.GetFileNameWithoutExtension(If(pNomeFileBase, "").Replace("\", "/").Split("/"c).Last())
        r = Txt_ConcatenaStringa(r, GetDescrizioneRiferimento(), " - ", False)
        r = FunzioniGlobali.FILE_FixName(r)
        If pLunghezzaMassima > 0 AndAlso r.Length > pLunghezzaMassima Then r = r.Substring(0, pLunghezzaMassima)
        Return r
    End Function

    ''' <summary>Imposta a che cosa allegare il documento: l'elemento dato, altrimenti l'esercizio, altrimenti il condominio.</summary>
    Public Sub ImpostaDatiAllegato(pCondominio As CCondominio, pEsercizio As CEsercizio, pAllegaSpecificatamenteA As CPerElement, pAllegaConPrecedenzaAllaPersona As Boolean)
        If FunzioniFrameWorkMS.AssignedAndSet(pAllegaSpecificatamenteA) Then
            mDatiAllegato.LinkAllegaA = pAllegaSpecificatamenteA
        ElseIf FunzioniFrameWorkMS.AssignedAndSet(pEsercizio) Then
            mDatiAllegato.LinkAllegaA = pEsercizio
        ElseIf FunzioniFrameWorkMS.AssignedAndSet(pCondominio) Then
            mDatiAllegato.LinkAllegaA = pCondominio
        Else
            mDatiAllegato.LinkAllegaA = Nothing
        End If
        mDatiAllegato.AllegaConPrecedenzaAllaPersona = pAllegaConPrecedenzaAllaPersona
    End Sub

    ''' <summary>Imposta il valore del parametro (creandolo se manca); pMemorizza: salvato con le opzioni.</summary>
    Public Function AggiungiParametro(pNome As String, pValore As Object, pMemorizza As Boolean) As CParametroSistema
        Dim lPar As CParametroSistema = TrovaParametroPerNomeProprietà(pNome, True, pValore, pMemorizza)
        lPar.ValoreStringa = ValoreComeTesto(pValore)
        Return lPar
    End Function

    ''' <summary>
    ''' Il parametro di nome pNome. Se manca e pCreaSeNonEsiste, lo crea con pValoreDefault: tra
    ''' quelli memorizzati con le opzioni se pMemorizza, altrimenti solo per questa stampa.
    ''' </summary>
    Public Function TrovaParametroPerNomeProprietà(pNome As String, pCreaSeNonEsiste As Boolean, pValoreDefault As Object, pMemorizza As Boolean) As CParametroSistema
        Dim lPar As CParametroSistema = TrovaParametro(pNome)
        If lPar IsNot Nothing OrElse Not pCreaSeNonEsiste Then Return lPar

        If pMemorizza Then
            lPar = CType(Parametri.AggiungiNuovo(), CParametroSistema)
        Else
            lPar = New CParametroSistema
            mParametriNonMemorizzati.Add(lPar)
        End If
        lPar.Gruppo = GRUPPO_PARAMETRI
        lPar.NomeClasse = Me.GetType.Name
        lPar.NomePadreOggetto = NomeReport
        lPar.NomeProprietà = pNome
        lPar.ValoreStringa = ValoreComeTesto(pValoreDefault)
        Return lPar
    End Function

    Private Function TrovaParametro(pNome As String) As CParametroSistema
        For Each lPar As CParametroSistema In mParametriNonMemorizzati
            If String.Equals(lPar.NomeProprietà, pNome, StringComparison.OrdinalIgnoreCase) Then Return lPar
        Next
        For Each lPar As CParametroSistema In Parametri
            If lPar.Valido AndAlso String.Equals(lPar.NomeProprietà, pNome, StringComparison.OrdinalIgnoreCase) Then Return lPar
        Next
        Return Nothing
    End Function

    Private Shared Function ValoreComeTesto(pValore As Object) As String
        If pValore Is Nothing OrElse TypeOf pValore Is DBNull Then Return ""
        Return CStr(pValore)
    End Function

    ''' <summary>
    ''' Passa al report (e ai suoi sottoreport) il valore di ogni parametro; il report diventa
    ''' quello delle opzioni se non ne avevano uno.
    ''' </summary>
    Public Sub ApplicaAlReport(pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, Optional pLingua As FunzioniEStampeBralaTix.eLingua = FunzioniEStampeBralaTix.eLingua.Italiano)
        If pReport Is Nothing Then Exit Sub
        If mReport Is Nothing Then mReport = pReport

        Dim lTutti As New List(Of CParametroSistema)(mParametriNonMemorizzati)
        For Each lPar As CParametroSistema In Parametri
            If lPar.Valido Then lTutti.Add(lPar)
        Next
        For Each lPar As CParametroSistema In lTutti
            pReport.SetParameterValue(lPar.NomeProprietà, lPar.ValoreStringa)
            For Each lSub As CrystalDecisions.CrystalReports.Engine.ReportDocument In pReport.Subreports
                lSub.SetParameterValue(lPar.NomeProprietà, lPar.ValoreStringa)
            Next
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return NomeReport
    End Function

End Class
