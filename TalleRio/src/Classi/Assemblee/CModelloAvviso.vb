''' <summary>
''' Un avviso o comunicazione di un condominio (modello del tipo "TipiModelliAvvisi": avviso ai
''' condomini, delibera, ...), con titolo, testo, data e le attività che ne seguono. "Stampa
''' avviso" lo stampa con il testo e i dati del condominio.
''' </summary>
Public Class CModelloAvviso
    Inherits CPerElement

    ''' <summary>
    ''' This is the catalogue the Id_Tipo link draws from. CModelliAvvisi uses it too for its type
    ''' filter.
    ''' </summary>
    Public Const NOME_CATALOGO_TIPI As String = "TipiModelliAvvisi"

    ''' <summary>
    ''' The activities are loaded on first access to the Attività property.
    ''' </summary>
    Private fCollAttività As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "ModelliAvvisi"
        Me.DescrizioneTabella = "Avvisi e comunicazioni dei condomini"
        Me.NomeSingolo = "Avviso / comunicazione"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            Dim vCampo As CPerField = .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False)
            ' The condominium field is the one field of this class added to ElencoChiediCampi.
            Me.ElencoChiediCampi.Add(vCampo)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, False, False, 0, NOME_CATALOGO_TIPI)
            ' The default is Today, taken when the element is constructed.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data")
            .CreaEAggiungiCampo("Titolo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Titolo")
            .CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "", Nothing, "Testo")
            ' Straordinario is stored as a one-character string flag with default "N".
            .CreaEAggiungiCampo("Straordinario", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Straordinario")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' Activity rows are tied to this avviso through Id_Modello_Avviso, matched against its Id.
        vListaJoins.Add(New CPerJoin("Id_Modello_Avviso", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CModelloAvviso_Attività), vListaJoins, "Attività")
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Testo dal catalogo"
            vProcedura.EventManager.OnEvent = AddressOf TestoDalCatalogo
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Stampa"
            vProcedura.EventManager.OnEvent = AddressOf Stampa
            vProcedure.Add(vProcedura)
        End If
    End Sub

    ''' <summary>Aggiunge al testo dell'avviso un testo scelto dal catalogo dei testi.</summary>
    Private Sub TestoDalCatalogo(ByVal vSender As Object)
        Dim vColl As CPerCollection = CatalogoTesti_GetCollection(eCausaliCatalogoTesti.Nessuna, "")
        ' The list opens in search mode, and the chosen catalogue text is returned by CreaForm.
        vColl.StatoDiRicerca = True
        Dim vTesto As CCatalogoTesti = MainController.CreaForm(vColl, Me, vSender, MainController.MainForm, Nothing, Nothing, Me, True, True, False)
        ' If the user closes the list without choosing, the text is left unchanged.
        If Assigned(vTesto) Then
            ' The chosen text is appended on a new line after the existing text. It does not
            ' replace it.
            Me.Testo = Txt_ConcatenaStringa(Me.Testo, vTesto.Descrizione, vbCrLf)
            ' The edit form is refreshed so the new text appears at once.
            Me.RefreshControls(vSender)
        End If
    End Sub

    ''' <summary>Stampa l'avviso (salvandolo prima, se serve) nel fascicolo delle delibere.</summary>
    Private Sub Stampa(ByVal vSender As Object)
        ' A new avviso (Id 0) or one with pending changes is saved first.
        If Me.State <> PerState.psNoModificato OrElse Me.Id = 0 Then
            ' If saving fails, printing stops and the last database error is shown.
            If Me.Persisti(True, True) <> SqlRisultato.srOk Then
                MSMsgBox("Salvare l'avviso prima di stamparlo: " & MainDB.UltimoMessaggioErrore, Me, vbExclamation)
                Exit Sub
            End If
        End If
        ' The print routine takes a collection, so this single avviso is wrapped in one.
        ' CModelliAvvisi passes its whole filtered list to the same routine.
        Dim vDelibere As New CPerCollection(GetType(CModelloAvviso))
        vDelibere.AggiungiNuovo(Me)
        Dim vForm As Form = TryCast(MainController.MainForm, Form)
        STAMPA_FascicoliDelibere(vForm, vDelibere)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTipo As String = ""
        If AssignedAndSet(Me.LinkTipo) Then vTipo = Me.LinkTipo.Descrizione
        ' The date comes first, then type and title joined by ": ". The result looks like "date -
        ' Delibera: Titolo".
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Txt_ConcatenaStringa(vTipo, Me.Titolo, ": "), " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCond As String = ""
        ' The long form puts the condominium code in front of the short description.
        If AssignedAndSet(Me.LinkCondominio) Then vCond = Me.LinkCondominio.Codice
        Return Txt_ConcatenaStringa(vCond, Me.CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

    Public ReadOnly Property Attività As CPerDetails
        Get
            ' Carica fills fCollAttività from the "Attività" detail declared in DoLoadDetails.
            Me.ElencoDettagli.Carica(fCollAttività, GetType(CModelloAvviso_Attività))
            Return fCollAttività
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

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Titolo As String
        Get
            Return Me.getCampo("Titolo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Titolo").AsString = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return Me.getCampo("Testo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Testo").AsString = value
        End Set
    End Property

    Public Property Straordinario As Boolean
        Get
            Return Me.getCampo("Straordinario").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Straordinario").AsBoolean = value
        End Set
    End Property
End Class
