''' <summary>
''' Reads the text replies of the services server. The first line is the header "00|code|text": code 0 (or the text
''' "OK" in place of the code) means success, any other code is an error whose text is logged (1 login refused,
''' 2 service not active, 3 data not valid, other server error). The lines after the header ("01|...", "02|...",
''' "03|...") are the reply's rows, kept in RighePersonalizzate even when the header reports an error (they say
''' what was refused).
''' </summary>
Public Class CGestoreServizi_ElaboraRisposta

    Public Const TIPO_RIGA_INTESTAZIONE As String = "00"

    Public RighePersonalizzate As New List(Of String)
    Public CodiceRisposta As String = ""
    Public DescrizioneRisposta As String = ""

    ''' <summary>
    ''' Parses pRisposta; errors are added to pLog (group pGruppoLog, with pTitolo before them when given).
    ''' </summary>
    Public Function LeggiRisposta(pRisposta As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String, Optional pTitolo As String = "") As GS_ElaboraRisposta_CodiciErrore
        Dim lEsito As GS_ElaboraRisposta_CodiciErrore
        RighePersonalizzate.Clear()
        CodiceRisposta = ""
        DescrizioneRisposta = ""

        Dim lRighe As New List(Of String)
        For Each lRiga As String In If(pRisposta, "").Replace(vbCr, "").Split(CChar(vbLf))
            If lRiga.Trim <> "" Then lRighe.Add(lRiga.Trim)
        Next

        If lRighe.Count = 0 Then
            lEsito = GS_ElaboraRisposta_CodiciErrore.RispostaVuota
            DescrizioneRisposta = "Nessuna risposta dal server"
        ElseIf Not lRighe(0).StartsWith(TIPO_RIGA_INTESTAZIONE & "|") Then
            lEsito = GS_ElaboraRisposta_CodiciErrore.FormatoNonValido
            DescrizioneRisposta = "Formato della risposta non corretto: " & lRighe(0)
        Else
            Dim lCampi() As String = lRighe(0).Split("|"c)
            CodiceRisposta = lCampi(1).Trim
            If lCampi.Length > 2 Then DescrizioneRisposta = String.Join("|", lCampi, 2, lCampi.Length - 2).Trim
            If CodiceRisposta.ToUpper = "OK" OrElse (IsNumeric(CodiceRisposta) AndAlso CInt(CodiceRisposta) = 0) Then
                lEsito = GS_ElaboraRisposta_CodiciErrore.NessunErrore
            ElseIf IsNumeric(CodiceRisposta) Then
                Select Case CInt(CodiceRisposta)
                    Case 1
                        lEsito = GS_ElaboraRisposta_CodiciErrore.ErroreLogin
                    Case 2
                        lEsito = GS_ElaboraRisposta_CodiciErrore.ServizioNonAttivo
                    Case 3
                        lEsito = GS_ElaboraRisposta_CodiciErrore.DatiNonValidi
                    Case Else
                        lEsito = GS_ElaboraRisposta_CodiciErrore.ErroreServer
                End Select
            Else
                ' "00|text": the text itself is the server's error.
                lEsito = GS_ElaboraRisposta_CodiciErrore.ErroreServer
                If DescrizioneRisposta = "" Then DescrizioneRisposta = CodiceRisposta
            End If
            For lIndice As Integer = 1 To lRighe.Count - 1
                RighePersonalizzate.Add(lRighe(lIndice))
            Next
        End If

        If lEsito <> GS_ElaboraRisposta_CodiciErrore.NessunErrore AndAlso pLog IsNot Nothing Then
            If pTitolo <> "" Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, pTitolo, pGruppoLog, "", False))
            Dim lTesto As String = DescrizioneRisposta
            If lTesto = "" Then lTesto = "Errore " & CodiceRisposta & " restituito dal server"
            pLog.Add(New CMessaggio(If(pTitolo <> "", Nothing, My.Resources.Lvw_Errore16), lTesto, pGruppoLog, "", False))
        End If
        Return lEsito
    End Function

End Class
