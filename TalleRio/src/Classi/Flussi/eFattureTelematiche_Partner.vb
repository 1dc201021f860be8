''' <summary>
''' Partner (servizio) da cui arrivano le fatture telematiche.
''' </summary>
Public Enum eFattureTelematiche_Partner
    Non_Definito = 0
    Fatturazione_Elettronica = 1
    Documenti_Postali = 2
    Multifatture_By_Multidialogo = 3
    CAF_Pagamenti_F24 = 4
    Registrazioni_Manuali = 5
    ADE = 6
    Gecoonline = 7
    Gorla_Energia = 8
    Italia_Power = 9
    MBS = 10
    Vari = 11
End Enum
