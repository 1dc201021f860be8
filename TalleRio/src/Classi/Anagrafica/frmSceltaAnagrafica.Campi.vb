''' <summary>
''' The parts of frmSceltaAnagrafica that its code uses besides the layout: the state of the choice,
''' the year combo, the exception set-up, the role and staircase pickers and the closing buttons.
''' </summary>
Partial Public Class frmSceltaAnagrafica

    ''' <summary>The collection of people being chosen (the caller of the form).</summary>
    Private mColl As CPerCollection
    ''' <summary>How the condominium code restricts the list: its people or its suppliers.</summary>
    Private mFiltroCondominio As eFiltroCondominio = eFiltroCondominio.eFC_Nessuno
    ''' <summary>The condominium whose code is in txtCollegatiAlCondominio.</summary>
    Private mCondominio As CCondominio
    ''' <summary>True while the list is reloaded or set up, so ItemChecked does not rebuild the title.</summary>
    Private mIgnoraLvwChecked As Boolean
    ''' <summary>False while filters are being set, so each change does not reload the list.</summary>
    Private mAbilitaCaricaLista As Boolean
    ''' <summary>The roles (catalogue TipiRuoli) the people must have in the condominium.</summary>
    Private mRuoli As New CPerCollection(GetType(CCatalogo))
    ''' <summary>The staircases the people's units must be in.</summary>
    Private mScale As New CPerCollection(GetType(CScala))
    ''' <summary>Ids passed in the parameters, ticked after the next load.</summary>
    Private ReadOnly mIdDaSelezionare As New List(Of Integer)
    ''' <summary>The minimum number of typed characters that starts a search by name.</summary>
    Private mParametroCaratteriRicerca As CParametroSistema

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        mParametroCaratteriRicerca = GetParametroProgramma("Anagrafiche", "CaratteriMinimiRicerca", True, "", "")
    End Sub

    ''' <summary>
    ''' Links the list to the collection before Shown sets the filters: ticks for a multiple choice.
    ''' </summary>
    Private Sub frmSceltaAnagrafica_Load(sender As Object, e As EventArgs) Handles Me.Load
        mColl = MainController.TrovaCaller(Me)
        If mColl IsNot Nothing Then
            lvwElenco.CheckBoxes = mColl.MultiSelezione
            MainController.Registra(New CInterfaceMap(lvwElenco, mColl, Me))
        End If
    End Sub

    ''' <summary>
    ''' OK needs a chosen person: a ticked one for a multiple choice, a selected row otherwise.
    ''' </summary>
    Public Sub AggiornaStatoForm()
        If mColl Is Nothing Then Exit Sub
        If lvwElenco.CheckBoxes Then
            cmdOK.Enabled = lvwElenco.CheckedItems.Count > 0 OrElse mColl.Selezionati.Count > 0
        Else
            cmdOK.Enabled = lvwElenco.SelectedItems.Count > 0
        End If
    End Sub

    Private Sub lvwElenco_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwElenco.SelectedIndexChanged
        AggiornaStatoForm()
    End Sub

    Private Sub lvwElenco_DoubleClick(sender As Object, e As EventArgs) Handles lvwElenco.DoubleClick
        If Not lvwElenco.CheckBoxes AndAlso lvwElenco.SelectedItems.Count > 0 Then cmdOK.PerformClick()
    End Sub

    ''' <summary>
    ''' Fills the year combo with the years of the condominium (only the active ones when asked),
    ''' keeping the chosen year when it is still there.
    ''' </summary>
    Private Sub CaricaEserciziInCombo()
        Dim vSelezionato As Object = Nothing
        Dim vEsercizi As New CPerCollection(GetType(CEsercizio))

        If cmbEsercizi.SelectedIndex <> -1 Then vSelezionato = MainController.TrovaCaller(cmbEsercizi.SelectedItem)
        If AssignedAndSet(mCondominio) Then
            For Each vEs As CEsercizio In mCondominio.Esercizi.Validi(True)
                If Not chkEserciziAttivi.Checked OrElse vEs.Attivo Then vEsercizi.AggiungiNuovo(vEs)
            Next
        End If
        MainController.CaricaComboConColl(cmbEsercizi, vEsercizi, True, False)
        If vSelezionato IsNot Nothing Then MainController.SelezionaInControllo(vSelezionato, cmbEsercizi)
        pnlEsercizio.Enabled = AssignedAndSet(mCondominio)
    End Sub

    ''' <summary>
    ''' Set-up for choosing the person of an exception: the people of its condominium, with the
    ''' exception type in the titles; the list is loaded at once when the condominium is known.
    ''' </summary>
    Private Sub InizializzaPerEccezione(ByVal pTipo As CCatalogo, ByVal pCondominio As CCondominio, ByRef pTitoloFinestra As String,
                                       ByRef pTitoloSezione As String, ByRef pTitoloPagina As String, ByRef pCaricaLaLista As Boolean)
        pTitoloFinestra = "ECCEZIONE"
        If AssignedAndSet(pTipo) Then pTitoloFinestra &= " - " & pTipo.Descrizione.ToUpper
        pTitoloSezione = pTitoloFinestra
        pTitoloPagina = "Selezionare il nominativo a cui si applica l'eccezione"
        mFiltroCondominio = eFiltroCondominio.eFC_Persone
        If AssignedAndSet(pCondominio) Then
            mCondominio = pCondominio
            txtCollegatiAlCondominio.Text = pCondominio.Codice
            pCaricaLaLista = True
        End If
    End Sub

    ''' <summary>
    ''' Chooses the roles (catalogue TipiRuoli) the people must have, then reloads.
    ''' </summary>
    Private Sub lnkRuoli_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkRuoli.LinkClicked
        Dim vRuoli As New CPerCollection(GetType(CCatalogo))
        Dim vScelti As CPerCollection

        vRuoli.AggiungiSottoCollezione(MainDB.TrovaCollezioneGlobale("TipiRuoli"))
        For Each vRuolo As CCatalogo In mRuoli
            vRuoli.SettaInSelezionati(vRuolo, True)
        Next
        vScelti = vRuoli.SceglineMolti(Me, lnkRuoli, Nothing, Nothing, Me, Me)
        If vScelti IsNot Nothing Then
            mRuoli.Clear()
            mRuoli.AggiungiSottoCollezione(vScelti)
            frm_LnkRuoli_Aggiorna(Me, lnkRuoli, mRuoli, "Nessun ruolo selezionato")
            CaricaDatiInList(Not mIgnoraLvwChecked)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the staircases of the condominium the people's units must be in, then reloads.
    ''' </summary>
    Private Sub lnkScale_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkScale.LinkClicked
        Dim vTutte As New CPerCollection(GetType(CScala))
        Dim vScelte As CPerCollection

        If Not AssignedAndSet(mCondominio) Then Exit Sub
        For Each vEdificio As CEdificio In mCondominio.Edifici
            vTutte.AggiungiSottoCollezione(vEdificio.Scale)
        Next
        vScelte = vTutte.SceglineMolti(Me, lnkScale, Nothing, Nothing, Me, Me)
        If vScelte IsNot Nothing Then
            mScale = New CPerCollection(GetType(CScala))
            mScale.AggiungiSottoCollezione(vScelte)
            frm_LnkLabelScale_Aggiorna(Me, lnkScale, mScale, 1)
            CaricaDatiInList(Not mIgnoraLvwChecked)
        End If
    End Sub

    ''' <summary>
    ''' Closes the choice: the ticked people (multiple choice) or the selected one become the
    ''' collection's selection.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If lvwElenco.CheckBoxes Then
            For Each vItem As ListViewItem In lvwElenco.Items
                Dim vEl As CPerElement = TryCast(MainController.TrovaCaller(vItem), CPerElement)
                If vEl IsNot Nothing Then mColl.SettaInSelezionati(vEl, vItem.Checked)
            Next
        Else
            If lvwElenco.SelectedItems.Count = 0 Then Exit Sub
            mColl.SetTuttiSelezionati(False, Me)
            Dim vScelto As CPerElement = TryCast(MainController.TrovaCaller(lvwElenco.SelectedItems(0)), CPerElement)
            If vScelto IsNot Nothing Then mColl.SettaInSelezionati(vScelto, True)
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
