''' <summary>
''' Documenti creati dal programma (per esempio dai movimenti di una rendicontazione bancaria) da registrare come spese con le regole delle fatture telematiche.
''' </summary>
Public Class CFattureTelematiche_RegistrazioniManuali
    Inherits CGestoreFattureTelematiche

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Registrazioni_Manuali
    End Sub

End Class
