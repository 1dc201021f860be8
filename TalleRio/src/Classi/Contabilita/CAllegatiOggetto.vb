''' <summary>The attachments of one object (LinkOggetto), to list, add and remove them.</summary>
Public Class CAllegatiOggetto
    Inherits CVirtualElement

    Private fOggetto As CPerElement
    ''' <summary>
    ''' A cache of the object's attachments; it is cleared whenever LinkOggetto changes.
    ''' </summary>
    Private fAllegati As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Allegati"
    End Sub

    Public Property LinkOggetto As CPerElement
        Get
            Return fOggetto
        End Get
        Set(value As CPerElement)
            fOggetto = value
            ' Clearing the cache makes the next read of Allegati reload the attachments for the
            ' new object.
            fAllegati = Nothing
        End Set
    End Property

    ''' <summary>The object's attachments, newest first.</summary>
    Public ReadOnly Property Allegati As CPerCollection
        Get
            ' Loaded once and then reused until LinkOggetto is set again.
            If fAllegati Is Nothing Then
                fAllegati = New CPerCollection(True, Me, MainDB)
                fAllegati.CaricaElementi(GetType(CAllegato))
                fAllegati.ListaOrdinamenti.Clear()
                If Assigned(fOggetto) Then
                    ' The object is matched by Id and by class name, the same pair that
                    ' CAllegato.LinkOggetto writes (value.GetType.Name).
                    fAllegati.ListaCondizioni.AggiungiFiltro("", "Id_Oggetto", " = ", fOggetto.Id)
                    fAllegati.ListaCondizioni.AggiungiFiltro("", "Classe_Elemento", " = ", MainDB.SqlString(fOggetto.GetType.Name))
                Else
                    ' With no object, filtering on Id = 0 still gives an empty collection that
                    ' attachments can be added to.
                    fAllegati.ListaCondizioni.AggiungiFiltro("", "Id", " = ", 0)
                End If
                fAllegati.ListaOrdinamenti.Add("Data Desc")
                fAllegati.Carica()
            End If
            Return fAllegati
        End Get
    End Property

    ''' <summary>A new attachment of the object, with description and date proposed from it.</summary>
    Public Function AggiungiAllegato(ByVal pPercorso As String) As CAllegato
        ' The attachment is added to the cached list, so it shows at once; it is not saved here.
        Dim lAllegato As CAllegato = Me.Allegati.AggiungiNuovo()
        lAllegato.LinkOggetto = fOggetto
        lAllegato.Percorso = pPercorso
        lAllegato.Descrizione = IO.Path.GetFileNameWithoutExtension(pPercorso)
        ' This runs after LinkOggetto is set, because the proposed date is read from that object.
        lAllegato.Data = lAllegato.ProponiDataDaOggettoCollegato()
        Return lAllegato
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If Assigned(fOggetto) Then Return "Allegati di " & fOggetto.NomeSingolo & " - " & fOggetto.CreaDescrizioneBreve()
        Return Me.NomeSingolo
    End Function
End Class
