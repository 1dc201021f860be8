''' <summary>Asks for a period (start and end date).</summary>
Public Class frmChiediIntervalloDate
    Inherits frmChiediBase

    Private ReadOnly dtpDal As New DateTimePicker
    Private ReadOnly dtpAl As New DateTimePicker

    Public Sub New()
        Dim lblDal As New Label With {.Text = "Dal"}
        Dim lblAl As New Label With {.Text = "Al"}
        lblDal.SetBounds(10, 9, 30, 20)
        dtpDal.SetBounds(44, 6, 130, 22)
        lblAl.SetBounds(190, 9, 30, 20)
        dtpAl.SetBounds(224, 6, 130, 22)
        dtpDal.Format = DateTimePickerFormat.Short
        dtpAl.Format = DateTimePickerFormat.Short
        pnlContenuto.Controls.AddRange(New Control() {lblDal, dtpDal, lblAl, dtpAl})
        Me.ClientSize = New Size(Me.ClientSize.Width, 170)
    End Sub

    ''' <summary>
    ''' Shows the period passed (today for an unset date); on OK writes the chosen dates back and
    ''' returns True. An end before the start is refused.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String,
                           ByRef pDataInizio As Date, ByRef pDataFine As Date) As Boolean
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        dtpDal.Value = If(pDataInizio = Date.MinValue, Today, pDataInizio)
        dtpAl.Value = If(pDataFine = Date.MinValue, Today, pDataFine)
        AddHandler cmdOK.Click, Sub()
                                    If dtpAl.Value.Date < dtpDal.Value.Date Then
                                        MSMsgBox("La data finale è precedente a quella iniziale", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    End If
                                End Sub
        If Not MostraModale() Then Return False
        pDataInizio = dtpDal.Value.Date
        pDataFine = dtpAl.Value.Date
        Return True
    End Function

End Class
