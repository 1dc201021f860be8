Imports System.Windows.Forms

''' <summary>
''' Each form whose designer reads its own resources is built without a missing-resource error.
''' </summary>
Public Class FormRisorseTests

    ''' <summary>
    ''' xUnit runs this method once for each form type listed below, passing that type in as tipo.
    ''' </summary>
    <Theory>
    <InlineData(GetType(frmCRPrint_Esporta))>
    <InlineData(GetType(frmFattura))>
    <InlineData(GetType(frmFiscali_ImpostazioniGlobali))>
    <InlineData(GetType(frmGecoonline_DatiRicevuti))>
    <InlineData(GetType(frmIncassoRateBarcode))>
    <InlineData(GetType(frmMAV_Teste))>
    <InlineData(GetType(frmMultidialogo_BPP))>
    <InlineData(GetType(frmMultidialogo_InviaFlusso))>
    <InlineData(GetType(frmOS_RicevutaVersamento))>
    <InlineData(GetType(frmOS_RiepilogoSituazionePersonale))>
    <InlineData(GetType(frmOS_SchedaPersonaleRendiconto))>
    <InlineData(GetType(frmPonteQuotaUI))>
    <InlineData(GetType(frmUnitàImmobiliari))>
    Public Sub LaFormSiApreConLeSueRisorse(tipo As Type)
        ' The form is built through its public parameterless constructor; any exception it throws
        ' reaches the test wrapped in a TargetInvocationException and fails that case. Using
        ' disposes the form afterwards.
        Using f As Form = CType(Activator.CreateInstance(tipo), Form)
            ' At least one control shows that construction went past building the form's contents.
            Assert.True(f.Controls.Count > 0)
        End Using
    End Sub

End Class
