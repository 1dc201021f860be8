''' <summary>
''' One unit of an intervention of the bonus-expense certification: its land-register data (or the
''' registration request when it is not registered yet), its appurtenances and the communications
''' (CCertificazioneSpeseStraordinarie_Telematica_Dettaglio) of the persons who bear the expense.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_UI
    Inherits CVirtualElement

    ''' <summary>
    ''' Keeps one unit of an intervention as a persistent element: the constructor registers its
    ''' stored fields, and each property reads or writes one of them through getCampo, with links
    ''' going through CPerLinkField. Its communication rows form a detail collection. DoLoadDetails
    ''' registers that collection, Dettagli loads it on first use, AggiungiDato_Dettaglio fills it
    ''' and merges repeated persons, and VerificaInvioTelematico walks it. GetRiferimento turns the
    ''' land-register fields into the text used as short description, as the reported value and in
    ''' the log. Verification reaches the telematic certification through LinkIntervento and its
    ''' head, so how it decides its result depends on those links being set.
    ''' </summary>
    Private mDettagli As CPerDetails
    Private mPertinenze As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Unità immobiliare CLPC"
        With ElencoCampi
            ' This link backs LinkIntervento, which VerificaInvioTelematico follows to the head
            ' and to the telematic certification whose log it updates.
            .CreaEAggiungiCampoLinker("Id_Certificazione_Intervento", PerFieldType.ftInteger, GetType(CCertificazioneSpeseStraordinarie_Telematica_Intervento), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, -1, False, True, "", Nothing, "Codice", Nothing, "")
            ' Defaults to True, so a new unit counts as registered: GetRiferimento and the
            ' verification then use sheet and parcel instead of the registration request.
            .CreaEAggiungiCampo("Disponibilita_Dati_Catastali", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "Accatastata", Nothing, "")
            .CreaEAggiungiCampo("Sezione", PerFieldType.ftString, 10, False, True, "", Nothing, "Sezione", Nothing, "")
            .CreaEAggiungiCampo("Foglio", PerFieldType.ftString, 10, False, True, "", Nothing, "Foglio", Nothing, "")
            .CreaEAggiungiCampo("Particella", PerFieldType.ftString, 10, False, True, "", Nothing, "Particella", Nothing, "")
            .CreaEAggiungiCampo("Estensione_Particella", PerFieldType.ftString, 10, False, True, "", Nothing, "Estensione particella", Nothing, "")
            .CreaEAggiungiCampo("Subalterno", PerFieldType.ftString, 10, False, True, "", Nothing, "Subalterno", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Tipo_Catastale", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo catastale", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipologia_Abitativa", PerFieldType.ftInteger, GetType(CCatalogo), "Tipologia abitativa", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Data_Domanda_Accatastamento", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data domanda accatastamento", Nothing, "")
            .CreaEAggiungiCampo("Numero_Domanda_Accatastamento", PerFieldType.ftString, 20, False, True, "", Nothing, "Numero domanda accatastamento", Nothing, "")
            .CreaEAggiungiCampo("Provincia_Domanda_Accatastamento", PerFieldType.ftString, 2, False, True, "", Nothing, "Provincia domanda accatastamento", Nothing, "")
            ' The stored count of appurtenances; this class does not derive it from the in-memory
            ' Pertinenze collection or keep the two in step.
            .CreaEAggiungiCampo("Numero_Pertinenze", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Pertinenze", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' Registers the communication rows as a detail named "Dettagli", joined on
    ''' Id_Certificazione_UI equal to this element's Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Certificazione_UI", getCampo("Id")))
        ' AutoCaricamento is off, so the rows are not read with the unit; Dettagli loads them by
        ' the same name, and renaming one side alone breaks the lookup.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio), lJoins, "Dettagli", False).AutoCaricamento = False
    End Sub

    Public Function Dettagli() As CPerDetails
        ' Loads on the first call only; later calls return the same collection, including rows
        ' added by AggiungiDato_Dettaglio that are not saved yet.
        If Not Assigned(mDettagli) Then ElencoDettagli.CaricaDalNome(mDettagli, "Dettagli")
        Return mDettagli
    End Function

    ''' <summary>The appurtenances (garages, cellars...) counted with the unit.</summary>
    Public ReadOnly Property Pertinenze As CPerCollection
        Get
            ' Created lazily on first access as an empty collection of units; nothing in this
            ' class fills it.
            If mPertinenze Is Nothing Then mPertinenze = New CPerCollection(GetType(CUnitàImmobiliare))
            Return mPertinenze
        End Get
    End Property

    Public Property LinkIntervento As CCertificazioneSpeseStraordinarie_Telematica_Intervento
        Get
            Return DirectCast(getCampo("Id_Certificazione_Intervento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCertificazioneSpeseStraordinarie_Telematica_Intervento)
            DirectCast(getCampo("Id_Certificazione_Intervento"), CPerLinkField).LinkedElement = value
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

    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property DisponibilitàDatiCatastali As Boolean
        Get
            Return getCampo("Disponibilita_Dati_Catastali").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Disponibilita_Dati_Catastali").AsBoolean = value
        End Set
    End Property

    Public Property Sezione As String
        Get
            Return getCampo("Sezione").AsString
        End Get
        Set(value As String)
            getCampo("Sezione").AsString = value
        End Set
    End Property

    Public Property Foglio As String
        Get
            Return getCampo("Foglio").AsString
        End Get
        Set(value As String)
            getCampo("Foglio").AsString = value
        End Set
    End Property

    Public Property Particella As String
        Get
            Return getCampo("Particella").AsString
        End Get
        Set(value As String)
            getCampo("Particella").AsString = value
        End Set
    End Property

    Public Property EstensioneParticella As String
        Get
            Return getCampo("Estensione_Particella").AsString
        End Get
        Set(value As String)
            getCampo("Estensione_Particella").AsString = value
        End Set
    End Property

    Public Property Subalterno As String
        Get
            Return getCampo("Subalterno").AsString
        End Get
        Set(value As String)
            getCampo("Subalterno").AsString = value
        End Set
    End Property

    Public Property LinkTipoCatastale As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Catastale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Catastale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipologiaAbitativa As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipologia_Abitativa"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipologia_Abitativa"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataDomandaAccatastamento As Date
        Get
            Return getCampo("Data_Domanda_Accatastamento").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Domanda_Accatastamento").AsDateTime = value
        End Set
    End Property

    Public Property NumeroDomandaAccatastamento As String
        Get
            Return getCampo("Numero_Domanda_Accatastamento").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Domanda_Accatastamento").AsString = value
        End Set
    End Property

    Public Property ProvinciaDomandaAccatastamento As String
        Get
            Return getCampo("Provincia_Domanda_Accatastamento").AsString
        End Get
        Set(value As String)
            getCampo("Provincia_Domanda_Accatastamento").AsString = value
        End Set
    End Property

    Public Property NumeroPertinenze As Integer
        Get
            Return getCampo("Numero_Pertinenze").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Pertinenze").AsInteger = value
        End Set
    End Property

    ''' <summary>The unit in land-register terms: "sez. X fg. 1 part. 2/est sub. 3".</summary>
    Public Function GetRiferimento() As String
        ' An unregistered unit is described only by its request number, e.g. request "123" gives
        ' "UI non accatastata - domanda n. 123".
        If Not DisponibilitàDatiCatastali Then
            Return "UI non accatastata - domanda n. " & NumeroDomandaAccatastamento
        End If
        Dim lRit As String = ""
        ' Example: section "A", sheet "12", parcel "345", extension "B", sub-unit "7" gives "sez.
        ' A fg. 12 part. 345/B sub. 7"; with section and extension empty it is "fg. 12 part. 345
        ' sub. 7".
        If Sezione <> "" Then lRit = "sez. " & Sezione & " "
        lRit &= "fg. " & Foglio & " part. " & Particella
        If EstensioneParticella <> "" Then lRit &= "/" & EstensioneParticella
        lRit &= " sub. " & Subalterno
        Return lRit
    End Function

    ''' <summary>The same land-register unit (section, sheet, parcel, extension, sub-unit).</summary>
    Public Function IsStessaUICatastale(ByVal pSezione As String, ByVal pFoglio As String, ByVal pParticella As String, ByVal pEstensioneParticella As String, ByVal pSubalterno As String) As Boolean
        ' Each of the five parts is compared after trimming and ignoring case, with a Nothing
        ' argument taken as "". So " 12" matches "12" and "b" matches "B", but an empty extension
        ' does not match "1".
        Return String.Equals(Sezione.Trim, If(pSezione, "").Trim, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(Foglio.Trim, If(pFoglio, "").Trim, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(Particella.Trim, If(pParticella, "").Trim, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(EstensioneParticella.Trim, If(pEstensioneParticella, "").Trim, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(Subalterno.Trim, If(pSubalterno, "").Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Adds the communication of a person (pPonteQuotaUI Nothing: the part not assigned) to the
    ''' unit; the same person again adds to its amounts. The amount assigned starts as the one
    ''' allocated, and the line is paid when its share was paid in full.
    ''' </summary>
    Public Function AggiungiDato_Dettaglio(ByVal pPonteQuotaUI As CPonteQuotaUI, ByVal pNominativo As String, ByVal pCodiceFiscale As String,
                                           ByVal pTipologiaSoggetto As String, ByVal pVersato As Boolean, ByVal pSpesa As Decimal,
                                           ByVal pImportoVersato As Decimal) As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim lRit As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = Nothing
        ' A person is identified by fiscal code and subject type together, compared exactly. The
        ' same code under another type gets its own row.
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In Dettagli()
            If lD.Soggetto_CodiceFiscale = pCodiceFiscale AndAlso lD.CodiceTipologiaSoggetto = pTipologiaSoggetto Then
                lRit = lD
                Exit For
            End If
        Next
        If lRit Is Nothing Then
            ' Repeated calls for a person already present keep the name and links of the first
            ' call; only the paid flag and the amounts change.
            lRit = CType(Dettagli.AggiungiNuovo(), CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
            lRit.LinkCertificazioneUI = Me
            lRit.Soggetto_Nominativo = pNominativo
            lRit.Soggetto_CodiceFiscale = pCodiceFiscale
            lRit.CodiceTipologiaSoggetto = pTipologiaSoggetto
            ' With no pPonteQuotaUI the row has no quota link and no LinkAnagrafica from here, and
            ' the verification of fiscal codes skips rows without LinkAnagrafica.
            If pPonteQuotaUI IsNot Nothing Then
                lRit.LinkPonteQuotaUI = pPonteQuotaUI
                lRit.LinkAnagrafica = pPonteQuotaUI.LinkAnagrafica
            End If
            lRit.PagatoCompletamente = pVersato
        Else
            ' The row stays fully paid only while every call for that person passed pVersato True;
            ' one False makes it False for good.
            lRit.PagatoCompletamente = lRit.PagatoCompletamente AndAlso pVersato
        End If
        ' Amounts are rounded to cents away from zero before adding. Example: 100.004 then 50.005
        ' add up to 100.00 + 50.01 = 150.01.
        lRit.ImportoRipartizione += Math.Round(pSpesa, 2, MidpointRounding.AwayFromZero)
        lRit.ImportoVersato += Math.Round(pImportoVersato, 2, MidpointRounding.AwayFromZero)
        ' Every call resets the assigned amount to the whole allocated total, so a value assigned
        ' to this row earlier is overwritten.
        lRit.ImportoAssegnato = lRit.ImportoRipartizione
        Return lRit
    End Function

    ''' <summary>
    ''' Checks the land-register data of the unit (or the registration request) and, with
    ''' pIncludiVerificaFigli, the fiscal codes of its communications. False on errors.
    ''' </summary>
    Public Function VerificaInvioTelematico(ByRef pRisultatoVerifica As List(Of Object), Optional ByVal pIncludiVerificaFigli As Boolean = True,
                                            Optional ByVal pSegnalaCFPersonaliErrati As Boolean = False, Optional ByVal pVerificaModelloCIR As Boolean = False) As Boolean
        ' Problems go to a local list first, so the result and the log reflect this unit only.
        ' They are then appended to the caller's list, which must not be Nothing.
        Dim lErrori As New List(Of Object)
        Dim lV As CLPC_VerificaCampoDaInviare

        If DisponibilitàDatiCatastali Then
            ' For a registered unit only sheet and parcel are required; section, extension and
            ' sub-unit may be empty.
            If Foglio = "" OrElse Particella = "" Then
                lV = New CLPC_VerificaCampoDaInviare With {.Nome = "Dati catastali", .ValoreAttuale = GetRiferimento(), .Icona = My.Resources.Lvw_Errore16,
                                                           .MessaggioErrore = "Foglio e particella dell'unità immobiliare mancanti"}
                lErrori.Add(lV)
            End If
        Else
            ' For an unregistered unit the request needs all three of date, number and province,
            ' and a date of Date.MinValue counts as missing.
            If DataDomandaAccatastamento = Date.MinValue OrElse NumeroDomandaAccatastamento = "" OrElse ProvinciaDomandaAccatastamento = "" Then
                lV = New CLPC_VerificaCampoDaInviare With {.Nome = "Domanda di accatastamento", .ValoreAttuale = NumeroDomandaAccatastamento, .Icona = My.Resources.Lvw_Errore16,
                                                           .MessaggioErrore = "Unità non accatastata: indicare data, numero e provincia della domanda di accatastamento"}
                lErrori.Add(lV)
            End If
        End If

        If pIncludiVerificaFigli Then
            For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In Dettagli()
                ' Rows without an assigned LinkAnagrafica are not checked for fiscal code or CIR.
                If Not AssignedAndSet(lD.LinkAnagrafica) Then Continue For
                Dim lCF As String = lD.Soggetto_CodiceFiscale
                ' Valid means 16 characters that pass ValidazioneCodiceFiscale, or 11 numeric
                ' characters. E.g. "12345678901" passes by the second rule, while a 15-character
                ' code fails both.
                Dim lValido As Boolean = (lCF.Length = 16 AndAlso ValidazioneCodiceFiscale(lCF)) OrElse (lCF.Length = 11 AndAlso IsNumeric(lCF))
                If Not lValido Then
                    ' pSegnalaCFPersonaliErrati decides whether a wrong code is an error (error
                    ' icon, Warning False) or only a warning.
                    lV = New CLPC_VerificaCampoDaInviare With {.Nome = "Codice fiscale", .ValoreAttuale = lCF,
                                                               .Icona = IIf(pSegnalaCFPersonaliErrati, My.Resources.Lvw_Errore16, My.Resources.Lvw_Warning16),
                                                               .Warning = Not pSegnalaCFPersonaliErrati,
                                                               .MessaggioErrore = lD.Soggetto_Nominativo & ": codice fiscale errato o mancante (" & lCF & ")"}
                    lErrori.Add(lV)
                End If
                ' Compared only when requested and the row has a nonzero credit. A credit of 1000
                ' with 800 in CIR gives a warning whose value is 800.
                If pVerificaModelloCIR AndAlso lD.GetTotaleCredito <> 0 AndAlso lD.GetTotaleCIR <> lD.GetTotaleCredito Then
                    lV = New CLPC_VerificaCampoDaInviare With {.Nome = "Comunicazione CIR", .Tipo = eCLPC_TipoCampo.CIR_ImportoDichiaratoNonCoerente, .ValoreAttuale = lD.GetTotaleCIR,
                                                               .Icona = My.Resources.Lvw_Warning16, .Warning = True,
                                                               .MessaggioErrore = lD.Soggetto_Nominativo & ": il credito ceduto non corrisponde all'importo delle opzioni comunicate"}
                    lErrori.Add(lV)
                End If
            Next
        End If

        For Each lE As Object In lErrori
            pRisultatoVerifica.Add(lE)
        Next
        Dim lTelematica As CCertificazioneSpeseStraordinarie_Telematica = Nothing
        ' Each link in the chain is checked for Nothing, so a unit not yet attached to an
        ' intervention or head falls through to the plain count below.
        If LinkIntervento IsNot Nothing AndAlso LinkIntervento.LinkTesta IsNot Nothing Then lTelematica = LinkIntervento.LinkTesta.LinkCertificazioneStraordinariaTelematica
        If lTelematica IsNot Nothing Then
            ' The log entry is grouped under the head's log group and tagged with the unit link
            ' and its land-register reference.
            lTelematica.AggiornaLogConVerificaCampi(lErrori, lTelematica.LOG, LinkIntervento.LinkTesta.GetGruppoLog, LinkUI, GetRiferimento())
            ' With a telematic certification, IsVerificaConErrori decides the result from the
            ' entries of this unit, not the bare count.
            Return Not lTelematica.IsVerificaConErrori(lErrori)
        End If
        ' Without a telematic certification any entry makes the result False, warnings included.
        Return lErrori.Count = 0
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the land-register reference, so lists show the same text as the
        ' log and the error values.
        Return GetRiferimento()
    End Function
End Class
