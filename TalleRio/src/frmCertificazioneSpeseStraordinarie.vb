' Partial Windows Forms class for the designer-managed form. It creates the form's controls in
' InitializeComponent, frees the designer component container when the form is disposed, and keeps
' a few private fields of form state. The controls include a toolbar with three buttons
' (cmdImpostazioni, cmdRipartizione, cmdRecord1), background panels with matching names, three
' MSListView lists (lvwSpese, lvwRiparto, lvwRecord1), a context menu mnuLvwRecord1, and many
' command buttons, radio options and text boxes. Because the controls are WithEvents fields, event
' handlers anywhere in the class can attach to them with Handles clauses.
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmCertificazioneSpeseStraordinarie
	Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
	''' <summary>
	''' The base Form constructor runs first, and then InitializeComponent builds every control
	''' declared below; any control referenced before InitializeComponent returns is still Nothing.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Try/Finally makes sure MyBase.Dispose runs even if disposing the component container
		' throws, so the form's own handle and controls are still released.
		Try
			' Managed components are released only when disposing is True, meaning an explicit
			' Dispose call and not finalization; components stays Nothing if the designer created
			' no non-visual components, which is why it is checked.
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' Each WithEvents field rewires its Handles-bound event handlers whenever it is assigned, so
	''' replacing a control instance at run time moves those handlers to the new object.
	''' </summary>
	Friend WithEvents MsTopPanel As MSControls.MSTopPanel
	Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
	Friend WithEvents pnlElencoRegistrazioni As MSControls.MsPanel
	Friend WithEvents lvwSpese As MSControls.MSListView
	Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
	Friend WithEvents MsPanel2 As MSControls.MsPanel
	Friend WithEvents pnlElencoRiparto As MSControls.MsPanel
	Friend WithEvents lvwRiparto As MSControls.MSListView
	Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
	Friend WithEvents collRiferimentoRiparto As System.Windows.Forms.ColumnHeader
	Friend WithEvents pnlSfondo As System.Windows.Forms.Panel
	Friend WithEvents pnlSfondoImpostazioni As System.Windows.Forms.Panel
	Friend WithEvents tbrMain As System.Windows.Forms.ToolStrip
	Friend WithEvents cmdImpostazioni As System.Windows.Forms.ToolStripButton
	Friend WithEvents cmdRipartizione As System.Windows.Forms.ToolStripButton
	Friend WithEvents pnlSfondoRipartizione As System.Windows.Forms.Panel
	Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
	Friend WithEvents lblCondominio As System.Windows.Forms.Label
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents cmdCondominio As MSControls.MSButton
	Friend WithEvents txtCodCond As MSControls.MSTextBox
	Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
	Friend WithEvents colRegistrazioni1 As System.Windows.Forms.ColumnHeader
	Friend WithEvents cmdAssegnaTipoIntervento As MSControls.MSButton
	Friend WithEvents cmdRecord1 As System.Windows.Forms.ToolStripButton
	Friend WithEvents pnlSfondoRecord1 As System.Windows.Forms.Panel
	Friend WithEvents pnlRecord1 As MSControls.MsPanel
	Friend WithEvents lvwRecord1 As MSControls.MSListView
	Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader17 As System.Windows.Forms.ColumnHeader
	''' <summary>
	''' Context menu whose items (the mnuVersato*, mnuPertinenze, mnuPersonalizza, mnuModelliCIR,
	''' mnuRecuperaDatiDaCIR and similar entries) are grouped by the ToolStripSeparator fields
	''' declared alongside them.
	''' </summary>
	Friend WithEvents mnuLvwRecord1 As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents txtAnnoFiscale As MSControls.MSTextBox
	Friend WithEvents cmdStampeRecord1 As MSControls.MSButton
	Friend WithEvents cmdVerifica As MSControls.MSButton
	Friend WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
	Friend WithEvents mnuVersatoTutto As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuVersatoNulloParziale As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents cmdRichiediDati As MSControls.MSButton
	Friend WithEvents cmdStampeRiparto As MSControls.MSButton
	Friend WithEvents cmdAssegnaProsecuzioneLavori As MSControls.MSButton
	Friend WithEvents ColumnHeader19 As System.Windows.Forms.ColumnHeader
	Friend WithEvents optRaggruppaRipartoPerUI As MSControls.MsRadioButton
	Friend WithEvents optRaggruppaRipartoPerNominativo As MSControls.MsRadioButton
	Friend WithEvents cmdAssegnaSN As MSControls.MSButton
	Friend WithEvents chkMostraStringaCatastale As MSControls.MsCheckBox
	Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnuSchedaAnagraficaPersona As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents cmdContabilizza As MSControls.MSButton
	Friend WithEvents colCessioneSconto As System.Windows.Forms.ColumnHeader
	Friend WithEvents mnuPertinenze As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnuPersonalizza As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
	Friend WithEvents colTipoPagamento As System.Windows.Forms.ColumnHeader
	Friend WithEvents cmdPreventivo As MSControls.MSButton
	Friend WithEvents cmdTipoPagamento As MSControls.MSButton
	Friend WithEvents optRaggruppaRipartoPerIntervento As MSControls.MsRadioButton
	Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader20 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader21 As System.Windows.Forms.ColumnHeader
	Friend WithEvents cmdGestisciCeditiSconti As MSControls.MSButton
	Friend WithEvents colTipoBanca As System.Windows.Forms.ColumnHeader
	Friend WithEvents optRegistrazioniPerTipoPagamento As MSControls.MsRadioButton
	Friend WithEvents optRegistrazioniPerIntervento As MSControls.MsRadioButton
	Friend WithEvents optRegistrazioniPerEsercizio As MSControls.MsRadioButton
	Friend WithEvents cmdGeneraFileCLPC As MSControls.MSButton
	Friend WithEvents cmdCIR_Comunicazione As MSControls.MSButton
	Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
	Friend WithEvents cmdTipoIntervento18 As MSControls.MSButton
	Friend WithEvents mnuModelliCIR As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Save dialog for choosing the path of a file the form writes; it is created with the form, so
	''' it is disposed together with the form.
	''' </summary>
	Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
	Friend WithEvents cmdEsportaPerVisto As MSControls.MSButton
	Friend WithEvents mnuRecuperaDatiDaCIR As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnuLegendaFlagCessioneSconto As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents cmdEsportaCoefficienti As MSControls.MSButton
	Friend WithEvents mnuTentaRecuperoOpzioni2023 As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents cmdFunzioniAvanzate As MSControls.MSButton
	Friend WithEvents mnuVersatoAnagrafica As ToolStripMenuItem
	Friend WithEvents mnuSeparatore1 As ToolStripSeparator
#End Region

	''' <summary>
	''' A Boolean field with no initializer, so it is False until code in the class sets it.
	''' </summary>
	Private mAbilitaCaricaLvwElencoRegistrazioni As Boolean
	''' <summary>
	''' Holds no object until it is assigned, so calls on it before assignment throw a
	''' NullReferenceException.
	''' </summary>
	Private mCertificazione As CCertificazioneSpeseStraordinarie
	''' <summary>
	''' The list is not created here, so it must be constructed before items are added.
	''' </summary>
	Private mIdentificativi As List(Of String)
	''' <summary>
	''' Until assigned, this holds the ePannello member whose value is zero, the default for an enum
	''' field.
	''' </summary>
	Private mPannelloAttivo As ePannello
	''' <summary>
	''' Field initializers run before the constructor body, so this is already False while
	''' InitializeComponent runs and controls raise events during setup; handlers can test it to
	''' ignore those events until the form sets it True.
	''' </summary>
	Private mFormPronto As Boolean = False
	''' <summary>
	''' Also starts as Nothing, so selected options exist only after code in the class assigns a
	''' collection.
	''' </summary>
	Private mOpzioniSelezionate As CPerCollection
End Class
