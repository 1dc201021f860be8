Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads a CIR telematic file (records B with their C, as CFiscali_Modello_CIR writes them) and
''' turns it into JSON: one object per communication with its fields and its options.
''' </summary>
Public Class CFiscali_Tracciato_CIR

    ''' <summary>The non-positional fields of a record: code (8) and value (16) from column 90.</summary>
    Public Shared Function LeggiCampi(ByVal pRecord As String) As Dictionary(Of String, String)
        Dim lRit As New Dictionary(Of String, String)
        Dim lPos As Integer = InizioCampiNonPosizionali - 1
        Dim lFine As Integer = Math.Min(pRecord.Length, FineCampiNonPosizionali)
        While lPos + 24 <= lFine
            Dim lCodice As String = pRecord.Substring(lPos, 8).Trim
            Dim lValore As String = pRecord.Substring(lPos + 8, 16)
            lPos += 24
            If lCodice = "" Then Exit While
            If lRit.ContainsKey(lCodice) Then
                lRit(lCodice) &= If(lValore.StartsWith("+"), lValore.Substring(1), lValore).TrimEnd
            Else
                lRit(lCodice) = lValore.Trim
            End If
        End While
        Return lRit
    End Function

    ''' <summary>
    ''' The JSON of the CIR text; "" with pMessaggio set when the text is not a CIR file.
    ''' </summary>
    Public Function TrasformaInJSON(ByVal pTesto As String, ByRef pMessaggio As CMessaggio) As String
        Dim lComunicazioni As New JArray
        Dim lCorrente As JObject = Nothing
        Dim lRighe() As String = If(pTesto, "").Replace(vbCr, "").Split(vbLf(0))

        For Each lRiga As String In lRighe
            If lRiga.Length < InizioCampiNonPosizionali Then Continue For
            Select Case lRiga(0)
                Case "B"c
                    lCorrente = New JObject
                    lCorrente("codice_fiscale") = lRiga.Substring(1, 16).Trim
                    lCorrente("numero") = CInt(Val(lRiga.Substring(17, 8)))
                    lCorrente("campi") = JObject.FromObject(LeggiCampi(lRiga))
                    lCorrente("opzioni") = New JArray
                    lComunicazioni.Add(lCorrente)
                Case "C"c
                    If lCorrente Is Nothing Then
                        pMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Record C senza il record B della comunicazione", "")
                        Return ""
                    End If
                    Dim lOpzione As New JObject
                    lOpzione("numero") = CInt(Val(lRiga.Substring(25, 8)))
                    lOpzione("campi") = JObject.FromObject(LeggiCampi(lRiga))
                    CType(lCorrente("opzioni"), JArray).Add(lOpzione)
            End Select
        Next

        If lComunicazioni.Count = 0 Then
            pMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Il file non contiene comunicazioni CIR", "")
            Return ""
        End If
        Dim lRit As New JObject
        lRit("comunicazioni") = lComunicazioni
        Return lRit.ToString(Newtonsoft.Json.Formatting.Indented)
    End Function
End Class
