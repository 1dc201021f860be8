''' <summary>
''' One link kept by the controller between the interface and the data: a form, or a control
''' (a list item, a combo item, a grid cell), and the object it shows (an element, a collection,
''' a field). It also remembers who opened the form (CreaForm's caller, calling control, calling
''' form and caller object), which TrovaCaller, TrovaParentDelChiamante, TrovaFormChiamante and
''' TrovaMappaInterfaccia read back.
''' </summary>
Public Class CInterfaceMap

    ''' <summary>The form, control, list item or cell that shows Oggetto.</summary>
    Public Property ControlloGestito As Object
    ''' <summary>The element, collection or field shown.</summary>
    Public Property Oggetto As Object
    ''' <summary>The form holding ControlloGestito.</summary>
    Public Property Maschera As Form
    ''' <summary>The object that asked to open the form (CreaForm's second argument).</summary>
    Public Property Chiamante As Object
    ''' <summary>The control that asked to open the form (a button, or a grid button cell).</summary>
    Public Property ControlloChiamante As Object
    ''' <summary>The form from which the form was opened.</summary>
    Public Property FormChiamante As Form
    ''' <summary>The object on whose behalf the form was opened (CreaForm's seventh argument).</summary>
    Public Property OggettoChiamante As Object
    ''' <summary>For a list or combo bound by its Tag: the element whose detail or property (NomeDaTag) it shows.</summary>
    Public Property Proprietario As Object
    ''' <summary>For a list or combo bound by its Tag: the name of the detail or property shown, read again at each refresh.</summary>
    Public Property NomeDaTag As String = ""

    Public Sub New()
    End Sub

    Public Sub New(pControlloGestito As Object, pOggetto As Object, pMaschera As Form)
        ControlloGestito = pControlloGestito
        Oggetto = pOggetto
        Maschera = pMaschera
    End Sub

    ''' <summary>The text of the object in a list or combo.</summary>
    Public Overrides Function ToString() As String
        If TypeOf Oggetto Is CPerElement Then
            Dim vDescr As String = CType(Oggetto, CPerElement).CreaDescrizioneBreve(False)
            If vDescr = "" Then vDescr = CType(Oggetto, CPerElement).CreaDescrizioneLunga(False)
            Return vDescr
        ElseIf Oggetto IsNot Nothing Then
            Return Oggetto.ToString()
        End If
        Return ""
    End Function

End Class
