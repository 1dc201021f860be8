Imports TalleRio.FunzioniEStampeBralaTix

''' <summary>
''' A thousandths table of one exercise. Its detail rows hold each unit's millesimi and role
''' percentages per period, and per-period totals are rebuilt on save. It also owns chapters,
''' subchapters, minutes and votes.
''' </summary>
Public Class CTabellaMillesimale
    Inherits CPerElement

    ''' <summary>
    ''' These collections are filled through ElencoDettagli.Carica on every access to Millesimi,
    ''' TotaliMillesimiPerPeriodo and GetSottocapitoli; read them through those members.
    ''' </summary>
    Private fCollMillesimi As CPerDetails
    Private fCollTotaliMillesimiPerPeriodo As CPerDetails
    ''' <summary>
    ''' When True, Persisti skips CreaColTotaleMillesimi.
    ''' </summary>
    Private mIgnoraCalcoloTotali As Boolean = False
    Private fCollSottoCapitoli As CPerDetails

#Region "Funzioni Ereditate"

    Public Sub New()
        MyBase.New
        'Il manager ha l'informazione della chiamata Sub New: è dunque un dato membro
        DescrizioneTabella = "Tabelle Millesimali"
        NomeSingolo = "Tabella Millesimale"
        NomeTabella = "TabelleMillesimali"
        NomeSequence = "Seq" & NomeTabella
        'Modifiche a questa classe
        VersioneUltimaModificaStruttura = New Version(2, 11)

        ' ------------------------------------------------------------------------------------------
        ' Definizione campi 
        ' ------------------------------------------------------------------------------------------
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0)
        ElencoCampi.CreaEAggiungiCampo("Codice",     PerFieldType.ftString, 255)
        ElencoCampi.CreaEAggiungiCampo("Descrizione",         PerFieldType.ftString, 255, False, False)
        ElencoCampi.CreaEAggiungiCampo("Attiva",    PerFieldType.ftStrBool, 1, False, False, "N")
        ElencoCampi.CreaEAggiungiCampo("Desc_Valore", PerFieldType.ftString, 10, False, False, "Mill.")
        ElencoCampi.CreaEAggiungiCampo("Annotazioni",     PerFieldType.ftString, 255, False, True)

        ' The Valore of this catalog entry decides in CreaColTotaleMillesimi whether a single
        ' total covers the whole span.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, False, False, 0, "TipiTabelleMillesimale", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Cifre_Decimali",         PerFieldType.ftInteger, 0, False, True, 5) 'mettere 5 anziche 4... per evitare il carico sgoverno degli arrotondamenti
        ElencoCampi.CreaEAggiungiCampo("Usa_Nuovo_Calcolo_Consumi", PerFieldType.ftStrBool, 1, False, False, "N")

    End Sub

    ''' <summary>
    ''' Elimina dalla tabella le righe con millesimi a zero o non collegate a un'unità immobiliare.
    ''' </summary>
    ''' <returns>False se la memorizzazione richiesta non riesce, altrimenti True</returns>
    ''' <remarks></remarks>
    Public Function EliminaDatiErrati(ByVal pSalvaSubito As Boolean, Optional ByRef pLog As List(Of CMessaggio) = Nothing) As Boolean

        ' The message group needs LinkEsercizio and its condominium to be set.
        Dim vDescGruppoMsg As String = LinkEsercizio.LinkCondominio.Nome & " - " & LinkEsercizio.Nome
        Dim vMill As CMillesimiUI
        Dim r As Integer
        Dim vMsg As CMessaggio
        Dim nRowsEliminate As Integer = 0

        ' Walks from the last index down, so invalidating row r cannot shift rows still to be
        ' visited. Rows with zero millesimi or no unit are invalidated.
        For r = Millesimi.Count - 1 To 0 Step -1
            vMill = Millesimi(r)
            If vMill.Millesimi = 0 OrElse Not AssignedAndSet(vMill.LinkUI) Then
                nRowsEliminate += 1
                Millesimi.Invalida(r)
            End If
        Next

        If pLog IsNot Nothing Then
            If nRowsEliminate = 0 Then
                vMsg = New CMessaggio(My.Resources.Resources.Lvw_Info16, "Nessun dato da eliminare: """ & Descrizione & """", vDescGruppoMsg, "", False)
            Else
                vMsg = New CMessaggio(My.Resources.Resources.Lvw_Info16, Txt_SingolarePlurale(nRowsEliminate, "riga eliminata", "righe eliminate", "", True) & " in: """ & Descrizione & """", vDescGruppoMsg, "", False)
            End If
            pLog.Add(vMsg)
        End If

        ' Saves only when asked and the element has pending changes. Without changes it returns
        ' True without writing.
        If pSalvaSubito AndAlso State <> PerState.psNoModificato Then
            If Persisti(True, True) <> SqlRisultato.srOk Then
                If pLog IsNot Nothing Then
                    vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore memorizzazione """ & Descrizione & """", vDescGruppoMsg, "", False)
                    pLog.Add(vMsg)
                End If
                Return False
            Else
                If pLog IsNot Nothing Then
                    vMsg = New CMessaggio(My.Resources.Resources.Lvw_Ok16, "Aggiornata con successo """ & Descrizione & """", vDescGruppoMsg, "", False)
                    pLog.Add(vMsg)
                End If
            End If
        End If


        Return True
    End Function


    ''' <summary>
    ''' Ricarica l'elemento.
    ''' </summary>
    ''' <param name="vAncheFigli">
    ''' <para>Se non è specificato, oppure è specificato con il valore Immediato, i figli verranno ricaricati immediatamente.</para>
    ''' <para>Se è specificato con il valore Delegato, i figli verranno propagati come modificati in modo che verranno caricati alla prima valutazione.</para>
    ''' <para>Se è specificato con il valore Nessuno, i figli non saranno propagati e non verranno caricati.</para>
    ''' </param>
    ''' <remarks></remarks>
    Public Overrides Sub Ricarica(Optional ByVal vAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Immediato)
        Dim vOraA As Date

        ' The update time is read before the base reload. If it changes, the data came back from
        ' the database, and the role percentages are reloaded even when vAncheFigli is not
        ' Immediato.
        vOraA = OraAggiornamento

        'Il manager ha l'informazione che si sta ricaricando: è dunque un dato membro
        MyBase.Ricarica(vAncheFigli)

        If vAncheFigli = TipoCaricamentoFigli.Immediato OrElse vOraA <> OraAggiornamento Then
            Dim vMillesimiUI As CMillesimiUI
            Dim vPercentualiRuoli As CPercentualeRuoli

            For Each vMillesimiUI In Millesimi
                For Each vPercentualiRuoli In vMillesimiUI.Percentuali
                    ' Percentages with Id 0 have no database row to reload.
                    If vPercentualiRuoli.Id <> 0 Then vPercentualiRuoli.Ricarica(vAncheFigli)
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Ritorna l'elenco degli indici appartenenti alla tabella gestito in memoria.
    ''' </summary>
    ''' <returns>Elenco degli indici appartenenti alla tabella in memoria.</returns>
    Public Overrides Function GetElencoIndici() As CPerListaIndici

        ' Built once per instance; the Id_Esercizio index is added after the base indexes.
        If FunzioniGlobali.Assigned(fElencoIndici) = False Then
            MyBase.GetElencoIndici()
            fElencoIndici.Aggiungi(MainDB.IstanziaIndice(getCampo("Id_Esercizio"), OpzioneIndice.None))
        End If

        Return fElencoIndici

    End Function

    ''' <summary>
    ''' Returns the first row of unit pIdUI whose inclusive DataInizio..DataFine contains pData, or
    ''' Nothing. Rows without a unit are skipped; validity is not checked.
    ''' </summary>
    Public Function GetMillesimoUI(pIdUI As Integer, pData As Date) As CMillesimiUI
        Dim m As CMillesimiUI

        For Each m In Millesimi
            If AssignedAndSet(m.LinkUI) AndAlso m.LinkUI.Id = pIdUI AndAlso m.DataInizio <= pData AndAlso pData <= m.DataFine Then
                Return m
            End If
        Next

        Return Nothing

    End Function

    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)

        ' The field names must match those created in DoCreaCampiNonPersistenti, which has to run
        ' first.
        ElencoCampiNonPersistenti.getCampo("Calc_Condominio").EventManager.OnCalcolaCampo = AddressOf CalcolaCondominio
        ElencoCampiNonPersistenti.getCampo("Calc_Esercizio").EventManager.OnCalcolaCampo = AddressOf CalcolaEsercizio

    End Sub


    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Esercizio")


    End Sub

    ''' <summary>
    ''' Funzione chiamata prima della cancellazione. 
    ''' </summary>
    ''' <param name="vSender">Oggetto chiamante</param>
    ''' <param name="vAskConfirm">
    '''   <para>Se non indicato o se presente e impostato a True, verrà eseguito il controllo nella maschera, 
    '''  se presente, sul permesso di cancellazione dell'utente e verrà richiesta la conferma all'utente.</para>
    '''   <para>Se presente e impostato a False, la libreria cancellerà senza verifiche.</para>
    '''    </param>
    ''' <returns></returns>
    ''' <remarks>Questa funzione verrà sovrascritta dalle classi cha devono fare delle operazioni prima della cancellazione.</remarks>
    Public Overrides Function Cancella(vSender As Object, vCallerControl As Object, Optional vAskConfirm As Boolean = True) As Boolean
        Dim vMsg As String = ""
        Dim vRitorno As MsgBoxResult

        vMsg &= "Si desidera eliminare la tabella " & Descrizione & " dall'esercizio " & LinkEsercizio.NomeEsteso & "?"
        ' Deletion needs two confirmations, and the second one defaults to No. Any answer other
        ' than Yes returns False without deleting.
        vRitorno = MSMsgBox(vMsg, Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Descrizione)
        If vRitorno = MsgBoxResult.Yes Then

            vMsg = "Attenzione: l'eliminazione di questa tabella comporterà la perdita di tutte le informazioni associate ad essa,"
            vMsg &= " compresi capitoli, sottocapitoli e tutte le registrazioni contabili collegate ad essi." & vbNewLine & vbNewLine
            vMsg &= "Si desidera procedere con l'eliminazione?"
            vRitorno = MSMsgBox(vMsg, Me, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If vRitorno = MsgBoxResult.Yes Then
                ' -- Rimozione in database
                Return Elimina(True, False, vSender) = SqlRisultato.srOk

            End If
        End If

        Return False

    End Function


#End Region

#Region "Funzioni di servizio"


    ''' <summary>
    ''' Only valid rows whose start or end equals the old bound are moved to the new bound; rows
    ''' with other dates stay as they are. A Nothing (default Date) old or new value disables that
    ''' side. Example: with old end day 365 and new end day 366, rows ending on day 365 move to 366,
    ''' while a row ending on day 180 does not.
    ''' </summary>
    Public Sub AggiornaDateMillesimiUI(pVecchiaDataInizio As Date, pVecchiaDataFine As Date, pNuovaDataInizio As Date, pNuovaDataFine As Date)
        Dim vMill As CMillesimiUI

        For Each vMill In Millesimi
            If vMill.Valido Then
                If Not pVecchiaDataInizio = Nothing AndAlso Not pNuovaDataInizio = Nothing Then
                    If vMill.DataInizio = pVecchiaDataInizio Then vMill.DataInizio = pNuovaDataInizio
                End If
                If Not pVecchiaDataFine = Nothing AndAlso Not pNuovaDataFine = Nothing Then
                    If vMill.DataFine = pVecchiaDataFine Then vMill.DataFine = pNuovaDataFine
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Questa funzione si aspetta che pPercentuale sia un intero qualunque o il numero 100.
    ''' Se è 100, allora imposta il ruolo voluto al 100% e tutti gli altri allo 0%.
    ''' Se è un qualunque altro numero imposta solo la relazione ruolo/pPercentuale
    ''' </summary>
    ''' <param name="pPercentuale">Percentuale da impostare</param>
    ''' <param name="pRuolo">Ruolo a cui associare la percentuale</param>
    ''' <remarks></remarks>
    Public Sub AggiornaPercentuale(pPercentuale As Decimal, ByRef pRuolo As CCatalogo)

        Dim vMill As CMillesimiUI
        Dim vPerc As CPercentualeRuoli, vTot100 As Boolean

        vTot100 = (pPercentuale = 100)
        For Each vMill In Millesimi
            If vMill.Valido Then
                For Each vPerc In vMill.Percentuali
                    If vPerc.LinkTipoRuolo.Id = pRuolo.Id Then
                        vPerc.Percentuale = CDbl(pPercentuale)
                    ElseIf vTot100 Then
                        vPerc.Percentuale = 0
                    End If
                Next
            End If
        Next

    End Sub


#End Region

#Region "Funzioni campi non persistenti"
    ''' <summary>
    ''' Sender receives the computed value; this needs LinkEsercizio and its condominium to be set.
    ''' </summary>
    Public Sub CalcolaCondominio(ByRef Sender As Object)
        Sender = LinkEsercizio.LinkCondominio.CreaDescrizioneBreve
    End Sub


    Public Sub CalcolaEsercizio(ByRef Sender As Object)
        Dim vRisposta As String = ""

        If LinkEsercizio.Attivo Then
            vRisposta = " (Aperto)"
        Else
            vRisposta = " (Chiuso)"
        End If

        Sender = LinkEsercizio.CreaDescrizioneBreve & vRisposta
    End Sub

    ''' <summary>
    ''' Returns Nothing when the table has no Id yet or already has a chapter. Otherwise it builds a
    ''' chapter of catalog type "GEN", with the table's code, the description as name and the
    ''' exercise dates. Nothing here saves it.
    ''' </summary>
    Public Function CreaCapitolo() As CCapitolo
        Dim vRit As CCapitolo = Nothing
        Dim vColCapitoli As New CPerCollection(True, Nothing, MainDB)

        If Me.Id <> 0 Then
            vColCapitoli.ListaCondizioni.AggiungiFiltro("", "Id_Tabella_Millesimale", "=", Id)
            'non include sottocapitoli e chiavi parziali 
            vColCapitoli.CaricaElementi(GetType(CCapitolo))
            If vColCapitoli.Count = 0 Then
                'ok si può aggiungere
                Dim vLinkTipoCap As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiCapitoli").TrovaIlPrimoDalValoreDelCampo("Valore", "GEN")

                vRit = New CCapitolo
                vRit.LinkTabellaMillesimale = Me
                vRit.LinkTipo = vLinkTipoCap
                With vRit
                    .getCampo("Id_Esercizio").AsInteger = LinkEsercizio.Id
                    .getCampo("Codice").AsString = getCampo("Codice").AsString
                    .Nome = Descrizione
                    .getCampo("Usa_Date_Esercizio").AsStrBool = "S"
                    .getCampo("Data_Inizio").AsDateTime = LinkEsercizio.DataInizio
                    .getCampo("Data_Fine").AsDateTime = LinkEsercizio.DataFine
                End With

            End If
        End If

        Return vRit
    End Function

#End Region

#Region "Funzioni Procedure"

    Friend Overrides Sub DoLoadProcedure(Sender As Object)
        Dim vProc As CPerProcedura
        Dim vProcList As CPerProcedureList

        MyBase.DoLoadProcedure(Sender)

        vProcList = CType(Sender, CPerProcedureList)

        If FunzioniGlobali.Assigned(vProcList) Then

            vProc = New CPerProcedura(Me)
            vProc.Nome = "AggiungiMillesimi"
            vProc.EventManager.OnEvent = AddressOf AggiungiMillesimi
            vProc.EventManager.OnEnabled = AddressOf AggiungiPossibile
            vProcList.Add(vProc)

            vProc = New CPerProcedura(Me)
            vProc.Nome = "Stampe"
            vProc.EventManager.OnEnabled = AddressOf StampePossibili
            vProcList.Add(vProc)

            vProc = New CPerProcedura(Me)
            vProc.Nome = "OrdinaPerUI"
            vProc.EventManager.OnEnabled = AddressOf OrdinaPerUIPossibile
            vProcList.Add(vProc)

            vProc = New CPerProcedura(Me)
            vProc.Nome = "OrdinaPersonale"
            vProc.EventManager.OnEnabled = AddressOf OrdinaPersonalePossibile
            vProcList.Add(vProc)

            ' EliminaRighe reuses the OrdinaPersonale rule: data at rest and table already saved
            ' (Id not 0).
            vProc = New CPerProcedura(Me)
            vProc.Nome = "EliminaRighe"
            vProc.EventManager.OnEnabled = AddressOf OrdinaPersonalePossibile
            vProcList.Add(vProc)


        End If
    End Sub

    Public Sub OrdinaPerUIPossibile(vSender As Object)
        CType(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub
    Public Sub OrdinaPersonalePossibile(vSender As Object)
        CType(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    Public Sub AggiungiPossibile(vSender As Object)
        ' AggiungiMillesimi is always enabled; it is set through fEnabled rather than Enabled.
        CType(vSender, CPerProcedura).fEnabled = True
    End Sub

    Public Sub StampePossibili(vSender As Object)
        CType(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    ''' <summary>
    ''' Matches exactly: same unit and identical start and end among valid rows. A partly
    ''' overlapping period returns Nothing; overlaps are rejected later by VerificaElemento.
    ''' </summary>
    Public Function EsistePeriodo(pIdUI As Integer, pDataI As Date, pDataF As Date) As CMillesimiUI
        Dim m As CMillesimiUI

        For Each m In Millesimi.Validi(True)
            If m.DataInizio = pDataI AndAlso m.DataFine = pDataF AndAlso m.LinkUI.Id = pIdUI Then Return m
        Next

        Return Nothing

    End Function

    Public Sub AggiungiMillesimi(Sender As Object)
        Dim vListaUI As CPerCollection

        vListaUI = SelezionaUnitàImmobiliari(CType(Sender, Control).FindForm, Sender, LinkEsercizio.LinkCondominio)

        If COLL_IsNotEmpty(vListaUI) Then
            Dim vUI As CUnitàImmobiliare = Nothing
            Dim i As Integer
            Dim vPosizione As Integer
            Dim vDatePeriodi As CIntervalloData
            Dim vListaRuoliIntegrati As List(Of String)
            Dim vUsaNuovoCalcoloConsumi As Boolean

            Millesimi.RefreshDati(False)

            'In modalità nuovo calcolo, occorre partire dagli sub-interventi e prenderne la data prima
            'Nel calcolo millesimale vecchio, occorre invece prendere prima i proprietari
            vListaRuoliIntegrati = New List(Of String)
            vUsaNuovoCalcoloConsumi = UsaNuovoCalcoloConsumi
            ' The list order is the precedence passed to GetPeriodiEsercizioConPrecedenzaRuolo,
            ' and the two calculation modes use opposite orders.
            If vUsaNuovoCalcoloConsumi Then
                vListaRuoliIntegrati.Add("IN")
                vListaRuoliIntegrati.Add("USU")
                vListaRuoliIntegrati.Add("NP")
                vListaRuoliIntegrati.Add("PR")
            Else
                vListaRuoliIntegrati.Add("PR")
                vListaRuoliIntegrati.Add("NP")
                vListaRuoliIntegrati.Add("USU")
                vListaRuoliIntegrati.Add("IN")
            End If
            Dim vHoTrovatoNuovoPeriodo As Boolean = False
            For i = 0 To vListaUI.Count - 1
                vUI = vListaUI.Item(i)
                Dim vDatePeriodo As CIntervalliDate = vUI.GetPeriodiEsercizioConPrecedenzaRuolo(LinkEsercizio, vListaRuoliIntegrati, vUsaNuovoCalcoloConsumi)

                'Il ciclo deve impostare tutte le date su tutte le righe annuali e non
                For Each vDatePeriodi In vDatePeriodo.Lista
                    ' Periods already present with the same dates are skipped, so running the
                    ' procedure again for the same units adds nothing.
                    If EsistePeriodo(vUI.Id, vDatePeriodi.DataI, vDatePeriodi.DataF) Is Nothing Then
                        Dim vMillesimiUI As CMillesimiUI

                        vHoTrovatoNuovoPeriodo = True

                        vMillesimiUI = Millesimi.AggiungiNuovo
                        ' A new row starts with 100 on the role of the period's catalog entry; the
                        ' other roles keep their initial values.
                        vMillesimiUI.Percentuali.TrovaPerTipo(vDatePeriodi.Catalogo.Valore).Percentuale = 100 'come impostazione iniziale mi aspetto 100% al proprietario, in un mondo ideale. 
                        vMillesimiUI.LinkUI = vUI

                        'Inizializzo le date; la maschera su cui ci si posiziona deve gestire l'asterisco, il focus e tutto il resto 
                        vMillesimiUI.DataInizio = vDatePeriodi.DataI
                        vMillesimiUI.DataFine = vDatePeriodi.DataF
                        ' Count is read after AggiungiNuovo, so new rows get positions after the
                        ' existing ones and sort last by Posizione.
                        vPosizione = Millesimi.Count
                        vMillesimiUI.getCampo("Posizione").AsInteger = vPosizione 'Per ora devo cercare di tenere allineata "Posizione" con "Id"
                        vMillesimiUI.Posizione = vPosizione
                    End If
                Next
            Next

            MainController.RefreshControls(Millesimi, Me, False, True, CType(Sender, Control).FindForm, False, True)


            ' The warning appears only when every selected unit's periods already exist.
            If vListaUI.Count > 0 And Not vHoTrovatoNuovoPeriodo Then
                MSMsgBox("Non è stata aggiunta nessuna unità immobiliare perchè i periodi per le unità selezionate sono già coperti: per aggiungere nuove unità" &
                         " è necessario modificare le date di inizio / fine già presenti nella tabella", , MsgBoxStyle.Exclamation)
            End If
        End If

    End Sub

#End Region

#Region "Funzioni di accesso ai dati"

    Public Function GetSottocapitoli() As CPerDetails
        ElencoDettagli.Carica(fCollSottoCapitoli, GetType(CSottocapitolo))
        Return fCollSottoCapitoli
    End Function

    Public ReadOnly Property Sottocapitoli As CPerDetails
        Get
            Return GetSottocapitoli()
        End Get
    End Property

    Public ReadOnly Property Millesimi() As CPerDetails
        Get
            ElencoDettagli.Carica(fCollMillesimi, GetType(CMillesimiUI))
            Return fCollMillesimi
        End Get
    End Property

    Public Property LinkTipo() As CCatalogo
        Get
            Return CType(CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement, CCatalogo)
        End Get
        Set(ByVal Value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    Public ReadOnly Property TotaliMillesimiPerPeriodo() As CPerDetails
        Get
            ElencoDettagli.Carica(fCollTotaliMillesimiPerPeriodo, GetType(CTotaleMillesimiPerPeriodo))
            Return fCollTotaliMillesimiPerPeriodo
        End Get
    End Property

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return CreaDescrizioneBreve()
    End Function

    Public Property LinkEsercizio() As CEsercizio
        Get
            Return CType(CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(ByVal Value As CEsercizio)
            CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    Public Property LinkTipoRuolo() As CCatalogo
        Get
            Return CType(CType(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement, CCatalogo)
        End Get
        Set(ByVal Value As CCatalogo)
            CType(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String

        Return Codice & " - " & Descrizione

    End Function

    Public Property Descrizione() As String
        Get
            Return getCampo("Descrizione").GetControlValueValido
        End Get
        Set(ByVal Value As String)
            getCampo("Descrizione").AsString = Value
        End Set
    End Property

    Public Property IgnoraCalcoloTotali() As Boolean
        Get
            Return mIgnoraCalcoloTotali
        End Get
        Set(ByVal value As Boolean)
            mIgnoraCalcoloTotali = value
        End Set
    End Property

    Public Property Codice() As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Codice").AsString = Value
        End Set
    End Property

    Public Property Note() As String
        Get
            Return getCampo("Annotazioni").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Annotazioni").AsString = Value
        End Set
    End Property

    Public Property Valore() As String
        Get
            Return getCampo("Valore").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Valore").AsString = Value
        End Set
    End Property

    Public Property UnitàMisura() As String
        Get
            Return getCampo("Desc_Valore").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Desc_Valore").AsString = Value
        End Set
    End Property

    Public Property CifreDecimali() As Integer
        Get
            ' Always returns 5. A different stored value only triggers a debugger break while
            ' debugging.
            If getCampo("Cifre_Decimali").AsInteger <> 5 Then
                If FunzioniEStampeBralaTix.MainController.IsDebugging Then
                    Stop
                End If
            End If
            Return 5
        End Get
        Set(ByVal Value As Integer)
            getCampo("Cifre_Decimali").AsInteger = Value
        End Set
    End Property

    Public Property Attiva() As Boolean
        Get
            Return getCampo("Attiva").AsBoolean
        End Get
        Set(ByVal Value As Boolean)
            getCampo("Attiva").AsBoolean = Value
        End Set
    End Property

    Public Property UsaNuovoCalcoloConsumi() As Boolean
        Get
            Return getCampo("Usa_Nuovo_Calcolo_Consumi").GetControlValueBooleanoValido
        End Get
        Set(ByVal pValue As Boolean)
            getCampo("Usa_Nuovo_Calcolo_Consumi").AsBoolean = pValue
        End Set
    End Property

#End Region


#Region "Funzioni di gestione dei detail"

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)

        Dim vDet As CPerDetails
        Dim vPerCollDetails As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoins As CPerListaJoins

        '-----------------------------------------------------------------------------------------
        ' Millesimi
        '-----------------------------------------------------------------------------------------
        'ok sono stati definiti in questo modo nella modifica alla tabella EserciziTabellePerColonne l'11/4/2017
        ' NB: se cambiamo questo metodo, occorre rivedere TalleRio.Stampe.Modulo2014.ModuloFunctions.CM_TabSelezionataPerAnno
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))

        ' Rows sort by Posizione, then Data_Inizio. Positions assigned in AggiungiMillesimi follow
        ' this order.
        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CMillesimiUI), vJoins, "Millesimi")
        vDet.ListaOrdinamenti.Add("Posizione")
        vDet.ListaOrdinamenti.Add("Data_Inizio")
        vDet.AutoOrdinamentoIniziale = True

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))

        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CTotaleMillesimiPerPeriodo), vJoins, "Totale millesimi periodo")
        vDet.ListaOrdinamenti.Add("Data_Inizio")

        '-----------------------------------------------------------------------------------------
        ' Sottocapitoli
        '-----------------------------------------------------------------------------------------
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))
        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CSottocapitolo), vJoins, "Sottocapitoli")
        vDet.ListaOrdinamenti.Add("Data_Inizio")
        vDet.AutoCaricamento = True
        vDet.IgnoraInPassaggioConsegne = True

        '-----------------------------------------------------------------------------------------
        ' Verbali
        '-----------------------------------------------------------------------------------------
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))
        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CVerbale), vJoins, "Verbali")
        vDet.AutoCaricamento = True
        vDet.IgnoraInPassaggioConsegne = True


        '-----------------------------------------------------------------------------------------
        ' VotazioneVerbale
        '-----------------------------------------------------------------------------------------
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))
        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CVotazioneVerbale), vJoins, "Votazioni")
        vDet.AutoCaricamento = True
        vDet.IgnoraInPassaggioConsegne = True

        '-----------------------------------------------------------------------------------------
        ' Capitoli
        '-----------------------------------------------------------------------------------------
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Tabella_Millesimale", getCampo("Id")))
        ' Capitoli is auto-loaded but, unlike Sottocapitoli, Verbali and Votazioni, it is not
        ' flagged IgnoraInPassaggioConsegne.
        vDet = vPerCollDetails.AggiungiDettagli(0, 0, GetType(CCapitolo), vJoins, "Capitoli")
        vDet.ListaOrdinamenti.Add("Data_Inizio")
        vDet.AutoCaricamento = True

    End Sub

#End Region

#Region "Gestione quota persona"

    ''' <summary>
    ''' ritorna l'elenco delle anagrafiche che per la tabella millesimale si
    ''' occupano delle linkate alle percentuali dalla tabella millesimale alla data specificata
    ''' </summary>
    ''' <param name="pData">La data utile per cercare il proprietario per un determianto periodo specificato nella tabella millesimale</param>
    ''' <param name="pIncludiSempreProprietari">Il calcolo va fatto per il proprietario o solo per chi detiene i millesimi?</param>
    ''' <returns></returns>
    Public Function GetPersoneDaMillesimiUI(pData As Date, pIncludiSempreProprietari As Boolean) As CPerCollection
        Dim m As CMillesimiUI
        Dim vQuotaPersona As CQuotaPersona, vPerColCalcolaMillesimiUI As CPerCollection
        Dim vPercRuoli As CPercentualeRuoli
        Dim vList As CPerCollection = New CPerCollection(GetType(CUnitàImmobiliare))
        Dim vRuoloDaVedere = CType(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaDalValoreDelCampo("Valore", "PR", "", False)(0), CCatalogo)
        Dim vPerCollQuotePersona As CPerCollection

        vPerCollQuotePersona = New CPerCollection(GetType(CQuotaPersona))
        Dim vSql As String

        ' Quotas are filtered by exercise and by pData within their inclusive dates. Table rows
        ' are not filtered by date: every row of a unit that has such a quota is considered.
        vSql = "Select quotepersona.id"
        vSql &= " From quotepersona"
        vSql &= " where (quotepersona.id_esercizio = " & LinkEsercizio.Id & ")"
        vSql &= " and (quotepersona.data_inizio <= " & MainDB.SqlDate(pData) & ")"
        vSql &= " and (quotepersona.data_fine >= " & MainDB.SqlDate(pData) & ")"

        vPerCollQuotePersona.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & vSql & ")")
        vPerCollQuotePersona.Carica()

        For Each m In Millesimi
            vPerColCalcolaMillesimiUI = Nothing
            For Each vQuotaPersona In vPerCollQuotePersona
                If vQuotaPersona.LinkUI.Id = m.LinkUI.Id Then
                    ' The role set is built once per row, and only when the unit has a quota. It
                    ' holds the roles with non-zero percentage, plus the first "PR" catalog entry
                    ' when pIncludiSempreProprietari is set.
                    If vPerColCalcolaMillesimiUI Is Nothing Then
                        vPerColCalcolaMillesimiUI = New CPerCollection(GetType(CPercentualeRuoli))
                        If pIncludiSempreProprietari Then vPerColCalcolaMillesimiUI.AggiungiNuovo(vRuoloDaVedere)
                        For Each vPercRuoli In m.Percentuali
                            If vPercRuoli.Percentuale Then
                                vPerColCalcolaMillesimiUI.AggiungiNuovo(vPercRuoli.LinkTipoRuolo)
                            End If
                        Next
                    End If
                    ' Each person is added once, even when several rows or roles match.
                    If vPerColCalcolaMillesimiUI.Contains(vQuotaPersona.LinkTipoRuolo) AndAlso Not vList.Contains(vQuotaPersona.LinkAnagrafica) Then
                        vList.AggiungiNuovo(vQuotaPersona.LinkAnagrafica)
                    End If
                End If
            Next
        Next

        Return vList

    End Function

    ''' <summary>
    ''' ritorna l'elenco delle unità immobiliari che per la tabella millesimale si
    ''' occupano delle linkate alle percentuali dalla tabella millesimale alla data specificata
    ''' </summary>
    ''' <param name="pData">La data utile per cercare il proprietario per un determianto periodo specificato nella tabella millesimale</param>
    ''' <param name="pIncludiSempreProprietari">Il calcolo va fatto per il proprietario o solo per chi detiene i millesimi?</param>
    ''' <returns></returns>
    Public Function GetUIDaMillesimiUI(ByRef pAnagrafica As CAnagrafica, pData As Date, pIncludiSempreProprietari As Boolean) As CPerCollection
        Dim m As CMillesimiUI
        Dim vQuotaPersona As CQuotaPersona, vPerColCalcolaMillesimiUI As CPerCollection
        Dim vPercRuoli As CPercentualeRuoli
        Dim vList As CPerCollection = New CPerCollection(GetType(CUnitàImmobiliare))
        Dim vRuoloDaVedere = CType(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaDalValoreDelCampo("Valore", "PR", "", False)(0), CCatalogo)
        Dim vPerCollTabellaMillesimaliFiltrate As New CPerCollection(GetType(CUnitàImmobiliare))
        Dim vPerCollQuotePersona As CPerCollection

        vPerCollQuotePersona = New CPerCollection(GetType(CQuotaPersona))
        Dim vSql As String

        vSql = "Select quotepersona.id"
        vSql &= " From quotepersona"
        vSql &= " where (quotepersona.id_esercizio = " & LinkEsercizio.Id & ")"
        ' Same rules as GetPersoneDaMillesimiUI, restricted to pAnagrafica's quotas; each matching
        ' unit is returned once. pAnagrafica must be set.
        vSql &= " and (quotepersona.id_anagrafica = " & pAnagrafica.Id & ")"
        vSql &= " and (quotepersona.data_inizio <= " & MainDB.SqlDate(pData) & ")"
        vSql &= " and (quotepersona.data_fine >= " & MainDB.SqlDate(pData) & ")"

        vPerCollQuotePersona.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & vSql & ")")
        vPerCollQuotePersona.Carica()

        For Each m In Millesimi
            vPerColCalcolaMillesimiUI = Nothing
            For Each vQuotaPersona In vPerCollQuotePersona
                If vQuotaPersona.LinkUI.Id = m.LinkUI.Id Then
                    If vPerColCalcolaMillesimiUI Is Nothing Then
                        vPerColCalcolaMillesimiUI = New CPerCollection(GetType(CPercentualeRuoli))
                        If pIncludiSempreProprietari Then vPerColCalcolaMillesimiUI.AggiungiNuovo(vRuoloDaVedere)
                        For Each vPercRuoli In m.Percentuali
                            If vPercRuoli.Percentuale Then
                                vPerColCalcolaMillesimiUI.AggiungiNuovo(vPercRuoli.LinkTipoRuolo)
                            End If
                        Next
                    End If
                    If vPerColCalcolaMillesimiUI.Contains(vQuotaPersona.LinkTipoRuolo) AndAlso Not vList.Contains(vQuotaPersona.LinkUI) Then
                        vList.AggiungiNuovo(vQuotaPersona.LinkUI)
                    End If
                End If
            Next
        Next

        Return vList
    End Function

#End Region

#Region "Funzioni accollo personalizzazione importi"

    ''' <summary>
    ''' Questa funzione si basa su quella in CMillesimiUI ma sfrutta l'optimizzazione di calcolo datata 07/2006
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <param name="vIdPersona"></param>
    ''' <param name="pIgnoraQuotaPercentuale">False se si vuole ottenere la proprietà, come espressa nella tabella, anche per le quote non possedute ma per cui si eredita il millesimale in affitto o usufrutto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaMillesimiPersona(ByVal vData As Date, ByVal vIdPersona As Integer, Optional pIgnoraQuotaPercentuale As Boolean = False)
        Dim vTotGen As Double
        Dim i As Integer
        Dim vMill As CMillesimiUI
        Dim vEsercizio As CEsercizio = LinkEsercizio

        For i = 0 To Millesimi.Count - 1
            vMill = Millesimi(i)

            ' Sums the person's millesimi over every row whose inclusive period contains vData.
            If vMill.DataInizio <= vData And vMill.DataFine >= vData Then
                vTotGen += vMill.CalcolaMillesimiPersona(vEsercizio, vIdPersona, , vData, pIgnoraQuotaPercentuale)
            End If
        Next

        Return vTotGen

    End Function

#End Region

#Region "Funzioni di Verifica Esistenza Dati"

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' The table's own checks run only after the base checks pass.
        If MyBase.CheckDati(vFermaSuErrore, vSender) Then
            Return VerificaElemento(vSender)
        End If
        Return False
    End Function

    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim i, j, vNum As Integer
        Dim UI1, UI2 As CMillesimiUI
        Dim vDescUI1 As String = ""
        Dim vNomeMsg As String = Descrizione

        vNum = Millesimi.Count

        ' Stops at the first problem: it shows one message, focuses the start date and returns
        ' False. A row with start after end is reported before any overlap involving it.
        For i = 0 To vNum - 1
            UI1 = Millesimi(i)
            If UI1.Valido Then
                If UI1.DataInizio > UI1.DataFine Then
                    vDescUI1 = ""
                    UI1.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(vDescUI1)
                    MSMsgBox("Tabella " & vNomeMsg & vbNewLine & UI1.LinkUI.Nome & " - " & vDescUI1 & ": data inizio superiore a data fine", Me, MsgBoxStyle.Exclamation)
                    FunzioniEStampeBralaTix.MainController.SetFocus(UI1.DataInizio)
                    Return False
                Else
                    ' Each pair is compared once (j > i). Only valid rows of the same unit are
                    ' compared, and any non-zero result of Data_GiorniSovrapposti counts as an
                    ' overlap.
                    For j = i + 1 To vNum - 1
                        UI2 = Millesimi(j)
                        If UI2.Valido AndAlso UI1.LinkUI.Id = UI2.LinkUI.Id Then
                            If Data_GiorniSovrapposti(UI1.DataInizio, UI1.DataFine, UI2.DataInizio, UI2.DataFine) Then
                                UI1.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(vDescUI1)
                                vDescUI1 &= " - " & UI1.LinkUI.Nome & ": per questa unità immobiliare sono stati indicati periodi con date sovrapposte, è necessario indicare correttamente"
                                vDescUI1 &= " i periodi di inizio e fine."
                                vDescUI1 = "Tabella millesimale: " & Descrizione & vbNewLine & vbNewLine & vDescUI1
                                MSMsgBox(vDescUI1, Me, MsgBoxStyle.Exclamation)
                                FunzioniEStampeBralaTix.MainController.SetFocus(UI1.DataInizio)
                                Return False
                            End If
                        End If
                    Next
                End If
            End If

        Next

        Return True

    End Function

#End Region

#Region "Funzioni specifiche di Tabellamillesimale"

    Public Function VerificaDatiLettureIntermedie(pMostraLog As Boolean) As Boolean

        Dim m As CMillesimiUI
        Dim vPercRuoli As CPercentualeRuoli
        Dim vNomiUnitaImmobiliariDiversi As String
        Dim vList As New List(Of CMessaggio)
        Dim msg As CMessaggio

        vNomiUnitaImmobiliariDiversi = ""
        VerificaDatiLettureIntermedie = False
        Millesimi.RefreshDati()
        ' Returns False when CheckAndRefreshDatas fails. Otherwise it returns True unless a row
        ' with non-zero millesimi has a role with non-zero percentage and no competent quota
        ' person in the row's period. Every such case is collected before the log is shown.
        If CheckAndRefreshDatas(True) Then
            VerificaDatiLettureIntermedie = True
            For Each m In Millesimi
                ' Numeric values are used as conditions here: any non-zero value counts as true.
                If m.Millesimi Then
                    For Each vPercRuoli In m.Percentuali
                        If vPercRuoli.Percentuale Then
                            If Not LinkEsercizio.EsisteQuotaPersonaCompetente(vPercRuoli.LinkTipoRuolo, m.LinkUI, m.DataInizio, m.DataFine) Then
                                'traccio l'errore 
                                m.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(vNomiUnitaImmobiliariDiversi)
                                vNomiUnitaImmobiliariDiversi &= " - " & vPercRuoli.LinkTipoRuolo.Descrizione & " " & Data_TestoPeriodo(m.DataInizio, m.DataFine, "dal ", " al ")
                                msg = New CMessaggio(My.Resources.Resources.Lvw_Warning16, vNomiUnitaImmobiliariDiversi, LinkEsercizio.LinkCondominio.Codice & " - " & LinkEsercizio.Nome & " - " & Descrizione & " - dati non corrispondenti")
                                vList.Add(msg)
                                VerificaDatiLettureIntermedie = False
                            End If
                        End If
                    Next
                End If
            Next

            If pMostraLog AndAlso vList.Count > 0 Then
                Dim vFrmMessaggio As New frmMessaggio

                vFrmMessaggio.Carica(eTipoFrmMessaggio.Warning, vList, "VERIFICA TABELLA LETTURE INTERMEDIE", , _
                                    "Confronto dati tabella / nominativi", , , , , , , , Nothing, Nothing, False)
            End If
        End If

    End Function

#End Region

#Region "Funzioni Salva"
    Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form, e As FormClosingEventArgs) As Boolean
        Dim vForm As Form = Nothing

        If TypeOf vControlloChiamante Is frmTabellaMillesimale Then
            vForm = vControlloChiamante
        ElseIf TypeOf vControlloChiamante Is MSControls.MSButton Then
            vForm = CType(vControlloChiamante, Control).FindForm()
        End If

        ' The wait cursor is shown only for tables over 30 rows and only when a form is found from
        ' the caller. The cursor is reset whenever a form was found.
        If FunzioniGlobali.Assigned(vForm) AndAlso Millesimi.Count > 30 Then vForm.Cursor = Cursors.WaitCursor
        salva = MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e)
        If FunzioniGlobali.Assigned(vForm) Then vForm.Cursor = Cursors.Default

    End Function

    ''' <summary>
    ''' Persiste l'elemento su database e, opzionalmente, tutti gli elementi figli in gestione aperta.
    ''' </summary>
    ''' <param name="vAncheFigli">Se impostato a True, persiste anche tutti gli elementi figli in gestione aperta.</param>
    ''' <param name="vLog"></param>
    ''' <param name="vNoTrans">Imposta NoTrans: la gestione della transazione è affidata al chiamante.
    ''' Questo permette di raggruppare più elementi in una singola transazione ed il rollback 
    ''' di eventuali operazioni nel caso una di esse fallisca.</param>
    ''' <param name="vSender"></param>
    ''' <param name="vOptimisticLock"></param>
    ''' <param name="vRefreshControls"></param>
    ''' <returns></returns>
    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        Dim vId As Integer = Id
        Dim vMilDec As CPerField = getCampo("Cifre_Decimali") 'Fissato a 5


        ' Cifre_Decimali is written back as 5 on every save, whatever was assigned through
        ' CifreDecimali.
        vMilDec.AsString = 5
        ' Totals are rebuilt on every save unless the element is in a deletion state or
        ' IgnoraCalcoloTotali is set. In those cases the totals already in memory are persisted as
        ' they are.
        If MainDB.StatiDiEliminazione.IndexOf(State) = -1 AndAlso Not mIgnoraCalcoloTotali Then
            CreaColTotaleMillesimi()
        End If

        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)

    End Function

    Private Function ImpostaTotaleMillesimiPerPeriodo(vDataI As Date, vDataF As Date, vMillesimi As Double) As CTotaleMillesimiPerPeriodo
        Dim vTotDaInserire As CTotaleMillesimiPerPeriodo

        vTotDaInserire = New CTotaleMillesimiPerPeriodo
        vTotDaInserire = New CTotaleMillesimiPerPeriodo
        ' The total is added to the collection before its dates are set. It is returned so that
        ' CreaColTotaleMillesimi can shorten DataFine later.
        TotaliMillesimiPerPeriodo.AggiungiNuovo(vTotDaInserire)

        vTotDaInserire.DataInizio = vDataI
        vTotDaInserire.DataFine = vDataF
        vTotDaInserire.Millesimi = vMillesimi

        Return vTotDaInserire

    End Function

    ''' <summary>
    ''' Rebuilds TotaliMillesimiPerPeriodo as consecutive periods. Each period holds the table total
    ''' that is valid on every day inside it.
    ''' </summary>
    Public Sub CreaColTotaleMillesimi()

        Dim vTotaleMillesimiPeriodo As CTotaleMillesimiPerPeriodo, vMill As CMillesimiUI
        Dim np As Integer
        Dim vData As Date, vDataI As Date, vDataE As Date
        Dim vTot As Double
        Dim vTotDel As Double
        Dim vColUI As CPerCollection = Millesimi.Validi
        Dim vTipo As CCatalogo = CType(getCampo("Id_Tipo").GetControlValueValido(True), CCatalogo)
        Dim vNumCifreDecimali As Integer = 5 'ATTENZIONE CONTROLLARE QUESTO VALORE quando si modifica la numerazione delle cifre decimali

        ' All previous totals are invalidated first, so every call rebuilds the whole set from the
        ' current valid rows.
        TotaliMillesimiPerPeriodo.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))

        'Quello che si fa qui è prendere gli estremi minimo/massimo dei periodi di ogni UI. A questi estremi si attribuisce la
        'somma totale di tutte le UI per i propri millesimi.
        'Si cammina poi in avanti di 1 giorno e, se il totale dei millesimi cambia, si creano dei nuovi estremi con somme diverse; 
        'contemporaneamente abbiamo i totali di tutte le unità che non sono trascinate e che possono essere esportate dalla tabella o, magari,
        'dall'esercizio precedente. Se "avanzando" nei giorni troviamo giorni con un saldo di millesimi diverso, occorre spezzare 
        'l'intervallo che bloccava prima su un saldo (che è incompleto) e creare una nuova data. La vecchia data verrà poi aggiornata una volta
        'costruita l'altra perchè non si può fare prima: occorre sapere dove arriva il nuovo intervallo.
        'Poi, incapsulando, una nuova data può avere lo stesso valore di totale della precedente; in questo caso, la data precedente va 
        'modificata.

        vDataI = LinkEsercizio.DataInizio
        vDataE = LinkEsercizio.DataFine

        ' The span starts at the exercise bounds and widens to any valid row reaching outside
        ' them, so such rows are still totalled.
        For Each vMill In vColUI
            If vMill.DataInizio < vDataI Then vDataI = vMill.DataInizio
            If vMill.DataFine > vDataE Then vDataE = vMill.DataFine
        Next

        ' For this table type with the new consumption calculation, a single total spans
        ' vDataI..vDataE. It is the plain sum of every valid row's millesimi, whatever the rows'
        ' dates.
        If Val(vTipo.Valore) = 2 AndAlso UsaNuovoCalcoloConsumi Then
            'Per i calcoli consumi, stiamo modificando il modello in modo da avere un solo record per periodi
            'Su 3 elementi potrebbero comparire record non allineati. Questo difetto è risolto

            vTotDel = 0
            For Each vMill In Millesimi.Validi
                vTotDel += CDbl(vMill.Millesimi)
            Next

            ImpostaTotaleMillesimiPerPeriodo(vDataI, vDataE, vTotDel)
            Exit Sub
        End If

        ' Totals are compared after formatting to vNumCifreDecimali decimals, so Double
        ' differences below the fifth decimal do not split a period.
        vTotDel = FormattaNumero(CDbl(GetTotaleMillesimi_DaMillesimiUI(vDataI)), vNumCifreDecimali, True, True, ",") 'scartiamo ancora qualche cifra decimale
        vTotaleMillesimiPeriodo = ImpostaTotaleMillesimiPerPeriodo(vDataI, vDataE, vTotDel) 'adesso le date verranno ridefinite potendo quindi modificare anche il valore

        If vColUI.Count > 0 Then

            ' Walks one day at a time from the day after vDataI to vDataE, using OLE Automation
            ' day numbers as integers. A day is examined only when some valid row starts after the
            ' open period's start, or has ended on or before that day but not before the open
            ' period began. Example: if the per-date total is 1000 on days 1–180 and 600 from day
            ' 181, two totals result: days 1–180 at 1000 and day 181 to vDataE at 600.
            For np = CInt(vDataI.ToOADate() + 1) To CInt(vDataE.ToOADate())
                vData = Date.FromOADate(np)

                For Each vMill In vColUI
                    If (vMill.DataInizio <= vData And vMill.DataInizio > vTotaleMillesimiPeriodo.DataInizio) Or
                                             (vMill.DataFine <= vData And vMill.DataFine >= vTotaleMillesimiPeriodo.DataInizio) Then

                        vTot = FormattaNumero(CDbl(GetTotaleMillesimi_DaMillesimiUI(vData)), vNumCifreDecimali, True, True, ",") 'scartiamo ancora qualche cifra decimale

                        If vTot <> vTotDel Then
                            ' The open period is closed on the day before the change and given the
                            ' previous total. The new period opens on vData and runs to vDataE
                            ' until a later change shortens it. A split happens only when the
                            ' rounded total differs, so adjacent periods never carry the same
                            ' total.
                            vTotaleMillesimiPeriodo.DataFine = Date.FromOADate(np - 1)
                            vTotaleMillesimiPeriodo.Millesimi = vTotDel

                            If vData > vDataE Then 'ADESSO C'E' IL MONITAGGIO SUGLI UNIVOCI, QUINDI BASTEREBBE ANCHE SOLO CHE FOSSE
                                'UGUALE PER FERMARE IL CICLO

                                'Si è capsulato l'intero calendario: fine ma controllare che l'intervallo sia corretto si pensa di sì
                                Exit For
                            End If

                            vTotDel = vTot
                            vTotaleMillesimiPeriodo = ImpostaTotaleMillesimiPerPeriodo(vData, vDataE, vTotDel)
                            ' One split per day is enough: the total was taken for the whole date,
                            ' so the remaining rows need no check.
                            Exit For 'esco dal ciclo delle unità immobiliari 
                        End If
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' se non è specificata l'unità immobiliare significa che si vogliono tutti i millesimi a prescindere dall'unità immobiliare
    ''' (ovvero si comprende anche quella chiusa nella prima data e ri-aperta nella seconda)
    ''' Anche i valori privati si comprendono in pVal
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTotaleMillesimi_DaMillesimiUI(vData As Date, Optional vTipoRuolo As CCatalogo = Nothing) As Double
        Dim vTot As Double = 0
        Dim vMill As CMillesimiUI
        ' Counts only valid rows with non-zero millesimi; vTipoRuolo is passed on unchanged and
        ' may be Nothing.
        For Each vMill In Millesimi.Validi()
            If vMill.Millesimi Then vTot += vMill.ContaTotaleMillesimi(vData, vTipoRuolo)
        Next
        Return vTot
    End Function

    ''' <summary>
    ''' Calcola il totale dei millesimi da inserire in tabella (è ridondante) ma utile per la consistenza
    ''' non viene usato il millesimale nascosto per i privati: NON perché è presente nella tabella, ma perché
    ''' vanno ignorati: il condominio ha un massimo: 100%. Quindi, i privati, sono compresi fra quel 100%
    ''' </summary>
    ''' <param name="vData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTotaleMillesimi_DaTotaliMillesimiPeriodo(vData As Date) As Double
        Dim vMill As CTotaleMillesimiPerPeriodo
        Dim i As Integer
        Dim vTot As Double = 0

        ' Takes the first period containing vData; 0 when none.
        For i = 0 To TotaliMillesimiPerPeriodo.Count - 1
            vMill = TotaliMillesimiPerPeriodo(i)
            If vMill.DataInizio <= vData And vMill.DataFine >= vData Then
                vTot = vMill.Millesimi
                Exit For
            End If
        Next

        Return vTot

    End Function

    ' Restituisce IL Valore del Millesimo in una determinata data per l'Unità Immobiliare indicata
    Public Function GetValoreMillesimaleUnità(pData As Date, pUI As CUnitàImmobiliare) As Double
        Dim vTot As Double = 0
        Dim vMill As CMillesimiUI
        Dim vColMill As CPerCollection

        ' Takes the first row of the unit whose inclusive period contains pData; 0 when none.
        vColMill = Millesimi.TrovaDalValoreDelCampo("Id_UI", pUI.Id, "", True)
        If vColMill.Count > 0 Then

            For Each vMill In vColMill
                If vMill.DataInizio <= pData And vMill.DataFine >= pData Then
                    vTot = vMill.Millesimi
                    Exit For
                End If
            Next
        End If

        Return vTot
    End Function

    ''' <summary>
    ''' Ritorna la lista di tutte le unità immobiliari presenti o presenti nel passato nella tabella millesimale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUnitàImmobiliari() As CPerCollection
        Dim vColUI As CPerCollection
        Dim vSelectMillesimi As String

        vColUI = New CPerCollection(True, Me, MainDB)
        vColUI.CaricaElementi(GetType(CUnitàImmobiliare), "", False)


        ' The subquery reads the database, so only saved rows with non-zero millesimi count. Rows
        ' added in memory are not seen until persisted.
        vSelectMillesimi = "(Select Id_UI From MillesimiUI Where Id_Tabella_Millesimale = " & Id & " And Millesimi <> 0)"

        vColUI.ListaCondizioni.AggiungiFiltro("", "Id", "IN", vSelectMillesimi, "", False)
        'Condizione parentela fra UI e Edificio
        vColUI.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "Unitaimmobiliari.Id_scala")
        vColUI.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
        vColUI.ListaOrdinamenti.Add("Edifici.posizione")
        vColUI.ListaOrdinamenti.Add("Scale.posizione")

        vColUI.Carica()
        Return vColUI
    End Function

#End Region

#Region "Clona"

    ''' <summary>
    ''' Returns a new table for pEsercizioDestinazione, which nothing in this method saves. Returns
    ''' Nothing when a table with the same description and code exists and pAnnullaSeGiàPresente is
    ''' True, or when any row lacks a unit.
    ''' </summary>
    Public Function ClonaInNuovoEsercizio(pEsercizioDestinazione As CEsercizio, ByRef pLog As List(Of CMessaggio),
                                          Optional pAnnullaSeGiàPresente As Boolean = True, Optional ByRef pSoloQuesteScale As CPerCollection = Nothing) As CTabellaMillesimale

        Dim vTabellaMillesimaleClonata As CTabellaMillesimale = Nothing
        Dim vMillesimoUI As CMillesimiUI = Nothing, vNuovoMillesimoUI As CMillesimiUI = Nothing
        Dim vDataInizio As Date, vDataFine As Date
        Dim i As Integer
        Dim vMsgIntro As CMessaggio, vMsgDetail As CMessaggio
        Dim vHaPersoDeiPeriodi As Boolean
        Dim vHaModificatoLePeriodicità As Boolean
        Dim vAggiungiIlRecordPerTutteLeDate As Boolean
        Dim vHaScartatoRighe As Boolean
        Dim vAggiornaId1, vAggiornaCodice1 As String

        vMsgIntro = New CMessaggio(Nothing, "")
        vMsgDetail = New CMessaggio(Nothing, "")
        i = 0
        vHaModificatoLePeriodicità = False
        ' Cloning inside the same exercise copies every row. Into another exercise, only rows
        ' ending on the source exercise's last day are copied; the rest are dropped and a log line
        ' says so.
        vAggiungiIlRecordPerTutteLeDate = (pEsercizioDestinazione.Id = LinkEsercizio.Id) 'Campi non validi non validi in pEsercizioDestinazione
        vHaScartatoRighe = False

        vTabellaMillesimaleClonata = New CTabellaMillesimale 'Creo la tabella millesimale vuota dove inserire l'anagrafica

        vAggiornaId1 = Descrizione
        vAggiornaCodice1 = Codice
        vMsgIntro.Icona = My.Resources.Resources.Lvw_Ok16
        vMsgIntro.Gruppo = "TABELLE"
        vMsgIntro.Testo = "Duplicazione tabella " & vAggiornaId1
        pLog.Add(vMsgIntro)
        ' A clash needs both Descrizione and Codice to match. The renaming loops below then pick a
        ' free suffix for each one independently. Example: if "X" and "X (1)" are taken as
        ' descriptions, the clone is described as "X (2)".
        If pEsercizioDestinazione.TabelleMillesimali.TrovaDalValoreDeiCampi_RicercaStandard("Descrizione = " & vAggiornaId1 & ";Codice = " & Codice).Count Then
            ' The intro message is already in pLog. On abort, its icon and text are changed to a
            ' warning before Nothing is returned.
            If pAnnullaSeGiàPresente Then
                vMsgIntro.Icona = My.Resources.Resources.Lvw_Warning16
                vMsgIntro.Testo &= " non eseguita: la tabella esiste già"
                Return Nothing
            Else
                'Assegno un nuovo id e un nuovo codice
                i = 0
                ' Suffixes are tried from 1 upward until no table of the destination exercise uses
                ' the value.
                Do
                    i += 1
                    vAggiornaId1 = Descrizione & " (" & i & ")"
                Loop While pEsercizioDestinazione.TabelleMillesimali.TrovaIlPrimoDalValoreDelCampo("Descrizione", vAggiornaId1) IsNot Nothing

                i = 0
                Do
                    i += 1
                    vAggiornaCodice1 = Codice & " (" & i & ")"
                Loop While pEsercizioDestinazione.TabelleMillesimali.TrovaIlPrimoDalValoreDelCampo("Codice", vAggiornaCodice1) IsNot Nothing

            End If
        End If

        'Controllo qui se tutte le UI sono state importate, altrimenti esco qui (è un pò tardino ma se il controllo venisse fatto su UI 
        'sarebbe così lungo da farlo nella prima maschera dopo la selezione dell'utente)
        For Each vMillesimoUI In Millesimi
            If Not AssignedAndSet(vMillesimoUI.LinkUI) Then
                vMsgIntro.Icona = My.Resources.Resources.Lvw_Errore16
                vMsgDetail = New CMessaggio(Nothing, "")
                vMsgDetail.Gruppo = "TABELLE"
                vMsgDetail.Testo = " - nella tabella " & Codice & " - " & Descrizione & " ci sono righe che non sono collegate all'unità immobiliare"
                pLog.Add(vMsgDetail)
                Return Nothing
            End If
        Next

        With vTabellaMillesimaleClonata

            ' Descrizione, Codice and LinkEsercizio are set after Clona, so the suffixed names and
            ' the destination exercise replace the copied values.
            Clona(False, vTabellaMillesimaleClonata, "", False, False, False)

            .Descrizione = vAggiornaId1
            .Codice = vAggiornaCodice1
            .LinkEsercizio = pEsercizioDestinazione 'non è possibile farla nella clona classica perchè già assegnato a IDEsercizio
            '------------------------------------------------------------------------------------------------------
            'Adesso aggiungo i millesimi in modo tale che si può lavorare da qui
            '------------------------------------------------------------------------------------------------------
            For Each vMillesimoUI In Millesimi
                ' With pSoloQuesteScale, only rows whose unit's stair Id is in that collection are
                ' considered. Nothing means every stair.
                If pSoloQuesteScale Is Nothing OrElse pSoloQuesteScale.TrovaIlPrimoDalValoreDelCampo("id", vMillesimoUI.LinkUI.LinkScala.Id) IsNot Nothing Then
                    'Se il brano cade totalmente all'interno dell'esercizio nuovo oppure il brano cade all'interno, allora trattiamo il brano normalmente, ovvero lo clonati e basta
                    If vAggiungiIlRecordPerTutteLeDate OrElse vMillesimoUI.DataFine = LinkEsercizio.DataFine Then 'L'ultimo controllo fa riferiemnto alla procedura AggiungiNuovoEsercizio
                        'e permette il cal'utente sta pensando ai nuovi periodi ma non essendo ancora disponibili, presumibilmente, non ha ancora inserito le percentuali
                        'Se questa riga valesse 0... amen
                        'Nomi diversi dallo storico
                        'Aggiungo la riga e controllo che le date siano interne all'esercizio nuovo
                        vNuovoMillesimoUI = New CMillesimiUI
                        vMillesimoUI.Clona(False, vNuovoMillesimoUI, "", True, False, False)

                        ' The result is stored as a day count of the overlap between the
                        ' destination exercise and the row. 0 means they share no days.
                        i = Data_GiorniSovrapposti(pEsercizioDestinazione.DataInizio, pEsercizioDestinazione.DataFine, vMillesimoUI.DataInizio, vMillesimoUI.DataFine, vDataInizio, vDataFine)
                        vHaPersoDeiPeriodi = False

                        If i = 0 Then
                            ' A row with no shared days that ends on the source exercise's last
                            ' day is stretched to cover the whole destination exercise. Example: a
                            ' row from day 200 to the last day of the source year, cloned into the
                            ' following year, becomes a row over the full destination year. Any
                            ' other non-overlapping row is not copied.
                            If vMillesimoUI.DataFine = LinkEsercizio.DataFine Then
                                'Se il periodo è stato creato ma non esiston i dati coem la data è 31/12 a mezzanotte, e l'ultimo giorno dell'esercizio è il 30... chiaramente non combaciano 
                                'Accedetà anche quando il periodo si chiude senza che sia effettivamente accaduto (appare chiuso)
                                vDataInizio = pEsercizioDestinazione.DataInizio
                                vDataFine = pEsercizioDestinazione.DataFine
                            Else
                                vHaPersoDeiPeriodi = True
                            End If
                        Else
                            ' When days are shared, the bounds from Data_GiorniSovrapposti are
                            ' kept. The exception is a row starting or ending on a source exercise
                            ' bound, which is moved to the matching destination bound.
                            If vMillesimoUI.DataInizio = LinkEsercizio.DataInizio Then vDataInizio = pEsercizioDestinazione.DataInizio
                            If vMillesimoUI.DataFine = LinkEsercizio.DataFine Then vDataFine = pEsercizioDestinazione.DataFine
                        End If

                        If Not vHaPersoDeiPeriodi Then
                            vNuovoMillesimoUI.DataInizio = vDataInizio
                            vNuovoMillesimoUI.DataFine = vDataFine
                            vTabellaMillesimaleClonata.Millesimi.AggiungiNuovo(vNuovoMillesimoUI)
                            ' Any copied row narrower than the destination exercise makes the log
                            ' report that validity dates were changed.
                            If vDataInizio <> pEsercizioDestinazione.DataInizio Or
                                vDataFine <> pEsercizioDestinazione.DataFine Then vHaModificatoLePeriodicità = True
                        End If
                    Else
                        vHaScartatoRighe = True
                    End If
                End If
            Next vMillesimoUI

            ' An empty clone is still returned, with a warning detail.
            If vTabellaMillesimaleClonata.Millesimi.Count = 0 Then
                vMsgIntro.Icona = My.Resources.Resources.Lvw_Warning16
                vMsgDetail = New CMessaggio(Nothing, "")
                vMsgDetail.Gruppo = "TABELLE"
                vMsgDetail.Testo = " - la tabella è stata importata ma non sono presenti millesimi..."
                pLog.Add(vMsgDetail)
            End If

            If vHaModificatoLePeriodicità Then
                vMsgDetail = New CMessaggio(Nothing, "")
                vMsgDetail.Gruppo = "TABELLE"
                vMsgDetail.Testo = " - sono state aggiornate le date di validità"
                pLog.Add(vMsgDetail)
                ' ICona e messaggio di aggiornamento date   
            End If

            If vHaScartatoRighe Then
                vMsgDetail = New CMessaggio(Nothing, "")
                vMsgDetail.Gruppo = "TABELLE"
                vMsgDetail.Testo = " - le righe con data finale diversa da quella di fine esercizio sono state scartate"
                pLog.Add(vMsgDetail)
            End If

            ClonaInNuovoEsercizio = vTabellaMillesimaleClonata

        End With
    End Function

#End Region

End Class
