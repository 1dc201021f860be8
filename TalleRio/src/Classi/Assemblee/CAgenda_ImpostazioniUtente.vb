''' <summary>
''' Le impostazioni dell'agenda dell'utente collegato: se aprirla all'avvio, e se e ogni quanti
''' minuti cercare i promemoria scaduti. Salvate come parametri di sistema (CSetDiParametri).
''' </summary>
Public Class CAgenda_ImpostazioniUtente
    Inherits CSetDiParametri

    ''' <summary>
    ''' The default reminder interval, in minutes.
    ''' </summary>
    Public Const INTERVALLO_MINUTI_PREDEFINITO As Integer = 15

    Public Sub New()
        Me.NomeSingolo = "Impostazioni agenda"
        ' Defaults: the agenda does not open at start-up, the reminder check is on, and it repeats
        ' every INTERVALLO_MINUTI_PREDEFINITO minutes.
        ElencoCampi.CreaEAggiungiCampo("Mostra_All_Avvio", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "Apri l'agenda all'avvio")
        ElencoCampi.CreaEAggiungiCampo("Promemoria_Attivo", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "Cerca i promemoria scaduti")
        ElencoCampi.CreaEAggiungiCampo("Intervallo_Minuti", PerFieldType.ftInteger, 0, False, True, INTERVALLO_MINUTI_PREDEFINITO, Nothing, "Ogni quanti minuti")
    End Sub

    ''' <summary>Un insieme di impostazioni per ogni utente.</summary>
    Public Overrides Function GetValoreChiave() As String
        ' The key includes the user name, so each user keeps a separate set; it needs a current
        ' user.
        Return "Agenda_" & MainController.LinkUtenteCorrente.Username
    End Function

    Public Property MostraAllAvvio As Boolean
        Get
            Return getCampo("Mostra_All_Avvio").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Mostra_All_Avvio").AsBoolean = value
        End Set
    End Property

    Public Property PromemoriaAttivo As Boolean
        Get
            Return getCampo("Promemoria_Attivo").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Promemoria_Attivo").AsBoolean = value
        End Set
    End Property

    Public Property IntervalloMinuti As Integer
        Get
            Return getCampo("Intervallo_Minuti").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Intervallo_Minuti").AsInteger = value
        End Set
    End Property
End Class
