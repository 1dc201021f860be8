''' <summary>
''' Un beneficiario (fornitore) a cui comunicare la creazione di un bonifico.
''' </summary>
Public Class CFlussoPagamento_Comunicazione_Beneficiario
    Inherits CVirtualElement

    ''' <summary>
    ''' Three linker fields. Id_Comunicazione ties the beneficiary to its communication and has no
    ''' property in this class. Id_Anagrafica carries the caption "Beneficiario".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Comunicazione", PerFieldType.ftInteger, GetType(CFlussoPagamento_Comunicazione), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Beneficiario", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Disposizione10", PerFieldType.ftInteger, GetType(CDisposizione10), "", 0, True)
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return getCampo("Id_Anagrafica").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Anagrafica").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Like LinkAnagrafica, this goes through its Id field and keeps no member of its own.
    ''' </summary>
    Public Property LinkDisposizione10 As CDisposizione10
        Get
            Return getCampo("Id_Disposizione10").LinkedElement
        End Get
        Set(value As CDisposizione10)
            getCampo("Id_Disposizione10").LinkedElement = value
        End Set
    End Property

End Class
