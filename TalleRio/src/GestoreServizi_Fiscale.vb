''' <summary>
''' Manages the fiscal services and picks the condominiums each one applies to. The base class makes
''' detail rows load as CGestoreServizi_Fiscale_Condominio, prints the order form with a fiscal year
''' supplied by an overridable function, and lists condominiums whose active service has sending
''' enabled. The CU, CIR, 770 and CS subclasses override the year and the condominium search, each
''' drawing on a different source: two withholding classes, a SQL query over payments, and
''' extraordinary-expense certifications. The per-condominium record keeps three values in generic
''' fields, emits them as an XML fragment, and after a successful save writes an intermediary code
''' onto the condominium.
''' </summary>
Public Class CGestoreServizi_Fiscale
  Inherits CGestoreServizi_Principale_Condominiale

  ''' <summary>
  ''' The base load runs first. vSender must be a CPerCollDetails, and its detail named "Dettagli"
  ''' is retyped so its elements are created as CGestoreServizi_Fiscale_Condominio.
  ''' </summary>
  Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
    MyBase.DoLoadDetails(vSender)

    Dim vCollDetCollGenerico As CPerCollDetails = vSender
    Dim vDetCollGenerico As CPerCollDetail

    vDetCollGenerico = vCollDetCollGenerico.TrovaDalNome("Dettagli")
    vDetCollGenerico.ClasseElementi = GetType(CGestoreServizi_Fiscale_Condominio)
  End Sub
#Region "Attivazione"
  ''' <summary>
  ''' Returning Nothing from an Integer function gives 0. The CIR query below treats a pAnno of 0 as
  ''' "no year filter". Subclasses return a fixed year instead.
  ''' </summary>
  Public Overridable Function GetAnnoFiscaleDaAttivare() As Integer
    Return Nothing
  End Function

  ''' <summary>
  ''' Builds the report, a title derived from the action and the print options for the studio, then
  ''' opens the order form. Because the year comes from GetAnnoFiscaleDaAttivare, subclasses reuse
  ''' this path with only the year changed.
  ''' </summary>
  Public Overrides Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)
    Dim vrptGestoreServizi_ModuloOrdineFiscali As New rptGestoreServizi_ModuloOrdineFiscali
    Dim vTitolo As String = GetTitoloEsportazioneModuloOrdine(pAzione)
    Dim vOO As COpzioniStampa = FunzioniEStampeBralaTix.Stampa_InizializzaOpzioni(vrptGestoreServizi_ModuloOrdineFiscali, _
                                                                                    FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Id, _
                                                                                    , _
                                                                                    , _
                                                                                    vTitolo.ToUpper, _
                                                                                    , , , False)
    vOO.SetTitoloEsportazione(vTitolo)

    Dim vFrmOS_Fiscali_ModuloOrdine As New frmOS_Fiscali_ModuloOrdine
    vFrmOS_Fiscali_ModuloOrdine.Mostra(vOO, vrptGestoreServizi_ModuloOrdineFiscali, _
                           Me, pAzione, Me.GetAnnoFiscaleDaAttivare())
  End Sub
#End Region

  ''' <summary>
  ''' For each condominium with the service active, the service record is fetched and kept only if
  ''' InvioFile is set. The result is typed for the service class, not for condominiums.
  ''' </summary>
  Public Function GetServiziCondominiAttiviConInvio() As CPerCollection
    Dim pCollection As New CPerCollection(GetType(CGestoreServizi_Fiscale_Condominio))
    Dim vServizio As CGestoreServizi_Fiscale_Condominio
    For Each vCond As CCondominio In Me.GetCondominiConServizioAttivo
      vServizio = Me.GetServizioCondominio(vCond, True, False)
      If vServizio.InvioFile Then
        pCollection.AggiungiNuovo(vServizio)
      End If
    Next
    Return pCollection
  End Function

  ''' <summary>
  ''' Maps each service returned by GetServiziCondominiAttiviConInvio to its condominium, keeping
  ''' the same order.
  ''' </summary>
  Public Function GetCondominiConServizioInvioAttivo() As CPerCollection
    Dim pCollection As New CPerCollection(GetType(CCondominio))
    Dim vServizio As CGestoreServizi_Fiscale_Condominio
    For Each vServizio In GetServiziCondominiAttiviConInvio()
      pCollection.AggiungiNuovo(vServizio.LinkCondominio)
    Next
    Return pCollection
  End Function
End Class

Public Class CGestoreServizi_Fiscale_CU
  Inherits CGestoreServizi_Fiscale

  ''' <summary>
  ''' The fixed year used as the default for order forms of this service.
  ''' </summary>
  Public Overrides Function GetAnnoFiscaleDaAttivare() As Integer
    Return 2024
  End Function

  Public Overrides Function PuòSelezionareCondominiDaAttivare() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Delegates to CRitenuteOperate, which is scoped by year and representative. If the caller omits
  ''' pAnno, it arrives as 0.
  ''' </summary>
  Public Overrides Function GetCondominiDaAttivare(Optional ByVal pAnno As Integer = Nothing, Optional ByRef pRappresentanteFiscale As CAmministratore = Nothing) As CPerCollection
    Dim vRitenute As New CRitenuteOperate
    vRitenute.AnnoFiscale = pAnno
    vRitenute.LinkRappresentanteFiscale = pRappresentanteFiscale

    Return vRitenute.GetCondomini
  End Function
End Class

Public Class CGestoreServizi_Fiscale_CIR
  Inherits CGestoreServizi_Fiscale

  ''' <summary>
  ''' An optional catalog entry that narrows the CIR query to registrations with this extraordinary
  ''' certification type. When it is unset, that condition is left out.
  ''' </summary>
  Private mTipoInterventoRichiestaAttivazione As CCatalogo

  ''' <summary>
  ''' Follows the same path as the base method, except that it prints the CIR order report.
  ''' </summary>
  Public Overrides Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)
    Dim vrptGestoreServizi_ModuloOrdineFiscali_CIR As New rptGestoreServizi_ModuloOrdineFiscali_CIR
    Dim vTitolo As String = GetTitoloEsportazioneModuloOrdine(pAzione)
    Dim vOO As COpzioniStampa = FunzioniEStampeBralaTix.Stampa_InizializzaOpzioni(vrptGestoreServizi_ModuloOrdineFiscali_CIR, _
                                                                                    FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Id, _
                                                                                    , _
                                                                                    , _
                                                                                    vTitolo.ToUpper, _
                                                                                    , , , False)
    vOO.SetTitoloEsportazione(vTitolo)

    Dim vFrmOS_Fiscali_ModuloOrdine As New frmOS_Fiscali_ModuloOrdine
    If FunzioniEStampeBralaTix.MainController.IsDebugging Then Stop
    vFrmOS_Fiscali_ModuloOrdine.Mostra(vOO, vrptGestoreServizi_ModuloOrdineFiscali_CIR, _
                                           Me, pAzione, Me.GetAnnoFiscaleDaAttivare())
  End Sub

  Public Property TipoInterventoRichiestaAttivazione() As CCatalogo
    Get
      Return mTipoInterventoRichiestaAttivazione
    End Get
    Set(ByVal value As CCatalogo)
      mTipoInterventoRichiestaAttivazione = value
    End Set
  End Property

  Public Overrides Function GetAnnoFiscaleDaAttivare() As Integer
    Return 2024
  End Function

  Public Overrides Function PuòSelezionareCondominiDaAttivare() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Builds a subquery of distinct condominium ids reached through condomini, esercizi,
  ''' registrazioni and pagamenti. Only payments whose type is one of the entries with Valore
  ''' CES_SCO, CES or SCO in the global "TipiPagamento" collection qualify, and their Ids are joined
  ''' into the IN list.
  ''' </summary>
  Public Overrides Function GetCondominiDaAttivare(Optional ByVal pAnno As Integer = Nothing, Optional ByRef pRappresentanteFiscale As CAmministratore = Nothing) As CPerCollection
    Dim vLista As CPerCollection = New CPerCollection(GetType(CCatalogo))
    vLista.AggiungiNuovo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "CES_SCO", False, , False))
    vLista.AggiungiNuovo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "CES", False, , False))
    vLista.AggiungiNuovo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "SCO", False, , False))

    Dim vFiltro As String = "select distinct esercizi.id_condominio"
    vFiltro &= " From"
    vFiltro &= " condomini,"
    vFiltro &= " esercizi,"
    vFiltro &= " registrazionicontabili,"
    vFiltro &= " registrazionicontabilipagamenti"
    vFiltro &= " Where"
    vFiltro &= " (registrazionicontabilipagamenti.Id_Tipo_Pagamento in (" & vLista.ListaValoriSeparati("Id") & "))"
    vFiltro &= " and (registrazionicontabilipagamenti.id_registrazione_contabile = registrazionicontabili.id)"
    vFiltro &= " and (registrazionicontabili.id_esercizio = esercizi.id)"
    vFiltro &= " and (esercizi.id_condominio = condomini.id)"
    ' This condition is added only when TipoInterventoRichiestaAttivazione has been assigned.
    If AssignedAndSet(TipoInterventoRichiestaAttivazione) Then
      vFiltro &= " And (registrazionicontabili.Id_Tipo_Certificazione_Straordinaria = " & TipoInterventoRichiestaAttivazione.Id & ")"
    End If
    ' pAnno is an Integer, so this compares it with 0. For example, pAnno 2024 appends "And
    ' (<SqlYear expression on data_valuta> = 2024)", while 0 leaves the year unrestricted.
    If pAnno <> Nothing Then
      vFiltro &= " And (" & FunzioniEStampeBralaTix.MainDB.SqlYear("registrazionicontabilipagamenti.data_valuta") & " = " & pAnno & ")"
    End If
    ' The representative is matched on the 770 representative column, even for this service.
    If AssignedAndSet(pRappresentanteFiscale) Then
      vFiltro &= " And (Condomini.Id_Rappresentante_Fiscale_770 = " & pRappresentanteFiscale.Id & ")"
    End If

    Dim vCondomini As New CPerCollection(GetType(CCondominio))
    ' The whole query becomes the right-hand side of an "id in (...)" filter on the condominium
    ' collection.
    vCondomini.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & vFiltro & ")", , True, " AND ")

    Dim vResult As SqlRisultato

    ' The load result is not inspected, and the collection is returned whatever it holds.
    vResult = vCondomini.Carica(True, TipoCaricamentoFigli.Delegato)
    Return vCondomini
  End Function
End Class

Public Class CGestoreServizi_Fiscale_770
  Inherits CGestoreServizi_Fiscale

  ''' <summary>
  ''' Uses CRitenutePagate, whereas CU uses CRitenuteOperate. The year and representative are passed
  ''' through unchanged.
  ''' </summary>
  Public Overrides Function GetCondominiDaAttivare(Optional ByVal pAnno As Integer = Nothing, Optional ByRef pRappresentanteFiscale As CAmministratore = Nothing) As CPerCollection
    Dim vRitenute As New CRitenutePagate
    vRitenute.AnnoFiscale = pAnno
    vRitenute.LinkRappresentanteFiscale = pRappresentanteFiscale

    Return vRitenute.GetCondomini
  End Function

  Public Overrides Function GetAnnoFiscaleDaAttivare() As Integer
    Return 2024
  End Function
End Class

Public Class CGestoreServizi_Fiscale_CS
  Inherits CGestoreServizi_Fiscale

  Public Overrides Function GetAnnoFiscaleDaAttivare() As Integer
    Return 2024
  End Function

  Public Overrides Function PuòSelezionareCondominiDaAttivare() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Year, scope and representative are set before Registrazioni is read. The condominiums are then
  ''' derived from those registrations rather than queried directly.
  ''' </summary>
  Public Overrides Function GetCondominiDaAttivare(Optional ByVal pAnno As Integer = Nothing,
      Optional ByRef pRappresentanteFiscale As CAmministratore = Nothing) As CPerCollection
    Dim vCertificazioniOperate As New CCertificazioneSpeseStraordinarie
    vCertificazioniOperate.AnnoFiscale = pAnno

    ' Mi dice a chiare lettere, nella variabile vCertificazione.TuttiICondomini, che deve lavorare per tutti i condomini.
    vCertificazioniOperate.TuttiICondomini = True
    vCertificazioniOperate.LinkRappresentanteFiscale = pRappresentanteFiscale
    Dim vRegistrazioni As CPerCollection = vCertificazioniOperate.Registrazioni

    Return vCertificazioniOperate.GetCondominiDaRegistrazioni(vRegistrazioni)
  End Function
End Class

''' <summary>
''' The per-condominium service record. All three properties read and write generic fields whose
''' names come from the GetNomeCampo functions.
''' </summary>
Public Class CGestoreServizi_Fiscale_Condominio
  Inherits CGestoreServizi_Secondario_Condominiale

  ''' <summary>
  ''' Stored as "S" or "N" and read back through GetControlValueBooleanoValido. InvioFile below
  ''' follows the same pattern.
  ''' </summary>
  Public Property GenerazioneFile As Boolean
    Get
      Return GetCampo(GetNomeCampoGenerazioneFile).GetControlValueBooleanoValido
    End Get
    Set(value As Boolean)
      GetCampo(GetNomeCampoGenerazioneFile).AsStrBool = IIf(value, "S", "N")
    End Set
  End Property

  Public Property InvioFile As Boolean
    Get
      Return GetCampo(GetNomeCampoInvioFile).GetControlValueBooleanoValido
    End Get
    Set(value As Boolean)
      GetCampo(GetNomeCampoInvioFile).AsStrBool = IIf(value, "S", "N")
    End Set
  End Property

  ''' <summary>
  ''' Val turns the stored text into a number, so text that does not start with digits reads as 0.
  ''' </summary>
  Public Property AnnoFiscale As Integer
    Get
      Return Val(GetCampo(GetNomeCampoAnnoFiscale).GetControlValueValido)
    End Get
    Set(value As Integer)
      GetCampo(GetNomeCampoAnnoFiscale).AsString = value
    End Set
  End Property

  ''' <summary>
  ''' These field names tie the properties to their storage. Every getter and setter goes through
  ''' them.
  ''' </summary>
  Public Function GetNomeCampoGenerazioneFile() As String
    Return "Campo_01"
  End Function

  Public Function GetNomeCampoInvioFile() As String
    Return "Campo_02"
  End Function

  Public Function GetNomeCampoAnnoFiscale() As String
    Return "Campo_03"
  End Function

  ''' <summary>
  ''' Returns three elements with no enclosing element. The booleans are emitted through
  ''' BooleanToInteger, and every element except the last is followed by a newline.
  ''' </summary>
  Public Overrides Function CreaXML_DatiSpecificiServizio() As String
    Dim vSDatiSpeciici_XML As String = "<annofiscale>" & AnnoFiscale & "</annofiscale>" & vbNewLine
    vSDatiSpeciici_XML &= "<generazionefile>" & BooleanToInteger(GenerazioneFile) & "</generazionefile>" & vbNewLine
    vSDatiSpeciici_XML &= "<inviofile>" & BooleanToInteger(InvioFile) & "</inviofile>"

    Return vSDatiSpeciici_XML
  End Function

  ''' <summary>
  ''' Extra work happens only when the base save succeeded and InvioFile is set. The intermediary
  ''' field is chosen by LinkTipo.Valore: 770 and CU share one field, while CIR and CS each have
  ''' their own. Any other type leaves the condominium unchanged.
  ''' </summary>
  Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
    Dim vResult As SqlRisultato = MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)

    If vResult = SqlRisultato.Eseguito AndAlso InvioFile Then
      Dim vCond As CCondominio = LinkCondominio

      Select Case LinkTipo.Valore
        Case "770", "CU"
          vCond.CodiceFiscaleIntermediario770 = FunzioniEStampeBralaTix.CF_BAIO
        Case "CIR"
          vCond.CodicefiscaleIntermediarioCIR = FunzioniEStampeBralaTix.CF_BAIO
        Case "CS"
          vCond.CodicefiscaleIntermediarioCLPC = FunzioniEStampeBralaTix.CF_BAIO
        Case Else
          If FunzioniEStampeBralaTix.MainController.IsDebugging Then Stop
      End Select

      ' The condominium is saved, with children and logging, only if its state shows a change.
      If vCond.State <> PerState.psNoModificato Then
        vCond.Persisti(True, True)
      End If
    End If

    Return vResult
  End Function
End Class

''' <summary>
''' Pairs an administrator with the condominiums to process. The collection is created empty and
''' typed for CCondominio, so it is not Nothing after construction.
''' </summary>
Public Class CImpostaIndirizzoTelematico_DatoAzioneDopoVerifica
  Public Amministratore As CAmministratore
  Public CondominiDaElaborare As New CPerCollection(GetType(CCondominio))

End Class
