' Declares, within the main form's partial class, the menu items, separators and toolbar controls
' of the main window, each as a Friend WithEvents field that stays Nothing until assigned. Because
' of WithEvents, a procedure whose Handles clause names one of these fields is bound to whatever
' object the field currently holds, and assigning a new object moves those handlers to it. Friend
' exposes the fields to all code in the same assembly.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Controls "
    Friend WithEvents mnuImportaPIGC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaMunifex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCreazioneAutomaticaSpese As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConvertiP7M_Xml As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCreaPDFdaXml As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PassaggioDiConsegneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPassaggioConsegne_Esporta As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPassaggioConsegne_Importa As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' ToolStripSeparator entries run no command and only divide menu groups visually.
    ''' </summary>
    Friend WithEvents ToolStripMenuItem61 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPassaggioConsegne_ModuloCessione As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem64 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPassaggioConsegne_ModuloAcquisizione As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' From here on, types are written without the System.Windows.Forms prefix, so these lines
    ''' compile only while that namespace is imported, since this file has no Imports statement.
    ''' </summary>
    Friend WithEvents mnuImportaGEONORDEST As ToolStripMenuItem
    Friend WithEvents mnuBollettiniPostaliPremarcati As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem65 As ToolStripSeparator
    Friend WithEvents mnuConvertiBaioXml As ToolStripMenuItem
    Friend WithEvents mnuImportaSfera As ToolStripMenuItem
    Friend WithEvents mnuServiziAggiuntivi As ToolStripMenuItem
    Friend WithEvents mnuDeblattizzazione As ToolStripMenuItem
    Friend WithEvents mnuDeformicazione As ToolStripMenuItem
    Friend WithEvents mnuDerattizzazione As ToolStripMenuItem
    Friend WithEvents mnuDisinfestazioneZanzare As ToolStripMenuItem
    Friend WithEvents mnuServiziAggiuntivi_Listino As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem66 As ToolStripSeparator
    ''' <summary>
    ''' This ToolStripButton and the ToolStripComboBox below are toolbar items rather than menu
    ''' entries. They are still wired through WithEvents in the same way.
    ''' </summary>
    Friend WithEvents cmdAnnullaRappresentanteFiscale As ToolStripButton
    Friend WithEvents cmbRappresentanteFiscale As ToolStripComboBox
    Friend WithEvents mnuVisualizzaSDI As ToolStripMenuItem
    Friend WithEvents mnuCopiaCodiceSDI As ToolStripMenuItem
    Friend WithEvents mnuStatoDebug As ToolStripMenuItem
    Friend WithEvents mnuStatoLogCache As ToolStripMenuItem
    Friend WithEvents mnuScriviLogCache As ToolStripMenuItem
    Friend WithEvents mnuServizioTelematico770 As ToolStripMenuItem
    Friend WithEvents mnuServizioTelematicoCU As ToolStripMenuItem
    Friend WithEvents mnuCLPC_ServizioTelematico As ToolStripMenuItem
    Friend WithEvents mnuCIR_Comunicazioni As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem16 As ToolStripSeparator
    Friend WithEvents mnuCIR_ServizioTelematico As ToolStripMenuItem
    Friend WithEvents mnuConvertiCIRInJSON As ToolStripMenuItem
    Friend WithEvents mnuPannelloServiziOnline As ToolStripMenuItem
    Friend WithEvents cmdResidui As ToolStripButton
    ''' <summary>
    ''' The last field before the region closes, declared like the other menu items.
    ''' </summary>
    Friend WithEvents mnuRiepilogoInviiCU As ToolStripMenuItem
#End Region
End Class
