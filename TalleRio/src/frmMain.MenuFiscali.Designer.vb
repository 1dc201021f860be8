Partial Class frmMain
    Inherits System.Windows.Forms.Form


    Friend WithEvents mnuRiepilogoInviiCLPC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCFOmocodici As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServizioVMeet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem50 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuScaricaListaCFErrati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatoModelliFiscaliCreatiStampati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_DURC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServizioTBoard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_DURC_Servizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_DURC_Download As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuElencoPatrimoniali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCU770_VerificaAnagraficaFornitori As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVariazioneDatiCondomini_AttivaServizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVariazioneDatiCondomini_Informazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem68 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuVariazioneDatiCondomini_StampaModello As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServiziFisconline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_Servizi_Info As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem70 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ServizioIncarichiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_Incarichi_Servizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_Incarichi_Associa As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem67 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_CAFI_Servizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem71 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuADE_CAFI_VisualizzaCassetto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_FattureElettroniche_ScaricaEImportaADE As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem69 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem72 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_EFATT_Servizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuADE_EFATT_Scarica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem73 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuADE_Incarichi_Verifica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuADE_EFATT_VerificaStatoCondomini As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem74 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAA6_SeparatoreCreaFileTelematico As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAA6_CreaFileTelematico As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdIAF_ADE As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdIAF_DALRINIX As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaCSV_CondominioSicuro As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem75 As ToolStripSeparator
End Class
