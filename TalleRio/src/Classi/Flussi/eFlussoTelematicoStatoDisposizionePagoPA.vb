''' <summary>
''' Stato di una disposizione PagoPA. I valori numerici sono quelli scritti in SysUtils (StatoPagoPA=n) e usati come chiave delle icone (k&lt;n&gt;): gli stati prima di eFT_Disp_PagoPA_Pagata si possono cancellare; Scartato 40, Riversato 50, Acquisito/Registrato/Importato/Notificato 60-90, ErroreTecnico 100.
''' </summary>
Public Enum eFlussoTelematicoStatoDisposizionePagoPA
    eFT_Disp_Sconosciuta = 0
    TENTATIVO_EMISSIONE = 1
    eFT_Disp_PagoPA_InvioInCorso = 10
    eFT_Disp_PagoPA_Inviata = 20
    eFT_Disp_PagoPA_Pubblicata = 25
    eFT_Disp_PagoPA_NonValida = 30
    Scartato = 40
    eFT_Disp_PagoPA_Pagata = 45
    Riversato = 50
    Acquisito_Geco = 60
    Registrato_Geco = 70
    Importato_Geco = 80
    Notificato_Geco = 90
    ErroreTecnico = 100
    eFT_Disp_PagoPA_DaVersareOspite = 110
    eFT_Disp_PagoPA_DaVersareEnte = 120
    eFT_Disp_PagoPA_InVersamento = 130
    eFT_Disp_PagoPA_Versata = 140
    eFT_Disp_PagoPA_Eliminata = 150
End Enum
