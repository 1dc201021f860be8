''' <summary>
''' Legame fra un dettaglio e il suo elemento padre: il campo del figlio vale il campo del padre.
''' Si passa l'oggetto campo del padre, così il valore è letto quando serve (anche dopo
''' l'inserimento del padre).
''' </summary>
Public Class CPerJoin

    Public Property CampoFiglio As String
    Public Property CampoPadre As CField

    Public Sub New(vCampoFiglio As String, vCampoPadre As CField, Optional p3 As String = "", Optional p4 As String = "", Optional p5 As String = "")
        CampoFiglio = vCampoFiglio
        CampoPadre = vCampoPadre
    End Sub

    Public ReadOnly Property ValorePadre As Object
        Get
            If CampoPadre Is Nothing Then Return Nothing
            Return CampoPadre.FieldValue
        End Get
    End Property

End Class
