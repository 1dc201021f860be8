' One-off database maintenance routines that share the signature (sender, CheckedListBox) and
' return True on success. Most run one SQL statement through MainDB.EseguiSql, either filling null
' columns with a default or deleting child rows whose parent row no longer exists. Others load
' persisted objects through CPerCollection and save them again: creating default text models,
' recomputing registrations, and rebuilding a column. PatchFormatoDataInQuery writes a test date
' to a parameter, reads it back with a date filter, and flips the DataITAInQuery setting until the
' lookup matches. Only PatchSuConsuntivo writes progress into the check list.
Imports ADODB
Imports MSControls

Partial Public Module mMSPatch

    ''' <summary>
    ''' Creates the two default text models only when the filtered load finds no model. Ris starts
    ''' at srOk, so when models already exist the function returns True without saving anything.
    ''' </summary>
    Public Function PatchAggiungiModelliTestuali(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim Ris As SqlRisultato = SqlRisultato.srOk
        Dim S_ As String

        ' CREO I DUE MODELLI TESTUALI DI DEFAULT 
        ' SE NON ESISTONO GIA'

        Dim collModelliTestuali As New CPerCollection(False, vSender, MainDB)
        collModelliTestuali.CaricaElementi(GetType(CModelloStampa), "")
        ' The two filters together narrow the load to models flagged 'S' in Editor_Testo whose
        ' pagination type is the catalog entry with Valore "CA". That entry's Id is looked up in
        ' the global TipiImpaginazioneTesto collection.
        collModelliTestuali.ListaCondizioni.AggiungiFiltro("", "Editor_Testo", " = ", "'S'", "", True, " AND ", "", "EditorTesto")
        collModelliTestuali.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Impaginazione", " = ", MainDB.TrovaCollezioneGlobale("TipiImpaginazioneTesto").TrovaIlPrimoDalValoreDelCampo("Valore", "CA").Id)

        collModelliTestuali.Carica()
        ' The test is all-or-nothing. If any matching model exists, neither default is created, so
        ' a database holding only one of the two keeps just that one.
        If collModelliTestuali.Count = 0 Then
            Dim oModello As CModelloStampa = collModelliTestuali.AggiungiNuovo()
            oModello.Nome = "Convocazione assemblea"
            ' VB strings have no backslash escapes, so the RTF control words are written as they
            ' stand. The <#...#> markers are kept inside the stored text as placeholders.
            S_ = "{\rtf1\ansi\ansicpg1252\deff0\deflang1040{\fonttbl{\f0\fnil\fcharset0 Times New Roman;}{\f1\fnil\fcharset0 Microsoft Sans Serif;}}" & vbNewLine & _
          "\viewkind4\uc1\pard\qj\f0\fs20 I Signori condomini sono invitati ad intervenire all`assemblea <#Tipo_Assemblea#> del <#Nome_Condominio#> che si terr\'e0 in <#Luogo_Prima_Convocazione#> il giorno <#Data 1a conv. (lunga)#> alle ore <#Ora_Prima_Convocazione#> in prima convocazione e, nell`eventualit\'e0 di insufficienza del numero legale, in SECONDA CONVOCAZIONE <#Luogo_Seconda_Convocazione#> il giorno <#Calc_DataSecondaConvocazioneLunga#> alle ore <#Ora_Seconda_Convocazione#>, per discutere e deliberare sul seguente Ordine del Giorno:\f1\fs17\par" & vbNewLine & _
          "}" & vbNewLine
            oModello.TestoRTF = S_
            Ris = oModello.Persisti()
            ' The second model is added and saved only if the first Persisti returned srOk. The
            ' function's result reflects the last save attempted.
            If Ris = SqlRisultato.srOk Then
                oModello = collModelliTestuali.AggiungiNuovo()
                oModello.Nome = "Evidenzia seconda convocazione"
                S_ = "{\rtf1\ansi\ansicpg1252\deff0\deflang1040{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" & vbNewLine & _
          "\viewkind4\uc1\pard\qj\f0\fs20 I Signori condomini sono invitati ad intervenire all`assemblea <#Tipo_Assemblea#> del <#Nome_Condominio#> che si terr\'e0 <#Luogo_Prima_Convocazione#> il giorno <#Data 1a conv. (lunga)#> alle ore <#Ora_Prima_Convocazione#> in prima convocazione e, nell`eventualit\'e0 di insufficienza del numero legale, in\fs24\par" & vbNewLine & _
          "\par" & vbNewLine & _
          "\pard\qc\ul\b\fs26 SECONDA CONVOCAZIONE <#Luogo_Seconda_Convocazione#>\b0  il giorno \b <#Calc_DataSecondaConvocazioneLunga#>\b0  alle ore \b <#Ora_Seconda_Convocazione#>\b0 ,\par" & vbNewLine & _
          "\b\par" & vbNewLine & _
          "\pard\qj\ulnone\b0\fs20 per discutere e deliberare sul seguente Ordine del Giorno:\ul\fs26\par" & vbNewLine & _
          "}" & vbNewLine
                oModello.TestoRTF = S_
                Ris = oModello.Persisti()
            End If
        End If

        Return Ris = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Touches only rows where Attivo is null, so running it again changes nothing. A non-srOk
    ''' result returns False without logging; only an exception is logged.
    ''' </summary>
    Public Function PatchAnagrafica_Attivo(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        sSQL = "Update anagrafica set Attivo = 'S' where Attivo is null"

        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk

        Catch ex As Exception
            MainController.ScriviLog(, "Impossibile aggiornare il campo Attivo in Anagrafica", "sconosciuto", ex.Message)
            Ris = False
        End Try

        Return Ris

    End Function

    ''' <summary>
    ''' The left join leaves registrazionicontabili.id null for every invoice whose
    ''' id_registrazione_Contabile matches no registration. That includes invoices whose own link is
    ''' null, because a null key joins to nothing. All of these invoices are deleted.
    ''' </summary>
    Public Function PatchEliminaFattureOrfane(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean
        sSQL = "Delete from fatture "
        sSQL &= " Where fatture.id IN"
        sSQL &= " (select fatture.id from fatture Left Join registrazionicontabili on registrazionicontabili.Id = fatture.id_registrazione_Contabile where registrazionicontabili.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione delle fatture orfane", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

    ''' <summary>
    ''' Same orphan pattern as the invoice clean-up, applied to payment rows whose parent
    ''' registration is missing.
    ''' </summary>
    Public Function PatchEliminaRegistrazioniContabiliPagamentiOrfani(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean
        sSQL = "delete from registrazionicontabilipagamenti"
        sSQL &= " Where registrazionicontabilipagamenti.id IN"
        sSQL &= " (select registrazionicontabilipagamenti.id from registrazionicontabilipagamenti Left Join registrazionicontabili on registrazionicontabili.Id = registrazionicontabilipagamenti.id_registrazione_Contabile where registrazionicontabili.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione dei dettagli orfani delle registrazioni contabili", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

#Region " produce i menù utili minti "

    ''' <summary>
    ''' Walks the control tree depth first. A control that IsContainer accepts is searched
    ''' recursively rather than added. A non-container is added only if IsClass matches MSListView,
    ''' so the list holds the list views in tree order and is empty when there are none.
    ''' </summary>
    Private Function TrovaControlliConColonne(vControl As System.Windows.Forms.Control) As List(Of System.Windows.Forms.Control)

        Dim aListControlliConColonne As New List(Of System.Windows.Forms.Control)

        For Each aControl As System.Windows.Forms.Control In vControl.Controls
            If MainController.IsContainer(aControl) Then
                aListControlliConColonne.AddRange(TrovaControlliConColonne(aControl))
            ElseIf IsClass(aControl, GetType(MSControls.MSListView)) Then
                aListControlliConColonne.Add(aControl)
            End If
        Next

        Return aListControlliConColonne

    End Function


#End Region


#Region "SezioneAggiornaRegistrazioniContabili"


    ''' <summary>
    ''' Runs three steps and returns True whatever the statements return. Each step inserts its
    ''' message at index 0, lets the UI repaint with DoEvents, then appends ": OK" and checks the
    ''' item at index 0. Because every insert is at index 0, that index always refers to the message
    ''' just inserted, and earlier steps move down the list.
    ''' </summary>
    Public Function PatchSuConsuntivo(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim aMsg As String = "Patch su RegistrazioniContabili"
        Dim xIndexInCheckList As Integer = 0

        If Assigned(vCheckList) Then
            vCheckList.Items.Insert(xIndexInCheckList, aMsg)
            Application.DoEvents()
        End If

        Dim sSQL As String

        '****************************************************************************
        ' disinverte il segno degli importi contabilizzati col preventivo precedente
        '****************************************************************************
        sSQL = "Update RegistrazioniContabili"
        ' The comma join selects registrations whose type catalog row has Valore equal to
        ' TipoRegistrazione.ConsuntivoNegativo, and sets their multiplier to -1.
        sSQL &= " set Moltiplicatore_Contabile = -1"
        sSQL &= " Where id in "
        sSQL &= " (Select registrazionicontabili.Id"
        sSQL &= " From registrazionicontabili, catalogo"
        sSQL &= " Where (registrazionicontabili.id_tipo = catalogo.id)"
        sSQL &= " And (catalogo.valore = " & MainDB.SqlString(TipoRegistrazione.ConsuntivoNegativo) & ")"
        sSQL &= ")"

        MainDB.EseguiSql(sSQL)

        If Assigned(vCheckList) Then
            vCheckList.Items(xIndexInCheckList) &= ": OK"
            vCheckList.SetItemChecked(xIndexInCheckList, True)
        End If

        aMsg = "Patch su RegistrazioniContabiliPagamenti"

        If Assigned(vCheckList) Then
            vCheckList.Items.Insert(xIndexInCheckList, aMsg)
            Application.DoEvents()
        End If

        '***************************************************************************************
        ' disinverte il segno degli importi dei pagamenti delle registr. del preventivo negativo
        '***************************************************************************************
        sSQL = "Update RegistrazioniContabiliPagamenti"
        ' Uses the same type test through the parent registration id, so payment rows get the same
        ' -1 multiplier as the registrations updated in the first step.
        sSQL &= " set Moltiplicatore_Contabile = -1"
        sSQL &= " Where id_registrazione_contabile in "
        sSQL &= " (Select registrazionicontabili.Id"
        sSQL &= " From registrazionicontabili, catalogo"
        sSQL &= " Where (registrazionicontabili.id_tipo = catalogo.id)"
        sSQL &= " And (catalogo.valore = " & MainDB.SqlString(TipoRegistrazione.ConsuntivoNegativo) & ")"
        sSQL &= ")"

        MainDB.EseguiSql(sSQL)

        If Assigned(vCheckList) Then
            vCheckList.Items(xIndexInCheckList) &= ": OK"
            vCheckList.SetItemChecked(xIndexInCheckList, True)
        End If

        aMsg = "Patch su Residuo"

        If Assigned(vCheckList) Then
            vCheckList.Items.Insert(xIndexInCheckList, aMsg)
            Application.DoEvents()
        End If

        ' Loads only registrations with a null Importo. For each one,
        ' AggiornaCampiCalcolatiDaSalvare recomputes its derived fields before Persisti writes
        ' them.
        Dim collRegistrazione As New CPerCollection(True, vSender, MainDB)
        collRegistrazione.CaricaElementi(GetType(CRegistrazioneContabile))

        collRegistrazione.ListaCondizioni.AggiungiFiltro("", "Importo", " is ", "null")

        collRegistrazione.Carica()
        For Each oReg As CRegistrazioneContabile In collRegistrazione
            oReg.AggiornaCampiCalcolatiDaSalvare()
            If oReg.Persisti Then Exit For
        Next

        ' Fills only null Ignora_Residuo values, with "N" quoted through SqlString, so rows
        ' already set keep their value.
        sSQL = "Update RegistrazioniContabili"
        sSQL &= " set Ignora_Residuo = " & MainDB.SqlString("N")
        sSQL &= " Where Ignora_Residuo Is Null"
        MainDB.EseguiSql(sSQL)

        If Assigned(vCheckList) Then
            vCheckList.Items(xIndexInCheckList) &= ": OK"
            vCheckList.SetItemChecked(xIndexInCheckList, True)
        End If

        PatchSuConsuntivo = True

    End Function

    ''' <summary>
    ''' If VerificaECostruisciCampo reports that the field definition already matches, it returns at
    ''' once. Otherwise it loads the disposizioni, drops the column, rebuilds it from the same
    ''' definition, and calls SelfUpdate on each loaded record's field. The collection is filled
    ''' before EliminaCampo runs, so the records are loaded while the old column still exists.
    ''' </summary>
    Public Function PatchCambiaTipoProgressivoTributo(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        ' ELIMINA IL CAMPO PROGRESSIVO_TRIBUTO (VARCHAR) E LO RICREA CON NUOVO TIPO NUMBER(3) più FieldLenght(3)
        ' serve perchè nell'AS400 il campo è un numerico di 3 cifre

        Dim oDisp As New CDisposizione401_F24

        ' The field definition taken from a fresh instance drives the initial check, the drop and
        ' the rebuild.
        Dim oCampoProgrTributo As CPerField =
            oDisp.getCampo("progressivo_tributo")

        Try
            If MainDB.VerificaECostruisciCampo(oCampoProgrTributo) Then
                ' il campo va già bene così, non tocco nulla
                Return True
            End If

            ' carico una collezione delle disposizioni di cui rileggere il campo progressivo_tributo convertito 
            ' in Number(3)
            Dim collDisp As New CPerCollection(True, vSender)
            collDisp.CaricaElementi(GetType(CDisposizione401_F24), "", True)


            If MainDB.EliminaCampo(oCampoProgrTributo.FieldName, oDisp.NomeTabella) Then
                MainController.ScriviLog(, "PatchCambiaTipoProgressivoTributo", "EliminaCampo 'progressivo_tributo': ", "fallito")
                Return False
            End If

            If Not MainDB.VerificaECostruisciCampo(oCampoProgrTributo) Then
                MainController.ScriviLog(, "PatchCambiaTipoProgressivoTributo", "Ricostruzione campo 'progressivo_tributo' a partire da zero: ", "fallito")
                Return False
            End If

            ' forzo la re-lettura del campo con valore NUMBER
            For Each oDisp In collDisp
                oCampoProgrTributo = oDisp.getCampo("progressivo_tributo")
                If oCampoProgrTributo.SelfUpdate(True) Then
                    MainController.ScriviLog(, "PatchCambiaTipoProgressivoTributo", "SelfUpdate del campo 'progressivo_tributo' dell'Id " & oDisp.Id & ": ", "fallito")
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            MainController.ScriviLog(, "PatchCambiaTipoProgressivoTributo", "sconosciuto", , ex)
            Return False
        End Try

    End Function

    Public Function PatchSpesePersonaliIgnoraNeiSolleciti(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' Applies to every registration whose Ignora_Nei_Solleciti is null and sets it to 'S'.
        ' Rows that already hold a value are left as they are.
        sSQL = "Update RegistrazioniContabili set Ignora_Nei_Solleciti = 'S' Where Ignora_Nei_Solleciti Is Null"

        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk

        Catch ex As Exception
            MainController.ScriviLog(, "Impossibile aggiornare il campo IgnoraNeiSolleciti nelle spese personali", "sconosciuto", ex.Message)
            Ris = False
        End Try

        Return Ris

    End Function


    Public Function PatchRateIgnoraNeiSolleciti(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' The rate groups get 'N' for the same null column, unlike the 'S' given to registrations
        ' by the previous routine.
        sSQL = "Update GruppiRate set Ignora_Nei_Solleciti = 'N' Where Ignora_Nei_Solleciti Is Null"

        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk

        Catch ex As Exception
            MainController.ScriviLog(, "Impossibile aggiornare il campo IgnoraNeiSolleciti nei gruppi di rate", "sconosciuto", ex.Message)
            Ris = False
        End Try

        Return Ris

    End Function


    Public Function PatchDataFineQuotaPersonaObbligatoria(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        ' The UPDATE ... FROM form joins each quota row to its exercise through id_esercizio and
        ' copies the exercise's data_fine. Only quotas with a null end date are changed.
        sSQL = "UPDATE quotepersona"
        sSQL &= " SET data_fine = esercizi.data_fine"
        sSQL &= " from esercizi"
        sSQL &= " WHERE(quotepersona.data_fine is null)"
        sSQL &= " and quotepersona.id_esercizio = esercizi.id"

        ' CostruisciMetadati for CQuotaPersona runs only after the update returns srOk. The
        ' function returns True only when both steps succeed.
        If MainDB.EseguiSql(sSQL) = SqlRisultato.srOk Then
            If MainDB.CostruisciMetadati(False, False, , , True, , New CQuotaPersona) Then
                Return True
            End If
        End If

        Return False

    End Function

#End Region


    Public Function PatchCodiceNazioneIndirizzi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' Only null country codes become 'IT', so addresses with a code keep it and a second run
        ' does nothing.
        sSQL = "Update indirizzi set codice_nazione = 'IT' where codice_nazione is null"

        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk

        Catch ex As Exception
            MainController.ScriviLog(, "Impossibile aggiornare il campo codice nazione negli indirizzi", "sconosciuto", ex.Message)
            Ris = False
        End Try

        Return Ris

    End Function

    Public Function PatchUsaNuovoCalcoloConsumiInTabelle(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' There is no WHERE clause, so every millesimal table is set to 'N', including any already
        ' set to 'S'. Running it again resets any value chosen since.
        sSQL = "Update tabellemillesimali set Usa_Nuovo_Calcolo_Consumi = 'N'"

        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk

        Catch ex As Exception
            MainController.ScriviLog(, "Impossibile aggiornare il campo Usa_Nuovo_Calcolo_Consumi nelle tabelle millesimali", "sconosciuto", ex.Message)
            Ris = False
        End Try

        Return Ris

    End Function

    ''' <summary>
    ''' Part of a chain of orphan deletes: group-person rows without a group, then quota rows
    ''' without a group-person row, then rate rows without a quota. Rows deleted at one level can
    ''' orphan rows at the next. Running the three routines in that order clears a whole chain in
    ''' one pass.
    ''' </summary>
    Public Function PatchEliminaAnagrafichePersoneRateOrfane(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        sSQL = "Delete from gruppirateanagrafica Where gruppirateanagrafica.id IN "
        sSQL &= "(select gruppirateanagrafica.id from"
        sSQL &= " gruppirateanagrafica Left Join gruppirate on gruppirate.Id = gruppirateanagrafica.id_gruppo_rate"
        sSQL &= " where gruppirate.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione delle gruppirateanagrafichepersone orfane", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

    Public Function PatchEliminaQuotePersoneRateOrfane(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' Deletes quota rows whose id_gruppo_rate_anagrafica no longer matches a
        ' gruppirateanagrafica row, including those orphaned by the previous routine.
        sSQL = "Delete from gruppiratequotepersone Where gruppiratequotepersone.id IN "
        sSQL &= "(select gruppiratequotepersone.id from"
        sSQL &= " gruppiratequotepersone Left Join gruppirateanagrafica on gruppirateanagrafica.Id = gruppiratequotepersone.id_gruppo_rate_anagrafica"
        sSQL &= " where gruppirateanagrafica.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione delle gruppiratequotepersone orfane", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

    Public Function PatchEliminaRateOrfane(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' Deletes rates whose id_gruppo_rate_quota_persona matches no quota row, including those
        ' orphaned by the previous routine.
        sSQL = "Delete from rate Where rate.id IN "
        sSQL &= "(select rate.id from"
        sSQL &= " rate Left Join gruppiratequotepersone on gruppiratequotepersone.Id = rate.id_gruppo_rate_quota_persona"
        sSQL &= " where gruppiratequotepersone.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione delle rate orfane", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

    Public Function PatchEliminaRateSenzaScadenza(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        ' Independent of the quota chain: a rate is deleted when its id_gruppo_rate_scadenza
        ' matches no deadline row, even if its quota still exists.
        sSQL = "Delete from rate Where rate.id IN "
        sSQL &= "(select rate.id from Rate left join gruppiratescadenze on gruppiratescadenze.id = rate.id_gruppo_rate_scadenza Where gruppiratescadenze.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione delle rate senza scadenza", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

    Public Function PatchEliminaGruppiRateSenzaScadenze(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean

        sSQL = "Select gruppirate.id"
        sSQL &= " from"
        sSQL &= " ("
        ' COUNT on a column skips nulls. A group with no deadlines produces one left-joined row
        ' with a null deadline id, so it counts 0. A group with two deadlines counts 2.
        sSQL &= " Select gruppirate.id, count (gruppiratescadenze.id) As numero"
        sSQL &= " From gruppirate left Join gruppiratescadenze On gruppiratescadenze.id_gruppo_rate = gruppirate.id"
        sSQL &= " Group By gruppirate.id"
        sSQL &= ") as qry"
        sSQL &= ", gruppirate"
        sSQL &= " where numero = 0"
        sSQL &= " And gruppirate.id = qry.id"


        ' The selection query becomes the IN list, so only groups that counted 0 deadlines are
        ' deleted.
        sSQL = "Delete from gruppirate Where gruppirate.id IN (" & sSQL & ")"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione dei gruppi rate senza scadenza", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function


    ' 10/11/2019
    Public Function PatchFormatoDataInQuery(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        ' PERMETTE DI RILEVARE, ADEGUARE E BLOCCARE LO STILE USATO NELLE QUERY 
        ' PER FORMATTARE LE DATE: DEVE ESSERE ADEGUATO A QUELLO DEL BACK-END DEL SERVER (NOT NULL)
        ' PER STABILIRE IL FORMATO STANDARD (SQL O ITALIANO), CREA IL PARAMETRO IN modMain
        ' E DICHIARA QUAL E' IL FORMATO DA PREDILIGERE

        ' memorizzo nelle opzioni le preferenze attuali
        AggiornaOpzioniProgramma()

        ' verifico come tratta il DB attuale la query di controllo

        Dim esito As SqlRisultato

        Dim collTrovati As CPerCollection

        ' Stores a fixed test date in the local parameter TestDataInQuery, then searches for it
        ' with a date filter. A match means the current date style works in queries. With no
        ' match, the DataITAInQuery setting is flipped and tried again; if that also fails, it is
        ' flipped back and tried once more.
        Dim oParDataInQuery As CParametroSistema = MainInstaller.GetParametroLocale(
            "DB", "TestDataInQuery",
            True,
            False)
        oParDataInQuery.ValoreData = Date.MinValue
        oParDataInQuery.ValoreData = #11/19/2010#

        ' The test value must be saved before any lookup can find it. A failed save ends the patch
        ' with False before any setting is changed.
        esito = oParDataInQuery.Persisti(True, True)
        If esito <> SqlRisultato.srOk Then
            Return False
        End If

        collTrovati = GetCollTestDataInQuery(oParDataInQuery)
        ' When the first lookup matches, nothing is flipped or saved and the result is the srOk
        ' from the earlier save.
        If collTrovati.Count = 0 Then

            ' il DB attuale non accetta il Text nelle query
            ' provo l'altro Builder... resetta il pallino all'opposto...
            Dim oParDataItaInQuery As CParametroSistema = MainInstaller.GetParametroLocale(
                "DB", "DataITAInQuery",
                True,
                False)
            ' The stored parameter and GlobParametriComuniProgramma.DataITAInQuery are flipped
            ' together before retrying the same lookup.
            oParDataItaInQuery.ValoreBooleano = Not oParDataItaInQuery.ValoreBooleano
            GlobParametriComuniProgramma.DataITAInQuery = oParDataItaInQuery.ValoreBooleano
            collTrovati = GetCollTestDataInQuery(oParDataInQuery)

            If collTrovati.Count = 0 Then

                ' il DB attuale non accetta il Text nelle query nemmeno con l'altro builder... torno indietro...
                oParDataItaInQuery.ValoreBooleano = Not oParDataItaInQuery.ValoreBooleano
                GlobParametriComuniProgramma.DataITAInQuery = oParDataItaInQuery.ValoreBooleano
                collTrovati = GetCollTestDataInQuery(oParDataInQuery)

            End If

            ' If no attempt matched, the failure is logged and esito is set to a non-srOk value,
            ' so the function returns False and the flipped setting is never saved.
            If collTrovati.Count = 0 Then
                MainController.ScriviLog(, "Impossibile definire lo stile della data nelle query", "", "")
                esito = SqlRisultato.srErroreCampoTipo
            Else
                ' Saves whichever DataITAInQuery value the last lookup matched with: the flipped
                ' one after the second attempt, or the original one after the third.
                esito = oParDataItaInQuery.Persisti(True, True)
                If esito <> SqlRisultato.srOk Then Return False
            End If

        End If

        Return esito = SqlRisultato.srOk

    End Function

    ' 10/11/2019
    Private Function GetCollTestDataInQuery(oParametroDaCercare As CParametroSistema) As CPerCollection
        ' Finds the test parameter by Id and by Valore_Data written through MainDB.SqlDate. The
        ' date here must equal the one assigned in PatchFormatoDataInQuery; if only one of them
        ' changed, every lookup would find nothing and the patch would report failure.
        Dim collTrovati As New CPerCollection(GetType(CParametroSistema))
        collTrovati.ListaCondizioni.AggiungiFiltro("", "Id", " = ", oParametroDaCercare.Id)
        collTrovati.ListaCondizioni.AggiungiFiltro("", "Valore_Data", " = ", MainDB.SqlDate(#11/19/2010#))
        collTrovati.Carica()
        Return collTrovati
    End Function

    ' 12/11/2019
    Public Function PatchEliminaRegistrazioniContabiliSenzaDettagli(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Return True

    End Function


    ' 12/11/2019
    Public Function PatchEliminaRegistrazioniContabiliDettagliOrfani(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim sSQL As String
        Dim Ris As Boolean
        ' Same orphan pattern as the invoice and payment clean-ups, applied to detail rows whose
        ' registration no longer exists. Null links are included because they join to no row.
        sSQL = "delete from registrazionicontabilidettagli "
        sSQL &= " Where registrazionicontabilidettagli.id IN"
        sSQL &= " (select registrazionicontabilidettagli.id from registrazionicontabilidettagli Left Join registrazionicontabili on registrazionicontabili.Id = registrazionicontabilidettagli.id_registrazione_Contabile where registrazionicontabili.id is null)"
        Try
            Ris = MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(, "Errore nell'eliminazione dei dettagli orfani delle registrazioni contabili", "Patch", ex.Message)
            Ris = False
        End Try
        Return Ris

    End Function

End Module
