''' <summary>L'elenco degli avvisi e comunicazioni dalla data DataInizio, per condominio e tipo.</summary>
Public Class CModelliAvvisi
    Inherits CVirtualElement

    ''' <summary>
    ''' This caches the filtered list that GetDettagli loads. It is reused until a reload is asked
    ''' for.
    ''' </summary>
    Private fDettagli As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Avvisi e comunicazioni"
        With Me.ElencoCampi
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Dal")
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, CModelloAvviso.NOME_CATALOGO_TIPI)
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDettagliParent As CPerCollDetails = vSender
        ' With AutoCaricamento off, the detail is not filled through joins. Its rows come only
        ' from the filtered query in GetDettagli.
        lDettagliParent.AggiungiDettagli(0, 0, GetType(CModelloAvviso), New CPerListaJoins, "Avvisi", False).AutoCaricamento = False
        ' The list opens already filled with the filters set by the caller.
        GetDettagli(True)
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Aggiorna elenco"
            ' This reruns the query, so any changes to the filter fields take effect.
            vProcedura.EventManager.OnEvent = AddressOf AggiornaElenco
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Stampa fascicolo delibere"
            vProcedura.EventManager.OnEvent = AddressOf StampaFascicolo
            vProcedure.Add(vProcedura)
        End If
    End Sub

    ''' <summary>Rilegge l'elenco con i filtri correnti.</summary>
    Private Sub AggiornaElenco(ByVal vSender As Object)
        GetDettagli(True)
    End Sub

    ''' <summary>Stampa il fascicolo degli avvisi dell'elenco.</summary>
    Private Sub StampaFascicolo(ByVal vSender As Object)
        ' The cached list is printed without re-querying. If the filters changed after the last
        ' load, the printed list is still what the screen shows.
        Dim vDelibere As CPerDetails = GetDettagli(False)
        If vDelibere.Count = 0 Then
            MSMsgBox("Nessun avviso nell'elenco...", Me, vbExclamation)
            Exit Sub
        End If
        Dim vForm As Form = TryCast(MainController.MainForm, Form)
        STAMPA_FascicoliDelibere(vForm, vDelibere)
    End Sub

    ''' <summary>Gli avvisi con i filtri correnti (ricaricati con pRicarica).</summary>
    Public Function GetDettagli(Optional ByVal pRicarica As Boolean = False) As CPerDetails
        ' This must be decided before Carica runs, because Carica assigns fDettagli. A list that
        ' has never been loaded is always queried.
        Dim lRicarica As Boolean = Not Assigned(fDettagli) OrElse pRicarica
        ElencoDettagli.Carica(fDettagli, GetType(CModelloAvviso), True)
        If lRicarica Then
            Dim lValori As New List(Of Object)
            ' "1 = 1" lets each optional filter below simply append " AND ...".
            Dim lSql As String = "SELECT * FROM ModelliAvvisi WHERE 1 = 1"
            ' Date.MinValue means no date filter. Otherwise only the date part is compared, so
            ' avvisi from any time on that day are included.
            If Me.DataInizio <> Date.MinValue Then
                lValori.Add(Me.DataInizio.Date)
                ' The parameter index follows the list count, so numbering depends on which
                ' filters are set. With date and type set, the date is @p0 and the type @p1. With
                ' only the condominium set, it is @p0.
                lSql &= " AND Data >= @p" & (lValori.Count - 1)
            End If
            If AssignedAndSet(Me.LinkCondominio) Then
                lValori.Add(Me.LinkCondominio.Id)
                lSql &= " AND Id_Condominio = @p" & (lValori.Count - 1)
            End If
            If AssignedAndSet(Me.LinkTipo) Then
                lValori.Add(Me.LinkTipo.Id)
                lSql &= " AND Id_Tipo = @p" & (lValori.Count - 1)
            End If
            ' The newest avvisi come first, and Id breaks ties on the same day.
            lSql &= " ORDER BY Data DESC, Id"
            fDettagli.CaricaDaTabella(MainDB.CaricaTabella(lSql, lValori.ToArray), GetType(CModelloAvviso))
        End If
        Return fDettagli
    End Function

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli(False)
        End Get
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property
End Class
