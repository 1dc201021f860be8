Imports System.Windows.Forms

''' <summary>
''' Faults seen while walking the jobs as a new user, outside the items of the other parts: the owners' quotas imported into
''' a saved year from its editor, and a person's new bank account made from an IBAN.
''' </summary>
<Collection("Archivio")>
Public Class AnomalieResidueTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' Archivi > Esercizi, a saved year with no quotas opened in its editor: "Importa Quote Persona" gives each owner of
    ''' the condominium's units a quota of the year.
    ''' </summary>
    <Fact>
    Public Sub ImportaQuotePersonaSuUnEsercizioGiaSalvatoDaiNominativiDelleUnità()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("Q" & StrumentiTests.Unico(), 2026, 1000)
        MainDB.EseguiNonQuery("DELETE FROM QuotePersona WHERE Id_Esercizio = @p0", c.Esercizio.Id)
        MainGarbage.Rimuovi()

        Dim lElenco As New CPerCollection(True)
        lElenco.CaricaElementi(GetType(CEsercizio), "Elenco Esercizi")
        lElenco.Carica()
        Dim lEsercizio As CEsercizio = lElenco.TrovaConId(c.Esercizio.Id)
        Dim lForm As Form = CType(MainController.CreaForm(lEsercizio, vModale:=False), Form)
        Try
            Assert.Equal(0, lEsercizio.QuotePersona.Validi(True).Count)
            ' The button's procedure, with the editor as sender (its grids are refreshed afterwards).
            EsercizioTests.ChiudendoIMessaggi(Sub() lEsercizio.ImportaQuotePersona(lForm))
            Assert.Equal({c.Rossi.LinkAnagrafica.Id, c.Bianchi.LinkAnagrafica.Id},
                         lEsercizio.QuotePersona.Validi(True).Cast(Of CQuotaPersona).Select(Function(q) q.LinkAnagrafica.Id).OrderBy(Function(i) i).ToArray())
        Finally
            CType(lForm, frmEditorGenerico).ChiusuraConfermata = True
            lForm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A person's new bank account from its IBAN (as the CSV import of people and the e-invoice import give it): the
    ''' account is saved with the person and the person's bridge keeps it, not link 0.
    ''' </summary>
    <Fact>
    Public Sub IlNuovoContoDellaPersonaDaIBANSiSalvaColSuoPonte()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .RagioneSociale = "Verdi Luca " & StrumentiTests.Unico()}
        Dim lEsito As SqlRisultato
        Dim lMessaggi = EsercizioTests.ChiudendoIMessaggi(
            Sub()
                Dim lConto As CContoCorrente = CC_CreaNuovoDaIBAN("IT60X0542811101000000123456", lPersona.RagioneSociale, Nothing)
                CType(lPersona.PontiContiCorrenti.AggiungiNuovo(), CPonteAnagraficaConto).LinkConto = lConto
                lEsito = lPersona.Persisti(True, False)
            End Sub)

        Assert.True(SqlRisultato.srOk = lEsito, String.Join("; ", lMessaggi))

        Assert.Equal(1, StrumentiTests.Conta("SELECT COUNT(*) FROM PontiAnagraficheConti p JOIN ContiCorrenti c ON c.Id = p.Id_Conto " &
                                             "WHERE p.Id_Anagrafica = @p0 AND c.IBAN = 'IT60X0542811101000000123456'", lPersona.Id))
    End Sub

End Class
