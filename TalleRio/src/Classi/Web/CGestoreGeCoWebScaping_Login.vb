Imports GecoWebScraping.Classi

''' <summary>
''' Le credenziali con cui accedere a un portale (Agenzia delle Entrate o BancoPosta) per conto
''' di un amministratore: utente, password, PIN, codice segreto dell'intermediario, tipo di utenza
''' e modalità di accesso, e il servizio per cui si accede.
''' </summary>
Public Class CGestoreGeCoWebScaping_Login

    Public Property LinkAmministratore As CAmministratore
    Public Property Servizio As Object
    Public Property Utente As String = ""
    Public Property Password As String = ""
    Public Property PIN As String = ""
    Public Property CodiceSegretoIntermediario As String = ""
    Public Property TipoUtenza As TipologiaUtenza_Enum = TipologiaUtenza_Enum.Fisconline
    ''' <summary>Mostra il browser durante il lavoro (sempre con SPID, che chiede l'intervento).</summary>
    Public Property SuggerisciMostraBrowser As Boolean = False

    Public ReadOnly Property ModalitàAccesso As TipoLoginEnum
        Get
            Select Case TipoUtenza
                Case TipologiaUtenza_Enum.SPID
                    Return TipoLoginEnum.SPID
                Case TipologiaUtenza_Enum.BancoPostaOnline
                    Return TipoLoginEnum.BancoPostaOnline
                Case Else
                    Return TipoLoginEnum.Credenziali
            End Select
        End Get
    End Property

End Class
