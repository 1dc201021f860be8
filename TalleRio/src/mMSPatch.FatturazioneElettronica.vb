' Seeds the lookup catalogs used for electronic invoicing, then back-fills existing master records
' and invoice lines so they point at them. One function does everything in a fixed order. For each
' of five catalog families it finds or creates the 'Tipi_Sotto_Dominio' header row in Catalogo,
' then adds each coded entry through CatalogoGlobale_Crea. Afterwards it runs set-based SQL
' updates on anagrafica and FattureStudioDettagli, and finally walks the withholding-tax subjects
' one by one. The updates look the new entries up by code through MainDB's global collections, so
' they must run after the seeding steps. Any failed creation is logged under 'Patch' and ends the
' function with False.
Imports MessaggiTrayGeco
Imports TBSOcr
Imports MSAdoDbLib

Imports MSBarcodeFramework

Imports TMaxLabCommon
Imports TMaxLabCommon.FunzioniGlobaliFramework
Imports CrystalDecisions.CrystalReports.Engine

Imports CrystalDecisions.Shared

Imports GecoWebScraping
Imports OergElettra3

Partial Public Module mMSPatch

#Region "    Funzioni che permettono di passare da una organizzazione con CAF a una senza CAF"

    ''' <summary>
    ''' Returns True only when every step completes; each early Exit Function leaves the result
    ''' unset, so the caller receives False. Catalog entries are created before any update resolves
    ''' their Id, and that order must be kept. Headers are looked up before being created, and the
    ''' SQL updates only fill columns that are still null, so running the patch again does not
    ''' overwrite values that are already set. The withholding-type loop at the end is the
    ''' exception: it reassigns the link on every record it validates.
    ''' </summary>
    Public Function PatchAggiornaDatiPerFatturazioneElettronica(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim istruzioneSql As String
        Dim Stringa As String

        ' Holds the sub-domain header of the family being seeded, and later the catalog entry
        ' whose Id is written by each SQL update.
        Dim cat As CCatalogo
        ' Holds the TipiCategorie entry for each professional category in turn; it is reassigned
        ' before every category block.
        Dim ClatSuccessivo As CCatalogo
        Dim Collezione As CPerCollection
        Dim Anag As CAnagrafica
        Dim ListaAnagrafica As CPerCollection
        ' Receives the result of Persisti; the checks below treat any nonzero value as a failed
        ' save.
        Dim Esito As Long
        Dim ClRT01 As CCatalogo
        Dim ClRT02 As CCatalogo
        ' Progress window; stays Nothing unless more than 30 records are processed, and every
        ' later use tests for Nothing first.
        Dim Atteda As CProgressoOperazione
        ' Running count of processed records, passed to the progress window as its current
        ' position.
        Dim ContaProgress As Integer

        ' Looks for the header row that registers RegimeFiscale as a sub-domain. Rows in domain
        ' 'Catalogo' with sub-domain 'Tipi_Sotto_Dominio' describe the other sub-domains and are
        ' matched here by Descrizione.
        istruzioneSql = "Select * From Catalogo"

        istruzioneSql = istruzioneSql + " Where Catalogo.Dominio = 'Catalogo'"
        istruzioneSql = istruzioneSql + " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        istruzioneSql = istruzioneSql + " And Catalogo.Descrizione = 'RegimeFiscale'"

        ' A fresh typed collection is built for each lookup, so rows from an earlier query never
        ' enter the count test below.
        Collezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        ' Loads the matching rows from MainDB as CCatalogo objects; Count then decides between
        ' reusing a header and creating one.
        Collezione.CaricaDaQuery(istruzioneSql, True, MainDB, GetType(CCatalogo), "", True)

        ' No header yet: one is built and marked protected. All three description fields carry the
        ' sub-domain name, so later queries on Descrizione find it.
        If Collezione.Count = 0 Then
            cat = New CCatalogo
            cat.Dominio = "Catalogo"
            cat.SottoDominio = "Tipi_Sotto_Dominio"

            cat.Proteggi = True

            cat.Descrizione = "RegimeFiscale"
            cat.DescrizioneBreve = "RegimeFiscale"
            cat.DescrizionePlurale = "RegimeFiscale"

            ' Esito is a Long, and the If below converts it to Boolean. A result of 0 therefore
            ' counts as success and any other value as failure.
            Esito = cat.Persisti(True, True, False, Nothing, False, True, True)

            If Esito Then

                Stringa = "Errore nella creazione del catalogo Catalogo: sottodominio '" & cat.Descrizione & "' "
                MainController.ScriviLog(TipoLog.Errore, Stringa, "Patch", "", Nothing)

                ' Stopping here skips every entry of this family and all later steps, and the
                ' function result stays False.
                Exit Function

            End If

        Else

            ' If several header rows match, the first one loaded is used; afterwards only its
            ' Descrizione is read.
            cat = Collezione(0)

        End If

        ' Stringa is reused as the catalog name in the error messages for the entries that follow.
        Stringa = cat.Descrizione

        ' Each entry passes its code both as the value and as the eighth argument. A Nothing
        ' result means creation failed; it is logged with the code and the function aborts.
        ' Entries are created in order, so a failure at RF05 keeps RF01, RF02 and RF04 but never
        ' creates RF06 onward.
        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF01", "Ordinario", True, Nothing, True, False, "RF01", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF01""", "Patch", "", Nothing)

            Exit Function

        End If

        ' This list has no call for RF03, so the sequence goes straight from RF02 to RF04.
        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF02", "Contribuenti minimi (art. 1, c.96-117, L.244/2007)", True, Nothing, True, False, "RF02", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF02""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF04", "Agricoltura e attività connesse e pesca (artt. 34 e 34-bis, D.P.R. 633/1972)", True, Nothing, True, False, "RF04", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF04""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF05", "Vendita sali e tabacchi (art. 74, c.1, D.P.R. 633/1972)", True, Nothing, True, False, "RF05", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF05""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF06", "Commercio dei fiammiferi (art. 74, c.1, D.P.R. 633/1972)", True, Nothing, True, False, "RF06", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF06""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF07", "Editoria (art. 74, c.1, D.P.R. 633/1972)", True, Nothing, True, False, "RF07", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF07""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF08", "Gestione di servizi di telefonia pubblica (art. 74, c.1, D.P.R. 633/1972)", True, Nothing, True, False, "RF08", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF08""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF09", "Rivendita di documenti di trasporto pubblico e di sosta (art. 74, c.1, D.P.R. 633/1972)", True, Nothing, True, False, "RF09", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF09""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF10", "Intrattenimenti, giochi e altre attività (D.P.R. n. 640/72, art. 74, c.6, D.P.R. 633/1972)", True, Nothing, True, False, "RF10", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF10""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF11", "Agenzie di viaggi e turismo (art. 74-ter, D.P.R. 633/1972)", True, Nothing, True, False, "RF11", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF11""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF12", "Agriturismo (art. 5, c.2, L. 413/1991)", True, Nothing, True, False, "RF12", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF12""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF13", "Vendite a domicilio (art. 25-bis, c.6, D.P.R. 600/1973)", True, Nothing, True, False, "RF13", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF13""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF14", "Rivendita di beni usati, di oggetti d’arte, d'antiquariato o da collezione (art. 36, D.L. 41/1995)", True, Nothing, True, False, "RF14", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF14""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF15", "Agenzie di vendite all’asta di oggetti d’arte, antiquariato o da collezione (art. 40-bis, D.L. 41/1995)", True, Nothing, True, False, "RF15", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF15""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF16", "IVA per cassa P.A. (art. 6, c.5, D.P.R. 633/1972)", True, Nothing, True, False, "RF16", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF16""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF17", "IVA per cassa (art. 32-bis, D.L. 83/2012)", True, Nothing, True, False, "RF17", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF17""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF18", "Altro", True, Nothing, True, False, "RF18", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF18""", "Patch", "", Nothing)

            Exit Function

        End If

        ' RF19 is the last regime entry. After it, the same header-then-entries sequence repeats
        ' for the withholding-tax types.
        If Not Assigned(CatalogoGlobale_Crea("RegimeFiscale", "RF19", "Forfettario (art.1, c. 54-89, L. 190/2014)", True, Nothing, True, False, "RF19", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RF19""", "Patch", "", Nothing)

            Exit Function

        End If

        '*** Catalogo TipoRitenutaAcconto
        istruzioneSql = "Select * From Catalogo"

        ' Same header query as for RegimeFiscale, now matching Descrizione 'TipoRitenutaAcconto';
        ' the header logic below mirrors the earlier block.
        istruzioneSql = istruzioneSql + " Where Catalogo.Dominio = 'Catalogo'"
        istruzioneSql = istruzioneSql + " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        istruzioneSql = istruzioneSql + " And Catalogo.Descrizione = 'TipoRitenutaAcconto'"

        Collezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        Collezione.CaricaDaQuery(istruzioneSql, True, MainDB, GetType(CCatalogo), "", True)

        If Collezione.Count = 0 Then
            cat = New CCatalogo
            cat.Dominio = "Catalogo"
            cat.SottoDominio = "Tipi_Sotto_Dominio"

            cat.Proteggi = True

            cat.Descrizione = "TipoRitenutaAcconto"
            cat.DescrizioneBreve = "TipoRitenutaAcconto"
            cat.DescrizionePlurale = "TipoRitenutaAcconto"

            ' Same save rule: a nonzero Esito logs the header name and returns False before any RT
            ' entry is attempted.
            Esito = cat.Persisti(True, True, False, Nothing, False, True, True)

            If Esito Then

                Stringa = "Errore nella creazione del catalogo Catalogo: sottodominio '" & cat.Descrizione & "' "
                MainController.ScriviLog(TipoLog.Errore, Stringa, "Patch", "", Nothing)

                Exit Function

            End If

        Else

            cat = Collezione(0)

        End If

        ' From here on, Stringa names the withholding-type header in error messages.
        Stringa = cat.Descrizione

        ' The loop at the end of the function assigns RT01 to subjects with a valid codice
        ' fiscale, so this entry must exist before that loop runs.
        If Not Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT01", "Ritenuta persone fisiche", True, Nothing, True, False, "RT01", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RT01""", "Patch", "", Nothing)

            Exit Function

        End If

        ' RT02 is the fallback for subjects whose codice fiscale fails validation but whose
        ' partita IVA passes.
        If Not Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT02", "Ritenuta persone giuridiche", True, Nothing, True, False, "RT02", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""RT02""", "Patch", "", Nothing)

            Exit Function

        End If

        '*** Catalogo TipoCassaPrevidenziale
        istruzioneSql = "Select * From Catalogo"

        ' Third family: the social-security fund types, checked and created with the same header
        ' routine.
        istruzioneSql = istruzioneSql + " Where Catalogo.Dominio = 'Catalogo'"
        istruzioneSql = istruzioneSql + " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        istruzioneSql = istruzioneSql + " And Catalogo.Descrizione = 'TipoCassaPrevidenziale'"

        Collezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        Collezione.CaricaDaQuery(istruzioneSql, True, MainDB, GetType(CCatalogo), "", True)

        If Collezione.Count = 0 Then
            cat = New CCatalogo
            cat.Dominio = "Catalogo"
            cat.SottoDominio = "Tipi_Sotto_Dominio"

            cat.Proteggi = True

            cat.Descrizione = "TipoCassaPrevidenziale"
            cat.DescrizioneBreve = "TipoCassaPrevidenziale"
            cat.DescrizionePlurale = "TipoCassaPrevidenziale"

            Esito = cat.Persisti(True, True, False, Nothing, False, True, True)

            If Esito Then

                Stringa = "Errore nella creazione del catalogo Catalogo: sottodominio '" & cat.Descrizione & "' "
                MainController.ScriviLog(TipoLog.Errore, Stringa, "Patch", "", Nothing)

                Exit Function

            End If

        Else

            cat = Collezione(0)

        End If

        Stringa = cat.Descrizione

        ' Records in the 'avv' category with Rit_Prev_Cassa_Professionale = 'S' later receive
        ' TC01.
        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC01", "Cassa Nazionale Previdenza e Assistenza Avvocati e Procuratori Legali", True, Nothing, True, False, "TC01", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC01""", "Patch", "", Nothing)

            Exit Function

        End If

        ' Records in the 'COMM' category with a professional fund later receive TC02.
        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC02", "Cassa Previdenza Dottori Commercialisti", True, Nothing, True, False, "TC02", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC02""", "Patch", "", Nothing)

            Exit Function

        End If

        ' Records in the 'geom' category with a professional fund later receive TC03.
        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC03", "Cassa Previdenza e Assistenza Geometri", True, Nothing, True, False, "TC03", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC03""", "Patch", "", Nothing)

            Exit Function

        End If

        ' TC04 is later shared by two categories, 'ing' and 'arch'.
        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC04", "Cassa Nazionale Previdenza e Assistenza Ingegneri e Architetti Liberi Professionisti", True, Nothing, True, False, "TC04", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC04""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC05", "Cassa Nazionale del Notariato", True, Nothing, True, False, "TC05", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC05""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC06", "Cassa Nazionale Previdenza e Assistenza Ragionieri e Periti Commerciali", True, Nothing, True, False, "TC06", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC06""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC07", "Ente Nazionale Assistenza Agenti e Rappresentanti di Commercio (ENASARCO)", True, Nothing, True, False, "TC07", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC07""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC08", "Ente Nazionale Previdenza e Assistenza Consulenti del Lavoro (ENPACL)", True, Nothing, True, False, "TC08", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC08""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC09", "Ente Nazionale Previdenza e Assistenza Medici (ENPAM)", True, Nothing, True, False, "TC09", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC09""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC10", "Ente Nazionale Previdenza e Assistenza Farmacisti (ENPAF)", True, Nothing, True, False, "TC10", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC10""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC11", "Ente Nazionale Previdenza e Assistenza Veterinari (ENPAV)", True, Nothing, True, False, "TC11", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC11""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC12", "Ente Nazionale Previdenza e Assistenza Impiegati dell'Agricoltura (ENPAIA)", True, Nothing, True, False, "TC12", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC12""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC13", "Fondo Previdenza Impiegati Imprese di Spedizione e Agenzie Marittime", True, Nothing, True, False, "TC13", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC13""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC14", "Istituto Nazionale Previdenza Giornalisti Italiani (INPGI)", True, Nothing, True, False, "TC14", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC14""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC15", "Opera Nazionale Assistenza Orfani Sanitari Italiani (ONAOSI)", True, Nothing, True, False, "TC15", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC15""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC16", "Cassa Autonoma Assistenza Integrativa Giornalisti Italiani (CASAGIT)", True, Nothing, True, False, "TC16", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC16""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC17", "Ente Previdenza Periti Industriali e Periti Industriali Laureati (EPPI)", True, Nothing, True, False, "TC17", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC17""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC18", "Ente Previdenza e Assistenza Pluricategoriale (EPAP)", True, Nothing, True, False, "TC18", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC18""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC19", "Ente Nazionale Previdenza e Assistenza Biologi (ENPAB)", True, Nothing, True, False, "TC19", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC19""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC20", "Ente Nazionale Previdenza e Assistenza Professione Infermieristica (ENPAPI)", True, Nothing, True, False, "TC20", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC20""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC21", "Ente Nazionale Previdenza e Assistenza Psicologi (ENPAP)", True, Nothing, True, False, "TC21", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC21""", "Patch", "", Nothing)

            Exit Function

        End If

        ' TC22 is the default fund. The anagrafica update below assigns it to withholding subjects
        ' that are not tied to a professional fund.
        If Not Assigned(CatalogoGlobale_Crea("TipoCassaPrevidenziale", "TC22", "INPS", True, Nothing, True, False, "TC22", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""TC22""", "Patch", "", Nothing)

            Exit Function

        End If

        '*** Catalogo NaturaEsenzioneIVA
        istruzioneSql = "Select * From Catalogo"

        ' Fourth family: VAT exemption nature codes N1 to N7, seeded with the same find-or-create
        ' header step.
        istruzioneSql = istruzioneSql + " Where Catalogo.Dominio = 'Catalogo'"
        istruzioneSql = istruzioneSql + " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        istruzioneSql = istruzioneSql + " And Catalogo.Descrizione = 'NaturaEsenzioneIVA'"

        Collezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        Collezione.CaricaDaQuery(istruzioneSql, True, MainDB, GetType(CCatalogo), "", True)

        If Collezione.Count = 0 Then
            cat = New CCatalogo
            cat.Dominio = "Catalogo"
            cat.SottoDominio = "Tipi_Sotto_Dominio"

            cat.Proteggi = True

            cat.Descrizione = "NaturaEsenzioneIVA"
            cat.DescrizioneBreve = "NaturaEsenzioneIVA"
            cat.DescrizionePlurale = "NaturaEsenzioneIVA"

            Esito = cat.Persisti(True, True, False, Nothing, False, True, True)

            If Esito Then

                Stringa = "Errore nella creazione del catalogo Catalogo: sottodominio '" & cat.Descrizione & "' "
                MainController.ScriviLog(TipoLog.Errore, Stringa, "Patch", "", Nothing)

                Exit Function

            End If

        Else

            cat = Collezione(0)

        End If

        ' The header's Descrizione again labels errors, this time for N1 to N7.
        Stringa = cat.Descrizione

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N1", "Escluse ex art.15", True, Nothing, True, False, "N1", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N1""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N2", "Non soggette", True, Nothing, True, False, "N2", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N2""", "Patch", "", Nothing)

            Exit Function

        End If

        ' N3 is later written into invoice detail lines flagged as outside VAT scope, so it must
        ' exist before that update runs.
        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3", "Non imponibilie", True, Nothing, True, False, "N3", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N3""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N4", "Esenti", True, Nothing, True, False, "N4", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N4""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N5", "Regime del margine / IVA non esposta in fattura", True, Nothing, True, False, "N5", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N5""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6", "Inversione contabile", True, Nothing, True, False, "N6", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N6""", "Patch", "", Nothing)

            Exit Function

        End If

        If Not Assigned(CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N7", "IVA assolta in altro stato UE", True, Nothing, True, False, "N7", "", 0, False)) Then

            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""N7""", "Patch", "", Nothing)

            Exit Function

        End If

        ' *** Modificato anche catalogo FormatoTrasmissione
        istruzioneSql = "Select * From Catalogo"

        ' FormatoTrasmissione uses the same find-or-create header pattern; none of the updates
        ' below refers to its entries.
        istruzioneSql = istruzioneSql + " Where Catalogo.Dominio = 'Catalogo'"
        istruzioneSql = istruzioneSql + " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        istruzioneSql = istruzioneSql + " And Catalogo.Descrizione = 'FormatoTrasmissione'"

        Collezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        Collezione.CaricaDaQuery(istruzioneSql, True, MainDB, GetType(CCatalogo), "", True)

        If Collezione.Count = 0 Then
            cat = New CCatalogo
            cat.Dominio = "Catalogo"
            cat.SottoDominio = "Tipi_Sotto_Dominio"
            cat.Proteggi = True
            cat.Descrizione = "FormatoTrasmissione"
            cat.DescrizioneBreve = "FormatoTrasmissione"
            cat.DescrizionePlurale = "FormatoTrasmissione"
            ' Saved with the same arguments as the other headers; a nonzero result aborts before
            ' FPA12 and FPR12 are added.
            Esito = cat.Persisti(True, True, False, Nothing, False, True, True)

            If Esito Then
                Stringa = "Errore nella creazione del catalogo Catalogo: sottodominio '" & cat.Descrizione & "' "
                MainController.ScriviLog(TipoLog.Errore, Stringa, "Patch", "", Nothing)
                Exit Function
            End If

        Else
            cat = Collezione(0)
        End If

        Stringa = cat.Descrizione

        ' Per their descriptions, FPA12 and FPR12 separate the transmission format for
        ' public-administration recipients from the one for private recipients.
        If Not Assigned(CatalogoGlobale_Crea("FormatoTrasmissione", "FPA12", "Formato di Trasmissione fattura verso PA - 1.2", True, Nothing, True, False, "FPA12", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""FPA12""", "Patch", "", Nothing)
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea("FormatoTrasmissione", "FPR12", "Formato di Trasmissione fattura verso privati - 1.2", True, Nothing, True, False, "FPR12", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & Stringa & ": ""FPR12""", "Patch", "", Nothing)
            Exit Function
        End If

        '*** Modificato movimenti contabili
        cat = MainDB.TrovaCollezioneGlobale("RegimeFiscale").TrovaIlPrimoDalValoreDelCampo("Valore", "RF01", False, "", False, "")

        ' Gives every master record without a tax regime the RF01 ('Ordinario') entry found just
        ' above, except records with Regime_Minimi = 'S'. Under SQL comparison rules, a null
        ' Regime_Minimi does not satisfy <> 'S', so such rows keep a null regime. cat.Id is
        ' concatenated as a literal, so the lookup must have returned an entry.
        istruzioneSql = "Update anagrafica"
        istruzioneSql = istruzioneSql + " Set Id_Regime_Fiscale = " & cat.Id
        istruzioneSql = istruzioneSql + " Where (Id_Regime_Fiscale is null)"
        istruzioneSql = istruzioneSql + " and (Regime_Minimi <> 'S')"
        ' Runs as raw SQL against the database rather than through CAnagrafica objects, so no
        ' per-record Persisti takes part.
        MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        ' TC22 is looked up for the default fund assignment.
        cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC22", False, "", False, "")

        istruzioneSql = "Update anagrafica"
        istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
        istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
        ' Only subjects with Soggetto_Rit_Prev = 'S' and Rit_Prev_Cassa_Professionale = 'N' get
        ' TC22. Those with 'S' stay null here and are handled per category below, so this update
        ' and the category updates never touch the same row.
        istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
        istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'N')"
        MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        ' Each category block finds a TipiCategorie entry by its code. If that category is absent,
        ' AssignedAndSet fails, the block is skipped and those records keep a null fund.
        ClatSuccessivo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "COMM", False, "", False, "")
        If AssignedAndSet(ClatSuccessivo) Then

            cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC02", False, "", False, "")

            istruzioneSql = "Update anagrafica"
            istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
            istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
            istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
            ' Example: if 'COMM' has Id 12 and TC02 has Id 40, this sets
            ' Id_Tipo_Cassa_Previdenziale = 40 on rows with Id_Categoria = 12, Soggetto_Rit_Prev =
            ' 'S', Rit_Prev_Cassa_Professionale = 'S' and no fund yet.
            istruzioneSql = istruzioneSql + " and (Id_Categoria = " & ClatSuccessivo.Id & ")"
            istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'S')"
            MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        End If

        ' Same pattern: category 'geom' maps to TC03. The code is matched exactly as written, in
        ' lower case.
        ClatSuccessivo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "geom", False, "", False, "")
        If AssignedAndSet(ClatSuccessivo) Then

            cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC03", False, "", False, "")

            istruzioneSql = "Update anagrafica"
            istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
            istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
            istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
            istruzioneSql = istruzioneSql + " and (Id_Categoria = " & ClatSuccessivo.Id & ")"
            istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'S')"
            MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        End If

        ' Category 'avv' maps to TC01, with the same null-only and professional-fund conditions.
        ClatSuccessivo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "avv", False, "", False, "")
        If AssignedAndSet(ClatSuccessivo) Then

            cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC01", False, "", False, "")

            istruzioneSql = "Update anagrafica"
            istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
            istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
            istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
            istruzioneSql = istruzioneSql + " and (Id_Categoria = " & ClatSuccessivo.Id & ")"
            istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'S')"
            MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        End If

        ' Category 'ing' maps to TC04.
        ClatSuccessivo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "ing", False, "", False, "")
        If AssignedAndSet(ClatSuccessivo) Then

            cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC04", False, "", False, "")

            istruzioneSql = "Update anagrafica"
            istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
            istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
            istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
            istruzioneSql = istruzioneSql + " and (Id_Categoria = " & ClatSuccessivo.Id & ")"
            istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'S')"
            MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        End If
        ' Category 'arch' also maps to TC04. Each update requires a null fund and targets a
        ' different Id_Categoria, so the order of the 'ing' and 'arch' blocks does not change the
        ' outcome.
        ClatSuccessivo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "arch", False, "", False, "")
        If AssignedAndSet(ClatSuccessivo) Then

            cat = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", "TC04", False, "", False, "")

            istruzioneSql = "Update anagrafica"
            istruzioneSql = istruzioneSql + " Set Id_Tipo_Cassa_Previdenziale = " & cat.Id
            istruzioneSql = istruzioneSql + " Where (Id_Tipo_Cassa_Previdenziale is null)"
            istruzioneSql = istruzioneSql + " and (Soggetto_Rit_Prev = 'S')"
            istruzioneSql = istruzioneSql + " and (Id_Categoria = " & ClatSuccessivo.Id & ")"
            istruzioneSql = istruzioneSql + " and (Rit_Prev_Cassa_Professionale = 'S')"
            MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")

        End If

        ' N3 is looked up to fill the exemption nature on invoice lines.
        cat = MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA").TrovaIlPrimoDalValoreDelCampo("Valore", "N3", False, "", False, "")

        istruzioneSql = "Update FattureStudioDettagli"
        istruzioneSql = istruzioneSql + " Set Id_Natura_Esenzione_IVA = " & cat.Id
        istruzioneSql = istruzioneSql + " Where (Id_Natura_Esenzione_IVA is null)"
        ' Only detail lines with fuori_campo_iva = 'S' that still lack a nature receive N3; all
        ' other lines keep their value, including null.
        istruzioneSql = istruzioneSql + " and (fuori_campo_iva = 'S')"
        MainDB.EseguiSql(istruzioneSql, "", True, True, False, Nothing, Nothing, False, "")


        ' The withholding type is chosen per record in code rather than by SQL, because it depends
        ' on validating the codice fiscale and the partita IVA.
        ListaAnagrafica = New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
        ' The filter keeps only master records with Soggetto_Rit_Acc = 'S'; records without
        ' withholding are never loaded or modified.
        ListaAnagrafica.ListaCondizioni.AggiungiFiltro("", "Soggetto_Rit_Acc", " = ", "'S'", "", True, " AND ", "", "", Nothing, Nothing)
        ListaAnagrafica.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        ' Both withholding entries are looked up once, before the loop, and the same objects are
        ' assigned to every matching record.
        ClRT01 = MainDB.TrovaCollezioneGlobale("TipoRitenutaAcconto").TrovaIlPrimoDalValoreDelCampo("Valore", "RT01", False, "", False, "")
        ClRT02 = MainDB.TrovaCollezioneGlobale("TipoRitenutaAcconto").TrovaIlPrimoDalValoreDelCampo("Valore", "RT02", False, "", False, "")

        ContaProgress = 0
        ' A progress window appears only for more than 30 records; with 30 or fewer, Atteda stays
        ' Nothing and the loop runs without it. Its range is 0 to the record count, in steps of 1.
        If ListaAnagrafica.Count > 30 Then
            Atteda = New CProgressoOperazione
            Atteda.Inizializza(True, 0, ListaAnagrafica.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        End If

        ' Each record is handled on its own, so the outcome for one record does not affect the
        ' next.
        For Each Anag In ListaAnagrafica

            ' A valid codice fiscale wins, so a record that also has a valid partita IVA still
            ' gets RT01. RT02 applies only when the codice fiscale fails and the partita IVA
            ' passes. When both fail, the existing link is left as it was.
            If ValidazioneCodiceFiscale(Anag.CodiceFiscale, False, "") Then
                Anag.LinkTipoRitenutaAcconto = ClRT01
            ElseIf ValidazionePartitaIVA(Anag.PartitaIva) Then
                Anag.LinkTipoRitenutaAcconto = ClRT02
            End If

            ' ContaProgress advances only while the window exists, so with 40 records it runs from
            ' 1 to 40, matching the 0-to-40 range set above.
            If Atteda IsNot Nothing Then

                ContaProgress = ContaProgress + 1
                ' The label shows the record's name and the description of the withholding type
                ' now linked to it.
                Atteda.Aggiorna(ContaProgress, Anag.RagioneSociale, "Tipo R.A. (" & Anag.LinkTipoRitenutaAcconto.Descrizione & ")")

            End If

            ' Records whose state is still unmodified after the assignment are skipped, so only
            ' changed records are written back.
            If Anag.State <> PerState.psNoModificato Then

                ' Records are saved one at a time. The Persisti result is not checked, so the loop
                ' moves on to the next record whatever the save returns.
                Anag.Persisti(False, True, False, Nothing, False, True, True)

            End If

        Next

        ' Closes the progress window only if it was opened.
        If Atteda IsNot Nothing Then
            Atteda.Termina()
        End If

        ' Reached only when every catalog entry was created. The results of EseguiSql and of the
        ' per-record Persisti calls are never inspected, so they do not change this value.
        Return True

    End Function

#End Region

End Module
