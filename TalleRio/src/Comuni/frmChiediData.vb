''' <summary>Asks for a date.</summary>
Public Class frmChiediData
    Inherits frmChiediBase

    Private ReadOnly dtpData As New DateTimePicker

    Public Sub New()
        dtpData.Format = DateTimePickerFormat.Short
        dtpData.Width = 160
        dtpData.Location = New Point(10, 6)
        pnlContenuto.Controls.Add(dtpData)
        Me.ClientSize = New Size(Me.ClientSize.Width, 170)
    End Sub

    ''' <summary>
    ''' Shows the question with pDataProposta (a date or its text; today when not given).
    ''' Returns the date chosen, or an unset date (Date.MinValue) when cancelled; with
    ''' pPermettiVuota the user may also untick the date to give none. With pConOra the time is
    ''' asked too.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, Optional ByVal pSottotitolo As String = "", Optional ByVal pDescrizione As String = "",
                           Optional ByVal pDataProposta As Object = Nothing, Optional ByVal pPermettiVuota As Boolean = False,
                           Optional ByVal pConOra As Boolean = False) As Date
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        Dim vData As Date = Today
        If pDataProposta IsNot Nothing AndAlso Not IsDBNull(pDataProposta) Then
            If TypeOf pDataProposta Is Date Then
                If CDate(pDataProposta) <> Date.MinValue Then vData = CDate(pDataProposta)
            Else
                Dim vLetta As Date
                If Date.TryParse(CStr(pDataProposta), Globalization.CultureInfo.GetCultureInfo("it-IT"), Globalization.DateTimeStyles.None, vLetta) Then vData = vLetta
            End If
        End If
        If pConOra Then
            dtpData.Format = DateTimePickerFormat.Custom
            dtpData.CustomFormat = "dd/MM/yyyy HH:mm"
        End If
        dtpData.ShowCheckBox = pPermettiVuota
        dtpData.Value = vData
        If MostraModale() Then
            If pPermettiVuota AndAlso Not dtpData.Checked Then Return Date.MinValue
            Return If(pConOra, dtpData.Value, dtpData.Value.Date)
        End If
        Return Date.MinValue
    End Function

End Class
