''' <summary>Asks for a text (a password when pCarattereMaschera is given, several lines with pMultiriga).</summary>
Public Class frmChiediTesto
    Inherits frmChiediBase

    Private ReadOnly txtTesto As New TextBox

    Public Sub New()
        ' Docked to the top of the content panel, so the box always spans its full width.
        txtTesto.Dock = DockStyle.Top
        pnlContenuto.Controls.Add(txtTesto)
    End Sub

    ''' <summary>
    ''' Shows the question with pTestoProposto already written; returns the text typed, "" when
    ''' cancelled. pCausale names the catalogue of ready texts the caller offers for this field;
    ''' pLunghezzaMassima (when above 0) limits the length.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, Optional ByVal pSottotitolo As String = "", Optional ByVal pDescrizione As String = "",
                           Optional ByVal pCarattereMaschera As String = "", Optional ByVal pMultiriga As Boolean = False,
                           Optional ByVal pCausale As eCausaliCatalogoTesti = eCausaliCatalogoTesti.Nessuna,
                           Optional ByVal pTestoProposto As String = "", Optional ByVal pMaiuscolo As Boolean = False,
                           Optional ByVal pLunghezzaMassima As Integer = 0, Optional ByVal pLunghezzaMinima As Integer = 0,
                           Optional ByVal pObbligatorio As Boolean = False, Optional ByVal pSuggerimento As String = "") As String
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        ' Only the first character of pCarattereMaschera is used as the mask. With "" or Nothing
        ' the text stays visible.
        If Not String.IsNullOrEmpty(pCarattereMaschera) Then txtTesto.PasswordChar = pCarattereMaschera(0)
        If pMultiriga Then
            txtTesto.Multiline = True
            txtTesto.ScrollBars = ScrollBars.Vertical
            txtTesto.AcceptsReturn = True
            txtTesto.Height = 140
            ' The window grows by 120 pixels in both directions to make room for the 140-pixel
            ' multi-line box.
            Me.ClientSize = New Size(Me.ClientSize.Width + 120, Me.ClientSize.Height + 120)
        End If
        If pMaiuscolo Then txtTesto.CharacterCasing = CharacterCasing.Upper
        ' MaxLength limits what the user can type, not text set from code. A longer pTestoProposto
        ' is therefore still shown in full.
        If pLunghezzaMassima > 0 Then txtTesto.MaxLength = pLunghezzaMassima
        txtTesto.Text = If(pTestoProposto, "")
        If pSuggerimento <> "" Then
            ' The tooltip is created only when there is a hint to show.
            Dim vTip As New ToolTip
            vTip.SetToolTip(txtTesto, pSuggerimento)
        End If
        AddHandler cmdOK.Click, Sub()
                                    ' Length is measured on the trimmed text, so spaces alone
                                    ' count as empty. For example, with pLunghezzaMinima 3, the
                                    ' text "  ab " measures 2 and is refused.
                                    Dim vLunghezza As Integer = txtTesto.Text.Trim.Length
                                    If (pObbligatorio AndAlso vLunghezza = 0) OrElse (pLunghezzaMinima > 0 AndAlso vLunghezza < pLunghezzaMinima) Then
                                        MSMsgBox("Indicare un valore valido", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    End If
                                End Sub
        ' The text is returned as typed, without trimming. Cancel returns "", the same value an
        ' accepted empty text gives.
        If MostraModale() Then Return txtTesto.Text
        Return ""
    End Function

End Class
