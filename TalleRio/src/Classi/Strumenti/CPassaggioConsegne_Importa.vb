''' <summary>
''' The import of an administrator handover: the administrator who takes over the condominiums (LinkAmministratore),
''' what the info file says (licence of origin, condominiums, modified fields) and the equivalences already
''' resolved; the data file is read by ImportaOggetti(True).
''' </summary>
Public Class CPassaggioConsegne_Importa
    Inherits CVirtualElement

    ''' <summary>
    ''' Filled only by LeggiFileInfo and keyed by Identificativo, so a later line with the same
    ''' table, id and field replaces the earlier one instead of adding a second entry.
    ''' </summary>
    Public Property CampiModificati As New CPassaggioConsegne_CampiModificati
    Public Property EquivalenzeTrovate As New List(Of String)
    ''' <summary>
    ''' CodiceClienteOrigine, RagioneSocialeOrigine and VersioneDBOrigine come from the licence
    ''' section of the info file; an empty VersioneDBOrigine skips the version check in
    ''' LeggiFileInfo.
    ''' </summary>
    Public Property CodiceClienteOrigine As String = ""
    Public Property RagioneSocialeOrigine As String = ""
    Public Property VersioneDBOrigine As String = ""
    ''' <summary>"Nome|CodiceFiscale" of each condominium handed over.</summary>
    Public Property CondominiOrigine As New List(Of String)
    ''' <summary>"tipo|descrizione|CF|nome" of each service active at the origin.</summary>
    Public Property ServiziOrigine As New List(Of String)

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Importazione passaggio di consegne"
        ' The receiving administrator is held as a linker field on Id_Amministratore, not in a
        ' private variable, so LinkAmministratore reads and writes through that field.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "", 0, True, False, 0)
    End Sub

    Public Property LinkAmministratore As CAmministratore
        Get
            Return CType(CType(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement, CAmministratore)
        End Get
        Set(value As CAmministratore)
            CType(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Math.Abs folds the negative ids of the data file onto the positive ones: pId -15 or 15 with
    ''' table "Condomini" both give "15_Condomini".
    ''' </summary>
    Public Function GetChiaveEquivalenzaTrovata(pId As Integer, pNomeTabella As String) As String
        Return Math.Abs(pId) & "_" & pNomeTabella
    End Function

    ''' <summary>
    ''' Reads the info file: the licence of origin (its archive version must be this program's), the
    ''' condominiums, the services and the modified fields. False, with the reason in pLog, when the file is
    ''' unreadable or of another version.
    ''' </summary>
    Public Function LeggiFileInfo(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        ' Needs MainDB.PassaggioConsegne to be set: the tags and the encoding the file is read
        ' with come from it.
        Dim lPassaggio As CPassaggioConsegne = MainDB.PassaggioConsegne
        Dim lRighe() As String
        Try
            ' The file is read whole, with the same BOM-less UTF-8 encoding the handover uses for
            ' its files.
            lRighe = System.IO.File.ReadAllLines(pFile, lPassaggio.GetEncoding)
        Catch ex As Exception
            ' pLog is written without a Nothing check here, so callers must pass a list.
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile leggere " & pFile & ": " & ex.Message, pGruppoLog))
            Return False
        End Try

        ' The three collections are emptied before reading; the licence strings keep their values
        ' until the file's licence line overwrites them.
        CampiModificati.Clear()
        CondominiOrigine.Clear()
        ServiziOrigine.Clear()
        ' Holds the start tag of the section being read, "" outside any section; lines outside
        ' sections are split but stored nowhere.
        Dim lSezione As String = ""
        For Each lRiga As String In lRighe
            If lRiga.Trim = "" Then Continue For
            Select Case lRiga.Trim
                Case lPassaggio.GetTagInizioDatiLicenza, lPassaggio.GetTagInizioDatiCondomini, lPassaggio.GetTagInizioDatiServizi, lPassaggio.GetTagInizioCampiModificati
                    lSezione = lRiga.Trim
                    Continue For
                ' Any end tag closes the current section, whichever start tag opened it.
                Case lPassaggio.GetTagFineDatiLicenza, lPassaggio.GetTagFineDatiCondomini, lPassaggio.GetTagFineDatiServizi, lPassaggio.GetTagFineCampiModificati
                    lSezione = ""
                    Continue For
            End Select
            Dim lDati() As String = lRiga.Split("|"c)
            Select Case lSezione
                Case lPassaggio.GetTagInizioDatiLicenza
                    ' The licence line is "code|name|version": "C01|Studio Rossi|5.2" sets all
                    ' three, a line with only "C01" leaves name and version as they were.
                    CodiceClienteOrigine = lDati(0)
                    If lDati.Length > 1 Then RagioneSocialeOrigine = lDati(1)
                    If lDati.Length > 2 Then VersioneDBOrigine = lDati(2)
                Case lPassaggio.GetTagInizioDatiCondomini
                    ' The whole line is kept unsplit ("Nome|CodiceFiscale"); the same holds for
                    ' the services.
                    CondominiOrigine.Add(lRiga)
                Case lPassaggio.GetTagInizioDatiServizi
                    ServiziOrigine.Add(lRiga)
                Case lPassaggio.GetTagInizioCampiModificati
                    ' A field line needs at least six parts,
                    ' IdElemento|TabellaElemento|IdEsterno|TabellaEsterna|Campo|flag; shorter
                    ' lines are skipped without a message. Val turns a non-numeric id into 0, and
                    ' only a flag of exactly "1" marks a textual linker.
                    If lDati.Length >= 6 Then
                        CampiModificati.Aggiungi(New CPassaggioConsegne_CampoModificato With {
                            .IdElemento = CInt(Val(lDati(0))), .TabellaElemento = lDati(1), .IdEsterno = CInt(Val(lDati(2))),
                            .TabellaEsterna = lDati(3), .Campo = lDati(4), .IsLinkerTestuale = (lDati(5).Trim = "1")})
                    End If
            End Select
        Next

        Dim lVersione As String = MainInstaller.ParametriDiVersione.VersioneAttualeNelDB
        ' The check runs only when both versions are known, so an info file with no version
        ' passes.
        If VersioneDBOrigine <> "" AndAlso lVersione <> "" AndAlso VersioneDBOrigine <> lVersione Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Il passaggio di consegne è stato creato con la versione " & VersioneDBOrigine & " dell'archivio; questa è la versione " & lVersione & ". Aggiornare il programma di entrambi gli studi.", pGruppoLog))
            Return False
        End If
        pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, "Passaggio di consegne da " & RagioneSocialeOrigine & " (" & CondominiOrigine.Count & " condomini)", pGruppoLog))
        Return True
    End Function

    ''' <summary>
    ''' The import window: the administrator who takes over is chosen, then ImportaOggetti(True) asks for the
    ''' data file and imports it.
    ''' </summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        ' All administrators are loaded; the import cannot start without one to receive the
        ' condominiums.
        Dim lAmministratori As New CPerCollection(True, Nothing, MainDB)
        lAmministratori.CaricaElementi(GetType(CAmministratore), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        If lAmministratori.Count = 0 Then
            MSMsgBox("Inserire l'amministratore a cui assegnare i condomini del passaggio di consegne", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return False
        End If

        Using lForm As New Form
            lForm.Text = "Importazione passaggio di consegne"
            lForm.FormBorderStyle = FormBorderStyle.FixedDialog
            lForm.StartPosition = FormStartPosition.CenterScreen
            lForm.MinimizeBox = False
            lForm.MaximizeBox = False
            lForm.ClientSize = New Size(420, 130)
            Dim lEtichetta As New Label With {.Text = "Amministratore che riceve i condomini:", .Location = New Point(12, 15), .AutoSize = True}
            Dim lCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 38), .Width = 396}
            For Each lAmm As CAmministratore In lAmministratori
                ' Each item carries the administrator object, so the choice is read back from
                ' SelectedItem without a second query.
                lCombo.Items.Add(New CCmbItem(lAmm.CreaDescrizioneBreve(), lAmm.Id, lAmm))
            Next
            ' The first administrator is preselected, so confirming always yields a selection.
            lCombo.SelectedIndex = 0
            Dim lImporta As New Button With {.Text = "Importa...", .Location = New Point(252, 90), .Width = 75, .DialogResult = DialogResult.OK}
            Dim lAnnulla As New Button With {.Text = "Annulla", .Location = New Point(333, 90), .Width = 75, .DialogResult = DialogResult.Cancel}
            lForm.Controls.AddRange(New Control() {lEtichetta, lCombo, lImporta, lAnnulla})
            lForm.AcceptButton = lImporta
            lForm.CancelButton = lAnnulla
            ' Cancelling or closing the dialog returns False and leaves LinkAmministratore
            ' unchanged.
            If lForm.ShowDialog() <> DialogResult.OK Then Return False
            ' Set before ImportaOggetti runs, so the import has the administrator to assign the
            ' condominiums to.
            LinkAmministratore = CType(CType(lCombo.SelectedItem, CCmbItem).Oggetto, CAmministratore)
        End Using

        Return ImportaOggetti(True)
    End Function

    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

End Class
