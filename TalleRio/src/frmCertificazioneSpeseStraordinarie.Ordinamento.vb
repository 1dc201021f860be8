' Keeps the form's lists in order and up to date: picking a building fills its code, two refresh
' methods redraw a list view through MainController and then update its panel, and the option
' buttons set the ordering. Two functions turn the checked option into an eTipoOrdinamento value.
' ApplicaOrdinamentoLvwRiparto reads the same buttons to pick the key used to sort the split
' collection.
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

    Private Sub cmdCondominio_Click(sender As Object, e As EventArgs) Handles cmdCondominio.Click
        Dim Condominio As CCondominio
        ' A Nothing result leaves txtCodCond unchanged, so cancelling the selection keeps the
        ' previous code.
        Condominio = SelezionaCondominio(Me, cmdCondominio, False, Nothing, eTipoSceltaCollection.NonDefinito, True)
        If Not (Condominio Is Nothing) Then
            txtCodCond.Text = Condominio.Codice
        End If
    End Sub

    Public Sub RefreshLvwElencoRegistrazioni()
        ' When mAbilitaCaricaLvwElencoRegistrazioni is False, the whole refresh is skipped,
        ' including the panel update. The split refresh below has no such gate.
        If mAbilitaCaricaLvwElencoRegistrazioni Then
            MainController.RefreshControl(lvwSpese, False)
            AggiornaPnlElencoRegistrazioni()
        End If
    End Sub

    Public Sub RefreshLvwElencoRiparto()
        MainController.RefreshControl(lvwRiparto, False)
        AggiornaPnlElencoRiparto()
    End Sub

    ''' <summary>
    ''' The options are checked in priority order. If neither of the first two is checked, the
    ''' result falls back to eTO_Categoria.
    ''' </summary>
    Private Function GetTipoOrdinamentoRegistrazioni() As eTipoOrdinamento
        If optRegistrazioniPerEsercizio.Checked Then
            Return eTipoOrdinamento.eTO_Esercizio
        ElseIf optRegistrazioniPerTipoPagamento.Checked Then
            Return eTipoOrdinamento.eTO_Tipo
        Else
            Return eTipoOrdinamento.eTO_Categoria
        End If
    End Function

    Private Function GetTipoOrdinamentoRiparto() As eTipoOrdinamento
        If optRaggruppaRipartoPerNominativo.Checked Then
            Return eTipoOrdinamento.eTO_Nominativo
        ElseIf optRaggruppaRipartoPerUI.Checked Then
            Return eTipoOrdinamento.eTO_UI
        Else
            Return eTipoOrdinamento.eTO_Categoria
        End If
    End Function

    ''' <summary>
    ''' Follows the same option priority as GetTipoOrdinamentoRiparto. For example, with
    ''' optRaggruppaRipartoPerUI checked, the split is sorted by the
    ''' Calc_OrdinamentoUIInterventoRiferimento key.
    ''' </summary>
    Public Sub ApplicaOrdinamentoLvwRiparto()
        Dim Comparer As CPerElementItemComparer

        If optRaggruppaRipartoPerNominativo.Checked Then
            Comparer = New CPerElementItemComparer("Calc_OrdinamentoNominativoInterventoUI",
                                                                                SortOrder.Ascending,
                                                                                eCPerElementCompareType.Testo,
                                                                                True)
        ElseIf optRaggruppaRipartoPerUI.Checked Then
            Comparer = New CPerElementItemComparer("Calc_OrdinamentoUIInterventoRiferimento",
                                                                                SortOrder.Ascending,
                                                                                eCPerElementCompareType.Testo,
                                                                                True)
        Else
            Comparer = New CPerElementItemComparer("Calc_OrdinamentoInterventoUINominativo",
                                                                                SortOrder.Ascending,
                                                                                eCPerElementCompareType.Testo,
                                                                                True)
        End If
        ' Sorts the split collection in place. Every branch uses an ascending text comparison;
        ' only the key differs.
        mCertificazione.Riparto.Sort(Comparer)
    End Sub

End Class
