''' <summary>
''' Record B of a CU (and 770) model: the withholding agent (the condominium), the signer and the
''' intermediary. It owns the D records, one per payee and causale.
''' </summary>
Public Class CFiscali_Modello_CU_B
    Inherits CVirtualElement

    Private mRecordD As CPerCollection

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Numero_Record_D", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    Public Property LinkModello As CFiscali_Modello

    Public Property NumeroRecordD As Integer
        Get
            Return Me.getCampo("Numero_Record_D").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero_Record_D").AsInteger = value
        End Set
    End Property

    Public ReadOnly Property RecordD As CPerCollection
        Get
            If mRecordD Is Nothing Then mRecordD = New CCollezioneRecordD(Me)
            Return mRecordD
        End Get
    End Property

    ''' <summary>
    ''' The D records of a payee code and causale; with pIdAnagrafica other than 0 also of that
    ''' anagrafica.
    ''' </summary>
    Public Function GetListaRecordD(ByVal pCodiceFiscale As String, ByVal pCausale As String, ByVal pIdAnagrafica As Integer) As CPerCollection
        Dim lRit As New CPerCollection(GetType(CFiscali_Modello_CU_D))
        For Each lD As CFiscali_Modello_CU_D In RecordD
            lD.LinkRecordB = Me
            If lD.GetCampoCFPIVAPercipiente.ToUpper = If(pCodiceFiscale, "").ToUpper.Trim AndAlso lD.LinkRecordH.Causale = pCausale Then
                If pIdAnagrafica = 0 OrElse (AssignedAndSet(lD.LinkAnagrafica) AndAlso lD.LinkAnagrafica.Id = pIdAnagrafica) Then
                    lRit.AggiungiNuovo(lD)
                End If
            End If
        Next
        Return lRit
    End Function

    Public Function GetRecordD(ByVal pCodiceFiscale As String, ByVal pCausale As String, ByVal pIdAnagrafica As Integer) As CFiscali_Modello_CU_D
        Dim lLista As CPerCollection = GetListaRecordD(pCodiceFiscale, pCausale, pIdAnagrafica)
        If lLista.Count = 0 Then Return Nothing
        Return lLista(0)
    End Function

    ''' <summary>
    ''' The agent's fiscal code as written in every record.
    ''' </summary>
    Public Function GetCFSostituto() As String
        If LinkModello Is Nothing OrElse Not AssignedAndSet(LinkModello.LinkCondominio) Then Return ""
        Return LinkModello.LinkCondominio.CodiceFiscale.ToUpper.Trim
    End Function

    ''' <summary>
    ''' Record B. Positional part: "B", agent's fiscal code (16), module number (8). Fields:
    ''' DB001001 send type, DB001002 protocol replaced, DB001003 agent name, DB001004 signer fiscal
    ''' code, DB001005 signer surname, DB001006 signer name, DB001007 office code (13,
    ''' condominium administrator), DB001008 intermediary fiscal code, DB001009 date of commitment,
    ''' DB001010 signature flag. An error (missing or wrong fiscal code) writes nothing.
    ''' </summary>
    Public Overridable Function CreaTesto(ByRef pGruppoLog As String) As String
        Dim lCampi As New List(Of String)
        Dim lCF As String = GetCFSostituto()
        Dim lModello As CFiscali_Modello = LinkModello

        If lCF = "" OrElse Not ValidazioneCodiceFiscale(lCF, True) Then
            LOG_AggiungiMessaggio(lModello.Log, New CMessaggio(My.Resources.Lvw_Errore16, "Record B: codice fiscale del condominio errato (" & lCF & ")", pGruppoLog))
            FISCALI_AggiornaRisultatoVerificaDati(lModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Return ""
        End If

        Dim lTipo As CFiscali_TipologiaInvio = Nothing
        If lModello.TipologieInvii.Count > 0 Then lTipo = lModello.TipologieInvii(0)
        If lTipo IsNot Nothing Then
            lCampi.Add(lModello.CreaCampoNonPosizionale("DB001001", lModello.GetCodiceTipoInvio(lTipo.LinkTipo), False))
            If lTipo.ProtocolloTelematico <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("DB001002", lTipo.ProtocolloTelematico, False))
        End If
        lCampi.Add(lModello.CreaCampoNonPosizionale("DB001003", lModello.LinkCondominio.Nome, False))

        Dim lFirmatario As CAmministratore = lModello.GetFirmatario
        If AssignedAndSet(lFirmatario) AndAlso AssignedAndSet(lFirmatario.LinkAnagrafica) Then
            With lFirmatario.LinkAnagrafica
                lCampi.Add(lModello.CreaCampoNonPosizionale("DB001004", .CodiceFiscale.ToUpper, False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DB001005", .Cognome, False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DB001006", .Nome, False))
            End With
            lCampi.Add(lModello.CreaCampoNonPosizionale("DB001007", "13", True))
        End If
        Dim lCFEnte As String = lModello.GetCampoCFEnteDichiarante
        If lCFEnte <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("DB001011", lCFEnte, False))

        Dim lInvio As CFiscali_Invio = lModello.GetInvio
        If lInvio IsNot Nothing AndAlso lInvio.DatiPresentazione IsNot Nothing Then
            With lInvio.DatiPresentazione
                If .Intermediario_CF <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("DB001008", .Intermediario_CF.ToUpper, False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DB001009", FISCALI_DataNP(.DataImpegnoInvioTelematico), False))
                lCampi.Add(lModello.CreaCampoNonPosizionale("DB001010", IIf(.FirmaIntermediario, "1", "0"), True))
            End With
        End If

        Dim lTesto As String = FISCALI_CreaRecord("B" & FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(1, 8), lCampi)
        If lTesto Is Nothing Then Return ""
        Return lTesto
    End Function
    ''' <summary>
    ''' The D records of the B: each D added gets the B as its parent.
    ''' </summary>
    Private Class CCollezioneRecordD
        Inherits CPerCollection

        Private ReadOnly fRecordB As CFiscali_Modello_CU_B

        Public Sub New(ByVal pRecordB As CFiscali_Modello_CU_B)
            MyBase.New(GetType(CFiscali_Modello_CU_D), pRecordB, MainDB)
            fRecordB = pRecordB
        End Sub

        Protected Overrides Sub ElementoAggiunto(vElemento As CPerElement, vNuovo As Boolean)
            MyBase.ElementoAggiunto(vElemento, vNuovo)
            If TypeOf vElemento Is CFiscali_Modello_CU_D Then CType(vElemento, CFiscali_Modello_CU_D).LinkRecordB = fRecordB
        End Sub
    End Class
End Class
