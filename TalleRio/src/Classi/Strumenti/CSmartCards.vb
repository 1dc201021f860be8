''' <summary>
''' The settings of the smartcards (digital signature / CNS) of this workstation, kept as system parameters: the
''' PKCS#11 library of the card, the reader in use and the signing program that makes the ".p7m" files.
''' </summary>
Public Class CSmartCards
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Smartcard"
        ElencoCampi.CreaEAggiungiCampo("libreria_pkcs11", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("lettore", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("programma_firma", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("argomenti_firma", PerFieldType.ftString, MainDB.MaxStringLength, False, True, """{0}""")
        Me.Carica()
    End Sub

    ''' <summary>One set of settings a workstation.</summary>
    Public Overrides Function GetValoreChiave() As String
        Return "SmartCards_" & MainController.GetComputerName
    End Function

    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

    Public Property LibreriaPKCS11 As String
        Get
            Return getCampo("libreria_pkcs11").AsString
        End Get
        Set(value As String)
            getCampo("libreria_pkcs11").AsString = value
        End Set
    End Property

    Public Property Lettore As String
        Get
            Return getCampo("lettore").AsString
        End Get
        Set(value As String)
            getCampo("lettore").AsString = value
        End Set
    End Property

    Public Property ProgrammaFirma As String
        Get
            Return getCampo("programma_firma").AsString
        End Get
        Set(value As String)
            getCampo("programma_firma").AsString = value
        End Set
    End Property

    ''' <summary>Arguments of the signing program; {0} is the file to sign.</summary>
    Public Property ArgomentiFirma As String
        Get
            Return getCampo("argomenti_firma").AsString
        End Get
        Set(value As String)
            getCampo("argomenti_firma").AsString = value
        End Set
    End Property

End Class
