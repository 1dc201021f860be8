''' <summary>
''' The parts of frmAnagrafica that its code calls and its layout needs: the section switch, the
''' secondary-category link, the after-save refresh and the two section buttons without a handler.
''' </summary>
Partial Public Class frmAnagrafica

    ''' <summary>
    ''' True while an address link is being edited, so its text is not overwritten meanwhile.
    ''' </summary>
    Private mIndirizzoInVariazione As Boolean

    ''' <summary>
    ''' Shows the section panel of pPannello in MsBottomPanel and hides the others.
    ''' </summary>
    Private Sub VisualizzaPannello(ByVal pPannello As ePannello)
        Dim vPannelli As Control() = {pnlDatiAnagrafici, pnlSfondoRecapiti, pnlDatiFiscali, pnlOnline, pnlNote, pnlSfondoSocietà}
        Dim vDaMostrare As Control = vPannelli(CInt(pPannello))

        For Each vPannello As Control In vPannelli
            vPannello.Visible = vPannello Is vDaMostrare
        Next
        vDaMostrare.BringToFront()
    End Sub

    ''' <summary>
    ''' Writes the secondary categories of the record in their link ("Nessuna" when there are none).
    ''' </summary>
    Public Sub AggiornaLnkCategorieSecondarie()
        Dim vTesto As String = ""

        For Each vCat As CAnagrafica_CategoriaSecondaria In mAnagraficaCorrente.CategorieSecondarie.Validi(True)
            vTesto = Txt_ConcatenaStringa(vTesto, vCat.CreaDescrizioneBreve, ", ", False)
        Next
        If vTesto = "" Then vTesto = "Nessuna"
        lnkCategorieSecondarie.Text = vTesto
    End Sub

    Private Sub lnkCategorieSecondarie_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkCategorieSecondarie.LinkClicked
        MainController.CreaForm(mAnagraficaCorrente.CategorieSecondarie, mAnagraficaCorrente, lnkCategorieSecondarie, Nothing, Nothing, Me, mAnagraficaCorrente, False, True, False)
        AggiornaLnkCategorieSecondarie()
    End Sub

    ''' <summary>
    ''' Runs after the record is saved (hooked in Load as OnAfterPersist): the caption follows the
    ''' saved name and the attachments button its count.
    ''' </summary>
    Private Sub fd(ByVal vSender As Object)
        Dim vCaption As String = "SCHEDA " & mAnagraficaCorrente.RagioneSociale
        Me.Text = vCaption
        MsTopPanel1.Titolo = vCaption
        AggiornaTestoCmdAllegati()
    End Sub

    ''' <summary>
    ''' The three address links open the address of their type (Tag: Residenza, Domicilio, Postale);
    ''' the link then shows it as Shown does. A person without that address (imported or made by code)
    ''' is given a new one, as a new person gets its three, to fill in.
    ''' </summary>
    Private Sub lnkIndirizzo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkIndirizzoResidenza.LinkClicked, lnkIndirizzoDomicilio.LinkClicked, lnkIndirizzoPostale.LinkClicked
        Dim vLink As LinkLabel = CType(sender, LinkLabel)
        Dim vTipo As eTipoIndirizzo = eTipoIndirizzo.eTI_Residenza
        If vLink Is lnkIndirizzoDomicilio Then vTipo = eTipoIndirizzo.eTI_Domicilio
        If vLink Is lnkIndirizzoPostale Then vTipo = eTipoIndirizzo.eTI_Postale
        Dim vIndirizzo As CIndirizzoBase = mAnagraficaCorrente.GetIndirizzoPerTipo(vTipo)
        If vIndirizzo Is Nothing Then vIndirizzo = mAnagraficaCorrente.AggiungiIndirizzo(vTipo)
        vIndirizzo.RichiamaModificaModale(vLink, Me)
        If vIndirizzo.Indirizzo <> "" OrElse vIndirizzo.Comune <> "" Then vLink.Text = vIndirizzo.CreaDescrizioneBreve(False)
    End Sub

    ''' <summary>
    ''' The contacts and the bank accounts of the record open in their list, as the attachments do.
    ''' </summary>
    Private Sub cmdElencoRecapiti_Click(sender As Object, e As EventArgs) Handles cmdElencoRecapiti.Click
        MainController.CreaForm(mAnagraficaCorrente.Recapiti, mAnagraficaCorrente, cmdElencoRecapiti, Nothing, Nothing, Me, mAnagraficaCorrente, False, True, False)
    End Sub

    Private Sub cmdElencoContiCorrenti_Click(sender As Object, e As EventArgs) Handles cmdElencoContiCorrenti.Click
        MainController.CreaForm(mAnagraficaCorrente.PontiContiCorrenti, mAnagraficaCorrente, cmdElencoContiCorrenti, Nothing, Nothing, Me, mAnagraficaCorrente, False, True, False)
    End Sub

    Private Sub cmdSocietà_Click(sender As Object, e As EventArgs)
        VisualizzaPannello(ePannello.ePnl_Società)
    End Sub

    ''' <summary>
    ''' Opens the attachments of the record; the button text then shows whether there are any.
    ''' </summary>
    Private Sub cmdAllegati_Click(sender As Object, e As EventArgs)
        MainController.CreaForm(mAnagraficaCorrente.Allegati, mAnagraficaCorrente, cmdAllegati, Nothing, Nothing, Me, mAnagraficaCorrente, False, True, False)
        AggiornaTestoCmdAllegati()
    End Sub

End Class
