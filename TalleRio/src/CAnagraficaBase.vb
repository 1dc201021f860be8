' Models a registry record, a person or a company, stored in the Anagrafica table with its child
' addresses and contacts. The constructor declares the persisted fields. DoCreaCampiNonPersistenti
' and DoAssegnaEventiACampi add computed fields and attach their handlers. DoLoadDetails registers
' the address and contact detail collections, joined to this record's Id. The lookup helpers then
' search those collections and the global catalogues TipiRecapiti and TipiIndirizzi. The
' description builders, and the automatic filling of Ragione_Sociale in CheckDati, fall back from
' company name to surname and first name, so unnamed persons still get a label.
Imports TMaxLabCommon

Public Class CAnagraficaBase
    Inherits CPerElement

    Private fCollRecapiti As CPerDetails

    Friend fCollIndirizziBase As CPerDetails

    ''' <summary>
    ''' Each call passes the backing field and the CIndirizzoBase detail type to
    ''' ElencoDettagli.Carica before returning that field, so the Indirizzi property repeats this
    ''' work on every read.
    ''' </summary>
    Public Overridable Function GetIndirizzi() As CPerDetails

        ElencoDettagli.Carica(fCollIndirizziBase, GetType(CIndirizzoBase), True)
        Return fCollIndirizziBase

    End Function

    Public ReadOnly Property Indirizzi As CPerDetails

        Get
            Return GetIndirizzi()
        End Get

    End Property

    ''' <summary>
    ''' Mirrors GetIndirizzi for contacts: the field handed to ElencoDettagli.Carica with CRecapito
    ''' is the one returned.
    ''' </summary>
    Public Function GetRecapiti() As CPerDetails

        ElencoDettagli.Carica(fCollRecapiti, GetType(CRecapito), True)
        Return fCollRecapiti

    End Function

    Public ReadOnly Property Recapiti() As CPerDetails

        Get
            Return GetRecapiti()
        End Get

    End Property

    Public Sub New()

        DescrizioneTabella = "Anagrafiche"
        NomeTabella = "Anagrafica"

        NomeSingolo = "Anagrafica"

        ' With NomeTabella set just above, this yields "SeqAnagrafica", so the table name must be
        ' assigned first.
        NomeSequence = "Seq" & NomeTabella

        ' Title and gender are link fields into CCatalogo elements, drawn from the catalogues
        ' "TipiTitoliOnorifici" and "Sesso"; LinkTitolo and LinkSesso read them back.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Titolo", PerFieldType.ftInteger, GetType(CCatalogo), "Titolo", 0, True, False, 0, "TipiTitoliOnorifici", "")
        ' Marked as the descriptive field of the record; CheckDati and CreaDescrizioneBreve both
        ' treat it as the primary label.
        ElencoCampi.CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing).CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Cognome", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("CF", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("PIva", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Sesso", PerFieldType.ftInteger, GetType(CCatalogo), "Genere", 0, True, False, 0, "Sesso", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Data_Nascita", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Luogo_Nascita", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Provincia_Nascita", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing)

    End Sub

    ''' <summary>
    ''' A match found by the base class wins outright. Only when it finds nothing does this run a
    ''' second query on tax code and VAT number.
    ''' </summary>
    Public Overrides Function GetElementiEquivalenti(pPassaggioConsegneInCorso As Boolean) As CPerCollection

        Dim lColl As CPerCollection

        lColl = MyBase.GetElementiEquivalenti(pPassaggioConsegneInCorso)

        If lColl.Count = 0 Then

            ' This is a fresh, empty collection of this element's own type, so a subclass searches
            ' its own records.
            lColl = New CPerCollection(Me.GetType(), Nothing, Nothing)

            If CodiceFiscale <> "" Then

                ' Both sides are lower-cased, the column through the dialect's SqlLower and the
                ' value in .NET, so "ABC" and "abc" match.
                lColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower() & "(CF)", " = ", MainDB.SqlString(CodiceFiscale.ToLower()), "", True)

            End If

            If PartitaIva <> "" Then

                lColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower() & "(PIVA)", " = ", MainDB.SqlString(PartitaIva.ToLower()), "", True)

            End If

            ' With neither code filled in, no filter exists and the empty, unloaded collection is
            ' returned; this avoids a query with no condition.
            If lColl.ListaCondizioni.Count > 0 Then

                AggiungiFiltriStandardElementiEquivalenti(lColl)

                ' Ordering by id gives a stable result order among several equivalent records.
                lColl.ListaOrdinamenti.Add("id")

                lColl.Carica()

            End If

        End If

        Return lColl

    End Function

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Anagrafica
    End Function

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)

        MyBase.DoCreaCampiNonPersistenti(vSender)

        ' These three names must match exactly the getCampo lookups in DoAssegnaEventiACampi,
        ' which expects the fields to exist already.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Iniziale")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Indirizzo")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoGenerico")

    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)

        MyBase.DoAssegnaEventiACampi(vSender)

        ' Calc_Iniziale gets two handlers that share one grouping key: CalcolaGruppo computes a
        ' record's initial, and SelectDistinctGruppo lists every initial present in the table.
        Dim lCampo As CField = ElencoCampiNonPersistenti.getCampo("Calc_Iniziale")

        lCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppo)
        lCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppo)
        lCampo.EventManager.OnGetSelectDistinctGruppo = New CFieldEventManager.GetSelectDistinctGruppoEvent(AddressOf SelectDistinctGruppo)

        ElencoCampiNonPersistenti.getCampo("Calc_Indirizzo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaIndirizzo)

        ElencoCampiNonPersistenti.getCampo("Calc_GruppoGenerico").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppoGenerico)

    End Sub

    ''' <summary>
    ''' Every record gets the same constant group, so all of them fall into one bucket.
    ''' </summary>
    Public Sub CalcolaGruppoGenerico(ByRef Sender As Object)

        Sender = "Nominativi"

    End Sub

    ''' <summary>
    ''' Only the first address in the Indirizzi collection is used. With no address, or a first
    ''' entry that Assigned rejects, the result is "Non definito".
    ''' </summary>
    Public Sub CalcolaIndirizzo(ByRef Sender As Object)

        Dim lInd As CIndirizzoBase

        If Indirizzi.Count > 0 Then

            lInd = Indirizzi.Item(0)

            If Assigned(lInd) Then

                Sender = lInd.CreaDescrizioneBreve()

            Else

                Sender = "Non definito"

            End If

        Else

            Sender = "Non definito"

        End If

    End Sub

    ''' <summary>
    ''' Builds a query for the distinct upper-cased first characters of Ragione_Sociale, sorted,
    ''' through the GestoreDb dialect helpers. For names "rossi", "Rota" and "Bianchi" it gives B
    ''' and R.
    ''' </summary>
    Public Sub SelectDistinctGruppo(ByRef vOutString As String, ByVal VFiltri As CPerListaFiltriSql)

        Dim lStr As String = ""

        lStr = "SELECT DISTINCT " & GestoreDb.SqlUpper() & "(" & GestoreDb.SqlSubLeftString() & "(Ragione_Sociale, 1, 1)) "
        lStr = lStr & " FROM Anagrafica"
        lStr = lStr & " ORDER BY " & GestoreDb.SqlUpper() & "(" & GestoreDb.SqlSubLeftString() & "(Ragione_Sociale, 1, 1)) "

        vOutString = lStr

    End Sub

    ''' <summary>
    ''' Example: "rossi srl" gives "R". With an empty company name Sender is left as it came in,
    ''' since Substring(0, 1) would fail on an empty string.
    ''' </summary>
    Public Sub CalcolaGruppo(ByRef Sender As Object)

        If getCampo("Ragione_Sociale").AsString <> "" Then

            Sender = getCampo("Ragione_Sociale").AsString.Substring(0, 1).ToUpper

        End If

    End Sub

    ''' <summary>
    ''' Like the other scalar properties, the getter reads through GetControlValueValido and the
    ''' setter writes the field's AsString (AsDateTime for DataNascita).
    ''' </summary>
    Public Property Nome() As String

        Get
            Return getCampo("Nome").GetControlValueValido()
        End Get

        Set(ByVal value As String)
            getCampo("Nome").AsString = value
        End Set

    End Property

    Public Property Cognome() As String

        Get
            Return getCampo("Cognome").GetControlValueValido()
        End Get
        Set(ByVal value As String)
            getCampo("Cognome").AsString = value
        End Set

    End Property


    ''' <summary>
    ''' Example: "Rossi Srl" with Id 42 gives "Rossi Srl (cod.42)". A record not yet saved, with Id
    ''' 0, gives just "Rossi Srl".
    ''' </summary>
    Public Function CalcolaRagioneSocialeConCodice() As String

        Return RagioneSociale & IIf(Id <> 0, " (cod." & Id & ")", "")

    End Function

    ''' <summary>
    ''' When the VAT number equals the tax code and both are requested, they print once. With
    ''' diciture, VAT "0123" and tax code "0123" give "P.IVA / C.F. 0123".
    ''' </summary>
    Public Function StringaPIVA_CF(Optional pIncludiDiciture As Boolean = True, Optional pSuDueRighe As Boolean = False, Optional pIncludiCF As Boolean = True, Optional pIncludiPIVA As Boolean = True) As String

        Dim lStr As String = ""

        If PartitaIva <> "" AndAlso pIncludiPIVA AndAlso pIncludiCF AndAlso PartitaIva = CodiceFiscale Then

            lStr = Txt_ConcatenaStringa(lStr, IIf(pIncludiDiciture, "P.IVA / C.F. ", "") & PartitaIva, "  ")

        Else

            If PartitaIva <> "" Then

                If pIncludiPIVA Then

                    lStr = Txt_ConcatenaStringa(lStr, IIf(pIncludiDiciture, "P.IVA ", "") & PartitaIva, "  ")

                End If

            End If

            If CodiceFiscale <> "" Then

                If pIncludiCF Then

                    ' Only this concatenation switches to vbCrLf when pSuDueRighe is set. The
                    ' two-line layout therefore affects the tax code following the VAT number, not
                    ' the shared single-value case.
                    lStr = Txt_ConcatenaStringa(lStr, IIf(pIncludiDiciture, "C.F. ", "") & CodiceFiscale, IIf(pSuDueRighe, vbCrLf, "  "))

                End If

            End If

        End If

        Return lStr

    End Function

    Public Property RagioneSociale() As String

        Get
            Return getCampo("Ragione_Sociale").GetControlValueValido()
        End Get

        Set(ByVal value As String)
            getCampo("Ragione_Sociale").AsString = value
        End Set

    End Property

    Public Property LuogoNascita() As String

        Get
            Return getCampo("Luogo_Nascita").GetControlValueValido()
        End Get

        Set(ByVal value As String)
            getCampo("Luogo_Nascita").AsString = value
        End Set

    End Property

    Public Property ProvinciaNascita() As String

        Get
            Return getCampo("Provincia_Nascita").GetControlValueValido()
        End Get

        Set(ByVal value As String)
            getCampo("Provincia_Nascita").AsString = value
        End Set

    End Property

    Public Property DataNascita() As Date

        Get
            Return getCampo("Data_Nascita").GetControlValueValido()
        End Get

        Set(ByVal value As Date)
            getCampo("Data_Nascita").AsDateTime = value
        End Set

    End Property

    ''' <summary>
    ''' Example: title "Dott." and short description "Rossi Mario" give "Dott. Rossi Mario". The
    ''' base description is used only if both are empty, since a title alone already makes lDesc
    ''' non-empty.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String

        Dim lDesc As String

        lDesc = CreaDescrizioneBreve()

        If Assigned(LinkTitolo) Then

            lDesc = Trim(LinkTitolo.Descrizione & " " & lDesc)

        End If

        If lDesc = "" Then

            Return MyBase.CreaDescrizioneLunga(vFromEditor)

        Else

            Return lDesc

        End If

    End Function

    ''' <summary>
    ''' Before the base validation runs, an empty company-name editor is filled from the editors as
    ''' "Cognome Nome". Any check on Ragione_Sociale then sees a value for individuals.
    ''' </summary>
    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean

        Dim lRagSoc As CPerField

        lRagSoc = getCampo("Ragione_Sociale")

        If Assigned(lRagSoc.Editor) AndAlso CType(lRagSoc.Editor, TextBox).Text = "" Then

            Dim lStr As String = ""

            Dim lCampo As CPerField

            lCampo = getCampo("Cognome")

            If Assigned(lCampo.Editor) Then

                lStr = CType(lCampo.Editor, TextBox).Text

            End If

            lCampo = getCampo("Nome")

            If Assigned(lCampo.Editor) Then

                ' The space is added even when the surname editor is missing; the Trim below
                ' removes the leading space.
                lStr = lStr & " " & CType(lCampo.Editor, TextBox).Text

            End If

            lCampo = getCampo("Ragione_Sociale")

            CType(lCampo.Editor, TextBox).Text = Trim(lStr)

        End If

        Return MyBase.CheckDati(vFermaSuErrore, vSender)

    End Function

    ''' <summary>
    ''' Joins the default "tel" entry and then the default "cell" entry, in that order. vCrea is
    ''' False so that looking them up never adds empty contacts; with neither present the result is
    ''' "".
    ''' </summary>
    Public Function GetStringaRecapitiTelefoniciPredefiniti(Optional pIncludiTipo As Boolean = False, Optional pEscludiPrivati As Boolean = False) As String

        Dim lStr As String = ""
        Dim lRec As CRecapito

        lRec = GetRecapito("tel", False, pEscludiPrivati, False)

        If Assigned(lRec) Then

            lStr = Txt_ConcatenaStringa(lStr, IIf(pIncludiTipo, CType(lRec.LinkTipoRecapito, CCatalogo).DescrizioneBreve & ": ", "") & lRec.ValoreVoce, "  ")

        End If

        lRec = GetRecapito("cell", False, pEscludiPrivati, False)

        If Assigned(lRec) Then

            lStr = Txt_ConcatenaStringa(lStr, IIf(pIncludiTipo, CType(lRec.LinkTipoRecapito, CCatalogo).DescrizioneBreve & ": ", "") & lRec.ValoreVoce, "  ")

        End If

        Return lStr

    End Function

    Public Function GetStringaRecapitoEmailPredefinito(Optional pIncludiTipo As Boolean = False, Optional pEscludiPrivati As Boolean = False, Optional pForzaInclusioneTipoPEC As Boolean = False) As String

        Dim lStr As String = ""
        Dim lRec As CRecapito

        lRec = GetRecapito("email", False, pEscludiPrivati, False)

        If Assigned(lRec) Then

            Dim lPrefissoTipo As String = ""

            ' A certified address always shows "PEC" as its type. pForzaInclusioneTipoPEC adds
            ' that label even when pIncludiTipo is False, while ordinary addresses then stay
            ' unlabelled.
            If pIncludiTipo OrElse (pForzaInclusioneTipoPEC AndAlso lRec.Certificato) Then

                If lRec.Certificato Then

                    lPrefissoTipo = "PEC"

                Else

                    lPrefissoTipo = lRec.LinkTipoRecapito.DescrizioneBreve

                End If

            End If

            lStr = Txt_ConcatenaStringa(lPrefissoTipo, lRec.ValoreVoce, ": ")

        End If

        Return lStr

    End Function

    ''' <summary>
    ''' Delegates to Recapiti_GetPredefinito on the loaded Recapiti collection. Unlike the string
    ''' helpers above, its default vCrea is True.
    ''' </summary>
    Public Function GetRecapito(ByVal pTipo As String, Optional vCrea As Boolean = True, Optional pEscludiPrivati As Boolean = False, Optional pSoloCertificati As Boolean = False, Optional pSoloValido As Boolean = False) As CRecapito
        Return Recapiti_GetPredefinito(Recapiti, pTipo, vCrea, pEscludiPrivati, pSoloCertificati, pSoloValido)
    End Function

    ''' <summary>
    ''' Verifica se esiste un recapito del tipo passato uguale
    ''' </summary>
    Public Function EsisteRecapito(ByRef pValoreRipulito As String, Optional ByVal pTipo As CCatalogo = Nothing) As CRecapito

        Dim lRecap As CRecapito

        ' An empty value returns Nothing without scanning. Otherwise both the type Valore and the
        ' cleaned contact value compare case-insensitively, and the first match is returned.
        If pValoreRipulito <> "" Then

            For Each lRecap In Recapiti

                If pTipo Is Nothing OrElse lRecap.LinkTipoRecapito.Valore.ToLower = pTipo.Valore.ToLower Then

                    If lRecap.ValoreVoceRipulito(False).ToLower = pValoreRipulito.ToLower Then

                        Return lRecap

                    End If

                End If

            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' With vFromEditor set, the live editor text is read instead of stored values: the
    ''' company-name editor if present, else "Cognome Nome" from those editors. This supports
    ''' descriptions while a form is still being edited.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String

        Dim lRetval As String = ""
        Dim lRagSoc As CField


        If vFromEditor Then

            lRagSoc = getCampo("Ragione_Sociale")

            If Assigned(lRagSoc.Editor) Then

                Return CType(lRagSoc.Editor, TextBox).Text

            Else

                lRagSoc = getCampo("Cognome")

                If Assigned(lRagSoc.Editor) Then

                    lRetval = CType(lRagSoc.Editor, TextBox).Text

                Else

                    lRetval = ""

                End If

                lRetval = lRetval & " "

                lRagSoc = getCampo("Nome")

                If Assigned(lRagSoc.Editor) Then

                    lRetval = lRetval & CType(lRagSoc.Editor, TextBox).Text

                End If

                Return Trim(lRetval)

            End If

        Else

            If RagioneSociale <> "" Then

                lRetval = RagioneSociale

            Else

                ' Example: an empty company name with Rossi / Mario gives "Rossi Mario". If all
                ' three fields are empty this is a single space, which the Trim test below sends
                ' to the base description.
                lRetval = Cognome & " " & Nome

            End If

            If Trim(lRetval) = "" Then

                Return MyBase.CreaDescrizioneBreve()

            Else

                Return lRetval

            End If

        End If

    End Function

    ''' <summary>
    ''' These three helpers look contacts up by catalogue Descrizione, not by Valore, so they depend
    ''' on the exact descriptive wording of the TipiRecapiti entries.
    ''' </summary>
    Public Overridable Function GetTel() As String

        Return TrovaVoceRecapito("Telefono Ufficio")

    End Function

    Public Overridable Function GetMail() As String

        Return TrovaVoceRecapito("Posta Elettronica")

    End Function

    Public Overridable Function GetFax() As String

        Return TrovaVoceRecapito("Fax")

    End Function

    Public Property LinkTitolo() As CCatalogo

        Get
            Return CType(CType(getCampo("Id_Titolo"), CPerLinkField).LinkedElement, CCatalogo)
        End Get

        Set(ByVal value As CCatalogo)
            CType(getCampo("Id_Titolo"), CPerLinkField).LinkedElement = value
        End Set

    End Property

    ''' <summary>
    ''' Unlike LinkTitolo, which reads LinkedElement, the getter goes through
    ''' GetControlValueValido(True), while the setter still writes LinkedElement.
    ''' </summary>
    Public Property LinkSesso() As CCatalogo

        Get
            Return CType(CType(getCampo("Id_Sesso"), CPerLinkField).GetControlValueValido(True), CCatalogo)
        End Get

        Set(ByVal value As CCatalogo)
            CType(getCampo("Id_Sesso"), CPerLinkField).LinkedElement = value
        End Set

    End Property

    ''' <summary>
    ''' Resolves the type Id from the Descrizione in TipiRecapiti, then takes the first valid entry
    ''' of the detail collection registered under class name CRecapito. It returns that entry's
    ''' ValoreVoce, or "" when none matches.
    ''' </summary>
    Public Function TrovaVoceRecapito(ByVal vNomeVoce As String)

        Dim lRec As CPerDetails
        Dim lRecapito As CRecapito
        Dim lRet As Object
        Dim lTipo As CPerCollection

        lTipo = GestoreDb.TrovaCollezioneGlobale("TipiRecapiti")

        lRec = ElencoDettagli.TrovaDalNomeClasse("CRecapito")

        lRecapito = lRec.Validi().TrovaIlPrimoDalValoreDelCampo("Id_Tipo_Recapito", lTipo.TrovaIdDalValoreCampo("Descrizione", vNomeVoce), False, "")

        If Assigned(lRecapito) Then

            lRet = lRecapito.ValoreVoce

        Else

            lRet = ""

        End If

        Return lRet

    End Function

    Public Function TrovaRecapito(ByVal vNomeVoce As String) As CRecapito

        Dim lRec As CPerDetails
        Dim lRecapito As CRecapito
        Dim lRet As Object
        Dim lTipo As CPerCollection

        lTipo = GestoreDb.TrovaCollezioneGlobale("TipiRecapiti")

        lRec = ElencoDettagli.TrovaDalNomeClasse("CRecapito")

        lRecapito = CType(lRec.Validi().TrovaIlPrimoDalValoreDelCampo("Id_Tipo_Recapito", lTipo.TrovaIdDalValoreCampo("Descrizione", vNomeVoce), False, ""), CRecapito)

        If Assigned(lRecapito) Then

            lRet = lRecapito

        Else

            lRet = Nothing

        End If

        Return lRet

    End Function

    ''' <summary>
    ''' With a type, the search runs in the subset from GetRecapitiPerTipo. With an empty type it
    ''' runs over all valid contacts. Matching is on the raw Valore field, not on the cleaned value
    ''' that EsisteRecapito uses.
    ''' </summary>
    Public Function TrovaRecapito(ByVal pValore As String, ByVal pTipo As String) As CRecapito

        Dim lRet As CRecapito
        Dim lColl As CPerCollection

        If pTipo <> "" Then

            lColl = GetRecapitiPerTipo(pTipo)
            lRet = CType(lColl.TrovaIlPrimoDalValoreDelCampo("Valore", pValore), CRecapito)
            lColl.Free(Me.Recapiti)

        Else

            lRet = CType(Recapiti.Validi.TrovaIlPrimoDalValoreDelCampo("Valore", pValore), CRecapito)

        End If

        If Assigned(lRet) Then

            Return lRet

        Else

            Return Nothing

        End If

    End Function


    ''' <summary>
    ''' Depends on the detail collection registered as "Indirizzi" in DoLoadDetails and matches by
    ''' type Descrizione. GetIndirizzoPerTipo instead matches by the catalogue Valore.
    ''' </summary>
    Public Function TrovaIndirizzoPerTipo(ByVal vTipo As String) As CIndirizzoBase

        Dim lRec As CPerDetails
        Dim lIndir As CIndirizzoBase
        Dim lTipo As CPerCollection

        lTipo = GestoreDb.TrovaCollezioneGlobale("TipiIndirizzi")

        lRec = ElencoDettagli.TrovaDalNome("Indirizzi")

        lIndir = CType(lRec.TrovaIlPrimoDalValoreDelCampo("Id_Tipo_Indirizzo", lTipo.TrovaIdDalValoreCampo("Descrizione", vTipo)), CIndirizzoBase)

        If Assigned(lIndir) Then

            Return lIndir

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Both detail collections join Id_Oggetto to this record's Id. The names "Indirizzi" and
    ''' "Recapiti" given here are what TrovaIndirizzoPerTipo looks up later.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)

        MyBase.DoLoadDetails(vSender)

        Dim lColl As CPerCollDetails
        Dim lJoins As CPerListaJoins
        Dim lDett As CPerDetails

        lColl = vSender

        lJoins = New CPerListaJoins

        lJoins.Add(New CPerJoin("Id_Oggetto", Me.getCampo("Id"), "", "", ""))

        lColl.AggiungiDettagli(0, 0, GetType(CIndirizzoBase), lJoins, "Indirizzi", False)

        lJoins = New CPerListaJoins

        lJoins.Add(New CPerJoin("Id_Oggetto", Me.getCampo("Id"), "", "", ""))

        lDett = lColl.AggiungiDettagli(0, 0, GetType(CRecapito), lJoins, "Recapiti", False)

        ' Contacts are sorted by Default_Per_Tipo and then by Valore.
        lDett.ListaOrdinamenti.Add("Default_Per_Tipo")
        lDett.ListaOrdinamenti.Add("Valore")

    End Sub

    Public Property PartitaIva As String

        Get
            Return getCampo("PIva").GetControlValueValido()
        End Get
        Set(value As String)
            getCampo("PIva").AsString = value
        End Set

    End Property

    Public Property CodiceFiscale As String

        Get
            Return getCampo("CF").GetControlValueValido()
        End Get

        Set(value As String)
            getCampo("CF").AsString = value
        End Set

    End Property

    ''' <summary>
    ''' An unknown type yields an empty CRecapito collection rather than Nothing, so TrovaRecapito
    ''' can search the result without a null check.
    ''' </summary>
    Public Function GetRecapitiPerTipo(ByVal pTipo As String) As CPerCollection

        Dim lTipo As CCatalogo

        lTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo)

        If Not Assigned(lTipo) Then
            Return New CPerCollection(GetType(CRecapito), Nothing, Nothing)
        End If

        Return Recapiti.Validi.TrovaDalValoreDelCampo("Id_Tipo_Recapito", lTipo.Id)

    End Function

    ''' <summary>
    ''' The enum value is compared against the catalogue Valore field. When the type is missing, or
    ''' no address has it, the result is Nothing.
    ''' </summary>
    Public Function GetIndirizzoPerTipo(ByVal pTipo As eTipoIndirizzo) As CIndirizzoBase

        Dim lTipo As CCatalogo

        lTipo = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo)

        If Assigned(lTipo) Then

            Return CType(Indirizzi.TrovaIlPrimoDalValoreDelCampo("Id_Tipo_Indirizzo", lTipo.Id), CIndirizzoBase)

        Else

            Return Nothing

        End If

    End Function

    Public Overrides Function GetIcona16() As System.Drawing.Image
        Return My.Resources.Anagrafica16
    End Function

    Public Overrides Function GetIcona32() As System.Drawing.Image
        Return My.Resources.Anagrafica32
    End Function

    Public Overrides Function GetIcona48() As System.Drawing.Image
        Return My.Resources.Anagrafica48
    End Function

End Class
