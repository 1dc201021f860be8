''' <summary>
''' Gruppo di avvisi PagoPA di un flusso CFlussoTelematicoPagoPA.
''' </summary>
Public Class CFlussoTelematicoPagoPA_Gruppo
    Inherits CFlussoTelematico_Gruppo

    ''' <summary>
    ''' Points the inherited Id_Flusso link field at CFlussoTelematicoPagoPA, so a group's flow is
    ''' loaded as a PagoPA flow.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ElencoCampi.getCampo("Id_Flusso").ClasseElemento = GetType(CFlussoTelematicoPagoPA)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Runs after the base setup, then makes the "Disposizioni" details of a PagoPA group hold
        ' CFlussoTelematicoPagoPA_Disposizione items, with auto-loading on.
        Dim vDett As CPerDetails = DirectCast(vSender, CPerCollDetails).TrovaDalNome("Disposizioni")
        vDett.ClasseElementi = GetType(CFlussoTelematicoPagoPA_Disposizione)
        vDett.AutoCaricamento = True
    End Sub

    ''' <summary>
    ''' Hides the base LinkFlusso with a PagoPA-typed view over the same Id_Flusso field, so both
    ''' properties read and write one link.
    ''' </summary>
    Public Shadows Property LinkFlusso As CFlussoTelematicoPagoPA
        Get
            Return MyBase.getCampo("Id_Flusso").LinkedElement
        End Get
        Set(value As CFlussoTelematicoPagoPA)
            MyBase.getCampo("Id_Flusso").LinkedElement = value
        End Set
    End Property

End Class
