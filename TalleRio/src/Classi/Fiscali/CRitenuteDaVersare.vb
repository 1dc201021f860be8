''' <summary>
''' The withholding not yet paid with F24, of one condominium or of all: the withholding
''' registrations of supplier invoices less what their F24 lines paid. With UsaImportoSoglia the
''' withholding of a condominium and tax code is shown only once its total reaches ImportoSoglia
''' (or for December), since smaller amounts may be paid together later.
''' </summary>
Public Class CRitenuteDaVersare
    Inherits CVirtualElement

    ''' <summary>
    ''' ApplicaSoglia keeps a group whose sum is at least this value. A group totalling exactly 100
    ''' is shown.
    ''' </summary>
    Public Const ImportoSoglia As Decimal = 100D

    ''' <summary>
    ''' Cached result of CaricaRitenute. Nothing means the next read of Ritenute queries again. The
    ''' LinkCondominio and UsaImportoSoglia setters and Ricarica clear it, so a changed filter is
    ''' never served stale rows.
    ''' </summary>
    Private mRitenute As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ritenute da versare"
        DescrizioneTabella = "Ritenute da versare"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Usa_Importo_Soglia", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Utilizza la soglia minima", Nothing, "")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
            mRitenute = Nothing
        End Set
    End Property

    Public Property UsaImportoSoglia As Boolean
        Get
            Return Me.getCampo("Usa_Importo_Soglia").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Usa_Importo_Soglia").AsBoolean = value
            mRitenute = Nothing
        End Set
    End Property

    Public ReadOnly Property Ritenute As CPerCollection
        Get
            ' Loaded lazily on first access and then reused until something clears the cache.
            If mRitenute Is Nothing Then mRitenute = CaricaRitenute()
            Return mRitenute
        End Get
    End Property

    ''' <summary>
    ''' Only clears the cache; the database is read on the next access to Ritenute.
    ''' </summary>
    Public Sub Ricarica()
        mRitenute = Nothing
    End Sub

    Private Function CaricaRitenute() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRitenutaDaVersare), Me, MainDB)
        ' One row per withholding registration, joined to its invoice and its fiscal year to get
        ' the condominium. versato sums the F24 lines booked against the registration.
        ' data_pagamento is the earliest payment movement that no F24 line references. The
        ' reference year and month are the maxima over its payment movements. Registrations or
        ' invoices flagged 'S' are excluded, and @p0 = 0 selects every condominium.
        Dim lSql As String = "SELECT r.id AS id_ra, r.id_fattura_ritenuta_acconto AS id_fattura, f.id_registrazione_contabile AS id_reg_fattura," &
            " e.id_condominio, r.data, r.importo," &
            " (SELECT COALESCE(SUM(d.importo_versato), 0) FROM f24erariodettaglio d WHERE d.id_registrazione_contabile = r.id) AS versato," &
            " (SELECT MIN(p.data) FROM registrazionicontabilipagamenti p WHERE p.id_registrazione_contabile = r.id" &
            "   AND NOT EXISTS (SELECT 1 FROM f24erariodettaglio d2 WHERE d2.id_registrazione_contabile_pagamento = p.id)) AS data_pagamento," &
            " (SELECT MAX(p.anno_rit_acc) FROM registrazionicontabilipagamenti p WHERE p.id_registrazione_contabile = r.id) AS anno_rit," &
            " (SELECT MAX(p.mese_riferimento) FROM registrazionicontabilipagamenti p WHERE p.id_registrazione_contabile = r.id) AS mese_rit" &
            " FROM registrazionicontabili r JOIN fatture f ON f.id = r.id_fattura_ritenuta_acconto" &
            " JOIN esercizi e ON e.id = r.id_esercizio" &
            " WHERE COALESCE(r.ignora, 'N') <> 'S' AND COALESCE(f.ignora_versamento_ra, 'N') <> 'S'" &
            " AND (@p0 = 0 OR e.id_condominio = @p0)" &
            " ORDER BY e.id_condominio, r.data"
        Dim lIdCondominio As Integer = 0
        ' Stays 0 when no condominium is linked, which the query reads as every condominium.
        If AssignedAndSet(LinkCondominio) Then lIdCondominio = LinkCondominio.Id

        Dim lTab As DataTable = MainDB.CaricaTabella(lSql, lIdCondominio)
        For Each lRiga As DataRow In lTab.Rows
            ' Residue is the registration amount less what F24 lines paid; for example 200 - 150
            ' leaves 50. Only an exact zero is skipped, so an overpaid registration with a
            ' negative residue stays in the list.
            Dim lResiduo As Decimal = CDec(lRiga("importo")) - CDec(lRiga("versato"))
            If lResiduo = 0 Then Continue For
            Dim lR As CRitenutaDaVersare = CType(lRit.AggiungiNuovo(), CRitenutaDaVersare)
            lR.getCampo("Id_Registrazione_RA").AsInteger = CInt(lRiga("id_ra"))
            lR.getCampo("Id_Fattura").AsInteger = CInt(lRiga("id_fattura"))
            ' The invoice's own registration can be NULL in the row; the field then keeps its
            ' default.
            If Not IsDBNull(lRiga("id_reg_fattura")) Then lR.getCampo("Id_Registrazione_Fattura").AsInteger = CInt(lRiga("id_reg_fattura"))
            lR.getCampo("Id_Condominio").AsInteger = CInt(lRiga("id_condominio"))
            Dim lData As Date = CDate(lRiga("data"))
            ' MAX over no payment movements yields NULL. In that case, or when the year is 0, the
            ' year of the registration date is used instead.
            lR.AnnoRiferimento = If(IsDBNull(lRiga("anno_rit")) OrElse CInt(lRiga("anno_rit")) = 0, lData.Year, CInt(lRiga("anno_rit")))
            ' Same fallback for the month, also covering negative values from the payment
            ' movements.
            lR.MeseRiferimento = If(IsDBNull(lRiga("mese_rit")) OrElse CInt(lRiga("mese_rit")) <= 0, lData.Month, CInt(lRiga("mese_rit")))
            lR.RitenutaDaVersare = lResiduo
            ' Set only when some payment movement lies outside every F24 line. That non-MinValue
            ' date is what ApplicaSoglia treats as already paid.
            If Not IsDBNull(lRiga("data_pagamento")) Then lR.DataVersamentoForzata = CDate(lRiga("data_pagamento"))
        Next

        ' The threshold runs after the whole list is built, because each group total needs all
        ' rows of its condominium and code.
        If UsaImportoSoglia Then ApplicaSoglia(lRit)
        Return lRit
    End Function

    ''' <summary>
    ''' Drops the withholding of a condominium and tax code whose total stays under the threshold,
    ''' unless one of them refers to December or is already paid (forced date).
    ''' </summary>
    Private Sub ApplicaSoglia(ByVal pRitenute As CPerCollection)
        ' Key is the condominium Id, "|" and the tax code. Condominium 5 without a code therefore
        ' groups under "5|", and all of its code-less rows are summed together.
        Dim lGruppi As New Dictionary(Of String, List(Of CRitenutaDaVersare))
        For Each lR As CRitenutaDaVersare In pRitenute
            Dim lCodice As String = ""
            Dim lCat As CCatalogo = lR.GetCatalogoCodiceTributo
            If AssignedAndSet(lCat) Then lCodice = lCat.Valore
            ' A row whose code is excluded from the check is never grouped, so it always stays in
            ' the list. Rows with an empty code are still grouped and checked.
            If lCodice <> "" AndAlso Not FISCALI_IsTributoDaIncludereInVerificaSoglia(lCodice) Then Continue For
            Dim lChiave As String = lR.getCampo("Id_Condominio").AsInteger & "|" & lCodice
            If Not lGruppi.ContainsKey(lChiave) Then lGruppi(lChiave) = New List(Of CRitenutaDaVersare)
            lGruppi(lChiave).Add(lR)
        Next
        For Each lGruppo In lGruppi.Values
            ' Rows of 40 and 50 total 90 and fall through to removal, while 60 and 50 total 110
            ' and are kept.
            If lGruppo.Sum(Function(r) r.RitenutaDaVersare) >= ImportoSoglia Then Continue For
            ' A single December row or forced-date row keeps the whole group, whatever its total.
            If lGruppo.Any(Function(r) r.MeseRiferimento = 12 OrElse r.DataVersamentoForzata <> Date.MinValue) Then Continue For
            For Each lR In lGruppo
                ' Removal happens in a second pass over the groups rather than inside the loop
                ' over pRitenute, so the collection is not changed while it is being enumerated.
                pRitenute.Remove(lR)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opens the list of the withholding to pay from a form (frmMain calls RichiamaModifica(, Me)).
    ''' </summary>
    Public Overloads Sub RichiamaModifica(Optional vSender As Object = Nothing, Optional vCallerObject As Form = Nothing)
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkCondominio) Then Return "Ritenute da versare - " & LinkCondominio.Nome
        Return "Ritenute da versare"
    End Function
End Class
