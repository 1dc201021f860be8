''' <summary>
''' Record D of a CU: one payee (supplier) for one causale, with its main H record and an
''' optional extra H for the sums that are not income.
''' </summary>
Public Class CFiscali_Modello_CU_D
    Inherits CVirtualElement

    ''' <summary>
    ''' Both H records are created lazily by their property getters. mRecordH_Aggiuntivo stays
    ''' Nothing until LinkRecordH_Aggiuntivo is read or set.
    ''' </summary>
    Private mRecordH As CFiscali_Modello_CU_H
    Private mRecordH_Aggiuntivo As CFiscali_Modello_CU_H

    Public Sub New()
        MyBase.New()
        ' The payee and the fiscal regime are stored as link fields; the type of invoices issued
        ' starts as Indeterminato.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Percipiente", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regime_Fiscale", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Tipo_Fatture_Emesse", PerFieldType.ftInteger, 0, False, True, eTipoFattureEmesse.Indeterminato, Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' The owning B is set by the B's D collection when a record is added, and again by
    ''' GetListaRecordD. CreaTesto and GetTipologiaInvio read the model and the agent's code through
    ''' it.
    ''' </summary>
    Public Property LinkRecordB As CFiscali_Modello_CU_B

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegimeFiscale As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property TipoFattureEmesse As eTipoFattureEmesse
        Get
            Return CType(Me.getCampo("Tipo_Fatture_Emesse").AsInteger, eTipoFattureEmesse)
        End Get
        Set(value As eTipoFattureEmesse)
            Me.getCampo("Tipo_Fatture_Emesse").AsInteger = CInt(value)
        End Set
    End Property

    Public Property LinkRecordH As CFiscali_Modello_CU_H
        Get
            ' Reading LinkRecordH never returns Nothing: the first read creates the H and links it
            ' back to this D. The setter stores the given H without setting its LinkRecordD.
            If mRecordH Is Nothing Then
                mRecordH = New CFiscali_Modello_CU_H
                mRecordH.LinkRecordD = Me
            End If
            Return mRecordH
        End Get
        Set(value As CFiscali_Modello_CU_H)
            mRecordH = value
        End Set
    End Property

    ''' <summary>
    ''' The extra H, made on first use.
    ''' </summary>
    Public Property LinkRecordH_Aggiuntivo As CFiscali_Modello_CU_H
        Get
            ' Reading this property creates the extra H. Code that only wants to know whether it
            ' exists must read mRecordH_Aggiuntivo directly, as GetListaRecordH does.
            If mRecordH_Aggiuntivo Is Nothing Then
                mRecordH_Aggiuntivo = New CFiscali_Modello_CU_H
                mRecordH_Aggiuntivo.LinkRecordD = Me
            End If
            Return mRecordH_Aggiuntivo
        End Get
        Set(value As CFiscali_Modello_CU_H)
            mRecordH_Aggiuntivo = value
        End Set
    End Property

    Public Sub InizializzaDati(ByVal pAnagrafica As CAnagrafica, ByVal pCausale As String, ByVal pRegimeFiscale As CCatalogo)
        LinkAnagrafica = pAnagrafica
        LinkRegimeFiscale = pRegimeFiscale
        ' Setting the causale goes through LinkRecordH, so it creates the main H when missing.
        LinkRecordH.Causale = pCausale
        TipoFattureEmesse = eTipoFattureEmesse.Indeterminato
    End Sub

    ''' <summary>
    ''' The H records to write: the main one, then the extra one when it carries an amount.
    ''' </summary>
    Public Function GetListaRecordH() As List(Of CFiscali_Modello_CU_H)
        ' The main H is always first. The extra H is added only when it already exists and has a
        ' nonzero ImportoNonSoggettoRA or Lordo, and testing the field does not create it.
        Dim lRit As New List(Of CFiscali_Modello_CU_H) From {LinkRecordH}
        If mRecordH_Aggiuntivo IsNot Nothing AndAlso (mRecordH_Aggiuntivo.ImportoNonSoggettoRA <> 0 OrElse mRecordH_Aggiuntivo.Lordo <> 0) Then
            lRit.Add(mRecordH_Aggiuntivo)
        End If
        Return lRit
    End Function

    Public Function GetCampoCFPIVAPercipiente() As String
        ' A D without a payee gives an empty code, which CreaTesto rejects as an error.
        If Not AssignedAndSet(LinkAnagrafica) Then Return ""
        Return LinkAnagrafica.GetCF_IVA_PerFiscali.ToUpper.Trim
    End Function

    ''' <summary>
    ''' The payee is an Italian taxpayer when its code is an Italian fiscal code or VAT number.
    ''' </summary>
    Public Function IsIndirizzoFiscaleItaliano() As Boolean
        Dim lCF As String = GetCampoCFPIVAPercipiente()
        ' A 16-character code must pass fiscal-code validation, and an 11-character code must be
        ' numeric. For example, "12345678901" counts as Italian, while a 9-character foreign code
        ' does not.
        If lCF.Length = 16 Then Return ValidazioneCodiceFiscale(lCF)
        Return lCF.Length = 11 AndAlso IsNumeric(lCF)
    End Function

    ''' <summary>
    ''' The send type of this payee in the model; with pCreaSeManca a new one is made when missing.
    ''' </summary>
    Public Function GetTipologiaInvio(ByVal pCreaSeManca As Boolean) As CFiscali_TipologiaInvio_CU
        Dim lModello As CFiscali_Modello_CU = Nothing
        ' The model comes from the owning B and must be a CFiscali_Modello_CU.
        If LinkRecordB IsNot Nothing Then lModello = TryCast(LinkRecordB.LinkModello, CFiscali_Modello_CU)
        If lModello Is Nothing Then
            ' Without such a model, pCreaSeManca returns a new send type with Catalogo_NuovoInvio
            ' that is attached to no model.
            If pCreaSeManca Then Return New CFiscali_TipologiaInvio_CU With {.LinkAnagrafica = LinkAnagrafica, .Causale = LinkRecordH.Causale, .LinkTipo = MainGestoreFiscali.Catalogo_NuovoInvio}
            Return Nothing
        End If
        Dim lRit As CFiscali_TipologiaInvio_CU = lModello.TrovaTipologiaInvio(Me, True)
        ' A send type created here is linked to the model and added to its TipologieInvii.
        If lRit Is Nothing AndAlso pCreaSeManca Then
            lRit = New CFiscali_TipologiaInvio_CU With {.LinkAnagrafica = LinkAnagrafica, .Causale = LinkRecordH.Causale, .LinkTipo = MainGestoreFiscali.Catalogo_NuovoInvio}
            lRit.LinkModello = lModello
            lModello.TipologieInvii.AggiungiNuovo(lRit)
        End If
        Return lRit
    End Function

    ''' <summary>
    ''' Record D. Positional part: "D", agent's fiscal code (16), module number (8), payee's code
    ''' (16), certification number (5). Fields DA001001 agent's fiscal code, DA001002 agent name,
    ''' DA002001 payee's code, DA002002 surname or company, DA002003 name, DA002004 sex, DA002005
    ''' date of birth, DA002006 place of birth, DA002007 province of birth, DA001020 send type
    ''' and DA001021 protocol replaced. An invalid payee code writes nothing.
    ''' </summary>
    Public Function CreaTesto(ByVal pProgressivo As Integer, ByRef pGruppoLog As String) As String
        If LinkRecordB Is Nothing Then Return ""
        Dim lModello As CFiscali_Modello = LinkRecordB.LinkModello
        Dim lCampi As New List(Of String)
        Dim lCF As String = GetCampoCFPIVAPercipiente()

        ' The code is rejected when it is empty, when it has 16 characters but fails validation,
        ' or when its length is neither 16 nor 11. An 11-character code is not checked for digits
        ' here. A missing payee yields an empty code, so any run past this check has a
        ' LinkAnagrafica for the With block below.
        If lCF = "" OrElse (lCF.Length = 16 AndAlso Not ValidazioneCodiceFiscale(lCF)) OrElse (lCF.Length <> 16 AndAlso lCF.Length <> 11) Then
            Dim lMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Record D: codice fiscale del percipiente errato (" & lCF & ")", pGruppoLog)
            lMsg.Oggetto = LinkAnagrafica
            LOG_AggiungiMessaggio(lModello.Log, lMsg)
            FISCALI_AggiornaRisultatoVerificaDati(lModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Return ""
        End If

        lCampi.Add(lModello.CreaCampoNonPosizionale("DA001001", LinkRecordB.GetCFSostituto, False))
        lCampi.Add(lModello.CreaCampoNonPosizionale("DA001002", lModello.LinkCondominio.Nome, False))
        lCampi.Add(lModello.CreaCampoNonPosizionale("DA002001", lCF, False))
        With LinkAnagrafica
            ' A non-empty surname selects the natural-person fields. Otherwise only the company
            ' name goes in DA002002. Sex is the first character of LinkSesso.Valore, and the date
            ' of birth is skipped when it equals Date.MinValue.
            If .Cognome <> "" Then
                lCampi.Add(lModello.CreaCampoNonPosizionale("DA002002", .Cognome, False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DA002003", .Nome, False))
                If AssignedAndSet(.LinkSesso) Then lCampi.Add(lModello.CreaCampoNonPosizionale("DA002004", Left(CStr(.LinkSesso.Valore), 1), False))
                If .DataNascita <> Date.MinValue Then lCampi.Add(lModello.CreaCampoNonPosizionale("DA002005", FISCALI_DataNP(.DataNascita), False))
                If .LuogoNascita <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("DA002006", .LuogoNascita, False))
                If .ProvinciaNascita <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("DA002007", .ProvinciaNascita, False))
            Else
                lCampi.Add(lModello.CreaCampoNonPosizionale("DA002002", .RagioneSociale, False))
            End If
        End With
        ' Passing False never creates a send type. DA001020 and DA001021 are written only when the
        ' code is not blank, and the protocol is then written even when it is empty.
        Dim lTipo As CFiscali_TipologiaInvio_CU = GetTipologiaInvio(False)
        If lTipo IsNot Nothing AndAlso AssignedAndSet(lTipo.LinkTipo) Then
            Dim lCodice As String = lModello.GetCodiceTipoInvio(lTipo.LinkTipo)
            If lCodice.Trim <> "" Then
                lCampi.Add(lModello.CreaCampoNonPosizionale("DA001020", lCodice, False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DA001021", lTipo.ProtocolloTelematico, False))
            End If
        End If

        ' The positional part is "D", the agent's code in 16 characters, module 1 in 8, the
        ' payee's code in 16, and pProgressivo in a 5-wide numeric field.
        Dim lTesto As String = FISCALI_CreaRecord("D" & FISCALI_CampoAN(LinkRecordB.GetCFSostituto, 16) & FISCALI_CampoNU(1, 8) &
                                                  FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(pProgressivo, 5), lCampi)
        If lTesto Is Nothing Then Return ""
        Return lTesto
    End Function
End Class
