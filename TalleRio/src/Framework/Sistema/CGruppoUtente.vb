''' <summary>
''' A group of users (table GruppiUtenti). Its members hold the group's rights; a group of
''' administrators holds them all.
''' </summary>
Public Class CGruppoUtente
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "GruppiUtenti"
        Me.DescrizioneTabella = "Gruppi Utenti"
        Me.NomeSingolo = "Gruppo Utenti"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, MainDB.MaxStringLength, False, False, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        ' New groups start as non-administrators ("N"); setting it to True makes IsDirittoAttivo
        ' grant every right regardless of Diritti.
        Me.ElencoCampi.CreaEAggiungiCampo("Amministratori", PerFieldType.ftStrBool, 1, False, True, "N")
        ' Holds the eDirittiUtente names joined by ";", as AggiornaDiritto writes them, for
        ' example "Gestione_Utenti".
        Me.ElencoCampi.CreaEAggiungiCampo("Diritti", PerFieldType.ftString, -1, False, True, "")
    End Sub

    Public Property Nome As String
        Get
            Return Me.getCampo("Nome").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Amministratori As Boolean
        Get
            Return Me.getCampo("Amministratori").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Amministratori").AsBoolean = value
        End Set
    End Property

    Public Function IsDirittoAttivo(pDiritto As eDirittiUtente) As Boolean
        If Me.Amministratori Then Return True
        ' Rights are matched by their enum name, not their number, so renaming an eDirittiUtente
        ' member drops it from every stored list. Empty pieces from a blank column or a trailing
        ' ";" never equal a name, so they do no harm here.
        Return Me.getCampo("Diritti").AsString.Split(";"c).Contains(pDiritto.ToString())
    End Function

    Public Sub AggiornaDiritto(pDiritto As eDirittiUtente, pAttivo As Boolean)
        ' Empty entries are dropped so a blank column gives an empty list instead of one empty
        ' name, which would otherwise be written back as a leading ";".
        Dim vLista As List(Of String) = Me.getCampo("Diritti").AsString.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        Dim vNome As String = pDiritto.ToString()
        ' Exits without touching the column when the right is already in the wanted state, for
        ' example granting B on "A;B" or revoking C; this also keeps a name from being added
        ' twice.
        If pAttivo = vLista.Contains(vNome) Then Exit Sub
        If pAttivo Then vLista.Add(vNome) Else vLista.Remove(vNome)
        Me.getCampo("Diritti").AsString = String.Join(";", vLista)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.Nome
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.Nome, Me.Descrizione, " - ")
    End Function

End Class
