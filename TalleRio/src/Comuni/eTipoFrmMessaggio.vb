''' <summary>
''' How frmMessaggio presents a log. The kinds differ in the window's icon and in whether the
''' details pane of the selected message is shown; 0 is the plain list.
''' </summary>
Public Enum eTipoFrmMessaggio
    Generico = 0
    Messaggio_Generico
    Normale
    NormaleSenzaStili
    Standard
    Semplice
    EFM_MsgListSemplice
    Lista
    ListaMessaggi
    MsgConLista
    Log
    eMSGeventi
    Messaggio
    MSMsg
    Riepilogo
    RiepilogoMessaggi
    RiepilogoOggetti
    RiepilogoOperazioneConDettagli
    Dettaglio
    eFM_Dettagli
    InformazioneConDettaglio0
    Info
    Informazione
    SoloInformazione
    eTFM_Information
    eTFM_Informazione
    OK
    eOK
    msgOK
    Verifica
    Avvertimento
    Warning
    eTFM_Warning
    Errore
    Errori
    eTFM_Errore
    Err_Esclamativo
    Eccezione
    MESSAGGIO_N_SI__NO_NO
    ScegliAzione
    RipetiMovimento
    PennaBloc
    RH_Registrazione
    TelematicaPAGOPA
    TreeView
    TreeSenzaAnteprima
    tTabellare
    eTFM_Listview
    eRaggruppaInChiudi
End Enum
