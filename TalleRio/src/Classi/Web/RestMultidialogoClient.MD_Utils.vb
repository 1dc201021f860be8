Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module RestMultidialogoClient

    ''' <summary>
    ''' Funzioni di supporto del client REST: client HTTP, richieste con il token della licenza,
    ''' lettura dello stato di una risposta.
    ''' </summary>
    Public Class MD_Utils

        ''' <summary>
        ''' Un client che accetta JSON; il timeout lo imposta il chiamante.
        ''' </summary>
        Public Shared Function CreateHttpClient() As HttpClient
            Dim aClient As New HttpClient()
            aClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            Return aClient
        End Function

        ''' <summary>
        ''' Una richiesta con il token corrente della licenza (Bearer) e le intestazioni del
        ''' client; json vuoto = richiesta senza corpo.
        ''' </summary>
        Public Shared Function CreateCurrTokenRequest(pLicenza As CMultidialogo_Licenza, url As String, json As String, method As String) As HttpRequestMessage
            Return CreateRequest(url, pLicenza.Token, json, method)
        End Function

        Public Shared Function CreateRequest(url As String, token As String, json As String, method As String) As HttpRequestMessage
            Dim aRequest As New HttpRequestMessage(New HttpMethod(method.ToUpper), New Uri(url))
            aRequest.Headers.Add("X-api-client-name", "geco")
            aRequest.Headers.Add("X-api-client-version", MainInstaller.ParametriDiVersione.VersioneEseguibile)
            If Not String.IsNullOrEmpty(token) Then
                aRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
            End If
            If Not String.IsNullOrEmpty(json) Then
                aRequest.Content = New StringContent(json, System.Text.Encoding.UTF8, "application/json")
            End If
            Return aRequest
        End Function

        ''' <summary>
        ''' Lo stato di una risposta JSON ("status"), in maiuscolo: "OK" se riuscita. Una risposta
        ''' che non è JSON o senza stato dà "".
        ''' </summary>
        Public Shared Function GetResponseStatus(pRisposta As String) As String
            If String.IsNullOrEmpty(pRisposta) Then Return ""
            Try
                Dim aToken As JToken = JToken.Parse(pRisposta)
                If TypeOf aToken Is JObject Then
                    Dim aStatus As JToken = CType(aToken, JObject)("status")
                    If aStatus IsNot Nothing Then Return aStatus.ToString.ToUpper
                End If
            Catch ex As JsonException
            End Try
            Return ""
        End Function

    End Class

End Module
