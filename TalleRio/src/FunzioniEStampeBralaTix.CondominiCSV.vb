' Reads a semicolon-separated file of condominiums, creates a record for each new fiscal code, and
' reports the result of every row in one message window. The import reads the lines in order and
' skips the header line. It looks each row up by fiscal code in MainDB and saves only rows that
' are not already stored. It stops early once the licence limit for new condominiums is reached.
' The module also finds or creates a shared "CASSA CSV" bank branch, attaches a cash account for
' it to a condominium, and offers readers that turn CSV text into decimals or dates with a
' fallback value.
Imports System.Data.SqlClient
Imports System.IO
Imports ADODB
Imports TalleRio.TipoEventoStoricoVisita
Imports System.Net.Sockets
Imports System.Net.Mail
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml


Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Returns False only when the file reads as empty, after showing an alert. Otherwise it
    ''' returns True even if every row was rejected, since row outcomes go into the message list.
    ''' </summary>
    Function CSV_ImportaCondomini(pPercorsoFile As String, pAmministratore As CAmministratore, Optional pMostraProgresso As Boolean = True)

        Dim oListaMsg As New List(Of CMessaggio), olfrmMessaggio As frmMessaggio, sRiga As String, oCondominio As CCondominio, olfrmProgressBar As frmProgressBar, sCodice As String, iIstanzeAggiunte As Integer
        Dim sCampi() As String, msg As CMessaggio, iCnt As Integer, sMsg As String, oTipoCondominio As CCatalogo
        ' The catalogue entry with value COND is looked up once and used as the type of every
        ' condominium created below.
        oTipoCondominio = DirectCast(MainDB.TrovaCollezioneGlobale("TipiDicitura").TrovaIlPrimoDalValoreDelCampo("Valore", "COND", False), CCatalogo)
        sRiga = FILE_ReadAllText(pPercorsoFile)
        If sRiga <> "" Then
            'tolgo solo il primo giro che sono titoli
            Dim sRighe() As String = sRiga.Split(vbCrLf)
            ' sRigheOk becomes the line count without a blank trailing line. Four pieces with an
            ' empty last one give UBound 3, which stays 3; three pieces with a filled last one
            ' give UBound 2, which becomes 3. Either way the loop reads indexes 1 and 2, and the
            ' header at index 0 is never read.
            Dim sRigheOk As Integer = UBound(sRighe)
            If sRighe(sRigheOk).Trim <> "" Then sRigheOk += 1
            iIstanzeAggiunte = 0
            ' Files of five lines or fewer, header included, are imported without the progress
            ' window.
            If sRigheOk <= 5 Then
                pMostraProgresso = False
            End If

            If pMostraProgresso Then
                olfrmProgressBar = New frmProgressBar()
                olfrmProgressBar.Inizializza(0, sRigheOk, Nothing)
                olfrmProgressBar.Show()

                olfrmProgressBar.Aggiorna(0, "Importazione dati", "Condomini...")
            End If

            ' The Finally closes the progress window even when a row throws.
            Try
            For iCnt = 1 To sRigheOk - 1
                sRiga = sRighe(iCnt)
                sCampi = CSV_FixCaratteriNonValidi(sRiga).Split(";")
                'torna i campi nel seguente ordine nel file CSV: 0: idted, - 1: descrizione - 2: cf - 3: indirizzo - 4: civico - 5: cap - 6: comune - 7: (prov attuale) - 8: prov
                If sCampi(2).Trim <> "" Then

                    ' An existing condominium with the same fiscal code is left untouched and only
                    ' reported.
                    oCondominio = DirectCast(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", sCampi(2).Trim, False, True, False), CCondominio)
                    If oCondominio Is Nothing Then
                        oCondominio = New CCondominio

                        'verifica che non sia stata raggiunta la quota massima di istanze
                        If oCondominio.LimiteIstanzeSuperato(MainDB) Then
                            sMsg = "Questa licenza non permette la creazione di ulteriori condomini: contattare il rivenditore del programma!"
                            msg = New CMessaggio(My.Resources.Lvw_Warning16, sMsg)
                            msg.Gruppo = "Errori"
                            oListaMsg.Add(msg)
                            Exit For
                        End If

                        oCondominio.CodiceFiscale = sCampi(2).Trim
                        ' When field 0 is blank, the fiscal code doubles as the code.
                        sCodice = sCampi(0).Trim
                        If sCodice <> "" Then
                            oCondominio.Codice = sCodice
                        Else
                            oCondominio.Codice = oCondominio.CodiceFiscale
                        End If

                        oCondominio.Nome = sCampi(1).Trim


                        'valori di default
                        oCondominio.DataCostituzione = #1/1/2000#
                        oCondominio.LinkTipo = oTipoCondominio
                        oCondominio.LinkAnagraficaStudio = MainInstaller.AnagraficaStudio
                        oCondominio.LinkRappresentanteFiscale = pAmministratore

                        'di solito ce n'è solo uno...
                        With DirectCast(oCondominio.Indirizzi(0), CIndirizzo)
                            .Indirizzo = sCampi(3).Trim
                            .NumeroCivico = sCampi(4).Trim
                            .CAP = sCampi(5).Trim
                            .Comune = sCampi(6).Trim
                            .Provincia = sCampi(7).Trim
                        End With

                        'aggiungo un edificio e una scala per essere sicuro che non vada totalmente in tilt lo script
                        With DirectCast(oCondominio.Edifici.AggiungiNuovo(Nothing, -1, Nothing, True), CEdificio)

                            .Codice = "A"
                            .Nome = "EDIFICIO"

                            With DirectCast(.Scale.AggiungiNuovo(Nothing, -1, Nothing, True), CScala)
                                .Codice = "A"
                                .Nome = "SCALA"
                            End With

                        End With

                        ' Only a successful save counts toward iIstanzeAggiunte. A failed save is
                        ' reported as an error and the loop moves on.
                        If oCondominio.Persisti(True, True) = TEsito.EO_OK Then
                            iIstanzeAggiunte += 1
                            'aggiungo un messaggio
                            sMsg = oCondominio.Nome & " importato con successo"
                            msg = New CMessaggio(My.Resources.Lvw_Ok16, sMsg)
                            msg.Gruppo = "Importazione"
                            oListaMsg.Add(msg)
                        Else
                            sMsg = oCondominio.Nome & " è stato letto dal file ma non è stato salvato nel database (verificare che non esista già un condominio con questo nome o codice)"
                            msg = New CMessaggio(My.Resources.Lvw_Errore16, sMsg)
                            msg.Gruppo = "Errori"
                            oListaMsg.Add(msg)
                        End If

                    Else
                        'esiste già: avvisa senza sovrascrivere
                        sMsg = sCampi(1).Trim & " (c.f. " & sCampi(2).Trim & ")" & " già presente in archivio"
                        msg = New CMessaggio(My.Resources.Lvw_Warning16, sMsg)
                        msg.Gruppo = "Condomini scartati"
                        oListaMsg.Add(msg)
                    End If

                    If pMostraProgresso Then
                        ' The bar refreshes at every fifth line index, for example at 5, 10 and
                        ' 15. Rows with a blank fiscal code skip this update.
                        If iCnt Mod 5 = 0 Then
                            olfrmProgressBar.Aggiorna(iCnt, "Importazione dati", "Importati " & iCnt & " condomini...")
                        End If
                    End If
                Else
                    sMsg = sCampi(1).Trim & " - " & "riga con codice fiscale nullo, impossibile importare il dato"
                    msg = New CMessaggio(My.Resources.Lvw_Errore16, sMsg)
                    msg.Gruppo = "Condomini scartati"
                    oListaMsg.Add(msg)
                End If
            Next
            Finally
            If pMostraProgresso Then
                olfrmProgressBar.Close()
            End If
            End Try

            ' The total is sRigheOk - 1, the number of data lines, so skipped and rejected rows
            ' still count in the denominator.
            sMsg = "Importati " & iIstanzeAggiunte & " condomini su " & sRigheOk - 1
            msg = New CMessaggio(My.Resources.Lvw_Info16, sMsg)
            msg.Gruppo = "Risultato"
            oListaMsg.Add(msg)

            olfrmMessaggio = New frmMessaggio
            olfrmMessaggio.Carica(eTipoFrmMessaggio.MESSAGGIO_N_SI__NO_NO, oListaMsg, "IMPOSTAZIONE CONDOMINI", "", "Risultato importazione condomini", "Dettagli")
        Else
            MSMsgBox("Impossibile leggere dal file di importazione...", oButtons:=MsgBoxStyle.Exclamation)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the shared "CASSA CSV" branch, creating it and its bank on first use. Returns
    ''' Nothing if saving the new bank fails.
    ''' </summary>
    Function CSV_AggiungiFilialeCassaDefault() As CFiliale

        Dim oFiliali As New CPerCollection(False, Nothing, MainDB), oTipoBanca As CCatalogo
        oTipoBanca = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaDalValoreDelCampo("Valore", eTipoBanca.eTB_Cassa, "", False)(0)
        oFiliali.CaricaElementi(GetType(CFiliale))

        ' This filter joins each branch to its bank, so the following filters can restrict on the
        ' bank's type and code, while the name filter applies to the branch.
        oFiliali.ListaCondizioni.AggiungiFiltro("Banche", "Id", " = ", "Filiali." & "Id_Banca")
        oFiliali.ListaCondizioni.AggiungiFiltro("Banche", "Id_Tipo_Banca", " = ", oTipoBanca.Id)
        oFiliali.ListaCondizioni.AggiungiFiltro("", "Nome", " = ", MainDB.SqlString("CASSA CSV"))
        oFiliali.ListaCondizioni.AggiungiFiltro("Banche", "Codice", " = ", MainDB.SqlString("CCSV"))
        oFiliali.Carica()

        If oFiliali.Count = 0 Then
            Dim oBanca As New CBanca With {.LinkTipo = oTipoBanca, .Codice = "CCSV", .Nome = "CASSA CSV", .ABI = "CCSV"}
            Dim oFiliale As CFiliale
            ' The branch is added through the bank's collection, and the bank is the only object
            ' persisted here.
            oFiliale = DirectCast(oBanca.Filiali.AggiungiNuovo(), CFiliale)
            With oFiliale
                .Nome = "CASSA CSV"
                .CAB = "CCSV"
            End With
            If oBanca.Persisti = TEsito.EO_OK Then
                Return oFiliale
            Else
                Return Nothing
            End If
        Else
            Return DirectCast(oFiliali(0), CFiliale)
        End If

    End Function

    ''' <summary>
    ''' Reuses the condominium's account that matches the branch's ABI and CAB, or else adds a new
    ''' cash account bridge. With pPersisti False the new bridge exists only in memory and the
    ''' caller must persist the condominium. With True, a failed save returns Nothing.
    ''' </summary>
    Function CSV_AggiungiContoCassaDefault(pPersisti As Boolean, ByRef pCondominio As CCondominio, oFilialeDaAssegnare As CFiliale) As CPonteCondominioConto

        Dim oPonteContoCassaCondominio As New CPonteCondominioConto, oContoCorrente as CContoCorrente

        oPonteContoCassaCondominio = pCondominio.GetContoCorrente(oFilialeDaAssegnare.LinkBanca.ABI, oFilialeDaAssegnare.CAB, "", "", Nothing)
        'agigungo il conto corrente legato a id 1, cassa
        If Not AssignedAndSet(oPonteContoCassaCondominio) Then
            oContoCorrente = New CContoCorrente
            oContoCorrente.LinkFiliale = oFilialeDaAssegnare
            oContoCorrente.Descrizione = oFilialeDaAssegnare.Nome
            oContoCorrente.IntestatoA = pCondominio.LinkTipo.Descrizione & " " & pCondominio.Nome
            oPonteContoCassaCondominio = DirectCast(pCondominio.PontiContiCorrenti.AggiungiNuovo(), CPonteCondominioConto)
            oPonteContoCassaCondominio.LinkConto = oContoCorrente
            If pPersisti Then
                If pCondominio.Persisti(True, True) = TEsito.EO_OK Then
                Else
                    Return Nothing
                End If
            End If
        End If

        Return oPonteContoCassaCondominio

    End Function

    ''' <summary>
    ''' Converts a dot-decimal value to a Decimal under the current culture. Where the separator is
    ''' a comma, "12.50" that passes IsNumeric becomes "12,50" and then 12.5. Text rejected by
    ''' IsNumeric yields the default, which is 0 unless given.
    ''' </summary>
    Function CSV_LeggiCampoNumericoConPuntoDecimale(pValoreLetto As String, Optional pValoreDefaultSeVuoto As Decimal = CDec(0)) As Decimal
        If IsNumeric(pValoreLetto) Then
            Return CDec(pValoreLetto.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))
        Else
            Return pValoreDefaultSeVuoto
        End If
    End Function

    ''' <summary>
    ''' Converts with the current culture's own number format, with no separator replacement.
    ''' </summary>
    Function CSV_LeggiCampoNumerico(pValoreLetto As String, Optional pValoreDefaultSeVuoto As Decimal = CDec(0)) As Decimal
        If IsNumeric(pValoreLetto) Then
            Return CDec(pValoreLetto)
        Else
            Return pValoreDefaultSeVuoto
        End If
    End Function

    ''' <summary>
    ''' Parses with the current culture's date rules. When no fallback is passed, Nothing gives
    ''' Date's default value, January 1 of year 1.
    ''' </summary>
    Function CSV_LeggiCampoData(pValoreLetto As String, Optional ByVal pValoreDefaultSeVuoto As Date = Nothing) As Date
        If IsDate(pValoreLetto) Then
            Return CDate(pValoreLetto)
        Else
            Return pValoreDefaultSeVuoto
        End If
    End Function

End Module
