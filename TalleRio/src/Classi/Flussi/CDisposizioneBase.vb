''' <summary>
''' Un record a posizioni fisse (120 caratteri) di un flusso CBI (bonifici, F24). I campi del record sono
''' quelli dichiarati in ElencoCampi dopo i campi di sistema, nell'ordine, fino al campo "break_out"
''' escluso; i campi di collegamento non fanno parte del record. La lunghezza del campo è la sua ampiezza:
''' tipo_record (3, per esempio " 10"), numero_progressivo (7, zeri a sinistra), testi allineati a sinistra
''' con spazi, numeri interi con zeri a sinistra, importi in centesimi con zeri a sinistra, date GGMMAA.
''' </summary>
Public Class CDisposizioneBase
    Inherits CPerElement

    ''' <summary>Quanti campi di sistema precedono i campi del record (Id, Posizione, descrizioni, SysUtils, ...).</summary>
    Private Const NumeroCampiSistema As Integer = 8

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Testa", PerFieldType.ftInteger, GetType(CDisposizionePagamento), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampo("tipo_record", PerFieldType.ftString, 3, False, False, "")
        ElencoCampi.CreaEAggiungiCampo("numero_progressivo", PerFieldType.ftInteger, 7, False, True, 0)
    End Sub

    Public Property TipoRecord As String
        Get
            Return getCampo("tipo_record").AsString.Trim
        End Get
        Set(value As String)
            getCampo("tipo_record").AsString = If(value, "").Trim.PadLeft(3)
        End Set
    End Property

    Public Property NumeroProgressivo As Integer
        Get
            Return getCampo("numero_progressivo").AsInteger
        End Get
        Set(value As Integer)
            getCampo("numero_progressivo").AsInteger = value
        End Set
    End Property

    ''' <summary>I campi del record, nell'ordine del tracciato.</summary>
    Public Function GetCampiRecord() As List(Of CField)
        Dim vRis As New List(Of CField)
        Dim vIndice As Integer = 0
        For Each vCampo As CField In ElencoCampi
            vIndice += 1
            If vIndice <= NumeroCampiSistema Then Continue For
            If vCampo.FieldName.ToLower = "break_out" Then Exit For
            If vCampo.Linker Then Continue For
            vRis.Add(vCampo)
        Next
        Return vRis
    End Function

    ''' <summary>Il valore di un campo scritto nella sua ampiezza.</summary>
    Public Shared Function FormattaCampo(pCampo As CField) As String
        Dim vLunghezza As Integer = pCampo.Lunghezza
        Dim vTesto As String
        Select Case pCampo.FieldType
            Case PerFieldType.ftDateTime, PerFieldType.ftDate
                Dim vValore As Object = pCampo.FieldValue
                If vValore Is Nothing OrElse IsDBNull(vValore) OrElse Not IsDate(vValore) OrElse CDate(vValore) = Date.MinValue Then
                    vTesto = ""
                Else
                    vTesto = CDate(vValore).ToString("ddMMyy")
                End If
                Return vTesto.PadRight(vLunghezza).Substring(0, vLunghezza)
            Case PerFieldType.ftDouble, PerFieldType.ftCurrency
                Dim vValore As Object = pCampo.FieldValue
                If vValore Is Nothing OrElse IsDBNull(vValore) OrElse Not IsNumeric(vValore) Then
                    vTesto = If(pCampo.ValoreCampoVuoto, "")
                    Return vTesto.PadLeft(vLunghezza, "0"c).Substring(0, vLunghezza)
                End If
                vTesto = CLng(Math.Round(Math.Abs(CDec(vValore)) * 100, 0)).ToString
                Return vTesto.PadLeft(vLunghezza, "0"c).Substring(vTesto.PadLeft(vLunghezza, "0"c).Length - vLunghezza)
            Case PerFieldType.ftInteger
                vTesto = Math.Abs(pCampo.AsInteger).ToString
                vTesto = vTesto.PadLeft(vLunghezza, "0"c)
                Return vTesto.Substring(vTesto.Length - vLunghezza)
            Case Else
                vTesto = Txt_SostituisciAccenti(If(pCampo.AsString, "")).Replace(vbCr, " ").Replace(vbLf, " ")
                If pCampo.FieldName.ToLower = "tipo_record" Then Return vTesto.Trim.PadLeft(vLunghezza).Substring(0, vLunghezza)
                Return vTesto.PadRight(vLunghezza).Substring(0, vLunghezza)
        End Select
    End Function

    ''' <summary>
    ''' Il testo del record: i campi del record scritti nella loro ampiezza, senza gli ultimi vEscludiUltimi.
    ''' </summary>
    Public Overridable Function CreaTesto(Optional vEscludiUltimi As Integer = 0) As String
        Dim vCampi As List(Of CField) = GetCampiRecord()
        Dim vSb As New Text.StringBuilder
        For i As Integer = 0 To vCampi.Count - 1 - vEscludiUltimi
            vSb.Append(FormattaCampo(vCampi(i)))
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' Riempie i campi leggendo il record pTesto con lo stesso tracciato di CreaTesto. Torna False se il testo
    ''' è più corto del tracciato.
    ''' </summary>
    Public Overridable Function LeggiTesto(pTesto As String) As Boolean
        Dim vPos As Integer = 0
        For Each vCampo As CField In GetCampiRecord()
            If pTesto.Length < vPos + vCampo.Lunghezza Then Return False
            Dim vParte As String = pTesto.Substring(vPos, vCampo.Lunghezza)
            vPos += vCampo.Lunghezza
            Select Case vCampo.FieldType
                Case PerFieldType.ftDateTime, PerFieldType.ftDate
                    If vParte.Trim.Length = 6 AndAlso IsNumeric(vParte) Then
                        vCampo.AsDateTime = New Date(2000 + CInt(vParte.Substring(4, 2)), CInt(vParte.Substring(2, 2)), CInt(vParte.Substring(0, 2)))
                    End If
                Case PerFieldType.ftDouble, PerFieldType.ftCurrency
                    If IsNumeric(vParte) Then vCampo.FieldValue = CDec(vParte) / 100
                Case PerFieldType.ftInteger
                    If IsNumeric(vParte) Then vCampo.AsInteger = CInt(vParte)
                Case Else
                    vCampo.AsString = vParte.TrimEnd
            End Select
        Next
        Return True
    End Function

    ''' <summary>Riempie il record dai dati del pagamento (vElement) e della fattura; la base imposta il solo progressivo.</summary>
    Public Overridable Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        NumeroProgressivo = vNumeroProgressivo
        Return True
    End Function

End Class
