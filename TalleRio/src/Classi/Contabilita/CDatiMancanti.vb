''' <summary>
''' The check of missing data, by category of the CategoriaDatiMancanti catalogue: ANA_UI (cadastral
''' data of the units), ANA_PERS (tax code of the people with a quota) and ANA_FORN (tax data and
''' bank account of the suppliers). Units and people are those of the chosen condominium, or of all
''' of them when none is chosen; no category chosen checks all three. Opening it runs the check and
''' lists what is missing (CDatoMancante rows).
''' </summary>
Public Class CDatiMancanti
    Inherits CVirtualElement

    Public Const CATEGORIA_UI As String = "ANA_UI"
    Public Const CATEGORIA_PERSONE As String = "ANA_PERS"
    Public Const CATEGORIA_FORNITORI As String = "ANA_FORN"

    Private fElenco As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Dati mancanti"
        NomeSingolo = "Dati mancanti"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Categoria", PerFieldType.ftInteger, GetType(CCatalogo), "Categoria", 0, True, False, 0, "CategoriaDatiMancanti", "")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCategoria As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The missing data found by the last Verifica (runs it the first time).</summary>
    Public ReadOnly Property Elenco As CPerCollection
        Get
            If fElenco Is Nothing Then Verifica()
            Return fElenco
        End Get
    End Property

    Private Function ControllaCategoria(ByVal pCodice As String) As Boolean
        If Not AssignedAndSet(Me.LinkCategoria) Then Return True
        Return String.Equals(CStr(Me.LinkCategoria.DescrizioneBreve).Trim, pCodice, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetCondomini() As CPerCollection
        Dim lColl As New CPerCollection(True, Me, MainDB)
        If AssignedAndSet(Me.LinkCondominio) Then
            lColl.AggiungiNuovo(Me.LinkCondominio)
        Else
            lColl.LimitaRecordRisultati = False
            lColl.CaricaElementi(GetType(CCondominio), "Condomini", True)
        End If
        Return lColl
    End Function

    ''' <summary>Runs the check and returns the missing data found.</summary>
    Public Function Verifica() As CPerCollection
        fElenco = New CPerCollection(GetType(CDatoMancante), Me)
        If ControllaCategoria(CATEGORIA_UI) OrElse ControllaCategoria(CATEGORIA_PERSONE) Then
            For Each lCondominio As CCondominio In GetCondomini()
                Dim lNomeCondominio As String = lCondominio.CreaDescrizioneBreve()
                If ControllaCategoria(CATEGORIA_UI) Then VerificaUnità(lCondominio, lNomeCondominio)
                If ControllaCategoria(CATEGORIA_PERSONE) Then VerificaPersone(lCondominio, lNomeCondominio)
            Next
        End If
        If ControllaCategoria(CATEGORIA_FORNITORI) Then VerificaFornitori()
        Return fElenco
    End Function

    Private Sub Aggiungi(ByVal pCategoria As String, ByVal pCondominio As String, ByVal pOggetto As CPerElement, ByVal pDato As String)
        fElenco.AggiungiNuovo(New CDatoMancante(pCategoria, pCondominio, pOggetto, pDato))
    End Sub

    ''' <summary>Cadastral data of the registered units.</summary>
    Private Sub VerificaUnità(ByVal pCondominio As CCondominio, ByVal pNome As String)
        For Each lUI As CUnitàImmobiliare In pCondominio.UnitàImmobiliari(True)
            If Not lUI.Accatastato Then Continue For
            Dim lMancanti As New List(Of String)
            If CStr(lUI.Foglio).Trim = "" Then lMancanti.Add("foglio")
            If CStr(lUI.Mappale).Trim = "" Then lMancanti.Add("particella")
            If CStr(lUI.Subalterno).Trim = "" Then lMancanti.Add("subalterno")
            If CStr(lUI.Categoria).Trim = "" Then lMancanti.Add("categoria catastale")
            If CStr(lUI.Rendita).Trim = "" Then lMancanti.Add("rendita")
            If lMancanti.Count > 0 Then Aggiungi(CATEGORIA_UI, pNome, lUI, "Dati catastali: " & String.Join(", ", lMancanti))
        Next
    End Sub

    ''' <summary>Tax code of the people with a quota on the units.</summary>
    Private Sub VerificaPersone(ByVal pCondominio As CCondominio, ByVal pNome As String)
        For Each lAnag As CAnagrafica In pCondominio.GetAnagraficheFiltrate(False, Nothing)
            Dim lCF As String = CStr(lAnag.CodiceFiscale).Trim
            If lCF = "" Then
                Aggiungi(CATEGORIA_PERSONE, pNome, lAnag, "Codice fiscale")
            ElseIf lCF.Length <> 16 AndAlso lCF.Length <> 11 Then
                Aggiungi(CATEGORIA_PERSONE, pNome, lAnag, "Codice fiscale non valido (" & lCF & ")")
            End If
        Next
    End Sub

    ''' <summary>Tax data and bank account of the suppliers.</summary>
    Private Sub VerificaFornitori()
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CAnagrafica))
        lColl.LimitaRecordRisultati = False
        lColl.ListaCondizioni.AggiungiFiltro("", "Fornitore", " = ", MainDB.SqlString("S"))
        lColl.Carica()
        For Each lAnag As CAnagrafica In lColl
            Dim lProblema As Object = ""
            If lAnag.IsAnagraficaFiscaleCorretta(lProblema) <> eFiscali_RisultatoVerificaDati.Ok Then
                Aggiungi(CATEGORIA_FORNITORI, "", lAnag, "Dati fiscali: " & CStr(lProblema))
            End If
            If lAnag.GetContoCorrentePredefinito(True) Is Nothing Then
                Aggiungi(CATEGORIA_FORNITORI, "", lAnag, "Conto corrente (IBAN)")
            End If
        Next
    End Sub

    ''' <summary>Runs the check and shows the list of what is missing.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        Verifica()
        If fElenco.Count = 0 Then
            MSMsgBox("Nessun dato mancante", Me, MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim lParent As Object = Nothing
        If System.Windows.Forms.Application.OpenForms.Count > 0 Then lParent = System.Windows.Forms.Application.OpenForms(0)
        MainController.CreaForm(fElenco, Nothing, vSender, lParent)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkCondominio) Then Return "Dati mancanti - " & Me.LinkCondominio.CreaDescrizioneBreve()
        Return "Dati mancanti"
    End Function
End Class
