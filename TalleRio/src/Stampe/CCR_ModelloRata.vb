''' <summary>
''' Le righe aggiuntive da stampare sui bollettini di una rata, con il titolo e il sottotitolo
''' mostrati all'utente e le sue scelte: applicarle a tutti i bollettini, continuare a usarle.
''' </summary>
Public Class CCR_ModelloRata
    Inherits CVirtualElement

    Private ReadOnly mRigheAggiuntive As New CPerCollection(GetType(CCR_ModelloRata_RigaAggiuntiva))

    Public Property Titolo As String = ""
    Public Property Sottotitolo As String = ""
    Public Property ApplicaRigheAggiuntiveATutti As Boolean
    Public Property ContinuaUsoRigheAggiuntive As Boolean

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Righe aggiuntive"
    End Sub

    Public ReadOnly Property RigheAggiuntive As CPerCollection
        Get
            Return mRigheAggiuntive
        End Get
    End Property

End Class
