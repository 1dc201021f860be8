' Schema and catalog patch steps, each a Boolean function that takes a sender and a
' CheckedListBox, which the shown bodies never read. Most steps pass a new entity instance to
' MainDB.CostruisciMetadati. The others create global catalog entries through
' CatalogoGlobale_Crea, flag existing entries obsolete and save them, or run SQL updates through
' MainDB.EseguiSql. The two TipoSpesaCertificazioneStraordinaria steps depend on each other.
' PatchAggiungiTipoIntervento_2021 flags the letter codes obsolete and creates the numbered
' entries, and PatchCLPC_AggiornaTipoTipoIntervento2021 then moves 2020 registrations from the
' obsolete entries to numbered ones, so it has to run afterwards.
Imports System.Windows.Forms
Imports GeCoGestioneFatture
Imports Ionic.Zip
Imports itextsharp.text.pdf
Imports MessaggiTrayGeco
Imports MSControls
Imports xExcel
Imports xNet
Imports zxing
Imports System.Data.SqlClient

Partial Public Module mMSPatch

    ''' <summary>
    ''' Flags the listed letter codes obsolete in the TipoSpesaCertificazioneStraordinaria
    ''' collection, then creates the numbered entries from 01 to 25 and from 28 to 30. A failure at
    ''' any step only sets errore, so the remaining entries are still processed, and the function
    ''' returns False at the end if anything failed.
    ''' </summary>
    Function PatchAggiungiTipoIntervento_2021(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        ' Codes to retire. List.Contains compares them with Catalogo.Valore using default string
        ' equality, so the match is exact and case-sensitive.
        Dim listaCodiciObsoleti As New List(Of String)
        listaCodiciObsoleti.Add("A")
        listaCodiciObsoleti.Add("B")
        listaCodiciObsoleti.Add("C")
        listaCodiciObsoleti.Add("D")
        listaCodiciObsoleti.Add("E")
        listaCodiciObsoleti.Add("F")
        listaCodiciObsoleti.Add("G")
        listaCodiciObsoleti.Add("H")
        listaCodiciObsoleti.Add("I")
        listaCodiciObsoleti.Add("L")
        listaCodiciObsoleti.Add("M")
        listaCodiciObsoleti.Add("N")
        listaCodiciObsoleti.Add("O")
        listaCodiciObsoleti.Add("P")
        listaCodiciObsoleti.Add("Q")
        listaCodiciObsoleti.Add("R")
        listaCodiciObsoleti.Add("S")
        listaCodiciObsoleti.Add("T")
        listaCodiciObsoleti.Add("U")
        listaCodiciObsoleti.Add("V")
        listaCodiciObsoleti.Add("Z")
        listaCodiciObsoleti.Add("FACC90")

        Dim CollectionCatalogo As CPerCollection
        Dim Catalogo As CCatalogo
        Dim errore = False

        CollectionCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
        For Each Catalogo In CollectionCatalogo
            ' Entries that are already obsolete are skipped, so a second run of the patch does not
            ' save them again.
            If listaCodiciObsoleti.Contains(Catalogo.Valore) AndAlso Not Catalogo.IsObsoleto Then
                Catalogo.SetObsoleto(True)
                ' The entry is saved only when SetObsoleto actually changed its state; an
                ' unchanged entry is not persisted.
                If Catalogo.State <> PerState.psNoModificato Then
                    Dim esito = Catalogo.Persisti(True, True, False, Nothing, False, True, True)
                    ' Any result other than PERESULTOK counts as a failure, but the loop goes on
                    ' with the next entry.
                    If esito <> BelteDexGeneric.PerResult.PERESULTOK Then
                        errore = True
                    End If
                End If
            End If
        Next

        ' Each creation is checked with Assigned, and a failed one sets errore without stopping
        ' the following calls. The eighth argument repeats the code's number without the leading
        ' zero, for example "01" with "1" and "10" with "10".
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "01", "Intervento di isolamento termico delle superfici opache verticali, orizzontali e inclinate che interessano l'involucro dell'edificio con un'incidenza superiore al 25%", True, Nothing, True, False, "1", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "02", "Intervento per la sostituzione degli impianti di climatizzazione invernale esistenti", True, Nothing, True, False, "2", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "03", "Intervento di riqualificazione energetica su edificio esistente", True, Nothing, True, False, "3", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "04", "Intervento su involucro di edificio esistente (tranne l’acquisto e posa in opera di finestre comprensive di infissi)", True, Nothing, True, False, "4", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "05", "Interventi di acquisto e posa in opera di finestre comprensive di infissi", True, Nothing, True, False, "5", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "06", "Intervento di sostituzione di impianti di climatizzazione invernale con caldaie a condensazione >= classe A", True, Nothing, True, False, "6", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "07", "Intervento di sostituzione di impianti di climatizzazione invernale con caldaie a condensazione >= classe A + sistemi di termoregolazione o con generatori ibridi o con pompe di calore; intervento di sostituzione di scaldacqua", True, Nothing, True, False, "7", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "08", "Intervento di installazione di pannelli solari/collettori solari", True, Nothing, True, False, "8", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "09", "Acquisto e posa in opera di schermature solari", True, Nothing, True, False, "9", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "10", "Acquisto e posa in opera di impianti di climatizzazione invernale a biomasse combustibili", True, Nothing, True, False, "10", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "11", "Acquisto e posa in opera di sistemi di microcogenerazione in sostituzione di impianti esistenti", True, Nothing, True, False, "11", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "12", "Acquisto, installazione e messa in opera di dispositivi multimediali per controllo da remoto (Sistemi building automation)", True, Nothing, True, False, "12", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "13", "Intervento antisismico in zona sismica 1, 2 e 3", True, Nothing, True, False, "13", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "14", "Intervento antisismico da cui deriva una riduzione del rischio sismico che determini il passaggio a una classe di rischio inferiore", True, Nothing, True, False, "14", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "15", "Intervento antisismico da cui deriva una riduzione del rischio sismico che determini il passaggio a due classi di rischio inferiori", True, Nothing, True, False, "15", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "16", "Intervento per il conseguimento di risparmi energetici, con particolare riguardo all’installazione di impianti basati sull’impiego delle fonti rinnovabili di energia", True, Nothing, True, False, "16", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "17", "Intervento di manutenzione ordinaria , straordinaria, restauro e recupero conservativo o ristrutturazione edilizia", True, Nothing, True, False, "17", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "18", "Intervento di recupero o restauro della facciata degli edifici esistenti", True, Nothing, True, False, "18", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "19", "Intervento per l’installazione di impianti solari fotovoltaici connessi alla rete elettrica su edifici", True, Nothing, True, False, "19", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "20", "Intervento per l’installazione contestuale o successiva di sistemi di accumulo integrati negli impianti solari", True, Nothing, True, False, "20", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "21", "Intervento per l’installazione di colonnine per la ricarica di veicoli elettrici negli edifici", True, Nothing, True, False, "21", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "22", "Intervento di efficienza energetica di isolamento che interessa l’involucro dell’edificio con un incidenza superioreal 25% della superficie", True, Nothing, True, False, "22", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "23", "Intervento di efficienza energetica finalizzato a migliorare la prestazione energetica invernale ed estiva e checonsegua almeno la qualità media di cui al decreto del MISE 26 giugno 2015", True, Nothing, True, False, "23", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "24", "Intervento combinato antisismico e di riqualificazione energetica (passaggio a una classe di rischio inferiore)", True, Nothing, True, False, "24", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "25", "Intervento combinato antisismico e di riqualificazione energetica (passaggio a due classi di rischio inferiori)", True, Nothing, True, False, "25", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "28", "Intervento di recupero del patrimonio edilizio (tranne gli interventi identificati dai codici 16 e 17)", True, Nothing, True, False, "28", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "29", "Arredo degli immobili ristrutturati", True, Nothing, True, False, "29", "", 0, True)) Then errore = True
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "30", "Bonus verde", True, Nothing, True, False, "30", "", 0, True)) Then errore = True

        ' In a debug session execution halts here after any failure so it can be inspected; in a
        ' normal run only the return value reports it.
        If MainController.IsDebugging Then
            If errore Then
                Stop
            End If
        End If
        Return Not errore
    End Function

    ''' <summary>
    ''' Does no work and reports success unconditionally.
    ''' </summary>
    Function PatchNuoviCampiV228_7(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Builds metadata from a new, empty CFatturaStudio_Dettaglio instance. The step returns True
    ''' whatever happens inside CostruisciMetadati, because its result is never read.
    ''' </summary>
    Function PatchNuoviCampiV228_8(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CFatturaStudio_Dettaglio

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Creates the EDIL and RISP entries of the TipoIntervento18 catalog. On the first failed
    ''' creation it logs the error and leaves through Exit Function. Because no return value was
    ''' set, that returns the Boolean default False, and the Errore assignment before it has no
    ''' effect on the result.
    ''' </summary>
    Public Function Patch_CLPC_TipologiaIntervento18(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Errore As Boolean

        Dim Sql As String

        ' Sql holds the catalog collection name here, not an SQL statement, and is also reused in
        ' the log text.
        Sql = "TipoIntervento18"

        If Not Assigned(CatalogoGlobale_Crea(Sql, "EDIL", "Ristrutturazione edilizia", True, Nothing, True, False, "1", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Sql & ": '" & "1" & "' ", "Patch", "", Nothing)
            Errore = False
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea(Sql, "RISP", "Risparmio energetico", True, Nothing, True, False, "2", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Sql & ": '" & "2" & "' ", "Patch", "", Nothing)
            Errore = False
            Exit Function
        End If

        ' Reached only when both creations succeeded, so the function returns True.
        Errore = True

        Return Errore

    End Function

    ''' <summary>
    ''' Flags the natura esenzione codes N2, N3 and N6 obsolete in NaturaEsenzioneIVA, with the same
    ''' skip and save rules as PatchAggiungiTipoIntervento_2021. Failures set errore without
    ''' stopping the loop, and unlike that function this one never halts a debug session.
    ''' </summary>
    Function PatchRendiObsoletaNaturaEsenzione2020(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim listaCodiciObsoleti As New List(Of String)
        listaCodiciObsoleti.Add("N2")
        listaCodiciObsoleti.Add("N3")
        listaCodiciObsoleti.Add("N6")

        Dim CollectionCatalogo As CPerCollection
        Dim Catalogo As CCatalogo
        Dim errore = False

        CollectionCatalogo = MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA")
        For Each Catalogo In CollectionCatalogo
            If listaCodiciObsoleti.Contains(Catalogo.Valore) AndAlso Not Catalogo.IsObsoleto Then
                Catalogo.SetObsoleto(True)
                If Catalogo.State <> PerState.psNoModificato Then

                    Dim esito = Catalogo.Persisti(True, True, False, Nothing, False, True, True)
                    If esito <> BelteDexGeneric.PerResult.PERESULTOK Then
                        errore = True
                    End If
                End If
            End If
        Next

        Return Not errore
    End Function

    ''' <summary>
    ''' Builds metadata from a new CRegistrazioneContabile_Pagamento instance and reports True
    ''' without checking the outcome.
    ''' </summary>
    Function PatchNuoviCampiV228_9(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CRegistrazioneContabile_Pagamento

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Same pattern for CFattura: metadata is built from a fresh instance and the step reports True
    ''' unconditionally.
    ''' </summary>
    Function PatchNuoviCampiV228_10(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CFattura

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Same pattern for CRegistrazioneContabile; the step does nothing else.
    ''' </summary>
    Function PatchNuoviCampiV228_11(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CRegistrazioneContabile

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Fills a missing regime fiscale on invoices from the anagrafica row that
    ''' fatture.id_anagrafica points to. The UPDATE ... FROM join form is SQL Server syntax. Only
    ''' rows whose id_regime_fiscale is still null are touched, so values already set are kept. An
    ''' invoice whose anagrafica also has a null regime stays null.
    ''' </summary>
    Function PatchAggiornaRegimeFiscaleFatturaStudio(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Sql As String

        Sql = "UPDATE fatture"
        Sql = Sql & " SET id_regime_fiscale = anagrafica.id_regime_fiscale"
        Sql = Sql & " from anagrafica"
        Sql = Sql & " WHERE(fatture.id_anagrafica = anagrafica.id)"
        Sql = Sql & " and (fatture.id_regime_fiscale is null)"

        Return MainDB.EseguiSql(Sql, "", True, True, False, Nothing, Nothing, True, "") = SqlRisultato.srOk

    End Function

    ''' <summary>
    ''' Moves 2020 registrations off the obsolete letter entries of
    ''' TipoSpesaCertificazioneStraordinaria onto their numbered replacements, with one UPDATE per
    ''' mapped letter. Only entries flagged obsolete are considered, so it depends on
    ''' PatchAggiungiTipoIntervento_2021 having already flagged them and created the targets.
    ''' </summary>
    Public Function PatchCLPC_AggiornaTipoTipoIntervento2021(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Errore As Boolean

        Dim CollectionTipoIntervento As CPerCollection
        Dim CatalogoTipoIntervento As CCatalogo

        Dim CatalogoTipoInterventoNuovo As CCatalogo

        Dim ValoreNuovo As String

        Errore = False

        CollectionTipoIntervento = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")

        For Each CatalogoTipoIntervento In CollectionTipoIntervento

            If CatalogoTipoIntervento.IsObsoleto Then

                ValoreNuovo = ""

                ' Maps each retired letter to the Valore of its replacement, for example T to 5
                ' and FACC90 to 18. The letters A, F, M, N and U have no case, so they fall to
                ' Case Else and their registrations are left unchanged.
                Select Case CatalogoTipoIntervento.Valore

                    Case "B"
                        ValoreNuovo = "29"

                    Case "C"
                        ValoreNuovo = "3"

                    Case "D"
                        ValoreNuovo = "4"

                    Case "E"
                        ValoreNuovo = "8"

                    Case "G"
                        ValoreNuovo = "9"

                    Case "H"
                        ValoreNuovo = "10"

                    Case "I"
                        ValoreNuovo = "12"

                    Case "L"
                        ValoreNuovo = "13"

                    Case "O"
                        ValoreNuovo = "14"

                    Case "P"
                        ValoreNuovo = "15"

                    Case "Q"
                        ValoreNuovo = "24"

                    Case "R"
                        ValoreNuovo = "25"

                    Case "S"
                        ValoreNuovo = "30"

                    Case "T"
                        ValoreNuovo = "5"

                    Case "V"
                        ValoreNuovo = "11"

                    Case "Z"
                        ValoreNuovo = "16"

                    Case "FACC90"
                        ValoreNuovo = "18"

                    Case Else
                        ' Nulla da fare

                End Select

                If ValoreNuovo <> "" Then

                    ' Looks up the replacement by Valore in the same collection. The target values
                    ' have no leading zeros, in the same form as the eighth argument used when the
                    ' numbered entries were created.
                    CatalogoTipoInterventoNuovo = CollectionTipoIntervento.TrovaIlPrimoDalValoreDelCampo("Valore", ValoreNuovo, False, "", False, "")

                    ' When no replacement is found, this entry is skipped without setting Errore;
                    ' execution halts only in a debug session.
                    If CatalogoTipoInterventoNuovo Is Nothing Then
                        If MainController.IsDebugging Then
                            Stop
                        End If
                    Else


                        Dim SqlRegistrazioni As String

                        ' Subquery of the ids of registrations that still point at the obsolete
                        ' entry and are tied to 2020, either through the year of a linked payment
                        ' date or through Anno_CLPC. The left join keeps registrations with no
                        ' payments, so those can still match on Anno_CLPC alone. Distinct removes
                        ' the repeats produced by registrations with several payments.
                        SqlRegistrazioni = "(Select distinct registrazionicontabili.id"
                        SqlRegistrazioni = SqlRegistrazioni & " from registrazionicontabili left join registrazionicontabilipagamenti on registrazionicontabilipagamenti.id_registrazione_contabile = registrazionicontabili.id"
                        SqlRegistrazioni = SqlRegistrazioni & " Where (registrazionicontabili.Id_Tipo_Certificazione_Straordinaria = " & CatalogoTipoIntervento.Id & ")"
                        SqlRegistrazioni = SqlRegistrazioni & " And ("
                        ' MainDB.SqlYear supplies the year expression for the payment date, and
                        ' the year 2020 is concatenated into the statement as a literal.
                        SqlRegistrazioni = SqlRegistrazioni & " (" & MainDB.SqlYear("registrazionicontabilipagamenti.data") & " = " & 2020 & ") " & " Or " & "(registrazionicontabili.Anno_CLPC = " & 2020 & ")"
                        SqlRegistrazioni = SqlRegistrazioni & ")"
                        SqlRegistrazioni = SqlRegistrazioni & ")"

                        Dim Sql As String

                        ' The new entry's Id replaces the old one on every registration selected
                        ' by the subquery; the subquery is filtered by the old entry's Id.
                        Sql = "update registrazionicontabili set Id_Tipo_Certificazione_Straordinaria = " & CatalogoTipoInterventoNuovo.Id
                        Sql = Sql & " Where registrazionicontabili.id in " & SqlRegistrazioni

                        ' A failed update sets Errore, but the loop continues with the remaining
                        ' obsolete entries; execution halts only in a debug session.
                        If MainDB.EseguiSql(Sql, "", True, True, False, Nothing, Nothing, True, "") <> SqlRisultato.srOk Then
                            If MainController.IsDebugging Then
                                Stop
                            End If
                            Errore = True
                        End If

                    End If

                End If

            End If

        Next

        Return Not Errore

    End Function

    ''' <summary>
    ''' Creates the three CLPC_TipoCessionario entries FOR, ALT and ASS in that order. Like
    ''' Patch_CLPC_TipologiaIntervento18, it stops at the first failed creation, logs it and returns
    ''' False through Exit Function, and any entries created before the failure are left in place.
    ''' </summary>
    Function PatchCreaTipoCessionarioCLPC(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Errore As Boolean

        Dim Sql As String

        Sql = "CLPC_TipoCessionario"

        If Not Assigned(CatalogoGlobale_Crea(Sql, "FOR", "Fornitore di beni e servizi necessari alla realizzazione dell'intervento", True, Nothing, True, False, "1", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Sql & ": '" & "1" & "' ", "Patch", "", Nothing)
            Errore = False
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea(Sql, "ALT", "Altro soggetto privato, compresi istituti di credito e altri intermediari finanziari", True, Nothing, True, False, "2", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Sql & ": '" & "2" & "' ", "Patch", "", Nothing)
            Errore = False
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea(Sql, "ASS", "Impresa di assicurazione con contestuale stiplula di una polizza", True, Nothing, True, False, "3", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Sql & " '" & "3" & "' ", "Patch", "", Nothing)
            Errore = False
            Exit Function
        End If

        ' Reached only after all three creations succeeded.
        Errore = True

        Return Errore

    End Function

    ''' <summary>
    ''' Builds metadata in sequence for CCLPC_DettaglioPersonale, CCIR_Comunicazione and
    ''' CCIR_Comunicazione_Dettaglio, each from a new instance. None of the results is checked, and
    ''' the step reports True.
    ''' </summary>
    Function PatchNuoviCampiV228_12(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CCLPC_DettaglioPersonale

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Dim obj2 As New CCIR_Comunicazione

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj2)

        Dim obj3 As New CCIR_Comunicazione_Dettaglio

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj3)

        Return True

    End Function

    ''' <summary>
    ''' Builds metadata from a new CContoCorrente instance and reports True without checking the
    ''' outcome.
    ''' </summary>
    Function PatchNuoviCampiV228_13(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CContoCorrente

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the CCondominio metadata first, then copies CF_IntermediarioCLPC into
    ''' CF_IntermediarioCIR on the condomini rows where CF_IntermediarioCIR is null, so values
    ''' already entered are kept. The outcome of EseguiSql is not checked, and the step returns True
    ''' either way.
    ''' </summary>
    Function PatchNuoviCampiV228_14(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CCondominio

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Dim Sql As String

        Sql = "update condomini set CF_IntermediarioCIR = CF_IntermediarioCLPC"
        Sql = Sql & " Where CF_IntermediarioCIR is null"

        MainDB.EseguiSql(Sql, "", True, True, False, Nothing, Nothing, True, "")

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the CCIR_Comunicazione metadata again from a fresh instance; it is the same call
    ''' that PatchNuoviCampiV228_12 makes for this type.
    ''' </summary>
    Function PatchNuoviCampiV228_15(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CCIR_Comunicazione

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

    ''' <summary>
    ''' Builds metadata from a new CGestoreServizi_Servizio instance and reports True without
    ''' checking the outcome.
    ''' </summary>
    Function PatchNuoviCampiV228_16(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim obj As New CGestoreServizi_Servizio

        MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, obj)

        Return True

    End Function

End Module
