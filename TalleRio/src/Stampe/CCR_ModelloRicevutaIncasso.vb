''' <summary>
''' I dati dei campi unione della ricevuta di un incasso (stampa su modulo personalizzato): il
''' pagamento, chi ha versato, l'esercizio e il condominio, la data e l'importo.
''' </summary>
Public Class CCR_ModelloRicevutaIncasso
    Inherits CVirtualElement

    ''' <summary>
    ''' Declares four link fields (payment, payer, financial year, condominium) and two value
    ''' fields. Data starts as "null" and Importo starts at 0 until Inizializza fills them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ricevuta di incasso"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "Pagamento", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Versante", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDate, 0, False, True, "null", Nothing, "Data", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo", Nothing, "")
    End Sub

    ''' <summary>
    ''' Data, Importo and the payment link are always taken from pPagamento. The payer and the
    ''' financial year are linked only when the payment has a registration, and the condominium only
    ''' when that registration's financial year is set. In every other case those links keep their
    ''' previous values.
    ''' </summary>
    Public Sub Inizializza(pPagamento As CRegistrazioneContabile_Pagamento)
        DirectCast(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = pPagamento
        getCampo("Data").AsDateTime = pPagamento.Data
        ' The currency field is written as a Double, so the payment amount goes through CDbl.
        getCampo("Importo").AsDouble = CDbl(pPagamento.Importo)
        Dim lReg As CRegistrazioneContabile = pPagamento.LinkRegistrazioneContabile
        If AssignedAndSet(lReg) Then
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = lReg.LinkAnagraficaIncasso
            DirectCast(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = lReg.LinkEsercizio
            If AssignedAndSet(lReg.LinkEsercizio) Then
                DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = lReg.LinkEsercizio.LinkCondominio
            End If
        End If
    End Sub

End Class
