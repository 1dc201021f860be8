''' <summary>
''' The editor of a user (CUtente), opened by CreaForm: the generic editor without the stored
''' password and rights columns, plus a masked password box (left empty, it keeps the password)
''' and one tick per right (eDirittiUtente).
''' </summary>
Public Class frmUtente
    Inherits frmEditorGenerico

    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtConferma As New TextBox With {.UseSystemPasswordChar = True}
    ''' <summary>
    ''' Keeps each right's checkbox, so ScriviControlliAggiuntivi can write the ticks back.
    ''' </summary>
    Private ReadOnly fDiritti As New Dictionary(Of eDirittiUtente, CheckBox)

    Protected Overrides Function CampoVisibile(pCampo As CField) As Boolean
        ' Names are lowercased before comparing, so these three fields are hidden whatever their
        ' case. The extra controls edit them instead.
        Select Case pCampo.FieldName.ToLower
            Case "password_", "password_precedente", "diritti"
                Return False
        End Select
        Return True
    End Function

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        ' CType assumes the edited element is a CUtente and throws otherwise.
        Dim vUtente As CUtente = CType(Elemento, CUtente)
        AggiungiRiga("Nuova password", txtPassword)
        AggiungiRiga("Conferma password", txtConferma)
        For Each vDiritto As eDirittiUtente In [Enum].GetValues(GetType(eDirittiUtente))
            Dim vSpunta As New CheckBox
            vSpunta.Text = vDiritto.ToString.Replace("_", " ")
            vSpunta.AutoSize = True
            ' Diritti is read as a ';'-separated list of right names. "A;B" ticks A and B; the
            ' match is exact and case-sensitive.
            vSpunta.Checked = vUtente.getCampo("Diritti").AsString.Split(";"c).Contains(vDiritto.ToString)
            ' The boxes are editable only when the current user may manage users. Disabled ones
            ' are not written back.
            vSpunta.Enabled = MainController.LinkUtenteCorrente.PuòGestireUtenti(False, False)
            fDiritti.Add(vDiritto, vSpunta)
            ' Only the first right's row carries the caption "Diritti".
            AggiungiRiga(If(fDiritti.Count = 1, "Diritti", ""), vSpunta)
        Next
    End Sub

    Protected Overrides Function ScriviControlliAggiuntivi(pMostraErrore As Boolean) As Boolean
        Dim vUtente As CUtente = CType(Elemento, CUtente)
        ' With both boxes empty, the stored password is left as it is.
        If txtPassword.Text <> "" OrElse txtConferma.Text <> "" Then
            If txtPassword.Text <> txtConferma.Text Then
                If pMostraErrore Then MSMsgBox("La password e la conferma sono diverse", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
            ' The password is assigned only when it differs from the current one.
            If vUtente.Password <> txtPassword.Text Then vUtente.Password = txtPassword.Text
        End If
        For Each vCoppia As KeyValuePair(Of eDirittiUtente, CheckBox) In fDiritti
            If vCoppia.Value.Enabled Then vUtente.AggiornaDiritto(vCoppia.Key, vCoppia.Value.Checked)
        Next
        ' False is returned only for a password mismatch; the rights are written whenever the
        ' passwords agree.
        Return True
    End Function

End Class
