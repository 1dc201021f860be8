' Database upgrade routines: each takes a sender and a CheckedListBox, returns True on success and
' logs most failures under "Patch". They add catalog entries through CatalogoGlobale_Crea, fill
' null flag columns with 'N' or 'S' defaults, move settings between parameter stores and rename
' Multidialogo tables. Some return codes are compared with zero and others with SqlRisultato.srOk.
' A multi-step routine stops at its first failed step, and steps that already ran are not undone
' here.
Imports System.Data.Common
Imports System.Reflection

Partial Public Module mMSPatch

    ''' <summary>
    ''' Adds the MULTIPLO entry to MD_Tipo_Flusso, relabels the existing sendemail and sendposta
    ''' entries, then deletes the old MD_ParametriInvio parameter sets, in that order.
    ''' </summary>
    Public Function PatchCreaCatalogoMultidialogoMultidsend(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim FLUSSO As String = "MD_Tipo_Flusso"
        Dim Valore_MULTIPLO As String = "MULTIPLO"
        Dim Descr_MULTIPLO As String = "Multiplo"
        Dim Proteggi As Boolean = True

        'aggiunge MULTIPLO
        If Not Assigned(CatalogoGlobale_Crea(FLUSSO, Valore_MULTIPLO, Descr_MULTIPLO, Proteggi, Nothing, True, False, "multisend")) Then
            ' A failure here returns before either existing entry is relabelled.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Tipo_Flusso 'MULTIPLO' ", "Patch")
            Return False
        End If

        'aggiunge email posta
        Dim Campione As CCatalogo = MainDB.TrovaCollezioneGlobale("MD_Tipo_Flusso").TrovaIlPrimoDalValoreDelCampo("Valore", "sendemail")
        ' The sendemail entry must already exist: a missing entry is logged and fails the same way
        ' as a failed save.
        If AssignedAndSet(Campione) Then
            Campione.Descrizione = "Email"
            ' The entry is saved only when its State is not psNoModificato, so an entry still
            ' marked unmodified after the assignment is not written again.
            If Campione.State <> PerState.psNoModificato Then
                If Campione.Persisti(False, True, True) <> SqlRisultato.srOk Then
                    MainController.ScriviLog(TipoLog.Errore, "Errore modifica catalogo MD_email' ", "Patch")
                    Return False
                End If
            End If
        Else
            MainController.ScriviLog(TipoLog.Errore, "Errore modifica catalogo MD_email' ", "Patch")
            Return False
        End If
        ' The sendposta lookup follows the same rules as sendemail: it must exist and is saved
        ' only when its state changed.
        Campione = MainDB.TrovaCollezioneGlobale("MD_Tipo_Flusso").TrovaIlPrimoDalValoreDelCampo("Valore", "sendposta")
        If AssignedAndSet(Campione) Then
            Campione.Descrizione = "Posta"
            If Campione.State <> PerState.psNoModificato Then
                If Campione.Persisti(False, True, True) <> SqlRisultato.srOk Then
                    MainController.ScriviLog(TipoLog.Errore, "Errore modifica catalogo MD_posta' ", "Patch")
                    Return False
                End If
            End If
        Else
            MainController.ScriviLog(TipoLog.Errore, "Errore modifica catalogo MD_posta' ", "Patch")
            Return False
        End If


        'elimina vecchi parametri di invio
        Dim sSQL As String = "Delete from Parametri"
        ' The LIKE pattern removes every Parametri row whose description starts with
        ' MD_ParametriInvio, whatever its suffix.
        sSQL &= " Where descrizione like 'MD_ParametriInvio%'"
        If MainDB.EseguiSql(sSQL) <> 0 Then
            MainController.ScriviLog(TipoLog.Errore, "Errore pulizia set di parametri MD_ParametriInvio", "Patch")
        Else
            ' True is returned only when the delete returned zero.
            Return True
        End If

    End Function


    ''' <summary>
    ''' Fills null Regime_Minimi with 'N', first in Anagrafica and then in Fatture. The second
    ''' update runs only if the first returned zero, and rows that already hold a value are left as
    ''' they are.
    ''' </summary>
    Public Function PatchInizializzaRegistroMinimi_Anagrafiche_Fatture(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim sSQL As String = "Update Anagrafica set Regime_Minimi = 'N' Where Regime_Minimi is null"
        If MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) <> 0 Then
            Return False
        End If
        sSQL = "Update Fatture set Regime_Minimi = 'N' Where Regime_Minimi is null"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Fills the null communication flags in PonteQuoteUI, and the order matters. Rows with a
    ''' nonzero Percentuale get 'S' first, so the second update's null filter only reaches the rest.
    ''' For example, null-flag rows with Percentuale 50 and 0 end as 'S' and 'N'. A null Percentuale
    ''' does not satisfy "&lt;&gt; 0" in SQL, so those rows also get 'N'.
    ''' </summary>
    Public Function PatchInizializzaCampiComunicazioni_PonteQuoteUI(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim sSQL As String = "Update PonteQuoteUI set Includi_In_Comunicazioni = 'S' Where (Includi_In_Comunicazioni is null) and Percentuale <> 0"
        If MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) <> 0 Then Return False

        sSQL = "Update PonteQuoteUI set Includi_In_Comunicazioni = 'N' Where Includi_In_Comunicazioni is null"

        If MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) <> 0 Then Return False

        ' Cartaceo_A_Mano is filled on its own and does not depend on Percentuale.
        sSQL = "Update PonteQuoteUI set Cartaceo_A_Mano = 'N' Where Cartaceo_A_Mano is null"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk

    End Function
    ''' <summary>
    ''' Unlike the routine above, this one has no null filter. Every row with a nonzero Percentuale
    ''' is set to 'S', even one that already holds 'N', and rows with zero Percentuale keep their
    ''' value.
    ''' </summary>
    Public Function PatchFixInizializzaCampiComunicazioni_PonteQuoteUI(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim sSQL As String = "Update PonteQuoteUI set Includi_In_Comunicazioni = 'S' Where (Percentuale <> 0)"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Sets Abilita_Lettura to 'S' only where it is null.
    ''' </summary>
    Public Function PatchInizializzaCampoAbilitaLetturaContatore(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        Dim sSQL As String = "Update Contatori set Abilita_Lettura = 'S' Where Abilita_Lettura is null"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk
    End Function


    ''' <summary>
    ''' Requires the Multidialogo domain row to exist already and fails if it does not. It creates
    ''' the MD_SMS_DeliveryType sub-domain under that domain when missing, then adds the R, C and B
    ''' entries.
    ''' </summary>
    Public Function PatchCreaCatalogoMultidialogo_SMS(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim Lista As New CPerCollection(True, Nothing, MainDB)
        Dim Dominio As CCatalogo
        Dim sSQL As String

        sSQL = "Select * From Catalogo"
        sSQL &= " Where Catalogo.Dominio = 'Catalogo'"
        sSQL &= " And Catalogo.Descrizione = 'Multidialogo'"
        sSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"

        'lista 
        Lista.CaricaDaQuery(sSQL, True, MainDB, GetType(CCatalogo), , True)
        ' Nothing is created here when the domain is missing, unlike PatchCreaCatalogoAllegati,
        ' which creates its domain.
        If Lista.Count = 0 Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nel recupero del catalogo Multidialogo: dominio 'Catalogo'", "Patch")
            Return False
        Else
            Dominio = Lista(0)
        End If

        'lista
        sSQL = "Select * From Catalogo"
        sSQL &= " Where Catalogo.Dominio = 'Multidialogo'"
        sSQL &= " And Catalogo.Descrizione = 'MD_SMS_DeliveryType'"
        sSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        Lista.CaricaDaQuery(sSQL, True, MainDB, GetType(CCatalogo), , True)
        If Lista.Count = 0 Then
            Dim Catalogo As New CCatalogo
            ' The sub-domain's Dominio is taken from the domain row's Descrizione
            ' ('Multidialogo'), which ties the new row to the domain just loaded.
            Catalogo.Dominio = Dominio.Descrizione
            Catalogo.SottoDominio = "Tipi_Sotto_Dominio"
            Catalogo.Proteggi = True
            Catalogo.Descrizione = "MD_SMS_DeliveryType"
            Catalogo.DescrizioneBreve = "MD_SMS_DeliveryType"
            Catalogo.DescrizionePlurale = "MD_SMS_DeliveryType"
            ' A zero result from Persisti counts as a successful save.
            If Catalogo.Persisti <> 0 Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_SMS_DeliveryType' ", "Patch")
                Return False
            End If
        End If

        ' aggiunge REPORT MD_SMS_DeliveryType
        If Not Assigned(CatalogoGlobale_Crea("MD_SMS_DeliveryType", "R", "Report", True, Nothing, True, False, "REPORT")) Then
            ' The entries are created in the order REPORT, CLASSIC, BASIC. A later failure returns
            ' False without removing the entries already created.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_SMS_DeliveryType 'REPORT' ", "Patch")
            Return False
        End If

        'aggiunge Classic MD_SMS_DeliveryType
        If Not Assigned(CatalogoGlobale_Crea("MD_SMS_DeliveryType", "C", "Classic", True, Nothing, True, False, "CLASSIC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_SMS_DeliveryType 'CLASSIC' ", "Patch")
            Return False
        End If

        'aggiunge Basic MD_SMS_DeliveryType
        If Not Assigned(CatalogoGlobale_Crea("MD_SMS_DeliveryType", "B", "Basic", True, Nothing, True, False, "BASIC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_SMS_DeliveryType 'BASIC' ", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Moves the Multidialogo credentials from parameters into a CMultidialogo_Licenza record,
    ''' assigns that licence to the flows that lack one, deletes the moved parameters and makes
    ''' Id_Licenza NOT NULL. With no Utente parameter, or an empty one, nothing is done and True is
    ''' returned.
    ''' </summary>
    Public Function PatchCreaLicenzaMultidialogo(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        ' Collects the Id of each parameter read, so that all of them can be deleted in one
        ' statement after the licence is saved.
        Dim IdP As New List(Of Integer)


        Dim Utente As CParametroSistema = GetParametroProgramma("Multidialogo", "Utente")
        If AssignedAndSet(Utente) AndAlso Utente.ValoreStringa <> "" Then
            Dim Licenza As New CMultidialogo_Licenza
            Licenza.Utente = Utente.ValoreStringa
            ' The user value is copied into both Utente and NotifyEmail.
            Licenza.NotifyEmail = Utente.ValoreStringa
            IdP.Add(Utente.Id)
            Dim Password As CParametroSistema = GetParametroProgramma("Multidialogo", "Password", True)
            Licenza.Password = Password.ValoreStringa
            IdP.Add(Password.Id)
            Dim ChiediPassword As CParametroSistema = GetParametroProgramma("Multidialogo", "ChiediPassword", True)
            Licenza.ChiediPassword = ChiediPassword.ValoreBooleano
            IdP.Add(ChiediPassword.Id)
            ' The archive folder comes from the local parameter store through MainInstaller,
            ' unlike the other values, which come from program parameters.
            Dim CartellaArchivioLocale As CParametroSistema = MainInstaller.GetParametroLocale("Multidialogo", "CartellaArchivio", True, False)
            Licenza.CartellaArchivio = CartellaArchivioLocale.ValoreStringa
            IdP.Add(CartellaArchivioLocale.Id)
            ' MittenteSempreStudio is not copied onto the licence: only its Id is recorded, so it
            ' is deleted with the others.
            Dim MittenteStudio As CParametroSistema = GetParametroProgramma("Multidialogo", "MittenteSempreStudio", True)
            IdP.Add(MittenteStudio.Id)


            ' Licenza.Id is used below only after Persisti returns zero.
            If Licenza.Persisti = 0 Then
                Try
                    ' The licence Id is concatenated into the SQL. For example, with licence Id 7,
                    ' every flow whose Id_Licenza is null or 0 gets 7, and flows that already have
                    ' another licence keep it.
                    Dim sSQL As String = "Update multidialogoflussi Set Id_Licenza = " & Licenza.Id & " where (Id_Licenza is null) or (Id_Licenza = 0)"
                    If MainDB.EseguiSql(sSQL) = 0 Then
                        ' ListOf_CreaStringaSeparata joins the collected Ids with commas. Ids 3,
                        ' 4, 5, 6 and 9 give "Id In (3,4,5,6,9)".
                        sSQL = "Delete From Parametri Where Id In (" & ListOf_CreaStringaSeparata(IdP, ",") & ")"
                        If MainDB.EseguiSql(sSQL) = 0 Then
                            ' The constraint is added only after every null Id_Licenza has been
                            ' filled, because SET NOT NULL is rejected while any row still holds a
                            ' null.
                            sSQL = "ALTER TABLE MultidialogoFlussi ALTER COLUMN Id_Licenza SET NOT NULL"
                            Return MainDB.EseguiSql(sSQL) = SqlRisultato.srOk
                        Else
                            Return False
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception from the three statements is logged with its message and the
                    ' routine returns False.
                    MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione delle nuove licenze della postalizzazione", "Patch", ex.Message)
                    Return False
                End Try
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Renames the documenti-based Multidialogo tables, columns and sequences to oggetti names.
    ''' This is skipped when the database has just been created. EseguiSql results are not checked,
    ''' so the routine always returns True.
    ''' </summary>
    Public Function PatchAggiornaTabelleMultidialogo(ByRef vsender As Object, ByVal VCheckList As CheckedListBox) As Boolean

        If Not MainInstaller.DBAppenaCreato Then
            Dim sSQL As String

            ' The column is renamed while multidialogodocumenti still has its old name. The table
            ' itself is renamed further down, so moving this statement below that rename would
            ' target a name that no longer exists.
            sSQL = "ALTER TABLE multidialogodocumenti RENAME id_documenti_destinatari  TO id_oggetti_destinatari"
            MainDB.EseguiSql(sSQL, , True, False, False, Nothing, Nothing, True)

            sSQL = "ALTER TABLE multidialogodestinataridocumenti RENAME TO multidialogooggettidestinatari"
            MainDB.EseguiSql(sSQL, , True, True, False)
            ' TabelleEsistenti is updated after each rename so that later existence checks see the
            ' new name and no longer see the old one.
            MainDB.TabelleEsistenti.Remove("multidialogodestinataridocumenti")
            MainDB.TabelleEsistenti.Add("multidialogooggettidestinatari")

            sSQL = "ALTER TABLE multidialogodocumenti RENAME TO multidialogooggetti"
            MainDB.EseguiSql(sSQL, , True, True, False)
            MainDB.TabelleEsistenti.Remove("multidialogodocumenti")
            MainDB.TabelleEsistenti.Add("multidialogooggetti")

            ' multidialogodestinatari keeps its table name; only its column is renamed, to match.
            sSQL = "ALTER TABLE multidialogodestinatari RENAME id_documenti_destinatari  TO id_oggetti_destinatari"
            MainDB.EseguiSql(sSQL, , True, True, False)

            ' The sequences follow the same renaming, and each is swapped in TabelleEsistenti just
            ' like the tables.
            sSQL = "ALTER TABLE seqmultidialogodestinataridocumenti RENAME TO seqmultidialogooggettidestinatari"
            MainDB.EseguiSql(sSQL, , True, True, False)
            MainDB.TabelleEsistenti.Remove("seqmultidialogodestinataridocumenti")
            MainDB.TabelleEsistenti.Add("seqmultidialogooggettidestinatari")

            sSQL = "ALTER TABLE seqmultidialogodocumenti RENAME TO seqmultidialogooggetti"
            MainDB.EseguiSql(sSQL, , True, True, False)
            MainDB.TabelleEsistenti.Remove("seqmultidialogodocumenti")
            MainDB.TabelleEsistenti.Add("seqmultidialogooggetti")

        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets utilizza_sms to 'N' only where it is null.
    ''' </summary>
    Public Function PatchUtilizzaSMSInAnagrafica(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim sSQL As String = "Update anagrafica Set utilizza_sms = 'N' Where utilizza_sms is null"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Sets ignora_contabilizzazione to 'N' only on flows where it is null.
    ''' </summary>
    Public Function PatchMultidialogo_IgnoraContabilizzazioneFlussi(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        Dim sSQL As String = "Update Multidialogoflussi Set ignora_contabilizzazione = 'N' Where ignora_contabilizzazione is null"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Copies the local COnline IncludiSpesePersonali value into the program parameter of
    ''' ModuloOnline, then deletes the local row. When the local parameter is not found, True is
    ''' returned and nothing changes.
    ''' </summary>
    Public Function PatchModuloOnline_InviaSpesePersonali(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        Dim ParametroLocale As CParametroSistema = MainInstaller.GetParametroLocale("COnline", "IncludiSpesePersonali", False, False)
        If AssignedAndSet(ParametroLocale) Then
            Dim Parametro As CParametroSistema = GetParametroProgramma("ModuloOnline", "IncludiSpesePersonali", True)
            Parametro.ValoreBooleano = ParametroLocale.ValoreBooleano
            ' The program parameter is saved before the local row is deleted, so a failed save
            ' leaves the local value in place.
            If Parametro.Persisti(True, True, True) <> SqlRisultato.srOk Then Return False

            'Cancellazione parametro locale
            Dim sSQL As String = "Delete From Parametri Where Id = " & ParametroLocale.Id
            ' EseguiSql returning nonzero and EseguiSql throwing both return False, but only the
            ' exception is logged.
            Try
                If MainDB.EseguiSql(sSQL) <> 0 Then
                    Return False
                End If
            Catch ex As Exception
                MainController.ScriviLog(TipoLog.Errore, "Errore modulo online - invia spese personali ", "Patch", ex.Message)
                Return False
            End Try

        End If
        Return True
    End Function
    ''' <summary>
    ''' Renames the parameter key PART_SeparaConguaglio to PATR_SeparaConguaglio in every group.
    ''' </summary>
    Public Function Patch_FixNomeParametro_PATR_SeparaConguaglio(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim Sql As String = "Update Parametri Set nome_proprieta = 'PATR_SeparaConguaglio' Where nome_proprieta = 'PART_SeparaConguaglio'"
        Return MainDB.ExecuteSqlNow(Nothing, Sql, -1, Nothing) = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Ensures the Allegati domain and its TipiAllegato sub-domain exist, creating each one only
    ''' when its query finds no row, then adds the FT, IMM and DOC entries.
    ''' </summary>
    Public Function PatchCreaCatalogoAllegati(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean

        Dim Lista As New CPerCollection(True, Nothing, MainDB)
        Dim Dominio As CCatalogo
        Dim sSQL As String

        sSQL = "Select * From Catalogo"
        sSQL &= " Where Catalogo.Dominio = 'Catalogo'"
        sSQL &= " And Catalogo.Descrizione = 'Allegati'"
        sSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"

        'lista 
        Lista.CaricaDaQuery(sSQL, True, MainDB, GetType(CCatalogo), , True)
        If Lista.Count = 0 Then
            ' Unlike the SMS catalog routine, a missing domain is created here with short
            ' description "ALL".
            Dominio = New CCatalogo
            Dominio.Dominio = "Catalogo"
            Dominio.SottoDominio = "Tipi_Dominio"
            Dominio.Proteggi = True
            Dominio.Descrizione = "Allegati"
            Dominio.DescrizioneBreve = "ALL"
            Dominio.DescrizionePlurale = "Allegati"
            If Dominio.Persisti <> 0 Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: dominio 'Catalogo'", "Patch")
                Return False
            End If
        Else
            Dominio = Lista(0)
        End If

        'lista
        sSQL = "Select * From Catalogo"
        sSQL &= " Where Catalogo.Dominio = 'Allegati'"
        sSQL &= " And Catalogo.Descrizione = 'TipiAllegato'"
        sSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        Lista.CaricaDaQuery(sSQL, True, MainDB, GetType(CCatalogo), , True)
        If Lista.Count = 0 Then
            Dim Catalogo As New CCatalogo
            ' The sub-domain is linked through the domain's Descrizione, whether that domain was
            ' just created or loaded.
            Catalogo.Dominio = Dominio.Descrizione
            Catalogo.SottoDominio = "Tipi_Sotto_Dominio"
            Catalogo.Proteggi = True
            Catalogo.Descrizione = "TipiAllegato"
            Catalogo.DescrizioneBreve = "TipiAllegato"
            Catalogo.DescrizionePlurale = "TipiAllegato"
            If Catalogo.Persisti <> 0 Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: sottodominio 'TipiAllegato' ", "Patch")
                Return False
            End If
        End If

        ' aggiunge Fattura Elettronica FT
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", "FT", "Fattura", True, Nothing, True, False, "FT")) Then
            ' The entries are added in the order FT, IMM, DOC. A failure stops the routine and
            ' leaves earlier entries in place.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'fatt' ", "Patch")
            Return False
        End If

        ' aggiunge Immagine  IMM
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", "IMM", "Immagine", True, Nothing, True, False, "IMM")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'IMM' ", "Patch")
            Return False
        End If

        ' aggiunge Documento  DOC
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", "DOC", "Documento", True, Nothing, True, False, "DOC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'DOC' ", "Patch")
            Return False
        End If



        Return True

    End Function

    ''' <summary>
    ''' The rename applies only to rows in sotto_gruppo 'Cartelle'; an ImmaginiCondivise key in any
    ''' other sotto_gruppo is left unchanged.
    ''' </summary>
    Public Function Patch_FixNomeParametro_CartellaImmaginiCondivise(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        Dim sSQL As String
        'Sql
        sSQL = "Update Parametri Set nome_proprieta = 'CartellaCondivisa' Where nome_proprieta = 'ImmaginiCondivise' and sotto_gruppo = 'Cartelle'"
        Return MainDB.ExecuteSqlNow(Nothing, sSQL, -1, Nothing) = SqlRisultato.srOk
    End Function
    ''' <summary>
    ''' Loads every CCondominio, copies LinkRappresentanteFiscale into both the 770 and AC links,
    ''' and sets AbilitaAC to True.
    ''' </summary>
    Public Function Patch_InizializzaImpostazioniFiscali2014(ByRef vsender As Object, ByVal VCheckList As CheckedListBox) As Boolean
        Dim Collezione As New CPerCollection(True, Nothing, MainDB)
        Dim Ris As Boolean = True
        Collezione.CaricaElementi(GetType(CCondominio), , True)
        For Each Condominio As CCondominio In Collezione
            Condominio.LinkRappresentanteFiscale770 = Condominio.LinkRappresentanteFiscale
            Condominio.AbilitaAC = True
            Condominio.LinkRappresentanteFiscaleAC = Condominio.LinkRappresentanteFiscale
            ' A failed save does not stop the loop: the remaining condominiums are still saved,
            ' and False is returned at the end if any save failed.
            If Condominio.Persisti() <> SqlRisultato.srOk Then Ris = False
        Next
        Return Ris
    End Function
    ''' <summary>
    ''' The deadline parameter is created if needed and overwritten with the fixed date literal
    ''' below, whatever value it held before.
    ''' </summary>
    Public Function Patch_ImpostaScadenza770_2014(ByRef vsender As Object, ByVal VCheckList As CheckedListBox) As Boolean
        Dim Parametro As CParametroSistema = GetParametroProgramma("770 Entratel", "Data_Scadenza_770", True)
        Parametro.ValoreData = #7/31/2014#
        Return Parametro.Persisti() = SqlRisultato.srOk
    End Function
    ''' <summary>
    ''' Renames an F24 catalog sub-domain and its definition row, removes a PATCH-group parameter
    ''' row, then runs PatchCreaCatalogoF24 through EseguiPatch. Results are not checked, so the
    ''' routine always returns True.
    ''' </summary>
    Public Function PatchFixCatalogoRaggruppamentiCreazioneF24(ByRef vsender As Object, ByVal vChecklist As CheckedListBox) As Boolean
        Dim sSQL As String
        'Sql
        sSQL = "Update Catalogo"
        sSQL &= " Set Sotto_Dominio = 'RaggruppamentoCreazioneF24Erario'"
        sSQL &= " Where (Dominio = 'F24')"
        sSQL &= " And (Sotto_dominio = 'RaggruppamentoCreazioneErario')"
        ' This moves the entries to the new sub-domain name first. The definition row is renamed
        ' next and is matched by its old Valore and Descrizione, so a second run finds nothing to
        ' change.
        MainDB.EseguiSql(sSQL, , True, True, False, Nothing, Nothing, True)

        sSQL = "Update Catalogo"
        sSQL &= " Set Descrizione = 'RaggruppamentoCreazioneF24Erario',"
        sSQL &= " Descrizione_Breve = 'RaggruppamentoCreazioneF24Erario',"
        sSQL &= " Descrizione_Plurale = 'RaggruppamentoCreazioneF24Erario',"
        sSQL &= " Sys_Long_Desc = 'RaggruppamentoCreazioneF24Erario',"
        sSQL &= " Sys_Short_Desc = 'RaggruppamentoCreazioneF24Erario',"
        sSQL &= " Valore = 'RaggruppamentoCreazioneF24Erario'"
        sSQL &= " Where (Dominio = 'F24')"
        sSQL &= " And (Sotto_dominio = 'Tipi_Sotto_Dominio')"
        sSQL &= " And (Valore = 'RaggruppamentoCreazioneF24')"
        sSQL &= " And (Descrizione = 'RaggruppamentoCreazioneErario')"
        MainDB.EseguiSql(sSQL, , True, True, False, Nothing, Nothing, True)

        ' The PATCH-group row whose sotto_gruppo is PatchCreaCatalogoF24 is deleted before
        ' EseguiPatch is called with that routine.
        sSQL = "Delete From Parametri Where Gruppo = 'PATCH' and sotto_gruppo = 'PatchCreaCatalogoF24'"
        MainDB.EseguiSql(sSQL, , True, True)

        EseguiPatch(vsender, Nothing, Nothing, Nothing, True, True, AddressOf PatchCreaCatalogoF24, "Fiscali", "Installer", "F24", "Inizializza catalogo")

        Return True
    End Function

End Module
