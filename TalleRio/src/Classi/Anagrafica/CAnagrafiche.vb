''' <summary>
''' Modello (senza tabella) della ricerca delle anagrafiche: nominativo, codice, codice fiscale o
''' partita IVA (per somiglianza o esatti), solo attive; le righe trovate sono i Dettagli (una
''' CAnagrafiche_Dettaglio per scheda).
''' </summary>
Public Class CAnagrafiche
    Inherits CVirtualElement

    Private fDettagli As CPerDetails
    Private fDettagliCaricati As Boolean

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Ricerca delle anagrafiche"
        NomeSingolo = "Anagrafiche"

        ElencoCampi.CreaEAggiungiCampo("Nominativo", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CF_PIVA", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Per_Somiglianza", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Attivi", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
    End Sub

    Public Property Nominativo As String
        Get
            Return getCampo("Nominativo").AsString
        End Get
        Set(value As String)
            getCampo("Nominativo").AsString = value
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

    Public Property CF_PIVA As String
        Get
            Return getCampo("CF_PIVA").AsString
        End Get
        Set(value As String)
            getCampo("CF_PIVA").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Vero: nominativo cercato come parte del nome; falso: nominativo, codice e codici fiscali esatti
    ''' (senza distinguere maiuscole).
    ''' </summary>
    Public Property PerSomiglianza As Boolean
        Get
            Return getCampo("Per_Somiglianza").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Per_Somiglianza").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Solo le persone con un legame in corso con un'unità immobiliare e i fornitori.
    ''' </summary>
    Public Property Attivi As Boolean
        Get
            Return getCampo("Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivi").AsBoolean = value
        End Set
    End Property

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        fDettagli = DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CAnagrafiche_Dettaglio), New CPerListaJoins, "Dettagli", False)
        fDettagli.AutoCaricamento = False
    End Sub

    ''' <summary>
    ''' Le schede che rispondono ai criteri; i criteri vuoti non filtrano. Il codice fiscale/partita IVA
    ''' può stare nell'uno o nell'altro campo.
    ''' </summary>
    Public Function CaricaAnagrafiche(ByVal pTipoOrdinamento As eTipoOrdinamento) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CAnagrafica), Me, MainDB)
        Dim vLower As String = MainDB.SqlLower()
        Dim vNominativo As String = Nominativo.Trim.ToLower
        Dim vCF As String = CF_PIVA.Trim.ToLower

        vColl.LimitaRecordRisultati = False
        If vNominativo <> "" Then
            If PerSomiglianza Then
                vColl.ListaCondizioni.AggiungiFiltro("", vLower & "(Ragione_Sociale)", " like ", MainDB.SqlString("%" & vNominativo & "%"))
            Else
                vColl.ListaCondizioni.AggiungiFiltro("", vLower & "(Ragione_Sociale)", " = ", MainDB.SqlString(vNominativo))
            End If
        End If
        If Codice.Trim <> "" Then
            vColl.ListaCondizioni.AggiungiFiltro("", vLower & "(Codice)", " = ", MainDB.SqlString(Codice.Trim.ToLower))
        End If
        If vCF <> "" Then
            vColl.ListaCondizioni.AggiungiFiltro("", "(" & vLower & "(CF) = " & MainDB.SqlString(vCF) & " Or " & vLower & "(PIva)", " = ", MainDB.SqlString(vCF) & ")")
        End If
        If Attivi Then
            vColl.ListaCondizioni.AggiungiFiltro("", "(Fornitore = 'S' Or Id", " In ", "(Select PonteQuoteUI.Id_Anagrafica From PonteQuoteUI Where PonteQuoteUI.Data_Fine is null))")
        End If
        Select Case pTipoOrdinamento
            Case eTipoOrdinamento.eTO_Codice
                vColl.ListaOrdinamenti.Add("Codice")
            Case Else
                vColl.ListaOrdinamenti.Add("Ragione_Sociale")
        End Select
        vColl.Carica()
        Return vColl
    End Function

    ''' <summary>
    ''' Le righe trovate; con pRicarica la ricerca viene rifatta.
    ''' </summary>
    Public Function GetDettagli(ByVal pRicarica As Boolean, Optional ByVal pTipoOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Nominativo) As CPerDetails
        ElencoDettagli.CaricaDalNome(fDettagli, "Dettagli")
        If pRicarica OrElse Not fDettagliCaricati Then
            fDettagli.Clear()
            For Each vAna As CAnagrafica In CaricaAnagrafiche(pTipoOrdinamento)
                Dim vRiga As CAnagrafiche_Dettaglio = fDettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                vRiga.LinkAnagrafica = vAna
            Next
            fDettagli.ForzaStatoDopoCaricamentoManuale()
            fDettagliCaricati = True
        End If
        Return fDettagli
    End Function

    ''' <summary>
    ''' Il pulsante Cerca dell'editor rifà la ricerca con i criteri scritti.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim vCerca As New CPerProcedura(Me)
        vCerca.Nome = "Cerca"
        vCerca.EventManager.OnEvent = Sub(vSender As Object) GetDettagli(True)
        DirectCast(Sender, CPerProcedureList).Add(vCerca)
    End Sub

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli(False)
        End Get
    End Property

End Class
