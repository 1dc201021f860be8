' Applies one-off data patches for the electronic invoicing changes and related services, by
' creating or rewriting global catalog entries through CatalogoGlobale_Crea and MainDB or by
' running a single SQL statement. Every public function has the same signature, taking vSender by
' reference and vCheckList, but none of the shown bodies reads either parameter. Where a function
' tests the result of CatalogoGlobale_Crea, it logs through MainController.ScriviLog and returns
' False at the first entry that is not created, and entries created before that point stay in
' place. Calls whose result is ignored never stop a patch, and each function otherwise ends by
' returning True.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Reflection.MethodBase
Imports TalleRio.FunzioniGlobali
Imports MSCrop
Imports TalleRio.mFunzioniProgetto
Imports TalleRio.mSendMail
Imports TalleRio.mMSControls
Imports TalleRio.mFormsFunctions
Imports TalleRio.FunzioniStringheBase
Imports TalleRio.FunzioniStringheComuni
Imports TalleRio.FunzioniLingueNonInstallate
Imports TalleRio.FunzioniStringheMultilingua
Imports TalleRio.FunzioniEsportaLight
Imports TalleRio.FunzioniSIATEL
Imports TalleRio.FunzioniFrameWork
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniModuliEAziende
Imports TalleRio.My.Resources


Partial Public Module mMSPatch


    ''' <summary>
    ''' Adds the withholding types RT03 to RT06, relabels TD20 and the old N2, N3 and N6 natures,
    ''' adds the TD16 to TD27 invoice types and the N2.x, N3.x and N6.x natures, and finally renames
    ''' payment type PPA to MP23. Only the four withholding entries can make the function return
    ''' False; the invoice types and natures are created without checking the result, so the
    ''' function still returns True if one of them is not created.
    ''' </summary>
    Public Function PatchNovitàEFATT_Ottobre2020(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim vCat As CCatalogo

        ' Each code is passed both as the second and as the last argument. Of the four withholding
        ' entries, only RT03 passes True as the fourth argument; the others leave it at its
        ' default.
        If Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT03", "Contributo INPS", True, , , , "RT03")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipoRitenutaAcconto:  ""RT03""", "Patch")
            Return False
        End If

        If Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT04", "Contributo ENASARCO", , , , , "RT04")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipoRitenutaAcconto  ""RT04""", "Patch")
            Return False
        End If

        If Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT05", "Contributo ENPAM", , , , , "RT05")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipoRitenutaAcconto:  ""RT05""", "Patch")
            Return False
        End If

        If Assigned(CatalogoGlobale_Crea("TipoRitenutaAcconto", "RT06", "Altro contributo previdenziale", , , , , "RT06")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipoRitenutaAcconto:  ""RT06""", "Patch")
            Return False
        End If


        ' ''   1.1.1.7	ST	Reverse charge –	integrazione della fattura –	estero-italia      - TD16
        ' ''   1.1.1.8	ST	reverse charge –	integrazione fattura –	estero UE con acquisto di servizi   - TD17
        ' ''   1.1.1.9	ST	Reverse charge –	integrazione della fattura emessa dal cedente comunitario per le operazioni territorialmente rilevanti in Italia (art.3 co.8 e art.7-ter DPR 633/72)    - TD18
        ' ''   1.1.1.10	ST	Reverse charge –	acquisto di beni e servizi da San Marino con IVA da versare        - TD19
        ' ''   1.1.1.11	ST	autofattura per regolarizzazione e integrazione delle fatture –	acquisto di beni e servizi da soggetto UE soggetto           - TD20
        ' ''   1.1.1.12	ST	autofattura per splafonamento          - TD21
        ' ''   1.1.1.13	ST	estrazione di beni da Deposito IVA    - TD22
        ' ''   1.1.1.14	ST	estrazione dei beni da Deposito IVA con pagamento dell’imposta        - TD23
        ' ''   1.1.1.15	ST	fattura di acconto/anticipo su operazione soggetta a reverse charge    - TD24
        ' ''   1.1.1.16	ST	fattura di acconto/anticipo su fattura differita di cui all’art.21, comma 4, lett. a)    - TD25
        ' ''   1.1.1.17	ST	cessione di beni ammortizzabili e passaggi interni      - TD26
        ' ''   1.1.1.18	ST	fattura per autoconsumo o cessioni gratuite senza rivalsa   - TD27


        '' Aggiungiamo i nuovi cataloghi TipiFattura per la riforma "e" fattura
        vCat = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD20")
        ' TD20 already exists, so it is looked up by Valore and only its description is rewritten
        ' instead of creating it again. Persisti is called only when State is no longer
        ' psNoModificato, which skips the database write whenever the object reports no change.
        vCat.Descrizione = "Autofattura (regolarizzazione e integrazione fatture)"
        If vCat.State <> PerState.psNoModificato Then
            vCat.Persisti()
        End If


        ' TD20 is left out of this list because it was updated above. The results of these
        ' creation calls are not checked, so a failure here neither logs nor stops the patch.
        CatalogoGlobale_Crea("TipiFattura", "TD16", "Integrazione fattura reverse charge interno", , , , , "TD16")
        CatalogoGlobale_Crea("TipiFattura", "TD17", "Integrazione/autofattura per acquisto servizi dall’estero", , , , , "TD17")
        CatalogoGlobale_Crea("TipiFattura", "TD18", "Integrazione per acquisto di beni intracomunitari", , , , , "TD18")
        CatalogoGlobale_Crea("TipiFattura", "TD19", "Integrazione/autofattura per acquisto di beni ex art.17 c.2 DPR 633/72", , , , , "TD19")

        CatalogoGlobale_Crea("TipiFattura", "TD21", "Autofattura per splafonamento", , , , , "TD21")
        CatalogoGlobale_Crea("TipiFattura", "TD22", "Estrazione beni da Deposito IVA", , , , , "TD22")
        CatalogoGlobale_Crea("TipiFattura", "TD23", "Estrazione beni da Deposito IVA con versamento dell’IVA", , , , , "TD23")

        CatalogoGlobale_Crea("TipiFattura", "TD24", "Fattura differita di cui all’art.21, comma 4, lett. a)", , , , , "TD24")
        CatalogoGlobale_Crea("TipiFattura", "TD25", "Fattura differita di cui all’art.21, comma 4, terzo periodo lett. b)", , , , , "TD25")

        CatalogoGlobale_Crea("TipiFattura", "TD26", "Cessione di beni ammortizzabili e per passaggi interni (ex art.36 DPR 633/72)", , , , , "TD26")
        CatalogoGlobale_Crea("TipiFattura", "TD27", "Fattura per autoconsumo o per cessioni gratuite senza rivalsa", , , , , "TD27")


        ''' Nature Esenzioni/non debito IVA
        '' Per le fatture emesse dal 1/1/2021 i riferimenti normativi sono cambiati, quindi cambiamo anche i cataloghi, che erano stati ozzati nella precedente patch
        '' Infatti le descrizioni al momento erano:
        ''   (N2 - Non soggette, N3 - Non imponibili e N6 - Inversione contabile) e saranno sostituite dalle nuove descrizioni
        vCat = MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA").TrovaIlPrimoDalValoreDelCampo("Valore", "N2")
        ' The old N2, N3 and N6 entries are kept rather than removed, and only their descriptions
        ' change to mark them as no longer valid from the start of 2021. The same Persisti guard
        ' as for TD20 applies to each of the three.
        vCat.Descrizione = "Non soggette (non più valido dal 1 Gen. 2021)"
        If vCat.State <> PerState.psNoModificato Then
            vCat.Persisti()
        End If
        vCat = MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA").TrovaIlPrimoDalValoreDelCampo("Valore", "N3")
        vCat.Descrizione = "Non imponibili (non più valido dal 1 Gen. 2021)"
        If vCat.State <> PerState.psNoModificato Then
            vCat.Persisti()
        End If
        vCat = MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA").TrovaIlPrimoDalValoreDelCampo("Valore", "N6")
        vCat.Descrizione = "Inversione contabile (non più valido dal 1 Gen. 2021)"
        If vCat.State <> PerState.psNoModificato Then
            vCat.Persisti()
        End If

        ' The N2.x calls pass the code again as the last argument, while the N3.x and N6.x calls
        ' below omit all the optional arguments.
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N2.1", "Non soggette ad IVA ai sensi degli artt. Da 7 a 7-septies del DPR 633/72", , , , , "N2.1")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N2.2", "Non soggette – altri casi", , , , , "N2.2")

        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.1", "Non imponibili – esportazioni")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.2", "Non imponibili – cessioni intracomunitarie")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.3", "Non imponibili – cessioni verso San Marino")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.4", "Non imponibili – operazioni assimilate alle cessioni all’esportazione")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.5", "Non imponibili – a seguito di dichiarazioni d’intento")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N3.6", "Non imponibili – altre operazioni che non concorrono alla formazione del plafond")

        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.1", "Inversione contabile – cessione di rottami e altri materiali di recupero")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.2", "Inversione contabile – cessione di oro e argento puro")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.3", "Inversione contabile – subappalto nel settore edile")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.4", "Inversione contabile – cessione di fabbricati")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.5", "Inversione contabile – cessione di telefoni cellulari")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.6", "Inversione contabile – cessione di prodotti elettronici")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.7", "Inversione contabile – prestazioni comparto edile e settori connessi")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.8", "Inversione contabile – operazioni settore energetico")
        CatalogoGlobale_Crea("NaturaEsenzioneIVA", "N6.9", "Inversione contabile – altri casi")


        ''Tipi Pagamento
        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "PPA")
        ' Unlike the lookups above, this one is guarded by AssignedAndSet, so when no PPA entry
        ' exists the rename is skipped and the function still returns True.
        If AssignedAndSet(vCat) Then
            ' Both the short description and the value become MP23, so later lookups by Valore
            ' must use MP23 instead of PPA. Running the patch a second time finds no PPA entry and
            ' changes nothing.
            vCat.DescrizioneBreve = "MP23"
            vCat.Valore = "MP23"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti()
            End If
        End If


        Return True

    End Function


    ''' <summary>
    ''' Sets the modification date and time of each invoice that has a row in gecoonlinedatiinviati
    ''' with tipo 2000. Both columns receive the current time formatted by MainDB.SqlTimeStamp.
    ''' </summary>
    Public Function PatchAggiornaDataModificaFattura_PerGeCoOnline(ByRef vSender As Object,
                                            vCheckList As CheckedListBox) As Boolean

        Dim vSql As String


        ' The UPDATE with a FROM clause joins fatture to gecoonlinedatiinviati through
        ' id_elemento, so invoices with no matching row of tipo 2000 keep their current data_agg
        ' and time_agg.
        vSql = "update fatture set data_agg = " & MainDB.SqlTimeStamp(Now) & ", time_agg = " & MainDB.SqlTimeStamp(Now)
        vSql = vSql & " from gecoonlinedatiinviati"
        vSql = vSql & " where(fatture.id = gecoonlinedatiinviati.id_elemento)"
        vSql = vSql & " And (gecoonlinedatiinviati.tipo = 2000)"
        ' The result of EseguiSql is not checked, so the function returns True whatever the number
        ' of rows changed.
        MainDB.EseguiSql(vSql)

        Return True

    End Function


    ''' <summary>
    ''' Creates the three submission types Nuovo invio, Sostituzione and Annullamento, each with
    ''' True as the fourth argument and with the numeric last argument 0, 1 and 2 in that order. Any
    ''' failure logs the code and returns False, and entries already created stay in the catalog.
    ''' </summary>
    Public Function Patch_FiscaliTipologiaInvio(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim vNomeCatalogo As String = "FiscaliTipologiaInvio"

        If Assigned(CatalogoGlobale_Crea(vNomeCatalogo,
                                                "NU", "Nuovo invio", True, , , , 0)) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": 'NU' ", "Patch")
            Return False
        End If

        If Assigned(CatalogoGlobale_Crea(vNomeCatalogo,
                                                "SOST", "Sostituzione", True, , , , 1)) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": 'SOST' ", "Patch")
            Return False
        End If

        If Assigned(CatalogoGlobale_Crea(vNomeCatalogo,
                                                "ANN", "Annullamento", True, , , , 2)) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": 'ANN' ", "Patch")
            Return False
        End If


        Return True

    End Function


    Public Function PatchCambiaNomeCampoIdAttivitàSollecitata(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim vSql As String

        ' The rename runs only when the installer reports that the database was not just created;
        ' on a freshly created database the statement is skipped.
        If MainInstaller.DBAppenaCreato = False Then
            ' The rename replaces the accented column name id_attività_sollecitata with the
            ' unaccented id_attivita_sollecitata in the modelliavvisiattivita table of the public
            ' schema.
            vSql = "ALTER TABLE public.modelliavvisiattivita RENAME id_attività_sollecitata TO id_attivita_sollecitata"
            MainDB.EseguiSql(vSql)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds the single service entry CS to the ServiziGeCo catalog, passing the code again as the
    ''' last argument, and logs and returns False if the entry is not created.
    ''' </summary>
    Public Function PatchCreaCatalogoServiziFiscali2020(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        If Assigned(CatalogoGlobale_Crea("ServiziGeCo", "CS", "Certificazioni Lavori Parti Comuni", , , , , "CS")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: CS", "Patch")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds the CIR service entry to the same ServiziGeCo catalog, with the same argument layout
    ''' and the same log-and-return-False handling as the CS patch above.
    ''' </summary>
    Public Function PatchCreaCatalogoServiziFiscali2020_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        '' Comunicazione opzione sconto
        If Assigned(CatalogoGlobale_Crea("ServiziGeCo", "CIR", "Comunicazione cessione credito, sconto, superbonus", , , , , "CIR")) = False Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: CIR", "Patch")
            Return False
        End If

        Return True

    End Function

End Module
