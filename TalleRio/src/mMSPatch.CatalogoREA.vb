' Applies one-off database patches, mostly adding entries to global catalogs through
' CatalogoGlobale_Crea and otherwise loading, adjusting and saving or deleting stored records.
' Every function has the same signature, taking vSender and vCheckList, and reports success as a
' Boolean; none of the functions here reads either parameter. A catalog insert counts as failed
' when FunzioniGlobali.Assigned rejects what CatalogoGlobale_Crea returned; the function then
' usually writes an error to MainController's log under "Patch" and stops with False. Record
' updates call Persisti only when State differs from psNoModificato, and several patches leave a
' marker or check existing rows so a second run does not repeat the change.
Partial Public Module mMSPatch

    ''' <summary>
    ''' Adds the entry "EC" to the TipiLettereSollecito catalog, passing the short code again as the
    ''' eighth argument of CatalogoGlobale_Crea.
    ''' </summary>
    Public Function PatchCreaCatalogoSolleciti3(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '------------------------------------------------------------------------------------------
        '           PatchCreaCatalogoSolleciti3
        '------------------------------------------------------------------------------------------
        Const cNomeCat As String = "TipiLettereSollecito"
        Const cSiglaCat As String = "EC"
        Const cDescCat As String = "Estratto conto"
        Const cAttivo As Boolean = True

        ' On failure, Exit Function returns False, because the result variable has not yet been
        ' assigned and a Boolean defaults to False.
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea(cNomeCat, cSiglaCat, cDescCat, cAttivo, , , , cSiglaCat)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'EC' ", "Patch")
            Exit Function
        End If

        PatchCreaCatalogoSolleciti3 = True

    End Function

    ''' <summary>
    ''' Deletes every CTabellaMillesimale whose sysutils field matches the LIKE pattern and always
    ''' returns True, whatever each Elimina call does; with no match it does nothing.
    ''' </summary>
    Public Function PatchResettaTabelleTestMillesimi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim Collezione As New CPerCollection(GetType(CTabellaMillesimale))

        ' The value carries its own single quotes, where other filters in this module get them
        ' from MainDB.SqlString. In a SQL LIKE pattern each underscore matches any one character
        ' and % matches any run of characters.
        Collezione.ListaCondizioni.AggiungiFiltro(FieldName:="sysutils", FieldValue:="'_TEST_MILLESIMI_%'", FieldCompareOperator:=" like ")
        Collezione.Carica()

        Dim i As Integer
        Dim UltimoIndice As Integer = Collezione.Count - 1
        ' An empty collection gives UltimoIndice = -1, so the progress window is never opened.
        If UltimoIndice >= 0 Then
            Dim Progresso As New CProgressoOperazione
            Progresso.Inizializza(True, 0, UltimoIndice, 1)
            ' The loop runs from the last index down, but the progress value counts up as
            ' UltimoIndice - i. With three tables (UltimoIndice 2), the text reads 0 / 2, 1 / 2, 2
            ' / 2.
            For i = UltimoIndice To 0 Step -1
                DirectCast(Collezione(i), CTabellaMillesimale).Elimina()
                Progresso.Aggiorna(UltimoIndice - i, "Manutenzione tabelle", "Tabella " & UltimoIndice - i & " / " & UltimoIndice)
            Next i
            Progresso.Termina()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds two entries, SIN and SEGNCOND, to TipiSchedeLavori with True as the sixth argument. If
    ''' the first insert fails, the second is not attempted and the function returns False.
    ''' </summary>
    Public Function PatchAggiornaCatalogoTipoSchedaLavoro1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '------------------------------------------------------------------------------------------
        '           PatchAggiornaCatalogoTipoSchedaLavoro1 
        '------------------------------------------------------------------------------------------
        Const cNomeCat As String = "TipiSchedeLavori"
        Const cSiglaCat As String = "SIN"
        Const cDescCat As String = "Sinistro"
        Const cAttivo As Boolean = True

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea(cNomeCat, cSiglaCat, cDescCat, cAttivo,, True,, cSiglaCat)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipiSchedeLavori 'SIN' ", "Patch")
            Exit Function
        End If

        '------------------------------------------------------------------------------------------
        Const cNomeCat2 As String = "TipiSchedeLavori"
        Const cSiglaCat2 As String = "SEGNCOND"
        Const cDescCat2 As String = "Segnalazione condomino"
        Const cAttivo2 As Boolean = True

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea(cNomeCat2, cSiglaCat2, cDescCat2, cAttivo2,, True,, cSiglaCat2)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipiSchedeLavori 'SEGNCOND' ", "Patch")
            Exit Function
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds five supplier categories to TipiCategorie in a fixed order and stops at the first
    ''' failure. Entries inserted before the failure are not undone.
    ''' </summary>
    Public Function PatchAggiungiCategorieFornitori1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "IMPED", "Impresa edile", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'IMPED' ", "Patch")
            Return False
        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "LETCON", "Lettura contatori", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'LETCON' ", "Patch")
            Return False
        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "COPI", "Copisteria", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'COPI' ", "Patch")
            Return False
        End If

        'elettricita'/idrico
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "FORELE", "Fornitura elettrica", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'FORELE' ", "Patch")
            Return False
        End If

        'elettricita'/idrico
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "FORIDR", "Fornitura idrica", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'FORIDR' ", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds the "-" entry to AzioniEccezioni and IGN_FT to TipiEccezioni, passing an explicit
    ''' eighth argument to each: -1 for the first and an eTipoEccezione member for the second.
    ''' </summary>
    Public Function PatchAggiungiDatiEccezione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("AzioniEccezioni", "-", "Nessuna", True, , , , -1)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni '-' ", "Patch")
            Return False
        End If

        'eccezione per fatture con contabilizzazione automatica
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiEccezioni", "IGN_FT", "Ignora contabilizzazione fattura", True, , , , eTipoEccezione.IgnoraCreazioneFatturaDaMesangroREngine)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'IGN_FT' ", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds four SDI_StatoXML entries, each tied to an eSDI_StatoXML member through the eighth
    ''' argument, and stops at the first failure.
    ''' </summary>
    Public Function PatchAggiungiSDI_StatoXML_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        'RIF_COMM
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "RIF_COMM", "Rifiutata dal committente", True,, True,, eSDI_StatoXML.RifiutataDalCommittente)) Then
            ' Concatenating an enum member with & writes its numeric value to the log, not the
            ' code such as RIF_COMM.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo SDI_StatoXML: " & eSDI_StatoXML.RifiutataDalCommittente, "Patch")
            Return False
        End If

        'ACC_COMM
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "ACC_COMM", "Accettata dal committente", True,, True,, eSDI_StatoXML.AccettataDalCommittente)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo SDI_StatoXML: " & eSDI_StatoXML.AccettataDalCommittente, "Patch")
            Return False
        End If

        'RIC_MC
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "RIC_MC", "Ricevuta attestazione di trasmissione per mancata consegna", True,, True,, eSDI_StatoXML.NotificaImpossibilitaRecapito)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo SDI_StatoXML: " & eSDI_StatoXML.NotificaImpossibilitaRecapito, "Patch")
            Return False
        End If

        'DECTER
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "DECTER", "Notifica decorrenza termini", True,, True,, eSDI_StatoXML.NotificaDecorrenzaTermini)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo SDI_StatoXML: " & eSDI_StatoXML.NotificaDecorrenzaTermini, "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Renames the existing MD_Stato entry whose Valore is "NC", then adds the ERR entry. If no NC
    ''' entry is found, the rename is skipped silently and ERR is still created.
    ''' </summary>
    Public Function PatchStatoFlussoPostalizzazione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '------------------------------------------------------------------------------------------
        '   PatchStatoFlussoPostalizzazione
        '------------------------------------------------------------------------------------------
        Dim Elemento As CCatalogo = MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo(Of String)("Valore", "NC")
        If AssignedAndSet(Elemento) Then
            Elemento.Descrizione = "Non consegnato"
            ' Saving only when the entry reports a change avoids a write when the description
            ' already holds the new text.
            If Elemento.State <> PerState.psNoModificato Then
                Elemento.Persisti()
            End If
        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("MD_Stato", "ERR", "Errore", True, , True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'ERR' ", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deletes only the first OrigineBarcode entry with Valore "CSV_INC" and returns True whether
    ''' or not one was found.
    ''' </summary>
    Public Function PatchEliminaCatalogoDoppioIncassiCSV(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Elemento As CCatalogo = MainDB.TrovaCollezioneGlobale("OrigineBarcode").TrovaIlPrimoDalValoreDelCampo(Of String)("Valore", "CSV_INC")
        If AssignedAndSet(Elemento) Then
            Elemento.Elimina()
        End If

        Return True

    End Function

    ''' <summary>
    ''' The SqlRisultato variable only serves as a success flag. Unlike the other catalog patches, a
    ''' failed insert here returns False without writing to the log.
    ''' </summary>
    Public Function PatchAggiungTipoPagamento_CessioneDelCredito(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '-----------------------------------------------------------------------------------------------------------------
        '   PatchAggiungTipoPagamento_CessioneDelCredito
        '-----------------------------------------------------------------------------------------------------------------
        Dim retVal As SqlRisultato = SqlRisultato.srNonEseguito

        If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiPagamento", "CESS_CRE_FORN", "Cessione credito al fornitore", True, , True)) Then
            retVal = SqlRisultato.srOk
        End If

        Return (retVal = SqlRisultato.srOk)

    End Function

    ''' <summary>
    ''' Adds the two TipiAgenda entries VMT_2 and VMT_5, each tied to an eTipoAgenda member, and
    ''' stops at the first failure.
    ''' </summary>
    Public Function PatchAgendaAggiungiTipi_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        'REVISIONE BIENNALE
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiAgenda", "VMT_2", "Verifica messa a terra biennale", True,, True,, eTipoAgenda.VerificaMessaATerraBiennali)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'VMT_2' ", "Patch")
            Return False
        End If

        'REVISIONE QUINQUENNALE
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiAgenda", "VMT_5", "Verifica messa a terra quinquennale", True,, True,, eTipoAgenda.VerificaMessaATerraQuinquennali)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'VMT_5' ", "Patch")
            Return False
        End If

        PatchAgendaAggiungiTipi_1 = True

    End Function

    ''' <summary>
    ''' Prefixes "2018" to the Identificativo of personnel detail records updated in early 2019; for
    ''' example, "0042" becomes "20180042".
    ''' </summary>
    Public Function PatchAggiornaIdentificativoCLPC_2019(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Record As CCLPC_DettaglioPersonale
        Dim Lista As New CPerCollection(GetType(CCLPC_DettaglioPersonale))

        ' Both comparisons are strict, so records whose data_agg equals either boundary date are
        ' excluded.
        Lista.ListaCondizioni.AggiungiFiltro(FieldName:="data_agg", FieldValue:=MainDB.SqlDate(New Date(2019, 1, 1)), FieldCompareOperator:=" > ")
        Lista.ListaCondizioni.AggiungiFiltro(FieldName:="data_agg", FieldValue:=MainDB.SqlDate(New Date(2019, 4, 30)), FieldCompareOperator:=" < ")
        Lista.Carica()

        For Each Record In Lista
            ' The pipe-separated SysUtils text receives FixIdentificativo2018=1 on first
            ' processing. A record that already has that name is skipped, so a rerun does not add
            ' a second prefix.
            If Not FunzioniEStampeBralaTix.TestoValore_EsisteNome(Record.SysUtils, "FixIdentificativo2018", "|") Then
                Record.SysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(Record.SysUtils, "FixIdentificativo2018", "1", "|")
                Record.Identificativo = "2018" & Record.Identificativo
                If Record.State <> PerState.psNoModificato Then Record.Persisti()
            End If
        Next

        PatchAggiornaIdentificativoCLPC_2019 = True

    End Function

    ''' <summary>
    ''' Runs every non-empty bank ABI and branch CAB through Txt_Fill with fill character "0" and
    ''' length 5, then saves each bank that reports a change. Always returns True.
    ''' </summary>
    Public Function PatchAggiornaLunghezzaABI_CAB(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim Banca As CBanca
        Dim Filiale As CFiliale
        Dim Lista As New CPerCollection(GetType(CBanca))

        Lista.Carica()
        For Each Banca In Lista
            ' Empty codes are left as they are rather than being turned into a run of fill
            ' characters.
            If Banca.ABI <> "" Then
                Banca.ABI = Txt_Fill(Banca.ABI, "0", 5, True, True)
            End If
            For Each Filiale In Banca.Filiali
                If Filiale.CAB <> "" Then
                    Filiale.CAB = Txt_Fill(Filiale.CAB, "0", 5, True, True)
                End If
            Next
            ' Persisti is called on the bank object, once per bank, after all of its branches have
            ' been adjusted.
            If Banca.State <> PerState.psNoModificato Then Banca.Persisti()
        Next

        PatchAggiornaLunghezzaABI_CAB = True

    End Function

    ''' <summary>
    ''' Adds the single TipiCategorie entry FORMET and returns False if the insert fails.
    ''' </summary>
    Public Function PatchAggiungiCategorieFornitori2(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        'metano
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiCategorie", "FORMET", "Fornitura metano", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'FORMET' ", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' For REA_SocioUnico and then REA_Liquidazione, first makes sure a protected sub-domain row
    ''' exists in the Anagrafica domain, then adds two values to the catalog of the same name. Each
    ''' sub-domain row is handled before its values are inserted.
    ''' </summary>
    Public Function PatchCreaCatalogoREA(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim iCata As CCatalogo
        Dim sql As String
        Dim lista As CPerCollection
        Dim DominioInput As String

        'dominio
        DominioInput = "Anagrafica"

        'Vedo se il catalogo per il patch di catalogo è gia presente
        sql = "Select * From Catalogo"
        ' Only the domain goes through MainDB.SqlString; the description and sub-domain are fixed
        ' literals written straight into the SQL.
        sql &= " Where Catalogo.Dominio = " & MainDB.SqlString(DominioInput)
        sql &= " And Catalogo.Descrizione = 'REA_SocioUnico'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

        lista = New CPerCollection(GetType(CCatalogo))
        lista.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo))

        ' A protected row is created only when the query finds none, so rerunning the patch does
        ' not duplicate the sub-domain row.
        If lista.Count = 0 Then
            iCata = New CCatalogo
            iCata.Dominio = DominioInput
            iCata.SottoDominio = "Tipi_Sotto_Dominio"
            iCata.Proteggi = True
            iCata.Descrizione = "REA_SocioUnico"
            iCata.DescrizioneBreve = "REA_SocioUnico"
            iCata.DescrizionePlurale = "REA_SocioUnico"
            ' A failed save ends the function with False before any value of this catalog is
            ' inserted.
            If iCata.Persisti(, , False) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & DominioInput & ": sottodominio 'REA_SocioUnico' ",
                                        "Patch")
                Exit Function
            End If

        Else
            ' If several rows match, only the first one is used.
            iCata = lista(0)

        End If

        ' iCata.Descrizione is "REA_SocioUnico" on both paths, created or found, so the log names
        ' the right catalog.
        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("REA_SocioUnico", "SU", "Società a socio unico", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & iCata.Descrizione & ": SU", "Patch")
            Exit Function
        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("REA_SocioUnico", "SM", "Società NON a socio unico", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & iCata.Descrizione & ": SM", "Patch")
            Exit Function
        End If

        'Vedo se il catalogo per il patch di catalogo è gia presente
        sql = "Select * From Catalogo"
        sql &= " Where Catalogo.Dominio = " & MainDB.SqlString(DominioInput)
        sql &= " And Catalogo.Descrizione = 'REA_Liquidazione'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

        lista = New CPerCollection(GetType(CCatalogo))
        lista.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo))

        If lista.Count = 0 Then
            iCata = New CCatalogo
            iCata.Dominio = DominioInput
            iCata.SottoDominio = "Tipi_Sotto_Dominio"
            iCata.Proteggi = True
            iCata.Descrizione = "REA_Liquidazione"
            iCata.DescrizioneBreve = "REA_Liquidazione"
            iCata.DescrizionePlurale = "REA_Liquidazione"
            If iCata.Persisti(, , False) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & DominioInput & ": sottodominio 'REA_Liquidazione' ",
                                        "Patch")
                Exit Function
            End If

        Else
            iCata = lista(0)

        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("REA_Liquidazione", "LS", "Società in liquidazione", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & iCata.Descrizione & ": LS", "Patch")
            Exit Function
        End If

        If Not FunzioniGlobali.Assigned(CatalogoGlobale_Crea("REA_Liquidazione", "LN", "Società NON in liquidazione", True,, True)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & iCata.Descrizione & ": LN", "Patch")
            Exit Function
        End If

        PatchCreaCatalogoREA = True

    End Function

    ''' <summary>
    ''' Moves rights whose parent class is CFattureTelematiche_Allegato to parent class CAllegato. A
    ''' right that already has a CAllegato counterpart for the same parent, object type and object
    ''' id is deleted instead. Afterwards, one UPDATE on allegati sets the timestamps of the parents
    ''' whose rights changed.
    ''' </summary>
    Public Function PatchClasseAllegatiEFatt(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim diritti As New CPerCollection(GetType(CDiritto))
        Dim idPadreList As New List(Of Integer)

        diritti.ListaCondizioni.AggiungiFiltro(FieldName:="Classe_Padre", FieldValue:=MainDB.SqlString("CFattureTelematiche_Allegato"))
        diritti.Carica()

        If diritti.Count > 0 Then
            Dim dirittoIterator As CDiritto
            Dim index As Integer
            Dim ultimoIndice As Integer = diritti.Count - 1
            Dim progressivo As Integer
            Dim progresso As New CProgressoOperazione

            'inizializzo il nuovo progresso
            progresso.Inizializza(True, 0, ultimoIndice, 7)

            ' Iterates backwards; progressivo counts up from 0, so with five rights the progress
            ' text runs from 0/4 to 4/4.
            For index = ultimoIndice To 0 Step -1
                dirittoIterator = diritti(index)

                'calcolo il progressivo
                progressivo = ultimoIndice - index

                progresso.Aggiorna(progressivo, "Aggiornamento allegati E-Fatt", "Elemento " & progressivo & "/" & ultimoIndice)

                Dim allegati As New CPerCollection(GetType(CDiritto))

                ' These three filters use the current right's own values to look for a matching
                ' CAllegato right on the same parent and object.
                allegati.ListaCondizioni.AggiungiFiltro("", "id_padre", " = ", dirittoIterator.IdPadre, "", False)
                allegati.ListaCondizioni.AggiungiFiltro("", "tipo_oggetto", " = ", dirittoIterator.TipoOggetto, "", False)
                allegati.ListaCondizioni.AggiungiFiltro("", "id_oggetto", " = ", dirittoIterator.IdOggetto, "", False)
                allegati.ListaCondizioni.AggiungiFiltro(FieldName:="Classe_Padre", FieldValue:=MainDB.SqlString("CAllegato"))

                allegati.Carica()
                'controllo la validità del diritto rispetto al contenitore
                If allegati.Count = 0 Then
                    dirittoIterator.ClassePadre = "CAllegato"
                    ' Oggetto_Padre joins IdPadre and ClassePadre; for example, IdPadre 57 gives
                    ' "57-CAllegato". It must be built after ClassePadre is changed.
                    dirittoIterator.getCampo("Oggetto_Padre").AsString = dirittoIterator.IdPadre & "-" & dirittoIterator.ClassePadre
                    If dirittoIterator.State <> PerState.psNoModificato Then
                        dirittoIterator.Persisti()
                        ' Only parents of rights that were actually saved are collected, each id
                        ' once, for the timestamp update below.
                        If Not idPadreList.Contains(dirittoIterator.IdPadre) Then
                            idPadreList.Add(dirittoIterator.IdPadre)
                        End If
                    End If
                Else
                    dirittoIterator.Elimina()
                End If
            Next index

            progresso.Termina()
            progresso = Nothing
        End If

        ' With no collected ids the UPDATE is skipped, which also avoids an empty IN list.
        If idPadreList.Count > 0 Then
            ' data_agg and time_agg both receive a SqlTimeStamp of the current time, each from its
            ' own read of Date.Now.
            Dim sql As String = "Update allegati Set data_agg = " & MainDB.SqlTimeStamp(Date.Now) & ", time_agg = " & MainDB.SqlTimeStamp(Date.Now)
            sql &= " Where id In (" & ListOf_CreaStringaSeparata(idPadreList) & ")"

            MainDB.ExecuteSqlNow(Nothing, sql, -1, Nothing, True, False, True)
        End If

        PatchClasseAllegatiEFatt = True

    End Function

    ''' <summary>
    ''' Inserts eight MP payment codes, ignoring their results, then sets DescrizioneBreve to the
    ''' code for every TipiPagamento entry whose Valore starts with "mp" in any case. Always returns
    ''' True.
    ''' </summary>
    Public Function PatchAggiornaTipoPagamentoPerFatturaElettronica1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '------------------------------------------------------------------------------------------
        '           PatchAggiornaTipoPagamentoPerFatturaElettronica1 
        '------------------------------------------------------------------------------------------
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP06", "Vaglia cambiario", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP08", "Carta di pagamento", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP15", "Giroconto su conti di contabilità speciale", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP04", "Contanti presso Tesoreria", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP19", "SEPA Direct Debit", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP20", "SEPA Direct Debit CORE", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP21", "SEPA Direct Debit B2B", True,, True)
        Call FunzioniEStampeBralaTix.CatalogoGlobale_Crea("TipiPagamento", "MP22", "Trattenuta su somme già riscosse", True,, True)

        Dim oggetto As CCatalogo
        For Each oggetto In MainDB.TrovaCollezioneGlobale("TipiPagamento")
            ' The test is case-insensitive and covers MP entries that existed before this patch as
            ' well as the new ones.
            If oggetto.Valore.ToLower.StartsWith("mp") Then
                oggetto.DescrizioneBreve = oggetto.Valore
                If oggetto.State <> PerState.psNoModificato Then
                    oggetto.Persisti()
                End If
            End If
        Next

        PatchAggiornaTipoPagamentoPerFatturaElettronica1 = True
    End Function
    ''' <summary>
    ''' Drops the SeqCodiceBarCodeRate table unless the installer reports a freshly created
    ''' database, and returns True in both cases; the result of EseguiSql is not checked.
    ''' </summary>
    Public Function PatchEliminaTabelleObsolete7(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        '------------------------------------------------------------------------------------------
        '           PatchEliminaTabelleObsolete7 
        '------------------------------------------------------------------------------------------
        If MainInstaller.DBAppenaCreato Then GoTo Fine

        Call MainDB.EseguiSql("DROP Table SeqCodiceBarCodeRate")

Fine:
        Return True

    End Function

End Module
