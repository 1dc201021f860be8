''' <summary>
''' Un dato di una stampa a campi incrociati (tabella "dati" del report): il valore all'incrocio
''' di una colonna (per esempio un'anagrafica o un'unità immobiliare) con una riga (per esempio
''' una rata o una fascia di consumo), con sottocolonna, gruppi di righe e l'indicazione dei
''' totali in cui rientra.
''' </summary>
Public Class CStampaCampoIncrociato

    Public Property TipoColonna As Integer
    Public Property TipoDettaglio As Integer
    Public Property Importo As Double
    Public Property Testo As String = ""
    Public Property IdColonna As String = ""
    Public Property DescrizioneColonna As String = ""
    Public Property IdRiga As String = ""
    Public Property DescrizioneRiga As String = ""
    ''' <summary>Il dato rientra nei totali di riga (InserisciTotaleDiRiga).</summary>
    Public Property IncludiNeiTotaliDiRiga As Boolean
    ''' <summary>Il dato rientra nella colonna dei totali (InserisciTotaliDiColonna).</summary>
    Public Property IncludiNelTotaleDiColonna As Boolean
    Public Property IdSottoColonna As String = ""
    Public Property DescrizioneSottoColonna As String = ""
    Public Property Decimali As Integer
    Public Property IdGruppo1 As String = ""
    Public Property DescrizioneGruppo1 As String = ""
    Public Property IdGruppo2 As String = ""
    Public Property DescrizioneGruppo2 As String = ""
    Public Property Colore As Integer
    Public Property Stile As Integer

    ' Gli elementi a cui si riferisce il dato (unità immobiliare, anagrafica, condominio, edificio, scala).
    Public Property LinkUI As Object
    Public Property LinkAnagrafica As Object
    Public Property LinkCondominio As Object
    Public Property LinkEdificio As Object
    Public Property LinkScala As Object

    ''' <summary>L'importo come testo, con i decimali del dato.</summary>
    Public ReadOnly Property ImportoFormattato As String
        Get
            Return Importo.ToString("N" & Math.Max(Decimali, 0))
        End Get
    End Property

End Class
