' The list loading of frmResidui (its other parts are frmResidui.vb, .Filtri.vb, .DURC.vb and frmResidui.Designer.vb).
Partial Public Class frmResidui

    ''' <summary>False while the form sets its filters, so that they do not reload the list one by one.</summary>
    Private mAbilitaCaricaLvwElenco As Boolean
    ''' <summary>True while the list's check boxes change by code, so that ItemChecked is ignored.</summary>
    Private mIgnoraLvwChecked As Boolean
    ''' <summary>The year chosen in cmbEsercizi (none: all the condominium's open years).</summary>
    Private mEsercizio As CEsercizio
    Private mStatoSelezioneMultiplaDaRipristinare As Boolean

    ''' <summary>Passes the form's filters to the residuals and reloads the list.</summary>
    Public Sub CaricaLvw()
        If Not mAbilitaCaricaLvwElenco OrElse mResidui Is Nothing Then Exit Sub
        mResidui.TuttiCondomini = chkTuttiCondomini.Checked
        mResidui.EserciziRegistrazioni.Clear()
        If AssignedAndSet(mEsercizio) Then mResidui.EserciziRegistrazioni.AggiungiNuovo(mEsercizio, -1, Nothing, True, Nothing, True)
        mResidui.Dal = If(IsDate(dtpDal.Value), CDate(dtpDal.Value), Date.MinValue)
        mResidui.Al = If(IsDate(dtpAl.Value), CDate(dtpAl.Value), Date.MinValue)
        mResidui.Spese = chkSpese.Checked
        mResidui.AltreRegistrazioni = chkAltreRegistrazioni.Checked
        mResidui.MostraIgnorati = chkIgnoraResiduo.Checked
        mResidui.SoloCertificazioneStraordinaria = chkCertificazioneStraordinaria.Checked
        mResidui.EscludiCertificazioneStraordinaria = chkEscludiCertificazioneStraordinaria.Checked
        mResiduo = Nothing
        mResidui.GetResidui(True)
        RefreshLvwElenco()
    End Sub

    ''' <summary>The grouping chosen with the option buttons.</summary>
    Public Function GetTipoOrdinamento() As eTipoOrdinamento
        If optRaggruppaPerFornitore.Checked Then Return eTipoOrdinamento.eTO_Fornitore
        If optRaggruppaPerCondominio.Checked Then Return eTipoOrdinamento.eTO_Codice
        If optRaggruppaPerEsercizio.Checked Then Return eTipoOrdinamento.eTO_Esercizio
        If optRaggruppaPerTipo.Checked Then Return eTipoOrdinamento.eTO_Tipo
        Return eTipoOrdinamento.eTO_Nessuno
    End Function

End Class
