' Imports records from semicolon-separated text files into database objects, builds report rows
' for fund movements, and supplies small helpers for network checks, login query strings,
' exception text, 770 tax codes and CSV text cleanup. Each import reads the whole file, splits it
' on CR, strips the remaining line-feed and tab characters, and splits each row on semicolons. It
' then looks up an existing object by one key field and builds and persists a new object only when
' none is found. Outcomes are gathered as CMessaggio entries and shown in one frmMessaggio dialog
' at the end. The methods share no state of their own; they work through the global MainDB,
' MainInstaller and MainController objects.
#Region "Imports"

Imports System.Data.OleDb

Imports System.IO

Imports TalleRio.FunzioniGlobali
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Imports System.Drawing.Printing
Imports System.Net.Http

Imports System.Runtime.InteropServices

Imports TMaxNamedPipes

#End Region


Partial Public Module FunzioniEStampeBralaTix

#Region "CSV Quavetra"
    ''' <summary>
    ''' Creates a CAnagrafica for each usable row of a Quavetra file whose name is not already in
    ''' the database, with residence, domicile and postal addresses and optional phone and email
    ''' contacts. Rows with an existing name are left untouched and produce no message.
    ''' </summary>
    Public Sub CSV_QUAVETRA_ImportaAnagrafiche(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
        Dim vTestoFile As String, vRigheFile() As String
        Dim ii As Integer, vNumeroRighe As Integer
        Dim vCampi() As String
        Dim vTipoRecapitoTelefono As Object
        Dim vTipoRecapitoEMail As Object
        Dim vListaMessaggi As New List(Of CMessaggio), vMessaggio As CMessaggio
        Dim vResidenteAltrove As Boolean
        Dim vDatiDaImportare As CSV_QUAVETRA
        Dim vAnagrafica As New CAnagrafica
        Dim vWork As String
        Dim vIndirizzoDomicilio As CIndirizzo
        Dim vIndirizzoPostaleEsistente As CIndirizzo
        Dim vNumeroImportati As Integer
        Dim vProgressBar As frmProgressBar
        Dim vRowIndex As Integer


        ' TROVA I RECAPITI DI DEFAULT NECESSARI PER GLI IMPORTS
        vTipoRecapitoTelefono = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel", False, "", False, "")
        ' Both contact types are looked up once, before the loop, and are linked to every phone
        ' and email contact the loop creates.
        vTipoRecapitoEMail = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email", False, "", False, "")

        ' LEGGE IL FILE 
        vTestoFile = FILE_ReadAllText(pPercorsoFile, True)

        ' An empty or unreadable file ends the method silently, with no progress bar and no
        ' dialog.
        If vTestoFile <> "" Then
            'separa le righe
            vRigheFile = vTestoFile.Split(ControlChars.Cr)

            ' UBound is the last index, not the count. A file of three lines, each ending in CR,
            ' splits into four pieces, so UBound is 3 and the loop reads pieces 0 to 3. The piece
            ' after the last CR holds at most a line break and is skipped as an empty name.
            vNumeroRighe = UBound(vRigheFile)
            'separa i campi
            vNumeroImportati = 0

            ' With 20 or fewer pieces no progress bar is created, so vProgressBar stays
            ' unassigned; each later use of it is guarded by pMostraProgresso.
            If vNumeroRighe <= 20 Then

                pMostraProgresso = False

            End If

            If pMostraProgresso Then
                vProgressBar = New frmProgressBar
                vProgressBar.Inizializza(0, vNumeroRighe, Nothing)
                vProgressBar.Show()
                vProgressBar.Aggiorna(0, "Importazione dati", "Creazione quote...")

            End If

            For vRowIndex = 0 To vNumeroRighe
                vResidenteAltrove = False

                vTestoFile = vRigheFile(vRowIndex)
                ' Splitting on CR leaves the LF of each CRLF pair at the start of the next piece;
                ' these Replace calls strip it and any tab before the row is split on semicolons.
                vTestoFile = vTestoFile.Replace(vbCrLf, "")
                vTestoFile = vTestoFile.Replace(vbLf, "")
                vTestoFile = vTestoFile.Replace(vbTab, "")
                vCampi = vTestoFile.Split(";"c)

                vDatiDaImportare = Nothing
                With vDatiDaImportare
                    ' Expected layout: field 0 name, 1 street, 2 town with an optional leading CAP
                    ' and a province in brackets, 3 phone, 4 email.
                    .Persona = vCampi(0).Trim
                    'se skippa
                    If .Persona <> "" AndAlso Not .Persona.StartsWith("Via ") Then
                        If UBound(vCampi) > 1 Then
                            .Indirizzo = vCampi(1).Trim
                        End If
                        ' Indirizzo is filled only when the row has at least three fields, so
                        ' reading field 2 here stays inside the array; rows without a street are
                        ' not imported.
                        If .Indirizzo <> "" Then
                            .ComuneImportato = vCampi(2).Trim
                            If UBound(vCampi) > 2 Then
                                .Telefono = vCampi(3).Trim
                            End If
                            If UBound(vCampi) > 3 Then
                                .Email = vCampi(4).Trim
                            End If

                            'estrae il codice cap
                            vWork = .ComuneImportato

                            If vWork <> "" Then
                                ' The CAP is taken only when the first five characters are
                                ' numeric, and vWork then drops them plus one separator. For
                                ' "24121 Bergamo (BG)" the CAP is "24121" and vWork becomes
                                ' "Bergamo (BG)". For exactly "24121", Math.Min keeps Substring at
                                ' the length, so vWork becomes empty.
                                vTestoFile = If(vWork.Length >= 5, vWork.Substring(0, 5), "")
                                If IsNumeric(vTestoFile) Then
                                    .CAP = vTestoFile
                                    vWork = vWork.Substring(Math.Min(6, vWork.Length))
                                End If

                                'estrae la provincia
                                ii = vWork.IndexOf("(")
                                ' The province is the text between the brackets, or to the end if
                                ' there is no closing bracket after the opening one. The town
                                ' keeps everything before the character that precedes "(". For
                                ' "Bergamo (BG)" ii is 8, the province is Substring(9, 2) = "BG",
                                ' and the town is Substring(0, 7) = "Bergamo".
                                If ii <> -1 Then
                                    vTestoFile = vWork.Substring(ii + 1, If(vWork.IndexOf(")") > ii, vWork.IndexOf(")"), vWork.Length) - ii - 1)
                                    .Provincia = vTestoFile
                                    vWork = vWork.Substring(0, ii - 1)
                                ElseIf vWork.ToLower.Trim = "bergamo" Then
                                    .Provincia = "BG"
                                ElseIf vWork.ToLower.Trim = "monza" Then
                                    .Provincia = "MB"
                                ElseIf vWork.ToLower.Trim = "roma" Then
                                    .Provincia = "RM"
                                ElseIf vWork.ToLower.Trim = "milano" Then
                                    .Provincia = "MI"
                                ElseIf vWork.ToLower.Trim = "brescia" Then
                                    .Provincia = "BS"
                                ElseIf vWork.ToLower.Trim = "catania" Then
                                    .Provincia = "CT"
                                ElseIf vWork.ToLower.Trim = "torino" Then
                                    .Provincia = "TO"
                                ElseIf vWork.ToLower.Trim = "verona" Then
                                    .Provincia = "VR"
                                ElseIf vWork.ToLower.Trim = "pesaro" Then
                                    .Provincia = "PU"
                                ElseIf vWork.ToLower.Trim = "seriate" Then
                                    .Provincia = "BG"
                                ElseIf vWork.ToLower.Trim = "udine" Then
                                    .Provincia = "UD"
                                ElseIf vWork.ToLower.Trim = "padova" Then
                                    .Provincia = "PD"
                                ElseIf vWork.ToLower.Trim = "olmo al brembo bg" Then
                                    vWork = "Olmo al Brembo"
                                    .Provincia = "BG"
                                ElseIf vWork.ToLower.Trim = "treviglio bg" Then
                                    vWork = "Treviglio"
                                    .Provincia = "BG"
                                ElseIf vWork.ToLower.Trim = "alzano lombardo" Then
                                    .Provincia = "BG"
                                ElseIf vWork.ToLower.Trim = "milano mi" Then
                                    vWork = "Milano"
                                    .Provincia = "MI"
                                Else
                                    If MainController.IsDebugging Then Stop
                                    .Provincia = "."

                                End If

                                If Not vResidenteAltrove Then

                                    .Comune = vWork

                                    ' Existing records are matched on Ragione_Sociale with the
                                    ' exact imported name; only when none is found is a new record
                                    ' built.
                                    vAnagrafica = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", .Persona, False, True, False)

                                    If vAnagrafica Is Nothing Then

                                        vAnagrafica = New CAnagrafica
                                        vAnagrafica.RagioneSociale = .Persona
                                        ' The residence address is filled first and then handed to
                                        ' Clona with the domicile and postal address objects. The
                                        ' residence fields must be set before these calls, so the
                                        ' other two addresses are derived from the imported data.
                                        With CType(vAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza), CIndirizzo)

                                            .Indirizzo = vDatiDaImportare.Indirizzo
                                            .CAP = vDatiDaImportare.CAP
                                            .Comune = vDatiDaImportare.Comune
                                            .Provincia = vDatiDaImportare.Provincia

                                            vIndirizzoDomicilio = vAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
                                            .Clona(False, vIndirizzoDomicilio, "", True, False, False, Nothing)

                                            vIndirizzoPostaleEsistente = vAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
                                            .Clona(False, vIndirizzoPostaleEsistente, "", True, False, False, Nothing)

                                        End With

                                        ' A contact is added only for a non-empty value, so a row
                                        ' with phone but no email yields one contact.
                                        If .Telefono <> "" Then
                                            With CType(vAnagrafica.Recapiti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CRecapito)

                                                .LinkTipoRecapito = vTipoRecapitoTelefono
                                                .ValoreVoce = vDatiDaImportare.Telefono

                                            End With

                                        End If
                                        If .Email <> "" Then
                                            With CType(vAnagrafica.Recapiti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CRecapito)

                                                .LinkTipoRecapito = vTipoRecapitoEMail
                                                .ValoreVoce = vDatiDaImportare.Email

                                            End With

                                        End If

                                        ' A Persisti result of 0 counts as imported and adds an
                                        ' "OK" line; any other result adds an error line. The two
                                        ' are kept apart by Gruppo.
                                        If vAnagrafica.Persisti(True, False, False, Nothing, False, True, True) = 0 Then
                                            vNumeroImportati = vNumeroImportati + 1
                                            vWork = vAnagrafica.RagioneSociale & " - OK"

                                            vMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, vWork, "", "", False)
                                            vMessaggio.Gruppo = "Importati"

                                            vListaMessaggi.Add(vMessaggio)

                                        Else

                                            vWork = vAnagrafica.RagioneSociale & " è stato letto dal file ma non è stato salvato nel database"
                                            vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vWork, "", "", False)
                                            vMessaggio.Gruppo = "Errori"

                                            vListaMessaggi.Add(vMessaggio)

                                        End If

                                    End If

                                End If

                            End If
                        End If
                    End If

                    ' The bar moves every 20 rows by row index, so with 45 pieces it updates at 0,
                    ' 20 and 40.
                    If pMostraProgresso AndAlso vRowIndex Mod 20 = 0 Then

                        vProgressBar.Aggiorna(vRowIndex, "Importazione dati", "Importati " & vRowIndex & " elementi...")

                    End If
                    ' Under the debugger, execution pauses when the loop reaches row 700;
                    ' otherwise this has no effect.
                    If vRowIndex = 700 Then

                        If MainController.IsDebugging Then Stop

                    End If
                End With

            Next

            'chiude
            If pMostraProgresso Then

                vProgressBar.Close()

            End If

            ' The summary appears only when some row reached Persisti; a file whose rows were all
            ' skipped or already present shows nothing.
            If vListaMessaggi.Count > 0 Then
                vWork = "Importate " & vNumeroImportati & " anagrafiche"
                frmMessaggio.Carica(eTipoFrmMessaggio.InformazioneConDettaglio0, vListaMessaggi, "IMPOSTAZIONE ANAGRAFICHE QUAVETRA", "", "Risultato importazione anagrafiche", vWork, Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)

            End If


        End If

    End Sub
#End Region

    ''' <summary>
    ''' Fills pStampaFondi with one CCR_Item1 per distinct fund account and pStampaMovimenti with
    ''' movement rows keyed by that account Id. When pDataSaldoIniziale is given, registrations
    ''' before it are folded into one opening-balance row per fund instead of being listed.
    ''' </summary>
    Public Sub CR_SR_InizializzaFondi(pRegistrazioni As CPerCollection, ByRef pStampaFondi As List(Of CCR_Item1), ByRef pStampaMovimenti As List(Of CCR_Item2), Optional pDataSaldoIniziale As Date = Nothing)
        Dim vRegistrazione As CRegistrazioneContabile, vNuovoFondo As Boolean, vDescrizioneConto As String
        Dim vCR_Item1 As CCR_Item1, vCR_Item2 As CCR_Item2
        Dim vCR_Item2Esistente As CCR_Item2

        For Each vRegistrazione In pRegistrazioni
            vNuovoFondo = False
            ' Despite its name, vNuovoFondo becomes True when the fund is already in the list.
            ' After Exit For, vCR_Item1 still refers to the matching item, which the movement row
            ' below relies on.
            For Each vCR_Item1 In pStampaFondi
                If vCR_Item1.Id1 = vRegistrazione.LinkFondoEsercizio.LinkContoCondominio.LinkConto.Id Then
                    vNuovoFondo = True
                    Exit For
                End If

            Next

            If Not vNuovoFondo Then
                'i fondi vengono sempre aggiunti
                vCR_Item1 = New CCR_Item1
                ' When no match is found, the loop variable is replaced by a new item, so
                ' vCR_Item1 always refers to this registration's fund from here on.
                vCR_Item1.Id1 = vRegistrazione.LinkFondoEsercizio.LinkContoCondominio.LinkConto.Id

                vDescrizioneConto = vRegistrazione.LinkFondoEsercizio.LinkContoCondominio.LinkConto.Descrizione
                ' A six-digit zero-padded position followed by the description, e.g. position 12
                ' and "Fondo cassa" give "000012Fondo cassa". Text ordering of this key therefore
                ' follows the numeric position first.
                vCR_Item1.PosizioneC1 = Format(vRegistrazione.LinkFondoEsercizio.LinkContoCondominio.LinkConto.getCampo("Posizione").AsInteger, "000000") & vDescrizioneConto
                vCR_Item1.Testo1 = vDescrizioneConto
                pStampaFondi.Add(vCR_Item1)

            End If

            ' Each registration produces a movement row with the fund Id. It is marked "B", an
            ' ordinary movement, unless the opening-balance branch turns it into the "A" row.
            vCR_Item2 = New CCR_Item2

            vCR_Item2.Id2 = vCR_Item1.Id1
            vCR_Item2.PosizioneC1 = "B"
            vCR_Item2.Data1 = vRegistrazione.Data
            vCR_Item2.Importo1 = vRegistrazione.Importo
            vCR_Item2.Testo1 = vRegistrazione.Descrizione
            vCR_Item2.Testo2 = vRegistrazione.Numero
            ' A Nothing date is Date's default value, so when no start date is passed every
            ' registration is added as its own "B" row.
            If pDataSaldoIniziale <> Nothing AndAlso vRegistrazione.Data < pDataSaldoIniziale Then

                vNuovoFondo = False
                ' Looks for this fund's existing opening-balance row; vNuovoFondo is reused here
                ' to mean an "A" row was found.
                For Each vCR_Item2Esistente In pStampaMovimenti
                    If vCR_Item2Esistente.Id2 = vCR_Item1.Id1 Then
                        If vCR_Item2Esistente.PosizioneC1 = "A" Then
                            vNuovoFondo = True
                            Exit For
                        End If
                    End If

                Next
                If Not vNuovoFondo Then
                    'i fondi vengono sempre aggiunti
                    vCR_Item2.PosizioneC1 = "A"
                    ' The "A" row gets the earliest possible Date instead of the registration
                    ' date.
                    vCR_Item2.Data1 = #12:00:00 AM#

                    ' With a start date of 1 January, the text reads "Saldo fondo al" followed by
                    ' 31 December of the previous year, formatted by the default Date-to-String
                    ' conversion.
                    vCR_Item2.Testo1 = "Saldo fondo al " & (pDataSaldoIniziale.AddDays(-1))
                    pStampaMovimenti.Add(vCR_Item2)

                Else
                    ' Later earlier-dated registrations only add their amount. Two December
                    ' registrations of 100 and 50 before a 1 January start give one "A" row of
                    ' 150.
                    vCR_Item2Esistente.Importo1 = vCR_Item2Esistente.Importo1 + vRegistrazione.Importo

                End If


            Else

                pStampaMovimenti.Add(vCR_Item2)

            End If


        Next

    End Sub

    ''' <summary>
    ''' Returns True only when a network is available, a test URL is given and Ping on it returns
    ''' True. Every other case returns False and, when pLog is supplied, adds a warning describing
    ''' the cause.
    ''' </summary>
    Public Function WEB_IsConnected(Optional pURL_Test As String = "", Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "") As Boolean
        Dim vMessaggio As CMessaggio
        Dim vErrore As System.Exception


        If My.Computer.Network.IsAvailable Then

            If pURL_Test <> "" Then
                Try

                    ' When Ping returns False without throwing, no warning is logged and the
                    ' method falls through to False.
                    If Ping(pURL_Test) Then Return True

                Catch ex As Exception
                    vErrore = ex
                    If pLog IsNot Nothing Then
                        vMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "La connessione è disponibile ma non è stato possibile contattare " & pURL_Test, "", "", False)

                        pLog.Add(vMessaggio)

                    End If


                End Try

            ElseIf pLog IsNot Nothing Then

                vMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "URL non valido o non specificato (" & pURL_Test & ")...", "", "", False)

                pLog.Add(vMessaggio)


            End If


        ElseIf pLog IsNot Nothing Then

            vMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "Il computer non è connesso ad una rete...", "", "", False)

            pLog.Add(vMessaggio)

        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds the query string for the online login from the studio's client code and control code.
    ''' With an administrator it appends "&amp;username=…&amp;password_utente=…" to
    ''' "cod_cliente=…&amp;password=…". Values are concatenated as they are, with no encoding.
    ''' </summary>
    Public Function WEB_StringaLogin(Optional pAnagraficaAmministratore As CAnagrafica = Nothing) As String
        Dim vStringa As String

        vStringa = "cod_cliente=" & MainInstaller.AnagraficaStudio.CodiceCliente _
           & "&password=" & MainInstaller.AnagraficaStudio.CodiceControlloOnline
        If AssignedAndSet(pAnagraficaAmministratore) Then
            vStringa = vStringa & "&username=" & pAnagraficaAmministratore.UtenteOnline _
               & "&password_utente=" & pAnagraficaAmministratore.PasswordOnline

        End If
        Return vStringa

    End Function



#Region "Specifici Geco2000"
    ''' <summary>
    ''' An empty code list means no filter, so every code is accepted; otherwise only codes in the
    ''' list, compared exactly and case-sensitively, are accepted.
    ''' </summary>
    Public Function GeCo2000_VerificaCondominioDaImportare(pCodice As String, pListaCodici As List(Of String)) As Boolean
        If pListaCodici.Count > 0 Then

            If pListaCodici.Contains(pCodice) Then

                Return True
            Else

                Return False

            End If

        Else

            Return True

        End If

    End Function

#End Region
#Region "Immobiliare Varese"

    ''' <summary>
    ''' Creates a CCondominio for each row of a semicolon-separated file whose code is not yet in
    ''' the database. Each new one gets its address, a default building and a default staircase.
    ''' </summary>
    Public Sub CSV_GP_Varese_ImportaCondomini(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
        Dim vTestoFile As String, vRighe() As String
        Dim ii As Integer, vNumeroRighe As Integer, vRigheVisibili As Integer
        Dim vCampi() As String
        Dim vListaMessaggi As New List(Of CMessaggio), vMessaggio As CMessaggio
        Dim vNome As String, vCondominio As CCondominio
        Dim vProgressBar As frmProgressBar
        Dim vTipoDicituraCondominio As CCatalogo

        vTipoDicituraCondominio = MainDB.TrovaCollezioneGlobale("TipiDicitura").TrovaIlPrimoDalValoreDelCampo("Valore", "COND", False, "", False, "")

        ' LEGGE IL FILE 
        vTestoFile = FILE_ReadAllText(pPercorsoFile, True)

        If vTestoFile <> "" Then
            'separa le righe
            vRighe = vTestoFile.Split(ControlChars.Cr)
            ' The loop below stops at vNumeroRighe - 1, so the piece at index vNumeroRighe, the
            ' text after the last CR, is never read. With three CR-terminated lines there are four
            ' pieces and rows 0 to 2 are read.
            vNumeroRighe = UBound(vRighe)
            'separa i campi
            vRigheVisibili = 0

            If vNumeroRighe <= 5 Then

                pMostraProgresso = False

            End If

            If pMostraProgresso Then
                vProgressBar = New frmProgressBar
                vProgressBar.Inizializza(0, vNumeroRighe, Nothing)
                vProgressBar.Show()
                vProgressBar.Aggiorna(0, "Importazione dati", "Creazione quote...")

            End If

            For ii = 0 To vNumeroRighe - 1

                vTestoFile = vRighe(ii)
                vTestoFile = vTestoFile.Replace(vbCrLf, "")
                vTestoFile = vTestoFile.Replace(vbLf, "")
                vTestoFile = vTestoFile.Replace(vbTab, "")
                vCampi = vTestoFile.Split(";"c)

                'legge codice e nome

                vCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", vCampi(0).Trim, False, True, False)

                ' Lookup is on the Codice field; a condominium already present is left unchanged
                ' and adds neither a count nor a message.
                If vCondominio Is Nothing Then

                    vCondominio = New CCondominio
                    ' Expected layout: field 0 code, 2 name, 3 fiscal code, 4 street, 5 house
                    ' number, 6 CAP, 7 town, 8 province. Field 1 is not read, and a row needs at
                    ' least nine fields.
                    vCondominio.Codice = vCampi(0).Trim
                    vCondominio.Nome = vCampi(2).Trim
                    vCondominio.CodiceFiscale = vCampi(3).Trim
                    vCondominio.DataCostituzione = #1/1/2000#
                    vCondominio.LinkTipo = vTipoDicituraCondominio
                    vCondominio.LinkAnagraficaStudio = MainInstaller.AnagraficaStudio
                    ' The fiscal representative is the first administrator of the studio record.
                    vCondominio.LinkRappresentanteFiscale = CType(MainInstaller.AnagraficaStudio.Amministratori(0), CAmministratore)

                    With CType(vCondominio.Indirizzi(0), CIndirizzo)
                        .Indirizzo = vCampi(4).Trim
                        .NumeroCivico = vCampi(5).Trim
                        .CAP = vCampi(6).Trim
                        .Comune = vCampi(7).Trim
                        .Provincia = vCampi(8).Trim

                    End With

                    ' Each new condominium gets one building and one staircase, both with code
                    ' "A".
                    With DirectCast(vCondominio.Edifici.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CEdificio)
                        .Codice = "A"
                        .Nome = "EDIFICIO"

                        With DirectCast(.Scale.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CScala)
                            .Codice = "A"
                            .Nome = "SCALA"
                        End With
                    End With

                    ' Only a Persisti result of 0 is counted; any other result adds an error
                    ' message.
                    If vCondominio.Persisti(True, False, False, Nothing, False, True, True) = 0 Then
                        vRigheVisibili = vRigheVisibili + 1
                    Else

                        vNome = vCondominio.Nome & " è stato letto dal file ma non è stato salvato nel database"
                        vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vNome, "", "", False)
                        vMessaggio.Gruppo = "Errori"

                        vListaMessaggi.Add(vMessaggio)

                    End If
                End If

                If pMostraProgresso AndAlso ii Mod 5 = 0 Then

                    vProgressBar.Aggiorna(ii, "Importazione dati", "Importati " & ii & " elementi...")

                End If
            Next

            'chiude
            If pMostraProgresso Then

                vProgressBar.Close()

            End If

            ' Messages are added only on failed saves, so a fully successful import closes without
            ' any dialog.
            If vListaMessaggi.Count > 0 Then
                vNome = "Importati " & vRigheVisibili & " condomini"
                frmMessaggio.Carica(eTipoFrmMessaggio.InformazioneConDettaglio0, vListaMessaggi, "IMPOSTAZIONE CONDOMINI GP", "", "Risultato importazione condomini", vNome, Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)

            End If


        End If

    End Sub


#End Region

#Region "Agenzia delle entrate importazione CSV condomini e fornitori per 770"

    ''' <summary>
    ''' Joins the messages of an exception and all its inner exceptions, outermost first, one per
    ''' line. An outer "A" with inner "B" gives "A" CrLf "B"; an empty inner text adds no extra
    ''' line.
    ''' </summary>
    Public Function Exception_GetTesto(pEccezione As System.Exception) As String

        If pEccezione.InnerException Is Nothing Then

            Return pEccezione.Message

        Else

            Dim vMessaggio As String, vInnerMessaggio As String

            vMessaggio = pEccezione.Message

            vInnerMessaggio = Exception_GetTesto(pEccezione.InnerException)

            If vInnerMessaggio <> "" Then vMessaggio = vMessaggio & vbCrLf & vInnerMessaggio

            Return vMessaggio

        End If


    End Function

    ''' <summary>
    ''' Only the exact strings "1019", "1020" and "1040" are accepted; surrounding spaces make a
    ''' code invalid.
    ''' </summary>
    Public Function Modello770_CodiceTributoValido(pCodiceTributo As String) As Boolean
        Select Case pCodiceTributo
            Case "1019", "1020", "1040"
                Return True
            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Replaces each CRLF with a space when pSostituisciVbNewLine is set, then removes remaining LF
    ''' and tab characters. A lone CR is kept, so "a" CRLF "b" becomes "a b" with the flag and "a"
    ''' CR "b" without it.
    ''' </summary>
    Public Function CSV_FixCaratteriNonValidi(pTesto As String, Optional pSostituisciVbNewLine As Boolean = True) As String
        Dim vResult As String

        vResult = pTesto
        If pSostituisciVbNewLine Then
            vResult = vResult.Replace(vbCrLf, " ")

        End If
        vResult = vResult.Replace(vbLf, "")
        vResult = vResult.Replace(vbTab, "")

        Return vResult
    End Function


#Region "AgenziaEntrate770Import"
#Region "Import condomini"
    ''' <summary>
    ''' Imports condominiums for the 770 from a file whose first row is a header. Every new
    ''' condominium is tied to a default account at the shared cash branch, and a summary dialog is
    ''' shown whenever the file has text.
    ''' </summary>
    Public Function CSV_770_ImportaCondomini(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
        Dim vTestoFile As String, vRighe() As String
        Dim ii As Integer, vNumeroRighe As Integer, vRigheVisibili As Integer
        Dim vCampi() As String
        Dim vListaMessaggi As New List(Of CMessaggio), vMessaggio As CMessaggio
        Dim vCodice As String, vNome As String, vCondominio As CCondominio
        Dim vProgressBar As frmProgressBar
        Dim vTipoDicituraCondominio As CCatalogo
        Dim vFiliale As CFiliale

        vTipoDicituraCondominio = MainDB.TrovaCollezioneGlobale("TipiDicitura").TrovaIlPrimoDalValoreDelCampo("Valore", "COND", False, "", False, "")

        ' LEGGE IL FILE 
        vTestoFile = FILE_ReadAllText(pPercorsoFile, True)

        If vTestoFile <> "" Then
            'separa le righe
            vRighe = vTestoFile.TrimEnd(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Cr)
            vNumeroRighe = UBound(vRighe) + 1
            'separa i campi
            vRigheVisibili = 0
            ' The cash branch is obtained once and reused for every row. Without it no row is
            ' imported, and only the error and summary lines are shown.
            vFiliale = CSV_770_AggiungiCassaDefault()
            If AssignedAndSet(vFiliale) Then

                ' vNumeroRighe includes the header, so four data rows or fewer run without a
                ' progress bar.
                If vNumeroRighe <= 5 Then

                    pMostraProgresso = False

                End If

                If pMostraProgresso Then
                    vProgressBar = New frmProgressBar
                    vProgressBar.Inizializza(0, vNumeroRighe, Nothing)
                    vProgressBar.Show()
                    vProgressBar.Aggiorna(0, "Importazione dati", "Condomini...")

                End If

                ' Starting at 1 skips the header row at index 0.
                For ii = 1 To vNumeroRighe - 1


                    vTestoFile = vRighe(ii)
                    ' Rows that are blank after cleanup are skipped and are not counted as saved.
                    If CSV_FixCaratteriNonValidi(vTestoFile).Trim = "" Then Continue For
                    vCampi = CSV_FixCaratteriNonValidi(vTestoFile).Split(";"c)

                    'legge codice e nome

                    vCodice = vCampi(3).Trim

                    ' The fiscal code in field 3 is both the lookup key on CF and the new Codice,
                    ' so one file row and one database record match on that value.
                    vCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vCodice, False, True, False)

                    If vCondominio Is Nothing Then

                        vCondominio = New CCondominio
                        vCondominio.Codice = vCodice
                        vCondominio.Nome = vCampi(2).Trim
                        vCondominio.CodiceFiscale = vCampi(3).Trim
                        vCondominio.DataCostituzione = #1/1/2000#
                        vCondominio.LinkTipo = vTipoDicituraCondominio
                        vCondominio.LinkAnagraficaStudio = MainInstaller.AnagraficaStudio
                        vCondominio.LinkRappresentanteFiscale = CType(MainInstaller.AnagraficaStudio.Amministratori(0), CAmministratore)

                        With CType(vCondominio.Indirizzi(0), CIndirizzo)
                            .Indirizzo = vCampi(4).Trim
                            .NumeroCivico = vCampi(5).Trim
                            .CAP = vCampi(6).Trim
                            .Comune = vCampi(7).Trim
                            .Provincia = vCampi(8).Trim

                        End With

                        ' Under the debugger, execution pauses once for every new condominium
                        ' before its account is added.
                        If MainController.IsDebugging Then

                            Stop

                        End If

                        ' The default bank account is attached before the buildings are added and
                        ' before Persisti, so it is saved together with the new condominium.
                        CSV_770_AggiungiContoCorrenteDefault(False, vCondominio, vFiliale)

                        With DirectCast(vCondominio.Edifici.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CEdificio)
                            .Codice = "A"
                            .Nome = "EDIFICIO"

                            With DirectCast(.Scale.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CScala)
                                .Codice = "A"
                                .Nome = "SCALA"
                            End With
                        End With

                        If vCondominio.Persisti(True, False, False, Nothing, False, True, True) = 0 Then
                            vRigheVisibili = vRigheVisibili + 1
                        Else

                            vNome = vCondominio.Nome & " è stato letto dal file ma non è stato salvato nel database"
                            vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vNome, "", "", False)
                            vMessaggio.Gruppo = "Errori"

                            vListaMessaggi.Add(vMessaggio)

                        End If
                    End If

                    If pMostraProgresso AndAlso ii Mod 5 = 0 Then

                        vProgressBar.Aggiorna(ii, "Importazione dati", "Importati " & ii & " elementi...")

                    End If
                Next

                'chiude
                If pMostraProgresso Then

                    vProgressBar.Close()

                End If
            Else

                ' A missing cash branch adds a single error line, and the summary below still
                ' reports 0 imported.
                vNome = "Impossibile creare la cassa di riferimento per i 770"
                vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vNome, "", "", False)
                vMessaggio.Gruppo = "Errori"

                vListaMessaggi.Add(vMessaggio)

            End If


            ' vNumeroRighe - 1 is the number of data rows read. A header and three rows, with
            ' trailing line breaks trimmed, split into four pieces; vNumeroRighe is 4, the loop
            ' runs 1 to 3, and the total is 3.
            vNome = "Importati " & vRigheVisibili & " condomini su " & vNumeroRighe - 1
            ' This summary line is always added, so the dialog opens even when every row succeeded
            ' or was already present.
            vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vNome, "", "", False)
            vMessaggio.Gruppo = "Risultato"

            vListaMessaggi.Add(vMessaggio)

            frmMessaggio.Carica(eTipoFrmMessaggio.InformazioneConDettaglio0, vListaMessaggi, "IMPOSTAZIONE CONDOMINI 770", "", "Risultato importazione condomini", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)


        End If

    End Function
#End Region


#End Region

#End Region


End Module
