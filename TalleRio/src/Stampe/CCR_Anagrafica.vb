''' <summary>
''' Riga anagrafica passata ai report (destinatario di lettere, bollettini, schede personali): i
''' campi di CStampaGenerica_Dettaglio più i dati anagrafici e d'indirizzo.
''' </summary>
Public Class CCR_Anagrafica
    Inherits CStampaGenerica_Dettaglio

    ''' <summary>
    ''' A plain data holder for reports. Every string property except Località starts as an empty
    ''' string, so unset fields reach the report as blanks. The integer ids and Double1 start at
    ''' zero, and they are plain numbers with no link to the objects they identify.
    ''' </summary>
    Public Property Id2 As Integer
    Public Property IdLicenza As Integer
    Public Property IdAmministratore As Integer
    Public Property IdCondominio As Integer
    Public Property IdEsercizio As Integer
    Public Property IdAnagrafica As Integer
    ''' <summary>
    ''' LinkAnagrafica and LinkBarCodeRata carry objects next to the plain fields and start as
    ''' Nothing. LinkBarCodeRata is typed Object, so it accepts any value the caller stores.
    ''' </summary>
    Public Property LinkAnagrafica As CAnagrafica
    Public Property LinkBarCodeRata As Object
    Public Property Titolo As String = ""
    Public Property RagioneSociale As String = ""
    Public Property Cognome As String = ""
    Public Property Nome As String = ""
    Public Property CodiceFiscale As String = ""
    Public Property PartitaIVA As String = ""
    Public Property Presso As String = ""
    Public Property Indirizzo As String = ""
    Public Property CAP As String = ""
    Public Property Località As String
    Public Property Comune As String = ""
    Public Property Provincia As String = ""
    Public Property SiglaNazione As String = ""
    Public Property Luogo As String = ""
    Public Property Interni As String = ""
    Public Property CodiceRaggruppamento As String = ""
    ''' <summary>
    ''' Barcode and BarCodeSpaziato are independent strings, so whoever fills the row sets each one
    ''' separately.
    ''' </summary>
    Public Property Barcode As String = ""
    Public Property BarCodeSpaziato As String = ""
    Public Property IntestazionePostSang As String = ""
    Public Property Tipo1 As String = ""
    Public Property Double1 As Double
    Public Property Intero4 As Integer
    Public Property Testo6 As String = ""
    Public Property Testo7 As String = ""
    Public Property Testo8 As String = ""
    Public Property Testo9 As String = ""
    Public Property Testo10 As String = ""
    Public Property Testo11 As String = ""
    Public Property Testo12 As String = ""
    Public Property Testo13 As String = ""
    Public Property PosizioneC4 As String = ""

End Class
