''' <summary>Asks for an amount, a date and a description together (e.g. the data of a new registration).</summary>
Public Class frmChiediDataImporto
    Inherits frmChiediBase

    ''' <summary>
    ''' Fields filled by Mostra and read back after OK. The amount is a plain text box that is
    ''' parsed only when OK is clicked.
    ''' </summary>
    Private ReadOnly txtImporto As New TextBox
    Private ReadOnly dtpData As New DateTimePicker
    Private ReadOnly txtDescrizione As New TextBox

    Public Sub New()
        ' Rows are laid out 30 pixels apart from y = 6, so Importo sits at 6, Data at 36 and
        ' Descrizione at 66. Each label is 3 pixels lower so it lines up with the text inside its
        ' control.
        Dim vRiga As Integer = 6
        For Each vCoppia In {New KeyValuePair(Of String, Control)("Importo", txtImporto),
                              New KeyValuePair(Of String, Control)("Data", dtpData),
                              New KeyValuePair(Of String, Control)("Descrizione", txtDescrizione)}
            Dim vEtichetta As New Label With {.Text = vCoppia.Key}
            vEtichetta.SetBounds(10, vRiga + 3, 80, 20)
            vCoppia.Value.SetBounds(94, vRiga, 320, 22)
            pnlContenuto.Controls.Add(vEtichetta)
            pnlContenuto.Controls.Add(vCoppia.Value)
            vRiga += 30
        Next
        ' The loop gives every control a width of 320, so the amount and the date are narrowed to
        ' 140 afterwards; the description keeps the full width.
        txtImporto.Width = 140
        txtImporto.TextAlign = HorizontalAlignment.Right
        dtpData.Width = 140
        dtpData.Format = DateTimePickerFormat.Short
        Me.ClientSize = New Size(Me.ClientSize.Width, 230)
    End Sub

    ''' <summary>
    ''' Shows the three fields filled with the values passed; on OK writes them back and returns
    ''' True, on cancel leaves them and returns False. With pDescrizioneObbligatoria the
    ''' description may not be left empty.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String,
                           ByRef pImporto As Double, ByRef pData As Date, ByRef pTesto As String,
                           Optional ByVal pDescrizioneObbligatoria As Boolean = False) As Boolean
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        ' The amount is shown with exactly two decimals in the current culture. For example,
        ' 1234.5 under an Italian culture shows as "1234,50", the same form the OK handler parses
        ' back.
        txtImporto.Text = pImporto.ToString("0.00", Globalization.CultureInfo.CurrentCulture)
        ' Date.MinValue stands for "no date", so the picker starts at today instead.
        dtpData.Value = If(pData = Date.MinValue, Today, pData)
        txtDescrizione.Text = If(pTesto, "")
        ' The OK handler captures vImporto and fills it through TryParse. It is read only after
        ' the dialog is accepted, so it holds the value parsed on the click that closed the form.
        Dim vImporto As Double
        AddHandler cmdOK.Click, Sub()
                                    ' The € sign and the spaces are removed first, so "€ 12,50" is
                                    ' accepted. Setting DialogResult back to None keeps the modal
                                    ' form open so the field can be corrected.
                                    If Not Double.TryParse(txtImporto.Text.Replace("€", "").Trim, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, vImporto) Then
                                        MSMsgBox("Indicare un importo valido", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    ElseIf pDescrizioneObbligatoria AndAlso txtDescrizione.Text.Trim = "" Then
                                        MSMsgBox("Indicare la descrizione", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    End If
                                End Sub
        ' On cancel the ByRef arguments keep the caller's values.
        If Not MostraModale() Then Return False
        pImporto = vImporto
        ' Only the day is kept; any time in the picker is dropped.
        pData = dtpData.Value.Date
        pTesto = txtDescrizione.Text
        Return True
    End Function

End Class
