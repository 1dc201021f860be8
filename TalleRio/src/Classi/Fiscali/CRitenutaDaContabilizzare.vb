''' <summary>
''' A supplier invoice with withholding tax, paid (in whole or in part), whose withholding has not
''' been booked yet (no withholding registration points to it). The rows come from the view
''' RitenuteDaContabilizzare, made on first use; Contabilizza books the withholding.
''' </summary>
Public Class CRitenutaDaContabilizzare
    Inherits CVirtualElement

    Private Shared mVistaCreata As Boolean

    Public Sub New()
        MyBase.New()
        NomeTabella = "RitenuteDaContabilizzare"
        NomeSingolo = "Ritenuta da contabilizzare"
        DescrizioneTabella = "Ritenute da contabilizzare"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFattura), "Fattura", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data fattura", Nothing, "")
            .CreaEAggiungiCampo("Numero_Fattura", PerFieldType.ftString, 50, False, True, "", Nothing, "Numero", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Ritenuta", Nothing, "")
            .CreaEAggiungiCampo("Pagato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Netto pagato", Nothing, "")
            .CreaEAggiungiCampo("Data_Ultimo_Pagamento", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Ultimo pagamento", Nothing, "")
        End With
        CreaVista()
    End Sub

    ''' <summary>
    ''' The view of the invoices with withholding whose withholding is not booked and that have
    ''' payments. Made once per run, when the database is open.
    ''' </summary>
    Public Shared Sub CreaVista()
        If mVistaCreata OrElse Not gProgrammaInizializzato Then Exit Sub
        Try
            MainDB.EseguiSqlConParametri(
                "CREATE OR REPLACE VIEW ritenutedacontabilizzare AS" &
                " SELECT f.id, f.posizione, f.sys_short_desc, f.sys_long_desc, f.sysutils, f.master_guid, f.data_agg, f.time_agg," &
                " f.id AS id_fattura, f.id_anagrafica, e.id_condominio, f.id_registrazione_contabile, f.data, f.numero_fattura," &
                " f.ritenuta_acc_calc AS ritenuta, p.pagato, p.data_ultimo_pagamento" &
                " FROM fatture f JOIN registrazionicontabili r ON r.id = f.id_registrazione_contabile" &
                " JOIN esercizi e ON e.id = r.id_esercizio" &
                " JOIN (SELECT id_registrazione_contabile, SUM(importo) AS pagato, MAX(data) AS data_ultimo_pagamento" &
                "       FROM registrazionicontabilipagamenti GROUP BY id_registrazione_contabile) p ON p.id_registrazione_contabile = r.id" &
                " WHERE f.ritenuta_acc_calc <> 0 AND COALESCE(f.ignora_versamento_ra, 'N') <> 'S'" &
                " AND NOT EXISTS (SELECT 1 FROM registrazionicontabili ra WHERE ra.id_fattura_ritenuta_acconto = f.id AND COALESCE(ra.tipo_ritenuta_acconto, 0) = 0)")
            mVistaCreata = True
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Vista delle ritenute da contabilizzare", ex.Message, ex.StackTrace, ex)
        End Try
    End Sub

    Public Property LinkFattura As CFattura
        Get
            Return DirectCast(getCampo("Id_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattura)
            DirectCast(getCampo("Id_Fattura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Ritenuta As Decimal
        Get
            Return getCampo("Ritenuta").AsCurrency
        End Get
    End Property

    Public ReadOnly Property Pagato As Decimal
        Get
            Return getCampo("Pagato").AsCurrency
        End Get
    End Property

    ''' <summary>
    ''' The withholding to book: all of it once the net is paid, else in proportion to the part
    ''' paid.
    ''' </summary>
    Public Function GetRitenutaDaContabilizzare() As Decimal
        Return CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(Ritenuta, LinkFattura.Netto, Pagato)
    End Function

    ''' <summary>
    ''' Books the withholding: a withholding registration on the invoice's registration, dated the
    ''' last payment, for the amount due on what was paid. False when it could not be saved.
    ''' </summary>
    Public Function Contabilizza() As Boolean
        Dim lRegFattura As CRegistrazioneContabile = DirectCast(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        If Not AssignedAndSet(lRegFattura) Then Return False
        Dim lData As Date = getCampo("Data_Ultimo_Pagamento").AsDateTime
        Dim lReg As CRegistrazioneContabile = lRegFattura.InizializzaRegistrazioneConRitenutaAcconto(lRegFattura, eTipoRitenutaAcconto.eTRA_Ritenuta, GetRitenutaDaContabilizzare(), lData)
        Return lReg.Persisti(True, True) = SqlRisultato.srOk
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lRit As String = "Fatt. " & getCampo("Numero_Fattura").AsString & " del " & FormattaData(getCampo("Data").AsDateTime, eTipoFormatoData.eTFD_Italiano)
        Return lRit & " - ritenuta " & FormattaValuta(Ritenuta, True)
    End Function
End Class
