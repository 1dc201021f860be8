''' <summary>Una riga dell'elenco delle schede lavori (CSchedeLavori.Dettagli).</summary>
Public Class CSchedeLavori_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Scheda lavoro"
        With Me.ElencoCampi
            ' This link is filled from the query's Id_Scheda_Lavoro column, or set by
            ' RichiamaModificaModale for a new row.
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CSchedaLavoro), "Scheda lavoro")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Data")
            .CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, -1, False, True, "", Nothing, "Condominio")
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftString, -1, False, True, "", Nothing, "Tipo")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            .CreaEAggiungiCampo("Data_Chiusura", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Chiusa il")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The description reads the row's own fields and does not open the linked work order.
        Return Txt_ConcatenaStringa(FormattaData(Me.getCampo("Data").AsDateTime), Me.getCampo("Descrizione").AsString, " - ")
    End Function

    ''' <summary>Apre la scheda lavoro della riga.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' A row with no linked work order does nothing when asked to open.
        If AssignedAndSet(Me.LinkSchedaLavoro) Then Me.LinkSchedaLavoro.RichiamaModifica(vSender, vCallerObject)
    End Sub

    ''' <summary>
    ''' Apre la scheda lavoro della riga in modo modale (una nuova, per una riga appena aggiunta
    ''' all'elenco) e ne riporta i dati nella riga; True se salvata.
    ''' </summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        Dim vScheda As CSchedaLavoro = Me.LinkSchedaLavoro
        ' A row without a work order, such as one just added to the list, opens a new work order.
        If Not AssignedAndSet(vScheda) Then vScheda = New CSchedaLavoro
        ' If the edit is cancelled, the row is left exactly as it was.
        If Not vScheda.RichiamaModificaModale(vSender, vCallerObject) Then Return False
        Me.LinkSchedaLavoro = vScheda
        Me.getCampo("Data").AsDateTime = vScheda.Data
        Me.getCampo("Descrizione").AsString = vScheda.Descrizione
        Me.getCampo("Data_Chiusura").AsDateTime = vScheda.DataChiusura
        ' Code and type are overwritten only when linked. If a work order loses its condominium or
        ' type, the row keeps the text it already held.
        If AssignedAndSet(vScheda.LinkCondominio) Then Me.getCampo("Codice_Condominio").AsString = vScheda.LinkCondominio.Codice
        If AssignedAndSet(vScheda.LinkTipo) Then Me.getCampo("Tipo").AsString = vScheda.LinkTipo.Descrizione
        Return True
    End Function

    Public Property LinkSchedaLavoro As CSchedaLavoro
        Get
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement = value
        End Set
    End Property
End Class
