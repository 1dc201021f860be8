<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmtest
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtTesto = New TalleRio.SmartBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.cmdTestMyKeys = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtTesto
        '
        Me.txtTesto.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtTesto.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtTesto.Location = New System.Drawing.Point(100, 85)
        Me.txtTesto.Name = "txtTesto"
        Me.txtTesto.Nascondi = False
        Me.txtTesto.SalvaStatoControllo = False
        Me.txtTesto.SelectionAlignment = TextAlign.Left
        Me.txtTesto.SelezionaTestoSuFocus = True
        Me.txtTesto.Size = New System.Drawing.Size(531, 128)
        Me.txtTesto.TabIndex = 0
        Me.txtTesto.Text = ""
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(121, 241)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 30)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "sinistra"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(224, 241)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 30)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "centro"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(323, 241)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 30)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "destra"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(423, 241)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 30)
        Me.Button4.TabIndex = 4
        Me.Button4.Text = "giustificato"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'cmdTestMyKeys
        '
        Me.cmdTestMyKeys.Location = New System.Drawing.Point(121, 349)
        Me.cmdTestMyKeys.Name = "cmdTestMyKeys"
        Me.cmdTestMyKeys.Size = New System.Drawing.Size(90, 30)
        Me.cmdTestMyKeys.TabIndex = 5
        Me.cmdTestMyKeys.Text = "Test MyKeys"
        Me.cmdTestMyKeys.UseVisualStyleBackColor = True
        '
        'frmtest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.cmdTestMyKeys)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.txtTesto)
        Me.Name = "frmtest"
        Me.Text = "frmtest"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtTesto As TalleRio.SmartBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents cmdTestMyKeys As Button
End Class
