''' <summary>
''' The CIR communications of a fiscal year for the chosen condominiums (all when none) and send
''' types (all when none): Dettagli lists them; RichiamaModifica opens their list.
''' </summary>
Public Class CCIR_Comunicazioni
    Inherits CVirtualElement

    ''' <summary>
    ''' mCondomini and mTipologieInvio are created on first read. mDettagli caches the search result
    ''' until it is set back to Nothing, and the next read then rebuilds it.
    ''' </summary>
    Private mCondomini As CPerCollection
    Private mTipologieInvio As CPerCollection
    Private mDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Comunicazioni CIR"
        DescrizioneTabella = "Comunicazioni CIR"
        ' The default fiscal year is the previous calendar year, taken when the object is created.
        ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
    End Sub

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
            ' Changing the year drops the cached details, so the next read of Dettagli searches
            ' again with the new year.
            mDettagli = Nothing
        End Set
    End Property

    Public ReadOnly Property Condomini As CPerCollection
        Get
            If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio), Me, MainDB)
            Return mCondomini
        End Get
    End Property

    ''' <summary>The send types (catalogue FiscaliTipologiaInvio) of the communications wanted.</summary>
    Public ReadOnly Property TipologieInvio As CPerCollection
        Get
            If mTipologieInvio Is Nothing Then mTipologieInvio = New CPerCollection(GetType(CCatalogo), Me, MainDB)
            Return mTipologieInvio
        End Get
    End Property

    ''' <summary>
    ''' Builds the query without loading it: filter on the year, IN filters on the chosen
    ''' condominiums and send types only when those collections are non-empty (empty means no
    ''' filter), and ordering by Data.
    ''' </summary>
    Private Function GetComunicazioni() As CPerCollection
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CCIR_Comunicazione), "Comunicazioni CIR")
        lColl.ListaCondizioni.AggiungiFiltro("", "Anno_Fiscale", " = ", AnnoFiscale)
        ' The ids are joined with ", " inside parentheses: ids 4 and 9 give "(4, 9)".
        If Condomini.Count > 0 Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " IN ", "(" & Condomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")", "", False)
        If TipologieInvio.Count > 0 Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Invio", " IN ", "(" & TipologieInvio.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")", "", False)
        lColl.ListaOrdinamenti.Add("Data")
        Return lColl
    End Function

    Public ReadOnly Property Dettagli As CPerCollection
        Get
            If mDettagli Is Nothing Then
                ' Each communication loaded becomes one CCIR_Comunicazioni_Dettaglio row, in the
                ' query's date order.
                mDettagli = New CPerCollection(GetType(CCIR_Comunicazioni_Dettaglio), Me, MainDB)
                Dim lColl As CPerCollection = GetComunicazioni()
                lColl.Carica()
                For Each lC As CCIR_Comunicazione In lColl
                    Dim lD As CCIR_Comunicazioni_Dettaglio = CType(mDettagli.AggiungiNuovo(), CCIR_Comunicazioni_Dettaglio)
                    lD.LinkComunicazione = lC
                Next
            End If
            Return mDettagli
        End Get
    End Property

    ''' <summary>Opens the list of the communications found.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' A newly built query is passed rather than the cached Dettagli, so the list reflects the
        ' current filters.
        MainController.CreaForm(GetComunicazioni(), vSender, Nothing, MainController.MainForm)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Comunicazioni CIR " & AnnoFiscale
    End Function
End Class
