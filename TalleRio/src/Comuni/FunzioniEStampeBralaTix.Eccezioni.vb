''' <summary>
''' Le eccezioni nelle liste e nei menu contestuali: icone delle righe secondo l'azione
''' dell'eccezione in vigore e il sottomenu per aprirla o crearla.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    Private Const KEY_ECCEZIONE_BLOCCO As String = "kEccezione_Blocco"
    Private Const KEY_ECCEZIONE_AVVISO As String = "kEccezione_Avviso"
    Private Const KEY_ECCEZIONE_NESSUNA As String = "kEccezione_Nessuna"

    ''' <summary>
    ''' Aggiunge alla lista di immagini (16x16) le icone delle eccezioni usate da
    ''' ECCEZIONI_ApplicaIconeLvwItem: blocco, avviso, eccezione senza azione.
    ''' </summary>
    Public Sub ECCEZIONI_InizializzaImageList16(ByVal pImageList As ImageList)
        If pImageList Is Nothing Then Exit Sub
        If Not pImageList.Images.ContainsKey(KEY_ECCEZIONE_BLOCCO) Then pImageList.Images.Add(KEY_ECCEZIONE_BLOCCO, My.Resources.Lvw_Errore16)
        If Not pImageList.Images.ContainsKey(KEY_ECCEZIONE_AVVISO) Then pImageList.Images.Add(KEY_ECCEZIONE_AVVISO, My.Resources.Lvw_Warning16)
        If Not pImageList.Images.ContainsKey(KEY_ECCEZIONE_NESSUNA) Then pImageList.Images.Add(KEY_ECCEZIONE_NESSUNA, My.Resources.Lvw_Sconosciuto16)
    End Sub

    ''' <summary>
    ''' Icona e suggerimento della riga secondo l'eccezione: blocco, avviso o nessuna azione; senza
    ''' eccezione la riga resta senza icona.
    ''' </summary>
    Public Sub ECCEZIONI_ApplicaIconeLvwItem(ByVal pItem As ListViewItem, ByVal pEccezione As CEccezione)
        If pItem Is Nothing Then Exit Sub
        If Not AssignedAndSet(pEccezione) Then
            pItem.ImageKey = ""
            pItem.ToolTipText = ""
            Exit Sub
        End If
        Select Case ECCEZIONI_GetAzione(pEccezione)
            Case eEccezioniAzione.BloccaOperazione
                pItem.ImageKey = KEY_ECCEZIONE_BLOCCO
            Case eEccezioniAzione.Nessuna
                pItem.ImageKey = KEY_ECCEZIONE_NESSUNA
            Case Else
                pItem.ImageKey = KEY_ECCEZIONE_AVVISO
        End Select
        pItem.ToolTipText = pEccezione.CreaDescrizioneLunga(False)
    End Sub

    ''' <summary>L'azione dell'eccezione (il valore del suo catalogo AzioniEccezioni); Nessuna se non è indicata.</summary>
    Private Function ECCEZIONI_GetAzione(ByVal pEccezione As CEccezione) As eEccezioniAzione
        Dim vAzione As CCatalogo = pEccezione.LinkAzione
        If vAzione IsNot Nothing AndAlso IsNumeric(vAzione.Valore) Then Return CType(CInt(vAzione.Valore), eEccezioniAzione)
        Return eEccezioniAzione.Nessuna
    End Function

    ''' <summary>
    ''' Riempie il sottomenu delle eccezioni: con un'eccezione la voce che la apre, altrimenti
    ''' "Nuova eccezione..." che ne crea una del tipo pTipo per il condominio e il nominativo dati,
    ''' in vigore da oggi. Senza condominio né eccezione il menu è disattivato.
    ''' </summary>
    Public Sub MNU_ECCEZIONI_ImpostaMenuContestuale(ByVal pMenu As ToolStripMenuItem, ByVal pEccezione As CEccezione, ByVal pTipo As eEccezioniTipo,
                                                     ByVal pCondominio As CCondominio, ByVal pAnagrafica As CAnagrafica)
        If pMenu Is Nothing Then Exit Sub
        pMenu.DropDownItems.Clear()
        If AssignedAndSet(pEccezione) Then
            Dim vEccezione As CEccezione = pEccezione
            Dim vVoce As New ToolStripMenuItem(vEccezione.CreaDescrizioneBreve(False))
            AddHandler vVoce.Click, Sub(s, e) vEccezione.RichiamaModifica(s, Nothing)
            pMenu.DropDownItems.Add(vVoce)
        ElseIf AssignedAndSet(pCondominio) Then
            Dim vCondominio As CCondominio = pCondominio
            Dim vAnagrafica As CAnagrafica = pAnagrafica
            Dim vTipo As eEccezioniTipo = pTipo
            Dim vNuova As New ToolStripMenuItem("Nuova eccezione...")
            AddHandler vNuova.Click, Sub(s, e)
                                         Dim vEcc As New CEccezione
                                         vEcc.LinkTipo = MainGestoreEccezioni.GetCatalogoTipo(vTipo)
                                         vEcc.LinkCondominio = vCondominio
                                         If AssignedAndSet(vAnagrafica) Then vEcc.LinkAnagrafica = vAnagrafica
                                         vEcc.DataInizio = Today
                                         vEcc.RichiamaModifica(s, Nothing)
                                     End Sub
            pMenu.DropDownItems.Add(vNuova)
        End If
        pMenu.Enabled = pMenu.DropDownItems.Count > 0
    End Sub

End Module
