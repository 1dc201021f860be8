''' <summary>
''' Holds a fixed set of general-purpose values on a CVirtualElement: an object id, two integers, a
''' description, a date, a free text and a currency amount. Each value is declared as a field in the
''' constructor and exposed through a property that reads and writes that field by name via
''' getCampo.
''' </summary>
Public Class CIdOggetto
  Inherits CVirtualElement

  Public Sub New()


    Me.ElencoCampi.CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, False, 0)
    Me.ElencoCampi.CreaEAggiungiCampo("Intero1", PerFieldType.ftInteger, 0, False, False, 0)
    Me.ElencoCampi.CreaEAggiungiCampo("Intero2", PerFieldType.ftInteger, 0, False, False, 0)
    ' Descrizione and Testo1 are created with size -1, unlike the fixed 255 used for names
    ' elsewhere.
    Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
    Me.ElencoCampi.CreaEAggiungiCampo("Data1", PerFieldType.ftDateTime, 0, False, True, Nothing)
    Me.ElencoCampi.CreaEAggiungiCampo("Testo1", PerFieldType.ftString, -1, False, True, "")
    Me.ElencoCampi.CreaEAggiungiCampo("Importo1", PerFieldType.ftCurrency, 0, False, True, 0)

  End Sub

  Public Property Importo1 As Decimal
    Get
      ' This getter goes through GetControlValueValido(True, False), while the other getters read
      ' their typed accessors directly.
      Return Me.getCampo("Importo1").GetControlValueValido(True, False)
    End Get
    Set(value As Decimal)
      Me.getCampo("Importo1").AsCurrency = value
    End Set
  End Property

  Public Property Data1 As Date
    Get
      Return Me.getCampo("Data1").AsDateTime
    End Get
    Set(value As Date)
      Me.getCampo("Data1").AsDateTime = value
    End Set
  End Property

  ''' <summary>
  ''' The field is declared ftInteger but is read and written through AsDouble, so callers work with
  ''' a Double.
  ''' </summary>
  Public Property Id_Oggetto As Double
    Get
      Return Me.getCampo("Id_Oggetto").AsDouble
    End Get
    Set(value As Double)
      Me.getCampo("Id_Oggetto").AsDouble = value
    End Set
  End Property

  Public Property Intero1 As Integer
    Get
      Return Me.getCampo("Intero1").AsInteger
    End Get
    Set(value As Integer)
      Me.getCampo("Intero1").AsInteger = value
    End Set
  End Property

  Public Property Intero2 As Integer
    Get
      Return Me.getCampo("Intero2").AsInteger
    End Get
    Set(value As Integer)
      Me.getCampo("Intero2").AsInteger = value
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

  Public Property Testo1 As String
    Get
      Return Me.getCampo("Testo1").AsString
    End Get
    Set(value As String)
      Me.getCampo("Testo1").AsString = value
    End Set
  End Property

End Class
