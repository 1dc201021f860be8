''' <summary>
''' The program's staged installation (CMSInstaller.DoCompletaInstallazione, then EseguiInstallazioneAFasi) creates the
''' archive on an empty server and builds every class's table with its Seq table.
''' </summary>
<Collection("Archivio")>
Public Class InstallazioneTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    <Fact>
    Public Sub LInstallazioneCreaLArchivioELeTabelleDelleClassi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione & vbCrLf & fArchivio.TestoLog())
        Assert.Equal(ArchivioDiProva.NOME_ARCHIVIO, MainDB.DBName)
        Assert.True(PostgresModelDB().EsisteDatabase(ArchivioDiProva.NOME_ARCHIVIO))

        For Each lNomeTabella As String In {"Esercizi", "AnagraficaAmministratori", "RegoleDiRipartizione", "RegoleDiRipartizioneDettagli",
                                            "TabelleMillesimali", "Utenti", "Catalogo", "Parametri"}
            Assert.True(MainDB.EsisteTabella(lNomeTabella), lNomeTabella)
            Assert.True(MainDB.EsisteTabella("Seq" & lNomeTabella), "Seq" & lNomeTabella)
        Next
        Dim lColonne As String = MainDB.LeggiDaSqlConParametri("SELECT string_agg(column_name, ',' ORDER BY column_name) FROM information_schema.columns " &
                                                                "WHERE table_schema = 'public' AND table_name = @p0", "regolediripartizione")
        For Each lColonna As String In {"id", "id_esercizio", "nome", "codice_flusso", "id_contatore", "master_guid"}
            Assert.Contains(lColonna, lColonne.Split(","c))
        Next
        ' The slip origins the flows and the slip print find by code.
        For Each lOrigine As eOrigineBollettinoTelematico In {eOrigineBollettinoTelematico.MAV, eOrigineBollettinoTelematico.Freccia, eOrigineBollettinoTelematico.ProspettoRateTriplo}
            Assert.True(MainGestoreFlussiTelematici.GetCatalogoOrigine(lOrigine) IsNot Nothing, lOrigine.ToString)
        Next
        ' The connection the installer used is the one of the ini, and the archive was marked as just created.
        Assert.True(MainInstaller.DBAppenaCreato)
        Assert.Equal("localhost", MainDB.DbPath)
    End Sub

    <Fact>
    Public Sub ITipiDiPagamentoCheLePatchCreanoPerCodiceERinominanoSiTrovanoColCodiceFinale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' In the installer's order: RID by its code, cash/cheque/transfer/MAV/slip renamed to MP codes, the credit transfer
        ' by its code, the MP short descriptions, then the credit transfer renamed.
        mMSPatch.PatchAggiungiDatiCatalogoPagamento_RID(Nothing, Nothing)
        mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica(Nothing, Nothing)
        mMSPatch.PatchAggiungTipoPagamento_CessioneDelCredito(Nothing, Nothing)
        mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica1(Nothing, Nothing)
        mMSPatch.PatchModificaTipoPagamentoCessioneCreditoSconto(Nothing, Nothing)
        For Each lValore As String In {"MP01", "MP05", "MP09", "MP13", "MP19", "CES_SCO"}
            Assert.True(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", lValore) IsNot Nothing, lValore)
        Next
        Assert.Equal("MP19", CType(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP19"), CCatalogo).DescrizioneBreve)
    End Sub

    <Fact>
    Public Sub UnNuovoAvvioDopoLaPatchCheRinominaITipiDiPagamentoNonRicreaVociDiCatalogo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The e-invoice patch as the installer's patch list runs it (and records it), then the installation started again.
        mMSPatch.EseguiPatch(Nothing, Nothing, Nothing, Nothing, True, False, AddressOf mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica, "Tipo pagamento per fattura elettronica", "Installer", "Catalogo", "Tipo pagamenti")
        Dim lUltimoId As String = MainDB.LeggiDaSqlConParametri("Select Max(Id) From Catalogo")
        MainDB.CollezioniGlobali.Clear() ' a new start is a new process: no global list loaded yet
        Assert.True(fArchivio.Installa(), MainInstaller.UltimoMessaggio)
        Assert.Equal("", MainDB.LeggiDaSqlConParametri("Select string_agg(Valore || ' ' || Descrizione, ', ') From Catalogo Where Id > @p0", CLng(lUltimoId)))
    End Sub

    <Fact>
    Public Sub ICombiDelSessoDelleAssembleeEDelleSchedeLavoroDiUnArchivioNuovoOffronoIloroTipi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' What each link field's combo offers (its list of choices), on the archive just installed.
        For Each lCampo As Tuple(Of CPerElement, String) In {Tuple.Create(Of CPerElement, String)(New CAnagrafica, "Id_Sesso"),
                                                              Tuple.Create(Of CPerElement, String)(New CAssemblea, "Id_Tipo"),
                                                              Tuple.Create(Of CPerElement, String)(New CVerbale, "Id_Tipo"),
                                                              Tuple.Create(Of CPerElement, String)(New CVotazioneVerbale, "Id_Tipo"),
                                                              Tuple.Create(Of CPerElement, String)(New CSchedaLavoro, "Id_Priorita"),
                                                              Tuple.Create(Of CPerElement, String)(New CSchedaLavoro, "Id_Esito")}
            Dim lScelte As CPerCollection = CType(lCampo.Item1.getCampo(lCampo.Item2), CPerLinkField).ScegliDaCollection
            Assert.True(lScelte.Count > 0, lCampo.Item1.GetType.Name & "." & lCampo.Item2)
        Next
        ' The sex is read by its value (eSesso) by the tax code and the fiscal forms.
        Assert.Equal("Femmina", CType(Catalogo_GetCollSesso().TrovaIlPrimoDalValoreDelCampo("Valore", eSesso.Femmina), CCatalogo).Descrizione)
    End Sub

    ''' <summary>
    ''' The patch that puts class names into the operation log, on a log (as older archives have) whose row for a table no
    ''' longer known holds a one-word operation: it ends with True and leaves that row as it is.
    ''' </summary>
    <Fact>
    Public Sub LaPatchDelRegistroLogConUnOperazioneDiUnaParolaFinisce()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        MainDB.EseguiNonQuery("CREATE TABLE registrolog (tabella varchar(100), operazione varchar(255))")
        Try
            MainDB.EseguiNonQuery("INSERT INTO registrolog (tabella, operazione) VALUES (@p0, @p1)", "tabellasoppressa", "Accesso")
            Assert.True(mMSPatch.PatchCorreggiNomeTabellaInLogOperazioni(Nothing, Nothing))
            Assert.Equal("tabellasoppressa", MainDB.LeggiDaSqlConParametri("Select tabella From registrolog"))
        Finally
            MainDB.EseguiNonQuery("DROP TABLE registrolog")
        End Try
    End Sub

    <Fact>
    Public Sub LaPatchDeiCodiciCLPC2018RiesceSuUnArchivioSenzaLaVoceD()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The archive just installed has never had the D intervention type.
        Assert.True(mMSPatch.PatchAggiungiTipoInterventoCLPC_2018(Nothing, Nothing))
        Assert.True(MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "Q") IsNot Nothing)
    End Sub

    <Fact>
    Public Sub LaPatchDelSaldoSezioneRicreaLaColonnaEChiudeLaTransazione()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Assert.True(mMSPatch.PatchSuSaldoSezione(Nothing, Nothing))
        Assert.False(MainDB.InTransazione)
        Assert.Equal("1", MainDB.LeggiDaSqlConParametri("Select count(*) From information_schema.columns Where table_name = @p0 And column_name = @p1", "disposizione402f24", "saldo_sezione"))
    End Sub

    <Fact>
    Public Sub LaPatchDeiDettagliDiRendicontoNegliIncassiSenzaNullaDaEliminareRiesce()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Run twice: the second run finds nothing to delete. What the first deletes of other tests' entries is rolled back.
        MainDB.IniziaTransazione(Me)
        Try
            Assert.True(mMSPatch.PatchEliminaDettagliRendicontoInIncassi(Nothing, Nothing))
            Assert.True(mMSPatch.PatchEliminaDettagliRendicontoInIncassi(Nothing, Nothing))
        Finally
            MainDB.AnnullaTransazione()
        End Try
    End Sub
End Class
