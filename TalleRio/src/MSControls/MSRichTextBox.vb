''' <summary>
''' The rich text box of the program's windows, where free texts (causali, notes) are written.
''' </summary>
Public Class MSRichTextBox
    Inherits RichTextBox
End Class
