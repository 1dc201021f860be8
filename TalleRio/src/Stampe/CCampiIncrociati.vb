''' <summary>
''' Costruisce i dati delle stampe a campi incrociati: crea i singoli dati e aggiunge le righe di
''' totale (per colonna, sommando e sottraendo tipi di righe) e la colonna dei totali (per riga).
''' </summary>
Public Class CCampiIncrociati

    ''' <summary>Prefisso che mette la colonna dei totali dopo le altre (o prima).</summary>
    Public Const ID_COLONNA_TOTALE_IN_FONDO As String = "~~~TOTALE"
    Public Const ID_COLONNA_TOTALE_IN_TESTA As String = "000TOTALE"

    Public Function CreaDettaglio(pTipoColonna As eTipoDettaglioCampoIncrociato, pTipoDettaglio As eTipoDettaglioCampoIncrociato, pImporto As Double,
                                  pTesto As String, pIdColonna As String, pDescrizioneColonna As String, pIdRiga As String, pDescrizioneRiga As String,
                                  pIncludiNeiTotaliDiRiga As Boolean, pIncludiNelTotaleDiColonna As Boolean,
                                  pIdSottoColonna As String, pDescrizioneSottoColonna As String,
                                  pUI As Object, pAnagrafica As Object, pCondominio As Object, pEdificio As Object, pScala As Object,
                                  pDecimali As Integer, pIdGruppo1 As String, pDescrizioneGruppo1 As String, pIdGruppo2 As String, pDescrizioneGruppo2 As String,
                                  pColore As eTipoColoreCI, pStile As Integer) As CStampaCampoIncrociato
        Dim r As New CStampaCampoIncrociato
        r.TipoColonna = CInt(pTipoColonna)
        r.TipoDettaglio = CInt(pTipoDettaglio)
        r.Importo = pImporto
        r.Testo = If(pTesto, "")
        r.IdColonna = If(pIdColonna, "")
        r.DescrizioneColonna = If(pDescrizioneColonna, "")
        r.IdRiga = If(pIdRiga, "")
        r.DescrizioneRiga = If(pDescrizioneRiga, "")
        r.IncludiNeiTotaliDiRiga = pIncludiNeiTotaliDiRiga
        r.IncludiNelTotaleDiColonna = pIncludiNelTotaleDiColonna
        r.IdSottoColonna = If(pIdSottoColonna, "")
        r.DescrizioneSottoColonna = If(pDescrizioneSottoColonna, "")
        r.LinkUI = pUI
        r.LinkAnagrafica = pAnagrafica
        r.LinkCondominio = pCondominio
        r.LinkEdificio = pEdificio
        r.LinkScala = pScala
        r.Decimali = pDecimali
        r.IdGruppo1 = If(pIdGruppo1, "")
        r.DescrizioneGruppo1 = If(pDescrizioneGruppo1, "")
        r.IdGruppo2 = If(pIdGruppo2, "")
        r.DescrizioneGruppo2 = If(pDescrizioneGruppo2, "")
        r.Colore = CInt(pColore)
        r.Stile = pStile
        Return r
    End Function

    ''' <summary>
    ''' Aggiunge a ogni colonna (e gruppo) una riga pTipoTotale con la somma dei dati dei tipi
    ''' pTipiDaSommare meno quella dei tipi pTipiDaSottrarre (solo i dati che rientrano nei totali
    ''' di riga). La riga aggiunta rientra a sua volta nei totali di riga e, con
    ''' pIncludiNelTotaleDiColonna, nella colonna dei totali.
    ''' </summary>
    Public Sub InserisciTotaleDiRiga(pLista As List(Of CStampaCampoIncrociato), pTipiDaSommare As List(Of eTipoDettaglioCampoIncrociato),
                                     pTipiDaSottrarre As List(Of eTipoDettaglioCampoIncrociato), pTipoTotale As eTipoDettaglioCampoIncrociato,
                                     pIdRiga As String, pDescrizioneRiga As String, pIdSottoColonna As String, pDescrizioneSottoColonna As String,
                                     pIncludiNelTotaleDiColonna As Boolean)
        Dim lTotali As New Dictionary(Of String, CStampaCampoIncrociato)
        Dim lOrdine As New List(Of String)

        For Each lDato As CStampaCampoIncrociato In pLista
            Dim lSegno As Integer = 0
            If pTipiDaSommare IsNot Nothing AndAlso pTipiDaSommare.Contains(CType(lDato.TipoDettaglio, eTipoDettaglioCampoIncrociato)) Then lSegno = 1
            If pTipiDaSottrarre IsNot Nothing AndAlso pTipiDaSottrarre.Contains(CType(lDato.TipoDettaglio, eTipoDettaglioCampoIncrociato)) Then lSegno = -1

            Dim lChiave As String = lDato.IdColonna & vbTab & lDato.IdGruppo1 & vbTab & lDato.IdGruppo2
            Dim lTot As CStampaCampoIncrociato = Nothing
            If Not lTotali.TryGetValue(lChiave, lTot) Then
                lTot = CreaDettaglio(CType(lDato.TipoColonna, eTipoDettaglioCampoIncrociato), pTipoTotale, 0, "", lDato.IdColonna, lDato.DescrizioneColonna,
                                     pIdRiga, pDescrizioneRiga, True, pIncludiNelTotaleDiColonna, pIdSottoColonna, pDescrizioneSottoColonna,
                                     lDato.LinkUI, lDato.LinkAnagrafica, lDato.LinkCondominio, lDato.LinkEdificio, lDato.LinkScala,
                                     lDato.Decimali, lDato.IdGruppo1, lDato.DescrizioneGruppo1, lDato.IdGruppo2, lDato.DescrizioneGruppo2, eTipoColoreCI.Nessuno, 0)
                lTotali.Add(lChiave, lTot)
                lOrdine.Add(lChiave)
            End If
            If lSegno <> 0 AndAlso lDato.IncludiNeiTotaliDiRiga Then lTot.Importo += lSegno * lDato.Importo
        Next

        For Each lChiave As String In lOrdine
            pLista.Add(lTotali(lChiave))
        Next
    End Sub

    ''' <summary>
    ''' Aggiunge la colonna pDescrizioneColonna con, per ogni riga (e, se chiesto, per gruppo e
    ''' sottocolonna), la somma dei dati che rientrano nel totale di colonna. La colonna va dopo le
    ''' altre con pInFondo, altrimenti prima.
    ''' </summary>
    Public Sub InserisciTotaliDiColonna(pLista As List(Of CStampaCampoIncrociato), pPerGruppo1 As Boolean, pPerGruppo2 As Boolean, pPerSottoColonna As Boolean,
                                        pDescrizioneColonna As String, pIncludiNeiTotaliDiRiga As Boolean, pInFondo As Boolean)
        Dim lTotali As New Dictionary(Of String, CStampaCampoIncrociato)
        Dim lOrdine As New List(Of String)
        Dim lIdColonna As String = If(pInFondo, ID_COLONNA_TOTALE_IN_FONDO, ID_COLONNA_TOTALE_IN_TESTA)

        For Each lDato As CStampaCampoIncrociato In pLista
            If Not lDato.IncludiNelTotaleDiColonna Then Continue For
            Dim lChiave As String = lDato.IdRiga
            If pPerGruppo1 Then lChiave &= vbTab & lDato.IdGruppo1
            If pPerGruppo2 Then lChiave &= vbTab & lDato.IdGruppo2
            If pPerSottoColonna Then lChiave &= vbTab & lDato.IdSottoColonna
            Dim lTot As CStampaCampoIncrociato = Nothing
            If Not lTotali.TryGetValue(lChiave, lTot) Then
                lTot = CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_TotaleColonna, CType(lDato.TipoDettaglio, eTipoDettaglioCampoIncrociato), 0, "",
                                     lIdColonna, pDescrizioneColonna, lDato.IdRiga, lDato.DescrizioneRiga, pIncludiNeiTotaliDiRiga, False,
                                     If(pPerSottoColonna, lDato.IdSottoColonna, ""), If(pPerSottoColonna, lDato.DescrizioneSottoColonna, ""),
                                     Nothing, Nothing, Nothing, Nothing, Nothing, lDato.Decimali,
                                     If(pPerGruppo1, lDato.IdGruppo1, ""), If(pPerGruppo1, lDato.DescrizioneGruppo1, ""),
                                     If(pPerGruppo2, lDato.IdGruppo2, ""), If(pPerGruppo2, lDato.DescrizioneGruppo2, ""), eTipoColoreCI.Nessuno, 0)
                lTotali.Add(lChiave, lTot)
                lOrdine.Add(lChiave)
            End If
            lTot.Importo += lDato.Importo
        Next

        For Each lChiave As String In lOrdine
            pLista.Add(lTotali(lChiave))
        Next
    End Sub

End Class
