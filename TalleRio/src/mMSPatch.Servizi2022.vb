' Holds upgrade patches for the data of an installed application, where each function applies one
' change and returns a Boolean for success. Most of them create global catalog entries with
' CatalogoGlobale_Crea. When a call yields no object, they log through MainController.ScriviLog
' and return False, leaving the entries already created by that patch in place. Others fetch
' catalogs with MainDB.TrovaCollezioneGlobale or load CPerCollection lists, edit the records and
' call Persisti, often only when State differs from psNoModificato; a few run SQL directly through
' MainDB. The functions share no state, PatchAggiungiCatalogoTipoUI_2 delegates to
' PatchAggiungiAggiornaCatalogo, and the two patches that rewrite entry "32" depend on the order
' they run in.
Option Explicit On
Option Infer Off


Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO


Partial Public Module mMSPatch
    ''' <summary>
    ''' Registers eight catalog entries, two under MD_Vettore and six under MD_Posta_DeliveryTipe,
    ''' each through CatalogoGlobale_Crea. The steps run in sequence, and the first one whose
    ''' returned object is not Assigned logs an error and returns False, so later entries are never
    ''' attempted. True means all eight calls returned an object.
    ''' </summary>
    Public Function PatchAggiornaCatalogoPostalizzazione_Agosto2022(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "MD_Vettore"
        Dim CatalogoValore As String = "PP"
        Dim CatalogoDescrizione As String = "Posta Power"
        Dim CatalogoOk As Boolean = True
        ' retObjects is passed to every CatalogoGlobale_Crea call and set back to Nothing before
        ' each later call, so no call starts from the list left by the previous one; CatalogoOk is
        ' reset to True the same way.
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Postalizzazione: Vettore 'PP' ", "Patch")
            Return False
        End If

        '----'

        CatalogoTipo = "MD_Vettore"
        CatalogoValore = "UNICAU"
        CatalogoDescrizione = "Consegna unica urgente"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: Postalizzazione 'UNICAU' ", "Patch")
            Return False
        End If

        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "CASS"
        CatalogoDescrizione = "Deposito in cassetta"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'CASS' ", "Patch")
            Return False
        End If

        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "CASSE"
        CatalogoDescrizione = "Deposito in cassetta espresso"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'CASSE' ", "Patch")
            Return False
        End If


        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "SD1"
        CatalogoDescrizione = "Same day fino a 20 Km"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'SD1' ", "Patch")
            Return False
        End If


        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "SD2"
        CatalogoDescrizione = "Same day oltre 20 Km"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'SD2' ", "Patch")
            Return False
        End If


        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "RAC_SPID"
        CatalogoDescrizione = "Raccomandata Spid"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'RAC_SPID' ", "Patch")
            Return False
        End If


        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "RAC_SPIDAR"
        CatalogoDescrizione = "Raccomandata SpidAR"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'RAC_SPIDAR' ", "Patch")
            Return False
        End If


        '----'

        CatalogoTipo = "MD_Posta_DeliveryTipe"
        CatalogoValore = "POSTA1"
        CatalogoDescrizione = "Posta1"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: DeliveryTipe 'POSTA1' ", "Patch")
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Creates two ServiziGeCo entries that share Valore "ADE" and differ in description and in the
    ''' eighth argument, "ADE" and then "ADEINC". That argument is also the code quoted in each log
    ''' message. A failed first call returns False before the second is tried.
    ''' </summary>
    Public Function PatchFixServizi2022_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "ServiziGeCo"

        Dim CatalogoValore As String = "ADE"
        Dim CatalogoDescrizione As String = "ADE - Strumenti"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing


        ' The two empty positions leave the sixth and seventh optional arguments at their
        ' defaults, so the string lands in the eighth parameter.
        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "ADE")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: ADE", "Patch")
            Return False
        End If


        '--'

        CatalogoValore = "ADE"
        CatalogoDescrizione = "ADE - Incarichi"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "ADEINC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: ADEINC", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same pattern as PatchFixServizi2022_1 with the codes ADEFT and ADECAFI: both entries keep
    ''' Valore "ADE", and a failure of the first stops the second.
    ''' </summary>
    Public Function PatchFixServizi2022_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "ServiziGeCo"

        Dim CatalogoValore As String = "ADE"
        Dim CatalogoDescrizione As String = "ADE - Fatture elettroniche"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing


        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "ADEFT")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: ADEFT", "Patch")
            Return False
        End If


        '--'

        CatalogoValore = "ADE"
        CatalogoDescrizione = "ADE - Cassetto fiscale - F24"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "ADECAFI")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: ADECAFI", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds entry "32" to TipoSpesaCertificazioneStraordinaria with all extra positional arguments
    ''' filled in. Unlike the other creation patches, the result of CatalogoGlobale_Crea is not
    ''' checked, so the function reports True whatever that call returns.
    ''' </summary>
    Public Function PatchAggiungiTipoIntervento_2022(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CollectionName As String = "TipoSpesaCertificazioneStraordinaria"
        Dim CatalogoValore As String = "32"
        Dim CatalogoDescrizione As String = "Superamento ed eliminazione barriere architettoniche ex art. 119-ter DL n.34/2022 (solo spese anno 2022)"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        CatalogoGlobale_Crea(CollectionName, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, True, False, "32", "", 0, True)

        Return True
    End Function

    ''' <summary>
    ''' Takes the first entry with Valore "32", overwrites its description and saves without
    ''' checking State. There is no Assigned check, so the entry must already exist or the property
    ''' access fails. PatchFixTestoIntervento32_2022 writes a different wording to the same entry,
    ''' so whichever of the two runs last decides the stored text.
    ''' </summary>
    Public Function PatchModificaTipoIntervento_2023(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mCatalogo As CCatalogo

        mCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "32")
        mCatalogo.Descrizione = "Superamento ed eliminazione barriere architettoniche ex art. 119-ter DL n. 34/2020"
        mCatalogo.Persisti()

        Return True
    End Function

    ''' <summary>
    ''' Loads every CRegistrazioneContabile whose Superbonus field equals 'S', sets each one's
    ''' Superbonus percentage to 110 and saves it. The filter value is passed already quoted as SQL
    ''' text.
    ''' </summary>
    Public Function PatchAggiornaPercentualeSuperbonus(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim mCollection As New CPerCollection(GetType(CRegistrazioneContabile))
        Dim mLog As String

        mCollection.ListaCondizioni.AggiungiFiltro("", "Superbonus", " = ", "'S'", "")
        mCollection.Carica(True)

        For Each mRegistrazioneContabile As CRegistrazioneContabile In mCollection
            mRegistrazioneContabile.SetPercentualeSuperbonus(110)
            ' The description is kept in mLog, replaced with another string and then put back. As
            ' a result, the description that Persisti writes is identical to the one the record
            ' had before the loop body.
            mLog = mRegistrazioneContabile.Descrizione
            mRegistrazioneContabile.Descrizione = "dklfklgrltrlt"
            mRegistrazioneContabile.Descrizione = mLog
            mRegistrazioneContabile.Persisti()
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds four TipiAgenda entries, each with a number as the eighth argument: PASSOC 18, POTACQ
    ''' 20, LINV 19 and DERAT 21. The numbers do not follow the order of creation. Like the other
    ''' creation patches, it stops with False at the first failed call.
    ''' </summary>
    Public Function PatchAgendaAggiungiTipi_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "TipiAgenda"

        Dim CatalogoValore As String = "PASSOC"
        Dim CatalogoDescrizione As String = "Passo carraio"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 18)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'PC' ", "Patch")
            Return False
        End If


        '--'

        CatalogoValore = "POTACQ"
        CatalogoDescrizione = "Verifica potabilità acqua"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 20)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'POTACQ' ", "Patch")
            Return False
        End If


        '--'

        CatalogoValore = "LINV"
        CatalogoDescrizione = "Verifica linea vita"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 19)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'LINV' ", "Patch")
            Return False
        End If

        '-- 

        CatalogoValore = "DERAT"
        CatalogoDescrizione = "Derattizzazione - disinfestazione"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 21)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'DERAT' ", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same lookup as PatchModificaTipoIntervento_2023, but saves only when State differs
    ''' from psNoModificato after the assignment. Entry "32" must still exist, because the result is
    ''' used without an Assigned check.
    ''' </summary>
    Public Function PatchFixTestoIntervento32_2022(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mCatalogo As CCatalogo

        mCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "32")
        mCatalogo.Descrizione = "Superamento ed eliminazione barriere architettoniche ex art. 119-ter DL n.34/2022 (solo spese anno 2022)"
        If mCatalogo.State <> PerState.psNoModificato Then
            mCatalogo.Persisti()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets data_agg and time_agg to the current time on every condomini row with attivo = 'S' and
    ''' ceduto = 'N', in a single SQL update executed at once. Date.Now is read twice while the
    ''' string is built, so the two timestamps can differ by the time elapsed between the reads.
    ''' </summary>
    Public Function PatchResetXMLCondomini(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mSql As String

        mSql = "Update condomini Set data_agg = " & MainDB.SqlTimeStamp(Date.Now) & ", time_agg = " & MainDB.SqlTimeStamp(Date.Now)
        mSql &= " Where attivo = 'S' and ceduto = 'N'"
        MainDB.ExecuteSqlNow(Nothing, mSql, -1)

        Return True
    End Function

    ''' <summary>
    ''' Deletes xx_firma.bat from the application folder when it exists. A missing file is not
    ''' treated as an error, and the result is always True.
    ''' </summary>
    Public Function PatchRimuoviFileSuperflui(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mFileName As String = MainInstaller.Applicazione_GetPath & "\xx_firma.bat"

        If My.Computer.FileSystem.FileExists(mFileName) Then
            FILE_Delete(mFileName)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates ServiziGeCo entry COMPL, passing the value again as the eighth argument and an
    ''' additional text as the ninth; a failure is logged and returns False.
    ''' </summary>
    Public Function PatchCreaCatalogoServizioCompleanni(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "ServiziGeCo"
        Dim CatalogoValore As String = "COMPL"
        Dim CatalogoDescrizione As String = "COMPLEANNO"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "COMPL", "Invio messaggio di buon compleanno")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: COMPL", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns F24 tribute code 8906 into 8948 by rewriting the short, normal and plural descriptions
    ''' and the value, then saves with Persisti(False). When no entry has Valore "8906", for example
    ''' on a second run after the change, nothing is touched and True is still returned.
    ''' </summary>
    Public Function PatchSostituisci8906(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mCatalogo As CCatalogo

        mCatalogo = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "8906")

        If AssignedAndSet(mCatalogo) Then
            With mCatalogo
                .DescrizioneBreve = "8948"
                .Descrizione = "8948"
                .DescrizionePlurale = "8948"
                .Valore = "8948"
                .Persisti(False)
            End With
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the posizione column of MD_FornitoreServizio entries through direct SQL: Valore "DP"
    ''' gets 1 and "MD" gets 2. Any other value gets an empty string and is skipped, and when
    ''' MainController.IsDebugging is true the Stop statement halts there first.
    ''' </summary>
    Public Function PatchOrdinaLicenzePostalizzazione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mCatalogo As CCatalogo
        Dim mPosizione As String
        Dim mSql As String
        Dim mFoo As CSqlStatement = Nothing

        For Each mCatalogo In MainDB.TrovaCollezioneGlobale("MD_FornitoreServizio")
            If mCatalogo.Valore = "MD" Then
                ' mPosizione is a String, so the integers 2 and 1 become "2" and "1" through
                ' implicit conversion. The empty string then marks "no position" for the check
                ' further down.
                mPosizione = 2
            ElseIf mCatalogo.Valore = "DP" Then
                mPosizione = 1
            Else
                If MainController.IsDebugging Then
                    Stop
                End If
                mPosizione = ""
            End If

            If mPosizione <> "" Then
                ' The statement is built by concatenation. For the DP entry it reads "update
                ' catalogo set posizione = 1 where id = " followed by that entry's Id.
                mSql = "update catalogo set posizione = " & mPosizione & " where id = " & mCatalogo.Id
                MainDB.EseguiSql(mSql, , True, True, , , mFoo)
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Helper for PatchAggiungiCatalogoTipoUI_2 that matches entries by Descrizione, not by Valore.
    ''' When no entry of pCataloghi has that description, it creates one in the TipiUI collection
    ''' through CatalogoGlobale_Crea. Otherwise it sets the found entry's Valore to pValore and
    ''' saves only when the entry reports a change. No return type is declared, so the result is an
    ''' Object holding mCatalogo.
    ''' </summary>
    Public Function PatchAggiungiAggiornaCatalogo(ByVal pCataloghi As CPerCollection, ByVal pValore As String, ByVal pDescrizione As String)
        Dim mCatalogo As CCatalogo


        ' Example: for pDescrizione "Banca", an existing "Banca" entry with Valore "X" takes the
        ' update branch and ends with Valore "BAN". If no entry is described as "Banca", a new
        ' TipiUI entry with Valore "BAN" is created instead.
        mCatalogo = pCataloghi.TrovaIlPrimoDalValoreDelCampo("Descrizione", pDescrizione)
        If Not AssignedAndSet(mCatalogo) Then
            CatalogoGlobale_Crea("TipiUI", pValore, pDescrizione, True)
        Else
            mCatalogo = pCataloghi.TrovaIlPrimoDalValoreDelCampo("Descrizione", pDescrizione)
            ' In the update branch mCatalogo comes from a second lookup by Descrizione and can be
            ' Nothing. In that case nothing is written.
            If mCatalogo IsNot Nothing Then
                mCatalogo.Valore = pValore
                If mCatalogo.State <> PerState.psNoModificato Then
                    mCatalogo.Persisti()
                End If
            End If
        End If

        Return mCatalogo
    End Function

    ''' <summary>
    ''' Runs the helper for three TipiUI descriptions with the codes BAN, STU and BENE. Each call's
    ''' result is discarded, so this patch returns True whether or not a creation or save actually
    ''' takes place.
    ''' </summary>
    Public Function PatchAggiungiCatalogoTipoUI_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim pCataloghi As CPerCollection

        ' The collection is fetched once and passed to every call, so all three lookups inside the
        ' helper search this same collection object.
        pCataloghi = MainDB.TrovaCollezioneGlobale("TipiUI")

        'CRM-7035'
        PatchAggiungiAggiornaCatalogo(pCataloghi, "BAN", "Banca")
        PatchAggiungiAggiornaCatalogo(pCataloghi, "STU", "Studio")
        PatchAggiungiAggiornaCatalogo(pCataloghi, "BENE", "Bene comune")

        Return True
    End Function

    ''' <summary>
    ''' Makes no change to any data. When MainController.IsDebugging is true it halts at Stop, and
    ''' in every case it returns False.
    ''' </summary>
    Public Function PatchScontoFatturaImportoNonImponibile(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        If MainController.IsDebugging Then
            Stop
        End If


        'NOPATCH'


        Return False
    End Function

    ''' <summary>
    ''' Creates the TipiAllegato entry REG; if CatalogoGlobale_Crea yields no object, the failure is
    ''' logged and the patch returns False.
    ''' </summary>
    Public Function PatchCreaCatalogoAllegati_RegolamentoDiCondominio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "TipiAllegato"
        Dim CatalogoValore As String = "REG"
        Dim CatalogoDescrizione As String = "Regolamento di condominio"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'REG' ", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates ServiziGeCo entry VDC, passing "VDC" again as the eighth argument, with the same
    ''' log-and-return-False handling as the other creation patches.
    ''' </summary>
    Public Function PatchCreaServizioVerificaDatiCatastali(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        Dim CatalogoTipo As String = "ServiziGeCo"
        Dim CatalogoValore As String = "VDC"
        Dim CatalogoDescrizione As String = "VERIFICA DATI CATASTALI"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CatalogoTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "VDC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: VDC", "Patch")
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Calls SettaModalitàDebug(False, True) only when MainController.IsDebugging is false, so a
    ''' session reported as debugging is left untouched. The result is True in both cases.
    ''' </summary>
    Public Function PatchDisattivaModalitàDebug(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

        If Not MainController.IsDebugging Then
            SettaModalitàDebug(False, True)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Drops the view view_persone_online unless MainInstaller.DBAppenaCreato reports a freshly
    ''' created database, in which case no SQL runs. The function returns True without inspecting
    ''' the outcome of EseguiSql.
    ''' </summary>
    Public Function PatchEliminaViewPersoneOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mSql As String
        Dim mFound As CSqlStatement = Nothing

        If Not MainInstaller.DBAppenaCreato Then
            mSql = "DROP VIEW view_persone_online"
            MainDB.EseguiSql(mSql, "", True, True, False, Nothing, mFound)

        End If

        Return True
    End Function
    ''' <summary>
    ''' Marks as obsolete every TipoSpesaCertificazioneStraordinaria entry whose Valore appears in
    ''' pInterventiFuoriList, which here holds only "18". Entries already obsolete are skipped, and
    ''' a save happens only when SetObsoleto leaves a change. Any save that does not return
    ''' OperazioneEseguita sets mErrore; the loop still finishes, and the function returns False.
    ''' Example: a failed save of entry "18" gives False, while a rerun with "18" already obsolete
    ''' gives True.
    ''' </summary>
    Public Function PatchCLPC_InterventiObsoleti2024(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim pInterventiFuoriList As List(Of String)

        pInterventiFuoriList = New List(Of String)
        pInterventiFuoriList.Add("18")
        Dim mPers As CPerCollection = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
        Dim mCatalogo As CCatalogo
        Dim mErrore As Boolean = False

        For Each mCatalogo In mPers
            If pInterventiFuoriList.Contains(mCatalogo.Valore) AndAlso Not mCatalogo.IsObsoleto() Then
                mCatalogo.SetObsoleto(True)
                If mCatalogo.State <> PerState.psNoModificato Then
                    If mCatalogo.Persisti() <> EsitoPersistenza.OperazioneEseguita Then mErrore = True
                End If
            End If
        Next

        If MainController.IsDebugging() AndAlso mErrore Then
            Stop
        End If

        Return Not mErrore
    End Function


    ''' <summary>
    ''' Runs only for the brand tested on gConfigurazioneVersione.File.Versione. It removes an older
    ''' desktop assistance shortcut and downloads the remote-assistance executable when the copy in
    ''' the application folder is missing or empty. It then replaces the desktop shortcut named
    ''' after the application with one pointing at the path returned by CreaExeTempAssistenzaRemota.
    ''' Exceptions from any step are logged, and the function still returns True.
    ''' </summary>
    Public Function PatchCollegamento_Supremo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mNomeFileLink As String
        Dim mDirLink As String

        If gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX Then
            Try
                If gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX Then
                    mDirLink = My.Computer.FileSystem.SpecialDirectories.Desktop
                    mNomeFileLink = mDirLink & "\Assistenza " & MainInstaller.Applicazione_GetNome & " - RustDesk.lnk"

                    ' The older shortcut has an extra suffix in its file name, so it is a
                    ' different file from the one recreated below and is only removed here.
                    FILE_Delete(mNomeFileLink, , , , True)
                End If

                If Not FILE_EsisteNonVuoto(MainInstaller.Applicazione_GetPath() & "\" & MainInstaller.NomeExeSupremo) Then
                    MainInstaller.ScaricaSoftwareAssistenzaRemota(MainInstaller.NomeExeSupremo)
                End If

                mDirLink = My.Computer.FileSystem.SpecialDirectories.Desktop
                mNomeFileLink = mDirLink & "\Assistenza " & MainInstaller.Applicazione_GetNome & ".lnk"

                ' The existing shortcut is deleted before ShortCut_Edit writes the new target. If
                ' any earlier step throws, control jumps to the Catch block and no new shortcut is
                ' created.
                FILE_Delete(mNomeFileLink, , , , True)
                Dim mTargetPath As String = MainInstaller.CreaExeTempAssistenzaRemota(MainInstaller.NomeExeSupremo)

                ShortCut_Edit(mNomeFileLink, mTargetPath, "Supremo")
            Catch ex As Exception
                MainController.ScriviLog(TipoLog.Errore, "Creazione collegamento Supremo", , , ex)
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' When the check on MainInstaller.AnagraficaStudio passes, clears UtenteOnline on every
    ''' anagrafica whose utente_online, cast to an integer, differs from its own id. The subquery
    ''' goes inside an IN filter, so the selection happens in the database and only mismatched
    ''' records are loaded and saved one by one.
    ''' </summary>
    Public Function PatchFixUtentiGeCoOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mSql As String
        Dim mPers As CPerCollection
        Dim mAnagrafica As CAnagrafica

        If MainInstaller.AnagraficaStudio.IsCinqueSimona() Then
            mSql = "Select id From anagrafica"
            ' Example: a row with id 42 and utente_online '42' is excluded, while a row with id 42
            ' and utente_online '17' is loaded and has UtenteOnline cleared.
            mSql &= " Where cast(utente_online As Integer) <> id"
            mPers = New CPerCollection(GetType(CAnagrafica))
            mPers.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & mSql & ")", "", False)
            mPers.Carica(True)
            For Each mAnagrafica In mPers
                mAnagrafica.UtenteOnline = ""
                mAnagrafica.Persisti()
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rewrites the description of TipoSpesaCertificazioneStraordinaria entry "17" and saves only
    ''' when State shows a change. Like the other lookups by value here, it has no Assigned check,
    ''' so entry "17" must exist.
    ''' </summary>
    Public Function PatchFixDescrizioneIntervento17(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim mCatalogo As CCatalogo

        mCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "17")
        mCatalogo.Descrizione = "Intervento di manutenzione ordinaria, straordinaria, restauro e recupero conservativo o ristrutturazione edilizia"
        If mCatalogo.State <> PerState.psNoModificato Then
            mCatalogo.Persisti()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates three ServiziGeCo entries, PRVPLUS, S360 and S360NQT, each passing its value again
    ''' as the eighth argument. The first failure is logged and returns False, so the remaining
    ''' creations are skipped.
    ''' </summary>
    Public Function PatchCreaServizi2024(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim CollezioneTipo As String = "ServiziGeCo"
        Dim CatalogoValore As String = "PRVPLUS"
        Dim CatalogoDescrizione As String = "Privacy PLUS"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CollezioneTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "PRVPLUS")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: PRVPLUS", "Patch")
            Return False
        End If

        CatalogoValore = "S360"
        CatalogoDescrizione = "Condominio 360"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CollezioneTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "S360")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: S360", "Patch")
            Return False
        End If

        CatalogoValore = "S360NQT"
        CatalogoDescrizione = "Condominio 360 NQT"
        CatalogoOk = True
        retObjects = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CollezioneTipo, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , "S360NQT")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: S360NQT", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds Rivenditori entry BUFF with 8 as the eighth argument; a failed creation is logged and
    ''' returns False.
    ''' </summary>
    Public Function PatchAggiungiRivenditoreGartevia(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim CollectionType As String = "Rivenditori"
        Dim CatalogoValore As String = "BUFF"
        Dim CatalogoDescrizione As String = "Gruppo Gartevia S.p.A."
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CollectionType, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 8)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Rivenditori: BUFF", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds Rivenditori entry DYL with 11 as the eighth argument; otherwise it follows the same
    ''' flow as PatchAggiungiRivenditoreGartevia.
    ''' </summary>
    Public Function PatchAggiungiRivenditoreDylog(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim CollectionType As String = "Rivenditori"
        Dim CatalogoValore As String = "DYL"
        Dim CatalogoDescrizione As String = "Dylog Italia Spa"
        Dim CatalogoOk As Boolean = True
        Dim retObjects As List(Of CMessaggio) = Nothing

        If Not Assigned(CatalogoGlobale_Crea(CollectionType, CatalogoValore, CatalogoDescrizione, CatalogoOk, retObjects, , , 11)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Rivenditori: DYL", "Patch")
            Return False
        End If

        Return True
    End Function

End Module
