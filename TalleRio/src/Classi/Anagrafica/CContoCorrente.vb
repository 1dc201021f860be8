''' <summary>
''' Un conto corrente (o libretto, cassa) presso una filiale: numero, CIN, IBAN, codici SIA/CUC per i
''' flussi bancari, intestatario.
''' </summary>
Public Class CContoCorrente
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "ContiCorrenti"
        DescrizioneTabella = "Conti correnti"
        NomeSingolo = "Conto corrente"
        NomeSequence = "Seq" & NomeTabella

        ' Bank data is reached only through this link: LinkFiliale casts it to CPerLinkField, and
        ' bank name, code, ABI and type are read from LinkFiliale.LinkBanca.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Filiale", PerFieldType.ftInteger, GetType(CFiliale), "Filiale", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Numero", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ' CIN holds two characters; the IBAN gets 40, which is above the 34 that IsIBANValido
        ' accepts, so spaced input still fits before cleaning.
        ElencoCampi.CreaEAggiungiCampo("CIN", PerFieldType.ftString, 2, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("IBAN", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("BIC_Swift", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_SIA", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_CUC", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Intestato_A", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return getCampo("Numero").AsString
        End Get
        Set(value As String)
            getCampo("Numero").AsString = value
        End Set
    End Property

    Public Property CIN As String
        Get
            Return getCampo("CIN").AsString
        End Get
        Set(value As String)
            getCampo("CIN").AsString = value
        End Set
    End Property

    Public Property IBAN As String
        Get
            Return getCampo("IBAN").AsString
        End Get
        Set(value As String)
            getCampo("IBAN").AsString = value
        End Set
    End Property

    Public Property BIC_Swift As String
        Get
            Return getCampo("BIC_Swift").AsString
        End Get
        Set(value As String)
            getCampo("BIC_Swift").AsString = value
        End Set
    End Property

    Public Property CodiceSIA As String
        Get
            Return getCampo("Codice_SIA").AsString
        End Get
        Set(value As String)
            getCampo("Codice_SIA").AsString = value
        End Set
    End Property

    Public Property CodiceCUC As String
        Get
            Return getCampo("Codice_CUC").AsString
        End Get
        Set(value As String)
            getCampo("Codice_CUC").AsString = value
        End Set
    End Property

    Public Property IntestatoA As String
        Get
            Return getCampo("Intestato_A").AsString
        End Get
        Set(value As String)
            getCampo("Intestato_A").AsString = value
        End Set
    End Property

    Public Property LinkFiliale As CFiliale
        Get
            Return DirectCast(getCampo("Id_Filiale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFiliale)
            DirectCast(getCampo("Id_Filiale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Il numero di conto con le sole cifre e lettere (senza spazi, trattini, barre).
    ''' </summary>
    Public Function GetNumeroPulito() As String
        Dim vSb As New Text.StringBuilder
        ' Only letters and digits survive: "12/345-6 7" becomes "1234567".
        For Each c As Char In Numero
            If Char.IsLetterOrDigit(c) Then vSb.Append(c)
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' pNumero ripulito e completato a sinistra con zeri fino a pLunghezza caratteri.
    ''' </summary>
    Public Function GetNumeroPulitoRiempitoConZeri(ByVal pNumero As String, ByVal pLunghezza As Integer) As String
        Dim vSb As New Text.StringBuilder
        ' A Nothing pNumero is treated as empty, so the result is pLunghezza zeros.
        For Each c As Char In If(pNumero, "")
            If Char.IsLetterOrDigit(c) Then vSb.Append(c)
        Next
        ' PadLeft never truncates: "12-34" with length 8 gives "00001234", while a cleaned value
        ' longer than pLunghezza is returned whole.
        Return vSb.ToString.PadLeft(pLunghezza, "0"c)
    End Function

    ''' <summary>
    ''' Vero per un conto BancoPosta: banca di tipo Posta o ABI di Poste Italiane (07601).
    ''' </summary>
    Public Function IsBancaPosta() As Boolean
        ' OrElse makes sure LinkBanca is read only when a branch is linked; with no branch or no
        ' bank the answer is False.
        If Not AssignedAndSet(LinkFiliale) OrElse Not AssignedAndSet(LinkFiliale.LinkBanca) Then Return False
        If LinkFiliale.LinkBanca.ABI = "07601" Then Return True
        ' The bank type's Valore is a string, so it is compared with the enum's integer value
        ' turned into text.
        If AssignedAndSet(LinkFiliale.LinkBanca.LinkTipo) AndAlso LinkFiliale.LinkBanca.LinkTipo.Valore = CStr(CInt(eTipoBanca.eTB_Posta)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Vero se il conto ha i dati per il flusso telematico degli F24: IBAN valido e codice SIA.
    ''' pMotivo riceve il dato mancante; con pMostraAvviso lo si mostra anche all'utente.
    ''' </summary>
    Public Function DatiCompletiPerFlussoF24(ByVal pMostraAvviso As Boolean, ByRef pMotivo As String) As Boolean
        ' pMotivo is cleared first so that a caller sees "" on success; the IBAN is checked before
        ' the SIA code, so only the first missing item is reported.
        pMotivo = ""
        If Not IsIBANValido(IBAN) Then
            pMotivo = "IBAN mancante o non valido per il conto " & CreaDescrizioneBreve()
        ElseIf CodiceSIA.Trim = "" Then
            pMotivo = "Codice SIA mancante per il conto " & CreaDescrizioneBreve()
        End If
        If pMotivo <> "" Then
            If pMostraAvviso Then MSMsgBox(pMotivo, Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    Public Function GetIBANPulito() As String
        Return FunzioniEStampeBralaTix.IBAN_GetPulito(IBAN)
    End Function

    ''' <summary>
    ''' Scrive in Sender l'IBAN ripulito (senza spazi né separatori).
    ''' </summary>
    Public Sub CalcolaIBANRipulito(ByRef Sender As Object)
        ' Sender is ByRef Object to match CFieldEventManager.CalcolaCampoEvent, the delegate
        ' through which DoAssegnaEventiACampi hooks these Calcola methods to calculated fields.
        Sender = GetIBANPulito()
    End Sub

    ''' <summary>
    ''' Scrive in Sender il riferimento del conto per i messaggi: "Descrizione breve - IBAN ..." o,
    ''' senza IBAN, "Descrizione breve - n. ...".
    ''' </summary>
    Public Sub CalcolaRiferimentoDescrittivo(ByRef Sender As Object)
        Dim vRif As String = ""
        ' The IBAN takes precedence over the account number; with neither set, only the short
        ' description is written.
        If IBAN <> "" Then
            vRif = "IBAN " & IBAN
        ElseIf Numero <> "" Then
            vRif = "n. " & Numero
        End If
        Sender = Txt_ConcatenaStringa(CreaDescrizioneBreve(), vRif, " - ")
    End Sub

    Private Function GetNomeBanca() As String
        If AssignedAndSet(LinkFiliale) AndAlso AssignedAndSet(LinkFiliale.LinkBanca) Then Return LinkFiliale.LinkBanca.Nome
        Return ""
    End Function

    Private Function GetCodiceBanca() As String
        If AssignedAndSet(LinkFiliale) AndAlso AssignedAndSet(LinkFiliale.LinkBanca) Then
            ' When the bank has no code its name is used, so the "code" part is empty only when no
            ' bank is linked.
            If LinkFiliale.LinkBanca.Codice <> "" Then Return LinkFiliale.LinkBanca.Codice
            Return LinkFiliale.LinkBanca.Nome
        End If
        Return ""
    End Function

    Private Function GetNomeFiliale() As String
        If AssignedAndSet(LinkFiliale) Then Return LinkFiliale.Nome
        Return ""
    End Function

    ''' <summary>
    ''' Scrive in Sender "Banca - Filiale".
    ''' </summary>
    Public Sub CalcolaBancaFiliale(ByRef Sender As Object)
        Sender = Txt_ConcatenaStringa(GetNomeBanca(), GetNomeFiliale(), " - ")
    End Sub

    ''' <summary>
    ''' Scrive in Sender "Codice banca - Filiale".
    ''' </summary>
    Public Sub CalcolaCodiceBancaNomeFiliale(ByRef Sender As Object)
        Sender = Txt_ConcatenaStringa(GetCodiceBanca(), GetNomeFiliale(), " - ")
    End Sub

    ''' <summary>
    ''' Scrive in Sender "Codice banca - Filiale - IBAN ...".
    ''' </summary>
    Public Sub CalcolaCodiceBancaNomeFilialeIBAN(ByRef Sender As Object)
        ' Declared as Object because CalcolaCodiceBancaNomeFiliale takes a ByRef Object.
        Dim vTesto As Object = ""
        CalcolaCodiceBancaNomeFiliale(vTesto)
        ' IIf evaluates both arguments, which is harmless here because both are plain strings;
        ' with no IBAN only "Code - Branch" remains.
        Sender = Txt_ConcatenaStringa(CStr(vTesto), IIf(IBAN <> "", "IBAN " & IBAN, ""), " - ")
    End Sub

    ''' <summary>
    ''' Scrive in Sender "Codice banca - Filiale - n. conto".
    ''' </summary>
    Public Sub CalcolaCodiceBancaNomeFilialeNumeroConto(ByRef Sender As Object)
        Dim vTesto As Object = ""
        CalcolaCodiceBancaNomeFiliale(vTesto)
        Sender = Txt_ConcatenaStringa(CStr(vTesto), IIf(Numero <> "", "n. " & Numero, ""), " - ")
    End Sub

    ''' <summary>
    ''' These names must match the ones looked up in DoAssegnaEventiACampi, which attaches the
    ''' calculation handlers to them.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_BancaFiliale")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CodiceBancaNomeFilialeIBAN")
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ' Relies on the fields created in DoCreaCampiNonPersistenti; each field's value is
        ' computed by the matching Calcola method.
        ElencoCampiNonPersistenti.getCampo("Calc_BancaFiliale").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaBancaFiliale)
        ElencoCampiNonPersistenti.getCampo("Calc_CodiceBancaNomeFilialeIBAN").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceBancaNomeFilialeIBAN)
    End Sub

    ''' <summary>
    ''' vFromEditor is ignored; without a description the fallback is "Bank - Branch" from
    ''' CalcolaBancaFiliale.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If Descrizione <> "" Then Return Descrizione
        Dim vTesto As Object = ""
        CalcolaBancaFiliale(vTesto)
        Return CStr(vTesto)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vTesto As Object = ""
        CalcolaCodiceBancaNomeFilialeIBAN(vTesto)
        ' With an empty Descrizione the text starts directly with the bank code, branch and IBAN.
        Return Txt_ConcatenaStringa(Descrizione, CStr(vTesto), " - ")
    End Function

    ''' <summary>
    ''' Un IBAN presente deve avere una struttura valida.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' The IBAN is read from the editor control and cleaned; an empty IBAN is allowed, and only
        ' a present but malformed one stops the save.
        Dim vIban As String = FunzioniEStampeBralaTix.IBAN_GetPulito(CStr(getCampo("IBAN").GetControlValueValido))
        If vIban <> "" AndAlso Not IsIBANValido(vIban) Then
            MSMsgBox("Attenzione! Il codice IBAN indicato non è valido.", Me, vbCritical)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    ''' <summary>
    ''' Controllo ISO 13616: lunghezza da 15 a 34, paese di due lettere, resto della divisione per 97
    ''' uguale a 1 dopo aver spostato i primi quattro caratteri in fondo (lettere A=10 ... Z=35).
    ''' </summary>
    Public Shared Function IsIBANValido(ByVal pIBAN As String) As Boolean
        ' Shared, so it can check any string; it cleans the input first, so spacing in pIBAN does
        ' not matter.
        Dim vIban As String = FunzioniEStampeBralaTix.IBAN_GetPulito(pIBAN)
        Dim vResto As Integer = 0
        Dim vRiordinato As String

        ' The length check also guarantees that indexes 0 to 3 exist for the two-letter test and
        ' the Substring calls.
        If vIban.Length < 15 OrElse vIban.Length > 34 Then Return False
        If Not Char.IsLetter(vIban(0)) OrElse Not Char.IsLetter(vIban(1)) Then Return False
        ' The first four characters are moved to the end, so the country code and check digits are
        ' read last.
        vRiordinato = vIban.Substring(4) & vIban.Substring(0, 4)
        For Each c As Char In vRiordinato
            Dim vCifre As String
            If Char.IsDigit(c) Then
                vCifre = c
            Else
                ' Letters become two-digit numbers: "B" gives 66 - 65 + 10 = 11, fed into the
                ' remainder as "1" then "1".
                vCifre = CStr(AscW(Char.ToUpper(c)) - AscW("A"c) + 10)
            End If
            For Each d As Char In vCifre
                ' The remainder is reduced one digit at a time, so it stays below 97 and never
                ' overflows, however long the numeric string is: feeding "1","1" takes it from 0
                ' to 1 to 11.
                vResto = (vResto * 10 + (AscW(d) - AscW("0"c))) Mod 97
            Next
        Next
        Return vResto = 1
    End Function

    ''' <summary>
    ''' The element's own checks run first and stop the base checks when they fail.
    ''' </summary>
    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

End Class
