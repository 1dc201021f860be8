Namespace Global.TalleRio

    ''' <summary>
    ''' The alignment of a paragraph of a SmartBox: the three of a rich text box and Justify, the
    ''' text spread to both margins. It is TalleRio's own type (frmtest uses it unqualified).
    ''' </summary>
    Public Enum TextAlign
        Left = 1
        Right = 2
        Center = 3
        Justify = 4
    End Enum

End Namespace
