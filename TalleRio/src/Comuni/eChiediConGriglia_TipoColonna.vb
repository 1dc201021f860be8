''' <summary>Kind of column of the input grid (text, date, check box, link or drop-down).</summary>
Public Enum eChiediConGriglia_TipoColonna
    Testo = 0
    Data
    CheckBox
    Link
    ComboBox
End Enum
