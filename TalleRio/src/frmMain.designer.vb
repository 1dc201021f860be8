Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInformazioni As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdGecoonline_Ricevi As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuGecoonline_Ricevi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_ImportaNotizieDaVecchioSito As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCertificazioneSpeseStraordinarie_Preventivo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaHERA As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaItaliaPower As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblStatoLicenza As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuADE_CodiceFiscale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilizzaDP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblTest As System.Windows.Forms.Label
    Friend WithEvents ImportaUtenzeAMCasaleseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem53 As ToolStripSeparator
    Friend WithEvents mnuUtenteCorrente As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBackupDati_FileTesto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSchedeLavori_Servizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem55 As ToolStripSeparator
    Friend WithEvents mnuSchedeLavori_Elenco As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSchedeLavori_Informazioni As ToolStripMenuItem
    Friend WithEvents mnuImportaCassettoFiscaleDaAdE_Singolo As ToolStripMenuItem
    Friend WithEvents mnuImportaCassettoFiscaleDaAdE_Multiplo As ToolStripMenuItem
    Friend WithEvents mnuCassettoFiscale_Informazioni As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem56 As ToolStripSeparator
    Friend WithEvents mnuCassettoFiscale_AttivaServizio As ToolStripMenuItem
    Friend WithEvents mnuCassettoFiscale_Scarica As ToolStripMenuItem
    Friend WithEvents mnuImportaGorlaEnergia As ToolStripMenuItem
    Friend WithEvents mnuBonificiTelematici As ToolStripMenuItem
    Friend WithEvents mnuModelliF24Telematici As ToolStripMenuItem
    Friend WithEvents mnuLogDB As ToolStripMenuItem
    Friend WithEvents mnuFatturazioneElettronica As ToolStripMenuItem
    Friend WithEvents mnuFatturaElettronica_Informazioni As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem57 As ToolStripSeparator
    Friend WithEvents mnuFatturaElettronica_AttivaServizio As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem58 As ToolStripSeparator
    Friend WithEvents mnuIAF_FattureElettroniche As ToolStripMenuItem
    Friend WithEvents mnuIAF_FattureElettroniche_ImpostazioniGenerali As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem60 As ToolStripSeparator
    Friend WithEvents mnuIAF_FattureElettroniche_ImportaManuale As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem59 As ToolStripSeparator
    Friend WithEvents mnuIAF_FattureElettroniche_CollegatiAlSito As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem62 As ToolStripSeparator
End Class
