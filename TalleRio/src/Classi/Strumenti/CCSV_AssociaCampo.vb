''' <summary>
''' Ties a datum (IdentificativoCampo, a TCSV_AssociaCampo value as text) to the zero-based column
''' Posizione of a CSV row; a non-empty ValoreForzato is used in place of the column's text
''' (CSV_GetValoreCampo).
''' </summary>
Public Class CCSV_AssociaCampo

    Public Property IdentificativoCampo As String = ""
    Public Property Posizione As Integer = -1
    Public Property ValoreForzato As String = ""
    Public Property Descrizione As String = ""

    Public Sub New()
    End Sub

    Public Sub New(pIdentificativo As TCSV_AssociaCampo, pPosizione As Integer, Optional pValoreForzato As String = "", Optional pDescrizione As String = "")
        IdentificativoCampo = CStr(CInt(pIdentificativo))
        Posizione = pPosizione
        ValoreForzato = pValoreForzato
        Descrizione = pDescrizione
    End Sub

    Public Overrides Function ToString() As String
        Return IdentificativoCampo & "=" & Posizione
    End Function

End Class
