''' <summary>Asks for an amount (or another number such as a rate).</summary>
Public Class frmChiediImporto
    Inherits frmChiediBase

    Private ReadOnly lblEtichetta As New Label
    Private ReadOnly txtImporto As New TextBox
    Private ReadOnly lblNota As New Label

    Public Sub New()
        ' The label is placed 3 pixels lower than the box so their text lines up. The note below
        ' them is 34 pixels tall, enough for two lines.
        lblEtichetta.SetBounds(10, 9, 90, 20)
        txtImporto.SetBounds(104, 6, 140, 22)
        txtImporto.TextAlign = HorizontalAlignment.Right
        lblNota.SetBounds(10, 36, 410, 34)
        pnlContenuto.Controls.Add(lblEtichetta)
        pnlContenuto.Controls.Add(txtImporto)
        pnlContenuto.Controls.Add(lblNota)
        Me.ClientSize = New Size(Me.ClientSize.Width, 200)
    End Sub

    ''' <summary>
    ''' Shows the question with pImportoProposto written in; pNota is shown under the field and
    ''' pEtichetta before it. Returns the number typed; when cancelled returns 0 and sets
    ''' pAnnullato.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, Optional ByVal pSottotitolo As String = "", Optional ByVal pDescrizione As String = "",
                           Optional ByVal pImportoProposto As Decimal = 0, Optional ByVal pNota As String = "",
                           Optional ByRef pAnnullato As Boolean = False, Optional ByVal pEtichetta As String = "Importo") As Decimal
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        ' An empty label falls back to "Importo", so the field is never shown without a caption.
        lblEtichetta.Text = If(pEtichetta <> "", pEtichetta, "Importo")
        lblNota.Text = If(pNota, "")
        ' The format "0.00####" shows at least two and at most six decimals. Under an Italian
        ' culture 5 shows as "5,00" and a rate of 0.125 as "0,125".
        txtImporto.Text = pImportoProposto.ToString("0.00####", Globalization.CultureInfo.CurrentCulture)
        ' Filled by the OK handler's TryParse. After an accepted dialog it holds the value typed,
        ' and it stays 0 until then.
        Dim vValore As Decimal = 0
        AddHandler cmdOK.Click, Sub()
                                    ' NumberStyles.Number accepts a sign, a decimal point and
                                    ' thousands separators in the current culture. The € sign and
                                    ' the spaces are removed first.
                                    If Not Decimal.TryParse(txtImporto.Text.Replace("€", "").Trim, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, vValore) Then
                                        MSMsgBox("Indicare un valore numerico", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    End If
                                End Sub
        ' pAnnullato is set on both paths, so a caller can tell a cancelled dialog from an
        ' accepted 0.
        If MostraModale() Then
            pAnnullato = False
            Return vValore
        End If
        pAnnullato = True
        Return 0
    End Function

End Class
