''' <summary>
''' The rules that say whether a licence item (the licence, its support fee, a workstation, a service) can be used:
''' it must be in use, its activation code must be the one the licence server confirmed, and it must not be expired
''' at the date asked. A demo licence never satisfies them: nothing is written for it (see CGestoreServizi).
''' </summary>
Public Class CLicenzaPDL
    Inherits CGestoreServizio

    ''' <summary>Days before the expiry from which the state becomes AttivoInScadenza.</summary>
    Public Overridable Function GiorniTolleranzaPerMostrareAvviso() As Integer
        Return 30
    End Function

    ''' <summary>The name shown in the state's description.</summary>
    Public Overridable Function GetDescrizioneServizio() As String
        If AssignedAndSet(LinkTipo) AndAlso LinkTipo.Descrizione <> "" Then Return LinkTipo.Descrizione
        If DescrizioneServizio <> "" Then Return DescrizioneServizio
        Return Codice
    End Function

    ''' <summary>State of the item today.</summary>
    Public Overridable Function GetStatoServizio(Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
        Return GetStatoServizio(CodiceAttivazione, CodiceVerifica, DataScadenza, pIncludiNomeServizioNellaDescrizione)
    End Function

    ''' <summary>
    ''' State from an activation code, the code it must match and an expiry date: no code or a different code → not
    ''' active; expired before today → expired; expiring within GiorniTolleranzaPerMostrareAvviso days → expiring.
    ''' </summary>
    Public Overridable Function GetStatoServizio(pCodiceDaVerificare As String, pCodiceValido As String, pDataScadenza As Date, Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
        Return CalcolaStato(pCodiceDaVerificare, pCodiceValido, pDataScadenza, Today, pIncludiNomeServizioNellaDescrizione)
    End Function

    Protected Function CalcolaStato(pCodiceDaVerificare As String, pCodiceValido As String, pDataScadenza As Date, pData As Date, pIncludiNome As Boolean) As Struct_InfoStatoServizio
        Dim lStato As New Struct_InfoStatoServizio
        If Not InUso OrElse If(pCodiceDaVerificare, "") = "" OrElse pCodiceDaVerificare <> pCodiceValido Then
            lStato.Stato = eGestoreServizi_StatoServizio.NonAttivo
            lStato.Descrizione = "Servizio non attivo"
            lStato.Icona = My.Resources.Lvw_Errore16
        ElseIf pDataScadenza.Date < pData.Date Then
            lStato.Stato = eGestoreServizi_StatoServizio.Scaduto
            lStato.Descrizione = "Servizio scaduto il " & pDataScadenza.ToString("dd/MM/yyyy")
            lStato.Icona = My.Resources.Lvw_Errore16
        ElseIf pDataScadenza.Date <= pData.Date.AddDays(GiorniTolleranzaPerMostrareAvviso()) Then
            lStato.Stato = eGestoreServizi_StatoServizio.AttivoInScadenza
            lStato.Descrizione = "Servizio attivo, in scadenza il " & pDataScadenza.ToString("dd/MM/yyyy")
            lStato.Icona = My.Resources.Lvw_Warning16
        Else
            lStato.Stato = eGestoreServizi_StatoServizio.Attivo
            lStato.Descrizione = "Servizio attivo fino al " & pDataScadenza.ToString("dd/MM/yyyy")
            lStato.Icona = My.Resources.Lvw_Ok16
        End If
        If pIncludiNome Then lStato.Descrizione = Txt_ConcatenaStringa(GetDescrizioneServizio(), lStato.Descrizione, ": ")
        Return lStato
    End Function

    ''' <summary>True when the item can be used at pData (today when not given); otherwise, with pMostraAvviso, says why.</summary>
    Public Overridable Function IsUsabile(Optional pData As Date = Nothing, Optional pMostraAvviso As Boolean = False, Optional pTitolo As String = "") As Boolean
        If pData = Nothing Then pData = Today
        Dim lStato As Struct_InfoStatoServizio = GetStatoServizio(True)
        If pData.Date <> Today Then lStato = CalcolaStato(CodiceAttivazione, CodiceVerifica, DataScadenza, pData, True)
        Dim lOk As Boolean = (lStato.Stato <= eGestoreServizi_StatoServizio.AttivoConLimitazioni)
        If Not lOk AndAlso pMostraAvviso Then MSMsgBox(lStato.Descrizione, Nothing, MsgBoxStyle.Exclamation, If(pTitolo <> "", pTitolo, Nothing))
        Return lOk
    End Function

    Public Function IsUsabile(pMostraAvviso As Boolean, pTitolo As String) As Boolean
        Return IsUsabile(Today, pMostraAvviso, pTitolo)
    End Function

    ''' <summary>
    ''' True when the item covers the year pAnno (it did not expire before the year began); pAnno 0 means today.
    ''' </summary>
    Public Overridable Function IsUsabilePerAnno(pAnno As Integer, Optional pMostraAvviso As Boolean = False, Optional pTitolo As String = "") As Boolean
        If pAnno <= 0 Then Return IsUsabile(Today, False, pTitolo)
        Dim lStato As Struct_InfoStatoServizio = CalcolaStato(CodiceAttivazione, CodiceVerifica, DataScadenza, New Date(pAnno, 1, 1), True)
        Return lStato.Stato <= eGestoreServizi_StatoServizio.AttivoConLimitazioni
    End Function

End Class
