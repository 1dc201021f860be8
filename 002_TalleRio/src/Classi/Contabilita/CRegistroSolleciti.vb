''' <summary>
''' The reminders register: the people in arrears on a date in the chosen years (Morosi) and the
''' reminders already sent to them (Inviati); RegistraInvio records a reminder sent.
''' </summary>
Public Class CRegistroSolleciti
    Inherits CVirtualElement

    Private fEsercizi As CPerCollection
    Private fMorosi As CPerCollection
    Private fInviati As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Registro solleciti"
        With ElencoCampi
            .CreaEAggiungiCampo("Alla_Data", PerFieldType.ftDateTime, 0, False, True, Today.Date)
            .CreaEAggiungiCampo("Soglia", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Mostra_Archiviati", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Property AllaData As Date
        Get
            Return Me.getCampo("Alla_Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Alla_Data").AsDateTime = value
        End Set
    End Property

    Public Property Soglia As Decimal
        Get
            Return Me.getCampo("Soglia").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Soglia").AsCurrency = value
        End Set
    End Property

    Public Property MostraArchiviati As Boolean
        Get
            Return Me.getCampo("Mostra_Archiviati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Mostra_Archiviati").AsBoolean = value
        End Set
    End Property

    Public ReadOnly Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
    End Property

    Public ReadOnly Property Morosi As CPerCollection
        Get
            If fMorosi Is Nothing Then fMorosi = CMoroso.GetMorosi(fEsercizi, Me.AllaData, Me.Soglia)
            Return fMorosi
        End Get
    End Property

    Public ReadOnly Property Inviati As CPerCollection
        Get
            If fInviati Is Nothing Then
                fInviati = New CPerCollection(True, Me, MainDB)
                fInviati.CaricaElementi(GetType(CRegistroSolleciti_Inviato))
                fInviati.ListaOrdinamenti.Clear()
                If Not Me.MostraArchiviati Then fInviati.ListaCondizioni.AggiungiFiltro("", "Archiviato", " = ", "'N'")
                Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
                For Each lEs As CPerElement In fEsercizi
                    If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
                Next
                If lEsercizi.Count > 0 Then fInviati.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " In ", "(" & lEsercizi.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
                fInviati.ListaOrdinamenti.Add("Data Desc")
                fInviati.Carica()
            End If
            Return fInviati
        End Get
    End Property

    ''' <summary>Forgets the lists, so that they are read again.</summary>
    Public Sub Ricalcola()
        fMorosi = Nothing
        fInviati = Nothing
    End Sub

    ''' <summary>Records that a reminder with letter pTipoLettera was sent today to pMoroso for what it owes.</summary>
    Public Function RegistraInvio(ByVal pMoroso As CMoroso, ByVal pTipoLettera As CCatalogo, ByVal pDataScadenza As Date) As CRegistroSolleciti_Inviato
        Dim lInviato As New CRegistroSolleciti_Inviato
        lInviato.LinkAnagrafica = pMoroso.LinkAnagrafica
        lInviato.LinkEsercizio = pMoroso.LinkEsercizio
        lInviato.LinkQuotaPersona = pMoroso.LinkQuotaPersona
        If Assigned(pTipoLettera) Then lInviato.LinkTipoLettera = pTipoLettera
        lInviato.Data = Today.Date
        lInviato.DataScadenza = pDataScadenza
        lInviato.Importo = pMoroso.Saldo
        If lInviato.Persisti(False, True) <> SqlRisultato.srOk Then Return Nothing
        fInviati = Nothing
        Return lInviato
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Registro solleciti al " & FormattaData(Me.AllaData, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
