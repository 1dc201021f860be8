''' <summary>
''' The export of an administrator handover (CPassaggioConsegne_Esporta, opened by CreaForm): the export options
''' of the generic editor, the condominiums and the fiscal years to hand over, and "Esporta...", which saves the
''' options and writes the handover file (CPassaggioConsegne_Esporta.Esporta).
''' </summary>
Public Class frmPassaggioConsegne_Esporta
    Inherits frmEditorGenerico

    ''' <summary>
    ''' Both lists hold CCmbItem entries whose object is the condominium or fiscal year, rebuilt by
    ''' AggiornaListe.
    ''' </summary>
    Private ReadOnly lstCondomini As New ListBox With {.Height = 110}
    Private ReadOnly lstEsercizi As New ListBox With {.Height = 110}
    Private WithEvents cmdAggiungiCondomini As New Button With {.Text = "Aggiungi condomini...", .AutoSize = True}
    Private WithEvents cmdRimuoviCondominio As New Button With {.Text = "Rimuovi condominio", .AutoSize = True}
    Private WithEvents cmdAggiungiEsercizi As New Button With {.Text = "Aggiungi esercizi...", .AutoSize = True}
    Private WithEvents cmdRimuoviEsercizio As New Button With {.Text = "Rimuovi esercizio", .AutoSize = True}
    Private WithEvents cmdEsporta As New Button With {.Text = "Esporta...", .AutoSize = True}

    Private ReadOnly Property Esportazione As CPassaggioConsegne_Esporta
        Get
            ' The element the generic editor is editing, cast to the export type.
            Return CType(Elemento, CPassaggioConsegne_Esporta)
        End Get
    End Property

    Private ReadOnly Property Condomini As CPerCollection
        Get
            ' The chosen condominiums live on MainDB.PassaggioConsegne, while the fiscal years
            ' live on the export element.
            Return CType(MainDB.PassaggioConsegne, CPassaggioConsegne).Condomini
        End Get
    End Property

    Protected Overrides Function CampoVisibile(pCampo As CField) As Boolean
        ' Every field except "errore" (in any case) is shown.
        Return Not String.Equals(pCampo.FieldName, "errore", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Rows appear in call order; the empty labels put the button panels under their lists.
    ''' </summary>
    Protected Overrides Sub AggiungiControlliAggiuntivi()
        AggiungiRiga("Condomini", lstCondomini)
        Dim lPulsantiCondomini As New FlowLayoutPanel With {.AutoSize = True}
        lPulsantiCondomini.Controls.AddRange(New Control() {cmdAggiungiCondomini, cmdRimuoviCondominio})
        AggiungiRiga("", lPulsantiCondomini)
        AggiungiRiga("Esercizi", lstEsercizi)
        Dim lPulsantiEsercizi As New FlowLayoutPanel With {.AutoSize = True}
        lPulsantiEsercizi.Controls.AddRange(New Control() {cmdAggiungiEsercizi, cmdRimuoviEsercizio, cmdEsporta})
        AggiungiRiga("", lPulsantiEsercizi)
        AggiornaListe()
    End Sub

    ''' <summary>
    ''' Both lists are rebuilt from scratch after every add or remove, so they always mirror the two
    ''' collections.
    ''' </summary>
    Private Sub AggiornaListe()
        lstCondomini.Items.Clear()
        For Each lCondominio As CCondominio In Condomini
            lstCondomini.Items.Add(New CCmbItem(lCondominio.Nome & " (" & lCondominio.CodiceFiscale & ")", lCondominio.Id, lCondominio))
        Next
        lstEsercizi.Items.Clear()
        For Each lEsercizio As CEsercizio In Esportazione.Esercizi
            lstEsercizi.Items.Add(New CCmbItem(lEsercizio.LinkCondominio.Nome & " - " & lEsercizio.Nome, lEsercizio.Id, lEsercizio))
        Next
    End Sub

    ''' <summary>Picks elements of pTipo (filtered on pFiltroCampo = pFiltroValore when given) not yet in pGiaScelti.</summary>
    Private Function Scegli(pTipo As Type, pTitolo As String, pGiaScelti As CPerCollection, Optional pFiltroCampo As String = "", Optional pFiltroValore As Object = Nothing) As CPerCollection
        ' Multi-selection list opened through CreaForm; only a Boolean True result counts as
        ' confirmed, and any other result gives an empty collection.
        Dim lElenco As New CPerCollection(True, Nothing, MainDB)
        lElenco.MultiSelezione = True
        lElenco.CaricaElementi(pTipo, pTitolo, False, TipoCaricamentoFigli.Delegato)
        ' The value is a parenthesised id list, such as "(3, 7)", used with the " In " operator.
        If pFiltroCampo <> "" Then lElenco.ListaCondizioni.AggiungiFiltro("", pFiltroCampo, " In ", pFiltroValore)
        lElenco.Carica()
        Dim lEsito As Object = MainController.CreaForm(lElenco, Nothing, Nothing, Nothing, Nothing, Me, Nothing, True, True)
        Dim lScelti As New CPerCollection(pTipo)
        If TypeOf lEsito Is Boolean AndAlso CBool(lEsito) Then
            For Each lElemento As CPerElement In lElenco.Selezionati
                ' Items already in pGiaScelti are compared by id and left out, so picking the same
                ' item twice adds it once.
                If pGiaScelti.TrovaIlPrimoDalValoreDelCampo("id", lElemento.Id) Is Nothing Then lScelti.AggiungiNuovo(lElemento)
            Next
        End If
        Return lScelti
    End Function

    Private Sub cmdAggiungiCondomini_Click(sender As Object, e As EventArgs) Handles cmdAggiungiCondomini.Click
        For Each lCondominio As CCondominio In Scegli(GetType(CCondominio), "Condomini da esportare", Condomini)
            Condomini.AggiungiNuovo(lCondominio)
        Next
        AggiornaListe()
    End Sub

    Private Sub cmdRimuoviCondominio_Click(sender As Object, e As EventArgs) Handles cmdRimuoviCondominio.Click
        If lstCondomini.SelectedItem Is Nothing Then Exit Sub
        Dim lCondominio As CCondominio = CType(CType(lstCondomini.SelectedItem, CCmbItem).Oggetto, CCondominio)
        ' A removed condominium's fiscal years are taken out first, so no year stays listed for a
        ' condominium that isn't exported.
        For Each lEsercizio As CEsercizio In Esportazione.GetEserciziDiQuestoCondominio(lCondominio)
            Esportazione.Esercizi.Remove(lEsercizio)
        Next
        Condomini.Remove(lCondominio)
        AggiornaListe()
    End Sub

    Private Sub cmdAggiungiEsercizi_Click(sender As Object, e As EventArgs) Handles cmdAggiungiEsercizi.Click
        ' The year filter is built from the chosen condominiums' ids, so at least one is needed.
        If Condomini.Count = 0 Then
            MSMsgBox("Selezionare prima i condomini da esportare", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' With condominiums 3 and 7 this gives "(3, 7)", so only their fiscal years are offered.
        Dim lIdCondomini As String = "(" & Condomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")"
        For Each lEsercizio As CEsercizio In Scegli(GetType(CEsercizio), "Esercizi da esportare", Esportazione.Esercizi, "Id_Condominio", lIdCondomini)
            Esportazione.Esercizi.AggiungiNuovo(lEsercizio)
        Next
        AggiornaListe()
    End Sub

    Private Sub cmdRimuoviEsercizio_Click(sender As Object, e As EventArgs) Handles cmdRimuoviEsercizio.Click
        If lstEsercizi.SelectedItem Is Nothing Then Exit Sub
        Esportazione.Esercizi.Remove(CType(CType(lstEsercizi.SelectedItem, CCmbItem).Oggetto, CEsercizio))
        AggiornaListe()
    End Sub

    ''' <summary>
    ''' Saves the options through the editor's "Salva" (which closes the window), then writes the handover file.
    ''' </summary>
    Private Sub cmdEsporta_Click(sender As Object, e As EventArgs) Handles cmdEsporta.Click
        ' Captured before the save, which closes the window, and used after it.
        Dim lEsportazione As CPassaggioConsegne_Esporta = Esportazione
        cmdSalva.PerformClick()
        ' If the save did not go through, nothing is exported.
        If Not ChiusuraConfermata Then Exit Sub
        Dim lFile As String = ""
        ' lFile goes to Esporta, and its value after a successful call is shown as the created
        ' file.
        If lEsportazione.Esporta(lFile) Then
            ' No owner is given because this window has already closed.
            MSMsgBox("Passaggio di consegne creato:" & vbCrLf & lFile, Nothing, MsgBoxStyle.Information)
        End If
    End Sub

End Class
