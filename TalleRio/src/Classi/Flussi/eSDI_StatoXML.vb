''' <summary>
''' Stato di una fattura elettronica presso il Sistema di Interscambio: i valori sono quelli del catalogo SDI_StatoXML
''' (0 non definito, 5 non ancora elaborato, 10 XML creato, 20 in preparazione, 25 non elaborabile, 30 in attesa di
''' prelievo, 40 prelevato, 50 rifiutato con errori, 55/57 consegna fallita o impossibile, 60 accettato; oltre, le
''' notifiche successive).
''' </summary>
Public Enum eSDI_StatoXML
    Non_Definito = 0
    Non_Ancora_Elaborato = 5
    CreatoFileXML = 10
    InPreparazione = 20
    FileNonElaborabile = 25
    InAttesaDiPrelievo = 30
    FilePrelevato = 40
    RifiutatoConErrori = 50
    OK_TentativoConsegnaFallito = 55
    OK_ImpossibileConsegnare = 57
    Accettato = 60
    NotificaImpossibilitaRecapito = 65
    NotificaDecorrenzaTermini = 70
    AccettataDalCommittente = 75
    RifiutataDalCommittente = 80
End Enum
