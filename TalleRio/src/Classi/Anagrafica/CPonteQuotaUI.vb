''' <summary>
''' Legame di una persona con un'unità immobiliare in un ruolo (proprietario, inquilino, ...) per un
''' periodo (tabella PonteQuoteUI): percentuale per il bilancio, percentuale catastale e percentuale
''' per la certificazione delle spese sulle parti comuni. Una data di fine vuota indica un legame
''' ancora in corso.
''' </summary>
Public Class CPonteQuotaUI
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "PonteQuoteUI"
        DescrizioneTabella = "Persone delle unità immobiliari"
        NomeSingolo = "Persona dell'unità immobiliare"
        NomeSequence = "Seq" & NomeTabella

        ' Unit, person and role are the three keys that GetQuote uses to find the matching
        ' CQuotaPersona rows.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Ruolo", PerFieldType.ftInteger, GetType(CCatalogo), "Ruolo", 0, False, False, 0, "TipiRuoli", "")
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ' The three percentages are independent fields. VerificaElemento checks each one against 0
        ' to 100, not their total.
        ElencoCampi.CreaEAggiungiCampo("Percentuale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Percentuale_Catastale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Percentuale_Detrazione_Parti_Comuni", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ' The subject-type link uses the TipologiaSoggettoLavoriPartiComuni catalogue, and its
        ' sixth argument is True where the other links pass False.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipologia_Soggetto_Detrazione_Parti_Comuni", PerFieldType.ftInteger, GetType(CCatalogo), "Tipologia soggetto", 0, True, False, 0, "TipologiaSoggettoLavoriPartiComuni", "")
        ' Includi_In_Comunicazioni defaults to "S", and Cartaceo_A_Mano to "N".
        ElencoCampi.CreaEAggiungiCampo("Includi_In_Comunicazioni", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Cartaceo_A_Mano", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property Percentuale As Double
        Get
            Return getCampo("Percentuale").AsDouble
        End Get
        Set(value As Double)
            getCampo("Percentuale").AsDouble = value
        End Set
    End Property

    Public Property PercentualeCatastale As Double
        Get
            Return getCampo("Percentuale_Catastale").AsDouble
        End Get
        Set(value As Double)
            getCampo("Percentuale_Catastale").AsDouble = value
        End Set
    End Property

    Public Property PercentualeDetrazionePartiComuni As Double
        Get
            Return getCampo("Percentuale_Detrazione_Parti_Comuni").AsDouble
        End Get
        Set(value As Double)
            getCampo("Percentuale_Detrazione_Parti_Comuni").AsDouble = value
        End Set
    End Property

    Public Property IncludiInComunicazioni As Boolean
        Get
            Return getCampo("Includi_In_Comunicazioni").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Includi_In_Comunicazioni").AsBoolean = value
        End Set
    End Property

    Public Property CartaceoAMano As Boolean
        Get
            Return getCampo("Cartaceo_A_Mano").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Cartaceo_A_Mano").AsBoolean = value
        End Set
    End Property

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoRuolo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipologiaSoggettoDetrazionePartiComuni As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipologia_Soggetto_Detrazione_Parti_Comuni"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipologia_Soggetto_Detrazione_Parti_Comuni"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Le quote persona (di tutti gli esercizi) della stessa persona, unità e ruolo di questo legame.
    ''' </summary>
    Public Function GetQuote() As CPerCollection
        ' A new collection is built and loaded on every call, so nothing is cached between calls
        ' and later changes to the links affect the next call.
        Dim vColl As New CPerCollection(GetType(CQuotaPersona), Me, GestoreDb)
        ' The filters use this row's current integer values, converted with CStr, and each
        ' compares one column with " = ".
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", CStr(getCampo("Id_UI").AsInteger))
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", CStr(getCampo("Id_Anagrafica").AsInteger))
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Ruolo", " = ", CStr(getCampo("Id_Tipo_Ruolo").AsInteger))
        vColl.Carica()
        Return vColl
    End Function

    ''' <summary>
    ''' Un legame nuovo senza ruolo fa scegliere prima il ruolo (frmPonteQuotaUI lo mostra, non lo sceglie); se non
    ''' se ne sceglie nessuno la maschera non si apre.
    ''' </summary>
    Public Overloads Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' If no role is chosen, the edit form is not opened at all.
        If ScegliRuoloSeMancante(vSender) Then MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overloads Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        ' The modal variant returns False, as if the edit were cancelled, when no role is chosen.
        If Not ScegliRuoloSeMancante(vSender) Then Return False
        Return MyBase.RichiamaModificaModale(vSender, vCallerObject)
    End Function

    Private Function ScegliRuoloSeMancante(vSender As Object) As Boolean
        ' Saved rows (Id not 0) and rows that already have a role skip the picker and go straight
        ' to the form.
        If Id <> 0 OrElse AssignedAndSet(LinkTipoRuolo) Then Return True
        Dim vRuoli As New CPerCollection(GetType(CCatalogo))
        ' The global TipiRuoli catalogue is wrapped in a new collection to be offered through
        ' SceglineUno.
        vRuoli.AggiungiSottoCollezione(MainDB.TrovaCollezioneGlobale("TipiRuoli"))
        ' The picker's owner is the form of the sender when the sender is a control; otherwise it
        ' gets Nothing.
        Dim vForm As Form = If(TypeOf vSender Is Control, CType(vSender, Control).FindForm, Nothing)
        ' TryCast makes any choice that is not a CCatalogo count as no choice.
        Dim vRuolo As CCatalogo = TryCast(vRuoli.SceglineUno(Me, vSender, Nothing, Nothing, vForm, Me), CCatalogo)
        ' On cancel the role stays unset and False is returned, so neither RichiamaModifica path
        ' opens the form.
        If Not AssignedAndSet(vRuolo) Then Return False
        LinkTipoRuolo = vRuolo
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = ""
        If AssignedAndSet(LinkAnagrafica) Then vRet = LinkAnagrafica.CreaDescrizioneBreve
        ' The role is appended in parentheses, e.g. "Name (Owner)". If there is no person, it
        ' gives just "(Owner)".
        If AssignedAndSet(LinkTipoRuolo) Then vRet = Txt_ConcatenaStringa(vRet, "(" & LinkTipoRuolo.Descrizione & ")", " ")
        ' The base description is used only when neither person nor role is linked.
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = CreaDescrizioneBreve(vFromEditor)
        ' The unit description goes in front, giving "Unit - Name (Role)".
        If AssignedAndSet(LinkUI) Then vRet = Txt_ConcatenaStringa(LinkUI.CreaDescrizioneBreve, vRet, " - ")
        ' The percentage uses the default Double-to-string conversion followed by "%".
        vRet = Txt_ConcatenaStringa(vRet, Percentuale & "%", " ")
        ' Each date is appended only when set, so an open-ended link shows just " dal ..." with no
        ' end.
        If DataInizio <> Date.MinValue Then vRet &= " dal " & FormattaData(DataInizio)
        If DataFine <> Date.MinValue Then vRet &= " al " & FormattaData(DataFine)
        Return vRet
    End Function

    ''' <summary>
    ''' Persona e ruolo sono obbligatori, le percentuali vanno da 0 a 100 e la data di fine non può
    ''' precedere quella di inizio.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' Person and dates are read through GetControlValueValido, while the role below is read
        ' through the LinkTipoRuolo property.
        Dim vAnag As Object = getCampo("Id_Anagrafica").GetControlValueValido(True)
        Dim vDataI As Date = CDate(getCampo("Data_Inizio").GetControlValueValido)
        Dim vDataF As Date = CDate(getCampo("Data_Fine").GetControlValueValido)

        If Not AssignedAndSet(vAnag) Then
            MSMsgBox("Attenzione! E' necessario indicare la persona.", Me, vbCritical)
            Return False
        End If
        If Not AssignedAndSet(LinkTipoRuolo) Then
            MSMsgBox("Attenzione! E' necessario indicare il ruolo della persona.", Me, vbCritical)
            Return False
        End If
        For Each vNome As String In New String() {"Percentuale", "Percentuale_Catastale", "Percentuale_Detrazione_Parti_Comuni"}
            ' Val reads the leading number of the value, so non-numeric text gives 0 and passes.
            ' Example: 100 passes, while 100.01 or -1 stops at the first failing field.
            Dim vPerc As Double = CDbl(Val(getCampo(vNome).GetControlValueValido))
            If vPerc < 0 OrElse vPerc > 100 Then
                MSMsgBox("Attenzione! Le percentuali devono essere comprese fra 0 e 100.", Me, vbCritical)
                Return False
            End If
        Next
        ' The order is checked only when both dates are set, so a missing start passes with any
        ' end.
        If vDataF <> Date.MinValue AndAlso vDataI <> Date.MinValue AndAlso vDataF < vDataI Then
            MSMsgBox("Attenzione! La data di fine precede la data di inizio.", Me, vbCritical)
            Return False
        End If
        ' The base checks run only after all the checks of this class pass.
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' The data check runs VerificaElemento first, so the same messages stop the data check
        ' before the base CheckDati runs.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

End Class
