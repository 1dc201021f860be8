''' <summary>
''' Un campo unione di un modello di stampa: il nome del campo (senza i separatori &lt;# #&gt;), il
''' valore assegnato e se il valore non si è potuto calcolare (Errore).
''' </summary>
Public Structure STRUCT_ModelloStampaCampoUnione
    Public CampoTAGSenzaSeparatori As String
    Public ValoreAssegnato As String
    Public Errore As Boolean

    Public Sub New(pCampoTAGSenzaSeparatori As String, pValoreAssegnato As String, pErrore As Boolean)
        CampoTAGSenzaSeparatori = pCampoTAGSenzaSeparatori
        ValoreAssegnato = pValoreAssegnato
        Errore = pErrore
    End Sub
End Structure
