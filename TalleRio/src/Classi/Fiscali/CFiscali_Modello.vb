''' <summary>
''' One fiscal model (770, CU, CIR, CLPC) of one condominium for one fiscal year, part of a
''' submission (CFiscali_Invio, through Id_Invio). It holds the data to elaborate, the send types
''' (TipologieInvii), its own log and the worst verification result. Subclasses build their
''' records and write the telematic text in CreaTesto.
''' </summary>
Public Class CFiscali_Modello
    Inherits CVirtualElement

    ''' <summary>
    ''' The three backing fields start as Nothing. Their properties create them on first read, so
    ''' callers never see Nothing unless they assign it and then read the field directly.
    ''' </summary>
    Private mDatiDaElaborare As CPerCollection
    Private mTipologieInvii As CPerCollection
    Private mLog As List(Of CMessaggio)

    ''' <summary>
    ''' Risultato_Verifica_Dati starts at Ok. ElaboraDati only moves it through
    ''' FISCALI_AggiornaRisultatoVerificaDati, which receives the current result together with a new
    ''' one.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Invio", PerFieldType.ftInteger, GetType(CFiscali_Invio), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Risultato_Verifica_Dati", PerFieldType.ftInteger, 0, False, True, eFiscali_RisultatoVerificaDati.Ok, Nothing, "", Nothing, "")
    End Sub

#Region "Dati"

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property AnnoFiscale As Integer
        Get
            Return Me.getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    Public Property RisultatoVerificaDati As eFiscali_RisultatoVerificaDati
        Get
            ' The enum is stored as an integer field and cast back on read. An integer with no
            ' matching member comes back as an unnamed enum value.
            Return CType(Me.getCampo("Risultato_Verifica_Dati").AsInteger, eFiscali_RisultatoVerificaDati)
        End Get
        Set(value As eFiscali_RisultatoVerificaDati)
            Me.getCampo("Risultato_Verifica_Dati").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' The rows the model is built from (paid or operated withholdings, certification lines).
    ''' </summary>
    Public Property DatiDaElaborare As CPerCollection
        Get
            ' Created on first read and bound to this model. Assigning Nothing through the setter
            ' makes the next read build a new, empty collection.
            If mDatiDaElaborare Is Nothing Then mDatiDaElaborare = New CPerCollection(True, Me, MainDB)
            Return mDatiDaElaborare
        End Get
        Set(value As CPerCollection)
            mDatiDaElaborare = value
        End Set
    End Property

    ''' <summary>
    ''' The send types of the model (CFiscali_TipologiaInvio and subclasses).
    ''' </summary>
    Public Property TipologieInvii As CPerCollection
        Get
            ' Uses the private CCollezioneTipologieInvii, so every send type added afterwards gets
            ' this model as its LinkModello.
            If mTipologieInvii Is Nothing Then mTipologieInvii = New CCollezioneTipologieInvii(Me)
            Return mTipologieInvii
        End Get
        Set(value As CPerCollection)
            mTipologieInvii = value
        End Set
    End Property

    Public Property Log As List(Of CMessaggio)
        Get
            If mLog Is Nothing Then mLog = New List(Of CMessaggio)
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    ''' <summary>
    ''' Set when the tax-drawer download or comparison failed during ElaboraDati.
    ''' </summary>
    Public Property ErroreCassettoFiscale As Boolean

    Public ReadOnly Property DecimaliValuta As Integer
        Get
            ' Read from the global international parameters on every access; the value is not
            ' cached per model.
            Return FunzioniFrameWorkMS.GlobParametriInternazionali.DecimaliValuta
        End Get
    End Property

#End Region

#Region "Da ridefinire nei modelli"

    Public Overridable Function GetFirmatario() As CAmministratore
        ' By default the signer is the condominium's fiscal representative. With no condominium
        ' the result is Nothing, which ElaboraDati reports as a missing signer.
        If AssignedAndSet(LinkCondominio) Then Return LinkCondominio.LinkRappresentanteFiscale
        Return Nothing
    End Function

    Public Overridable Function GetServizio() As CGestoreServizi_Fiscale_Condominio
        Return Nothing
    End Function

    ''' <summary>
    ''' Common checks of the condominium: its fiscal code and its signer. Subclasses check their
    ''' own records and call this.
    ''' </summary>
    Public Overridable Sub ElaboraDati(Optional pValidaCondominio As Boolean = True)
        Dim lGruppoLog As String = GetGruppoLogCondominio()
        Dim lMsg As CMessaggio

        ' Without a condominium no other check can run, so the error is logged and the method
        ' returns at once.
        If Not AssignedAndSet(LinkCondominio) Then
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Condominio non indicato", lGruppoLog)
            LOG_AggiungiMessaggio(Log, lMsg)
            ' RisultatoVerificaDati is a property passed ByRef. The language passes a temporary
            ' copy and writes it back through the setter after the call, so the updated result is
            ' stored in the field.
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Exit Sub
        End If

        ' With pValidaCondominio False, the fiscal-code and signer checks are both skipped. Only
        ' the missing-condominium check above still applies.
        If pValidaCondominio Then
            If Not ValidazioneCodiceFiscale(LinkCondominio.CodiceFiscale, True) Then
                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Codice fiscale del condominio errato: " & LinkCondominio.CodiceFiscale, lGruppoLog)
                lMsg.Oggetto = LinkCondominio
                LOG_AggiungiMessaggio(Log, lMsg)
                ' A wrong condominium code does not stop the method. The signer is checked as
                ' well, so one call can log both errors.
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If

            Dim lFirmatario As CAmministratore = GetFirmatario()
            If Not AssignedAndSet(lFirmatario) Then
                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Rappresentante fiscale (firmatario) non indicato", lGruppoLog)
                lMsg.Oggetto = LinkCondominio
                LOG_AggiungiMessaggio(Log, lMsg)
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            ElseIf AssignedAndSet(lFirmatario.LinkAnagrafica) AndAlso Not ValidazioneCodiceFiscale(lFirmatario.LinkAnagrafica.CodiceFiscale) Then
                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Codice fiscale del rappresentante fiscale errato: " & lFirmatario.LinkAnagrafica.CodiceFiscale, lGruppoLog)
                lMsg.Oggetto = lFirmatario.LinkAnagrafica
                LOG_AggiungiMessaggio(Log, lMsg)
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
        End If
    End Sub

    Public Overridable Sub InizializzaModello(ByRef pDatiDaElaborare As CPerCollection, ByRef pInvioStandard As CCatalogo)
        ' DatiDaElaborare is assigned before the two initialisation calls so that overrides of
        ' them can read it.
        DatiDaElaborare = pDatiDaElaborare
        InizializzaContribuenti()
        InizializzaTipologieInvii(pInvioStandard)
    End Sub

    Public Overridable Sub InizializzaContribuenti()
    End Sub

    Public Overridable Sub InizializzaTipologieInvii(ByRef pInvioStandard As CCatalogo)
        ' The standard type is added only when the collection is empty, so calling this again does
        ' not duplicate it. LinkModello is also set by the collection itself when the type is
        ' added.
        If TipologieInvii.Count = 0 Then
            TipologieInvii.AggiungiNuovo(New CFiscali_TipologiaInvio With {.LinkTipo = pInvioStandard, .LinkModello = Me})
        End If
    End Sub

    ''' <summary>
    ''' The deadline of the model; the base proposes 31 October of the following year.
    ''' </summary>
    Public Overridable Function ProponiDataScadenzaModello() As Date
        ' For fiscal year N the proposal is 31 October of year N+1. AnnoFiscale 0 still gives a
        ' valid date, in year 1.
        Return New Date(AnnoFiscale + 1, 10, 31)
    End Function

    Public Overridable Function IsEmpty() As Object
        ' Empty means there are no rows to elaborate. The Boolean result is returned boxed as
        ' Object.
        Return DatiDaElaborare.Count = 0
    End Function

    Public Overridable Function GetCodiceTipoInvio(ByRef pTipoInvio As CCatalogo) As String
        ' The result is always one character wide: "S", "A", or a single space, both when no type
        ' is given and when the value matches neither case.
        If Not AssignedAndSet(pTipoInvio) Then Return " "
        Select Case CInt(Val(pTipoInvio.Valore))
            Case eFiscali_TipologiaInvio.Sostituzione : Return "S"
            Case eFiscali_TipologiaInvio.Annullamento : Return "A"
            Case Else : Return " "
        End Select
    End Function

    Public Overridable Function CreaTesto(ByRef pGruppoLog As String) As String
        Return ""
    End Function

    Public Overridable Function GetContribuentiDaDatiDaElaborare() As CPerCollection
        ' The base model has a single taxpayer, its condominium. The collection is empty when no
        ' condominium is linked.
        Dim lRit As New CPerCollection(GetType(CCondominio))
        If AssignedAndSet(LinkCondominio) Then lRit.AggiungiNuovo(LinkCondominio)
        Return lRit
    End Function

#End Region

#Region "Servizi"

    Public Function GetGruppoLogCondominio() As String
        If Not AssignedAndSet(LinkCondominio) Then Return "Condominio non indicato"
        ' Used as the log group for this model's messages, so all messages of one condominium
        ' share a heading.
        Return LinkCondominio.SysDescrizioneBreve & " (C.F. " & LinkCondominio.CodiceFiscale & ")"
    End Function

    ''' <summary>
    ''' A field of the non-positional part of a telematic record: 8 characters of code and 16 of
    ''' value. Numbers are right-aligned in their 16 characters, text left-aligned. Text longer
    ''' than 16 characters goes on in more fields with the same code, each value starting with "+".
    ''' </summary>
    Public Function CreaCampoNonPosizionale(ByVal pCodice As String, ByVal pValore As String, ByVal pNumerico As Boolean) As String
        Dim lValore As String = If(pValore, "")
        ' The code is padded or cut to exactly 8 characters; "AB" becomes "AB" followed by six
        ' spaces.
        Dim lCodice As String = Left(pCodice & Space(8), 8)

        If pNumerico Then
            ' A numeric value is trimmed and right-aligned in 16 characters: "125" becomes 13
            ' spaces followed by "125". A longer value keeps only its last 16 characters.
            Return lCodice & Right(Space(16) & lValore.Trim, 16)
        End If

        lValore = lValore.Trim
        If lValore.Length <= 16 Then Return lCodice & Left(lValore & Space(16), 16)

        ' For text over 16 characters, the first field takes the first 16 characters. Each further
        ' field repeats the code and holds "+" plus up to 15 more characters. For example, 40
        ' characters give 16, then "+" and 15, then "+" and the last 9 padded with spaces: three
        ' fields, 72 characters in all.
        Dim lRit As String = lCodice & Left(lValore, 16)
        lValore = lValore.Substring(16)
        While lValore.Length > 0
            Dim lParte As String = "+" & Left(lValore, 15)
            lRit &= lCodice & Left(lParte & Space(16), 16)
            lValore = If(lValore.Length > 15, lValore.Substring(15), "")
        End While
        Return lRit
    End Function

    ''' <summary>
    ''' The fiscal code of the "società o ente dichiarante" shown with the signer: the
    ''' administrator's company when the submission asks for it, else empty.
    ''' </summary>
    Public Function GetCampoCFEnteDichiarante() As String
        Dim lInvio As CFiscali_Invio = GetInvio()
        ' Returns empty when there is no submission or no presentation data, so callers can always
        ' append the result.
        If lInvio Is Nothing OrElse lInvio.DatiPresentazione Is Nothing Then Return ""
        If Not lInvio.DatiPresentazione.IncludiCFEntedichiarante Then Return ""
        Dim lFirmatario As CAmministratore = GetFirmatario()
        If Not AssignedAndSet(lFirmatario) OrElse Not AssignedAndSet(lFirmatario.LinkAnagrafica) Then Return ""
        ' The VAT number is returned only when it is present and differs from the fiscal code. A
        ' signer whose VAT number equals the fiscal code, or who has none, gives "".
        If lFirmatario.LinkAnagrafica.PartitaIVA <> "" AndAlso lFirmatario.LinkAnagrafica.PartitaIVA <> lFirmatario.LinkAnagrafica.CodiceFiscale Then
            Return lFirmatario.LinkAnagrafica.PartitaIVA
        End If
        Return ""
    End Function

    Public Function GetInvio() As CFiscali_Invio
        ' The submission is reached through the Id_Invio link field, the same one
        ' GetCampoCFEnteDichiarante relies on.
        Return DirectCast(Me.getCampo("Id_Invio"), CPerLinkField).LinkedElement
    End Function

    Public Function GetCFIntermediarioDaCondominio() As String
        If Not AssignedAndSet(LinkCondominio) Then Return ""
        Return LinkCondominio.CodiceFiscaleIntermediario770
    End Function

    ''' <summary>
    ''' The send-type catalogues used by the model's send types, each once.
    ''' </summary>
    Public Function GetCataloghiTipiInvio() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CCatalogo))
        For Each lTipo As CFiscali_TipologiaInvio In TipologieInvii
            ' Duplicates are detected by catalogue id. Two send types of the same kind add their
            ' catalogue once, in the order first met.
            If AssignedAndSet(lTipo.LinkTipo) AndAlso lRit.TrovaIlPrimoDalValoreDelCampo("id", lTipo.LinkTipo.Id) Is Nothing Then
                lRit.AggiungiNuovo(lTipo.LinkTipo)
            End If
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The service of the model must be active for this condominium (and, with pVerificaInvio, the
    ''' sending of the file enabled).
    ''' </summary>
    Public Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String, ByVal pVerificaInvio As Boolean) As eFiscali_RisultatoVerificaDati
        ' The checks stop at the first failure. A missing service or a wrong year is an error, and
        ' a service without file sending is only a warning. With the base GetServizio, which
        ' returns Nothing, the first check always fails.
        Dim lServizio As CGestoreServizi_Fiscale_Condominio = GetServizio()
        Dim lMsg As CMessaggio

        If lServizio Is Nothing Then
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Servizio non attivo per questo condominio", pGruppoLog)
            lMsg.Oggetto = LinkCondominio
            LOG_AggiungiMessaggio(pLog, lMsg)
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        ' A service year of 0 is accepted for any fiscal year; otherwise it must equal the model's
        ' AnnoFiscale.
        If lServizio.AnnoFiscale <> 0 AndAlso lServizio.AnnoFiscale <> AnnoFiscale Then
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Servizio attivo per l'anno fiscale " & lServizio.AnnoFiscale & " e non per il " & AnnoFiscale, pGruppoLog)
            LOG_AggiungiMessaggio(pLog, lMsg)
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        ' The file-sending check runs only when pVerificaInvio is True, and it returns Warning
        ' rather than Error.
        If pVerificaInvio AndAlso Not lServizio.InvioFile Then
            lMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Invio telematico del file non compreso nel servizio", pGruppoLog)
            LOG_AggiungiMessaggio(pLog, lMsg)
            Return eFiscali_RisultatoVerificaDati.Warning
        End If
        Return eFiscali_RisultatoVerificaDati.Ok
    End Function

    Public Function GetSottoGruppo_Parametro() As String
        Dim lServizio As CGestoreServizi_Fiscale_Condominio = GetServizio()
        ' The subgroup comes from the service type's catalogue value when a service is found,
        ' otherwise from the class name. SalvaDataParametro stores under this subgroup, so any
        ' reader of these records must use the same rule.
        If lServizio IsNot Nothing AndAlso AssignedAndSet(lServizio.LinkTipo) Then Return "Fiscali_" & lServizio.LinkTipo.Valore
        Return "Fiscali_" & Me.GetType.Name
    End Function

    Public Function GetProprietà_ParametroCreaFile() As String
        ' The property name carries the fiscal year, so dates of different years are kept apart;
        ' year 0 gives "DataCreazioneFile_0".
        Return "DataCreazioneFile_" & AnnoFiscale
    End Function

    Public Function GetProprietà_ParametroStampaModello() As String
        Return "DataStampaModello_" & AnnoFiscale
    End Function

    Public Sub SalvaDataCreazioneFile()
        SalvaDataParametro(GetProprietà_ParametroCreaFile())
    End Sub

    Public Sub SalvaDataStampaModello()
        SalvaDataParametro(GetProprietà_ParametroStampaModello())
    End Sub

    ''' <summary>
    ''' Records now under the condominium's fiscal code (parametri: Sotto_Gruppo, Nome_Padre_Oggetto,
    ''' Nome_Proprieta), the same keys CGestoreFiscali.GetParametriStatoModelliFiscali reads.
    ''' </summary>
    Private Sub SalvaDataParametro(ByVal pProprietà As String)
        ' With no condominium there is no fiscal code to file the record under, so nothing is
        ' saved and no message is given.
        If Not AssignedAndSet(LinkCondominio) Then Exit Sub
        Dim lPar As New CParametroSistema
        lPar.Gruppo = "Fiscali"
        lPar.SottoGruppo = GetSottoGruppo_Parametro()
        lPar.NomeClasse = Me.GetType.Name
        lPar.NomePadreOggetto = LinkCondominio.CodiceFiscale
        ' The object name is the current time to the second, so each save adds a new record. Two
        ' saves within the same second produce the same name.
        lPar.NomeOggetto = Format(Now, "yyyyMMddHHmmss")
        lPar.NomeProprietà = pProprietà
        lPar.ValoreData = Now
        lPar.Persisti(False, True)
    End Sub

#End Region

    ''' <summary>
    ''' The send types of the model: each type added gets the model as its own.
    ''' </summary>
    Private Class CCollezioneTipologieInvii
        Inherits CPerCollection

        ''' <summary>
        ''' The owning model, fixed at construction and given to every send type added.
        ''' </summary>
        Private ReadOnly fModello As CFiscali_Modello

        Public Sub New(ByVal pModello As CFiscali_Modello)
            MyBase.New(GetType(CFiscali_TipologiaInvio), pModello, MainDB)
            fModello = pModello
        End Sub

        Protected Overrides Sub ElementoAggiunto(vElemento As CPerElement, vNuovo As Boolean)
            ' The base handling runs first, and only then is the model assigned. Elements that are
            ' not send types pass through untouched.
            MyBase.ElementoAggiunto(vElemento, vNuovo)
            If TypeOf vElemento Is CFiscali_TipologiaInvio Then CType(vElemento, CFiscali_TipologiaInvio).LinkModello = fModello
        End Sub
    End Class

End Class
