' Four importers read a pipe-separated text file, split it into rows on carriage returns, and walk
' the rows in order. A row whose first field has no lowercase letters acts as a heading that
' selects a company, and the rows after it add details to that company. Each importer keeps the
' current CAnagrafica and a skip flag across rows, so detail rows only reach the company chosen by
' the last heading. Outcomes are collected as CMessaggio items grouped "Importati" or "Errori" and
' shown in frmMessaggio at the end, with a progress bar only for files of more than 20 rows. Three
' Crystal Reports helpers update stored report parameters or restyle and retext text objects in a
' report and its subreports.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniWizard
Imports System.Math
Imports System.Data.SqlTypes

Partial Public Module FunzioniEStampeBralaTix

  ''' <summary>
  ''' Importazione da file csv proveniente da gsi.it
  ''' Solo email
  ''' </summary>
  Public Sub CSV_GSI_ImportaEmailAnagrafiche(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
    ' mAnag starts as an empty CAnagrafica and is replaced at each heading row; mTipoRecapito is
    ' the "email" entry of the TipiRecapiti catalogue, looked up once and attached to every
    ' contact this import creates.
    Dim mTestoFile As String,
        mLista As New List(Of CMessaggio),
        mMessaggio As CMessaggio,
        mAnag As New CAnagrafica(),
        mTipoRecapito As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email")

    mTestoFile = FILE_ReadAllText(pPercorsoFile)
    ' An empty file does nothing at all: no progress bar and no summary window.
    If mTestoFile <> "" Then
      Dim mRighe() As String, mValori() As String, mTotaleInstallazioni As Integer

      mRighe = mTestoFile.Split(New Char() {CChar(vbCr)})
      ' UBound is the index of the last piece, and the loop reads up to it. For example,
      ' "A\rB\r" splits into three pieces, UBound is 2, and the empty piece 2 is skipped.
      mTotaleInstallazioni = UBound(mRighe)

      Dim mCount As Integer, mTotImportati As Integer

      ' The progress bar is dropped for small files even when the caller asked for it; for
      ' example, 15 rows give UBound 14, which is not above 20.
      If mTotaleInstallazioni <= 20 Then pMostraProgresso = False

      ' frmP is assigned only when pMostraProgresso is True, and every later use of frmP is
      ' guarded by that same flag.
      Dim frmP As frmProgressBar
      If pMostraProgresso Then
        frmP = New frmProgressBar
        frmP.Inizializza(0, mTotaleInstallazioni)
        frmP.Show()
        frmP.Aggiorna(0, "Importazione dati", "Creazione quote...")
      End If

      ' The skip flag persists across rows: once a heading's company is not found, every following
      ' email row is ignored until the next heading resets it.
      Dim mSaltaAnaErrata As Boolean
      For mCount = 0 To mTotaleInstallazioni
        mTestoFile = mRighe(mCount)
        ' Splitting on CR alone leaves the LF of a CRLF file at the start of each piece, so it is
        ' stripped here before the fields are split; for example "\nROSSI|MARIO" becomes
        ' "ROSSI|MARIO".
        mTestoFile = mTestoFile.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbTab, "")
        mValori = mTestoFile.Split(New Char() {"|"c})

        ' A row with a blank first field is passed over entirely and changes neither the current
        ' company nor the skip flag.
        If Trim(mValori(0)) <> "" Then
          If Trim(mValori(0)).ToUpper = Trim(mValori(0)) Then
            ' The company name is fields 0 and 1 joined by a space and trimmed at the ends; for
            ' example "ROSSI|MARIO " looks up "ROSSI MARIO". The lookup must match an existing
            ' record, because this import never creates companies.
            mAnag = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", Trim(mValori(0) & " " & mValori(1)), False)
            If mAnag Is Nothing Then
              Dim mTesto As String = Trim(mValori(0) & " " & mValori(1)) & " non è stato ancora importato, impossibile associare l'indirizzo email"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
              mSaltaAnaErrata = True
            Else
              mSaltaAnaErrata = False
            End If
          ElseIf Not mSaltaAnaErrata Then
            ' Only values containing "@" become contacts; any other non-heading row is dropped
            ' without a message.
            If mValori(0).Contains("@") Then
              ' Each email row adds one contact and saves the whole company, so a company with two
              ' email rows is saved twice and counted twice in mTotImportati.
              Dim mRecapito As CRecapito = mAnag.Recapiti.AggiungiNuovo
              mRecapito.LinkTipoRecapito = mTipoRecapito
              mRecapito.ValoreVoce = mValori(0)

              If mAnag.Persisti(True) = SqlRisultato.srOk Then
                mTotImportati += 1
                mMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, mAnag.RagioneSociale & " - OK")
                mMessaggio.Gruppo = "Importati"
                mLista.Add(mMessaggio)
              Else
                Dim mTesto As String = mAnag.RagioneSociale & ": " & mRecapito.ValoreVoce & " è stato importato ma non è stato salvato nel database"
                mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
                mMessaggio.Gruppo = "Errori"
                mLista.Add(mMessaggio)
              End If
            End If
          End If
        End If
        If pMostraProgresso Then
          ' The bar is refreshed at rows 0, 20, 40 and so on, so rows after the last multiple of
          ' 20 are not reflected before the form closes.
          If mCount Mod 20 = 0 Then frmP.Aggiorna(mCount, "Importazione dati", "Importati " & mCount & " elementi...")
        End If
      Next

      If pMostraProgresso Then frmP.Close()

      ' The summary title reports the number of successful saves, not the number of distinct
      ' companies.
      If mLista.Count > 0 Then
        Dim mTesto As String = "Importate " & mTotImportati & " anagrafiche"
        frmMessaggio.Carica(eTipoFrmMessaggio.SoloInformazione, mLista, "IMPOSTAZIONE ANAGRAFICHE GSI", , "Risultato importazione anagrafiche", mTesto)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Importazione da file csv proveniente da gsi.it
  ''' ATTENZIONE: questa importa tutti i recapiti tipo Tel, Fax e Cell
  ''' </summary>
  Public Sub CSV_GSI_ImportaRecapitilAnagrafiche(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
    ' Three TipiRecapiti entries are looked up once: "tel", "fax" and "cell". mRecapito lives at
    ' method level so the save-failure message can quote the last contact created.
    Dim mTestoFile As String,
        mLista As New List(Of CMessaggio),
        mMessaggio As CMessaggio,
        mAnag As New CAnagrafica(),
        mTipoRecapito As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel"),
        mTipoRecapitoFax As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "fax"),
        mTipoRecapitoCell As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "cell"),
        mRecapito As CRecapito

    mTestoFile = FILE_ReadAllText(pPercorsoFile)
    If mTestoFile <> "" Then
      Dim mRighe() As String, mValori() As String, mTotaleInstallazioni As Integer

      mRighe = mTestoFile.Split(New Char() {CChar(vbCr)})
      mTotaleInstallazioni = UBound(mRighe)

      Dim mCount As Integer, mTotImportati As Integer

      If mTotaleInstallazioni <= 20 Then pMostraProgresso = False

      Dim frmP As frmProgressBar
      If pMostraProgresso Then
        frmP = New frmProgressBar
        frmP.Inizializza(0, mTotaleInstallazioni)
        frmP.Show()
        frmP.Aggiorna(0, "Importazione dati", "Creazione quote...")
      End If

      Dim mSaltaAnaErrata As Boolean
      For mCount = 0 To mTotaleInstallazioni
        mTestoFile = mRighe(mCount)
        mTestoFile = mTestoFile.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbTab, "")
        mValori = mTestoFile.Split(New Char() {"|"c})

        If Trim(mValori(0)) <> "" Then
          'Verifico se la riga contiene il nome della ditta e non il recapito
          Dim mIsRagSoc As Boolean = Not IsNumeric(Strings.Left(mValori(0).Trim, 2))

          ' A heading here also needs a first field whose first two characters are not numeric;
          ' for example "02 1234567" is uppercase-safe but is still read as a contact row.
          If mIsRagSoc AndAlso Trim(mValori(0)).ToUpper = Trim(mValori(0)) Then
            ' The company name here joins fields 0 and 2, not 0 and 1.
            mAnag = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", Trim(mValori(0) & " " & mValori(2)), False)
            If mAnag Is Nothing Then
              Dim mTesto As String = Trim(mValori(0) & " " & mValori(2)) & " non è stato ancora importato, impossibile associare il recapito"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
              mSaltaAnaErrata = True
            Else
              mSaltaAnaErrata = False
            End If
          ElseIf Not mSaltaAnaErrata Then
            ' A detail row can carry two contacts: a value in field 0 with its label in field 1,
            ' and a value in field 2 with its label in field 3.
            If mValori(0).Length > 0 Then
              If IsNumeric(Strings.Left(mValori(0).Trim, 2)) Then
                mRecapito = mAnag.Recapiti.AggiungiNuovo
                ' The label is matched case-insensitively by substring in the order tel, fax,
                ' cell, and the first match wins; for example "Telefax" contains "tel" and becomes
                ' a telephone contact.
                If mValori(1).Trim.ToLower.Contains("tel") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapito
                ElseIf mValori(1).Trim.ToLower.Contains("fax") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapitoFax
                ElseIf mValori(1).Trim.ToLower.Contains("cell") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapitoCell
                Else
                  'Testo libero
                  mRecapito.LinkTipoRecapito = mTipoRecapito
                  ' An unrecognised label is kept as free text in Contatto, while the type falls
                  ' back to telephone.
                  mRecapito.Contatto = mValori(1).Trim
                End If
                mRecapito.ValoreVoce = mValori(0)
              Else
                ' A value not starting with two digits adds no contact and breaks into an attached
                ' debugger.
                Debugger.Break()
              End If
            End If

            ' The second pair is handled exactly like the first, independently of whether the
            ' first produced a contact.
            If mValori(2).Length > 0 Then
              If IsNumeric(Strings.Left(mValori(2).Trim, 2)) Then
                mRecapito = mAnag.Recapiti.AggiungiNuovo
                If mValori(3).Trim.ToLower.Contains("tel") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapito
                ElseIf mValori(3).Trim.ToLower.Contains("fax") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapitoFax
                ElseIf mValori(3).Trim.ToLower.Contains("cell") Then
                  mRecapito.LinkTipoRecapito = mTipoRecapitoCell
                Else
                  'Testo libero
                  mRecapito.LinkTipoRecapito = mTipoRecapito
                  mRecapito.Contatto = mValori(3).Trim
                End If
                mRecapito.ValoreVoce = mValori(2)
              Else
                Debugger.Break()
              End If
            End If

            ' The company is saved for every non-skipped detail row, even one that added no
            ' contact, and each successful save is counted.
            If mAnag.Persisti(True) = SqlRisultato.srOk Then
              mTotImportati += 1
              mMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, mAnag.RagioneSociale & " - OK")
              mMessaggio.Gruppo = "Importati"
              mLista.Add(mMessaggio)
            Else
              ' mRecapito may be the contact from an earlier row if this row created none, so the
              ' quoted value is the last one made.
              Dim mTesto As String = mAnag.RagioneSociale & ": " & If(mRecapito IsNot Nothing, mRecapito.ValoreVoce, "") & " è stato importato ma non è stato salvato nel database"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
            End If
          End If
        End If
        If pMostraProgresso Then
          If mCount Mod 20 = 0 Then frmP.Aggiorna(mCount, "Importazione dati", "Importati " & mCount & " elementi...")
        End If
      Next

      If pMostraProgresso Then frmP.Close()

      If mLista.Count > 0 Then
        Dim mTesto As String = "Importate " & mTotImportati & " anagrafiche"
        frmMessaggio.Carica(eTipoFrmMessaggio.SoloInformazione, mLista, "IMPOSTAZIONE ANAGRAFICHE GSI", , "Risultato importazione anagrafiche", mTesto)
      End If
    End If

  End Sub

  Public Sub CSV_GSI_ImportaCF_PIVA_Fornitori(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
    ' mCampo holds the field name to write, "Piva" or "CF", or Nothing when the row's label is not
    ' recognised.
    Dim mTestoFile As String,
        mLista As New List(Of CMessaggio),
        mMessaggio As CMessaggio,
        mAnag As New CAnagrafica(),
        mSaltaAnaErrata As Boolean,
        mCampo As String

    mTestoFile = FILE_ReadAllText(pPercorsoFile)
    If mTestoFile <> "" Then
      Dim mRighe() As String, mValori() As String, mTotaleInstallazioni As Integer

      mRighe = mTestoFile.Split(New Char() {CChar(vbCr)})
      mTotaleInstallazioni = UBound(mRighe)

      Dim mCount As Integer, mTotImportati As Integer

      If mTotaleInstallazioni <= 20 Then pMostraProgresso = False

      Dim frmP As frmProgressBar
      If pMostraProgresso Then
        frmP = New frmProgressBar
        frmP.Inizializza(0, mTotaleInstallazioni)
        frmP.Show()
        frmP.Aggiorna(0, "Importazione dati", "Creazione quote...")
      End If

      For mCount = 0 To mTotaleInstallazioni
        mTestoFile = mRighe(mCount)
        mTestoFile = mTestoFile.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbTab, "")
        mValori = mTestoFile.Split(New Char() {"|"c})

        If Trim(mValori(0)) <> "" Then
          'Verifico se la riga contiene il nome della ditta e non il recapito
          If Trim(mValori(0)).ToUpper = Trim(mValori(0)) Then
            ' Headings are found by the uppercase test alone, and the name joins fields 0 and 2 as
            ' in the contact import.
            mAnag = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", Trim(mValori(0) & " " & mValori(2)), False)
            If mAnag Is Nothing Then
              Dim mTesto As String = Trim(mValori(0) & " " & mValori(2)) & " non è stato ancora importato, impossibile associare il recapito"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
              mSaltaAnaErrata = True
            Else
              mSaltaAnaErrata = False
            End If
          ElseIf Not mSaltaAnaErrata Then
            'Riconosco il tipo di campo e assegno il campo
            If mValori(0).Contains("IVA") Then
              ' "IVA" is matched case-sensitively, while "fiscale" is matched case-insensitively;
              ' for example "Partita IVA" maps to Piva and "Codice fiscale" maps to CF.
              mCampo = "Piva"
            ElseIf mValori(0).ToLower.Contains("fiscale") Then
              mCampo = "CF"
            Else
              mCampo = Nothing
            End If

            ' The value is field 1 trimmed, written straight into the named field of the current
            ' company.
            If mCampo IsNot Nothing Then mAnag.getCampo(mCampo).AsString = mValori(1).Trim


            ' Only the single changed field is stored, through SelfUpdate, rather than the whole
            ' record; rows with an unrecognised label produce neither a message nor a count.
            If mCampo Is Nothing Then
              'Etichetta non riconosciuta
            ElseIf mAnag.getCampo(mCampo).SelfUpdate = SqlRisultato.srOk Then
              mTotImportati += 1
              mMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, mAnag.RagioneSociale & " - OK")
              mMessaggio.Gruppo = "Importati"
              mLista.Add(mMessaggio)
            Else
              Dim mTesto As String = mAnag.RagioneSociale & ": è stato importato ma non è stato salvato nel database"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
            End If
          End If
        End If
        If pMostraProgresso Then
          If mCount Mod 20 = 0 Then frmP.Aggiorna(mCount, "Importazione dati", "Importati " & mCount & " elementi...")
        End If
      Next

      If pMostraProgresso Then frmP.Close()

      If mLista.Count > 0 Then
        Dim mTesto As String = "Importate " & mTotImportati & " anagrafiche"
        frmMessaggio.Carica(eTipoFrmMessaggio.SoloInformazione, mLista, "IMPOSTAZIONE ANAGRAFICHE GSI", , "Risultato importazione anagrafiche", mTesto)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Importazione da file csv proveniente da gsi.it
  ''' </summary>
  Public Sub CSV_GSI_ImportaFornitori(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
    ' mIndirDomFisc is the residence address being filled across rows. mEsisteInsiemeVuoto marks a
    ' company created at a heading but not yet saved. mTitolo is loaded once by numeric id and set
    ' as the title of every new supplier.
    Dim mTestoFile As String,
        mLista As New List(Of CMessaggio),
        mMessaggio As CMessaggio,
        mAnag As New CAnagrafica(),
        mIndir As CIndirizzo, mIndirDomFisc As CIndirizzo, mIndirDomicilio As CIndirizzo,
        mSaltaAnaErrata As Boolean,
        mEsisteInsiemeVuoto As Boolean,
        mTitolo As CCatalogo = MainDB.CaricaOggettoDaCampoNumerico(GetType(CCatalogo), "id", 180, True)

    mTestoFile = FILE_ReadAllText(pPercorsoFile)
    If mTestoFile <> "" Then
      Dim mRighe() As String, mValori() As String, mTotaleInstallazioni As Integer

      mRighe = mTestoFile.Split(New Char() {CChar(vbCr)})
      mTotaleInstallazioni = UBound(mRighe)

      Dim mCount As Integer, mTotImportati As Integer

      If mTotaleInstallazioni <= 20 Then pMostraProgresso = False

      Dim frmP As frmProgressBar
      If pMostraProgresso Then
        frmP = New frmProgressBar
        frmP.Inizializza(0, mTotaleInstallazioni)
        frmP.Show()
        frmP.Aggiorna(0, "Importazione dati", "Creazione quote...")
      End If

      For mCount = 0 To mTotaleInstallazioni
        mTestoFile = mRighe(mCount)
        mTestoFile = mTestoFile.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbTab, "")
        mValori = mTestoFile.Split(New Char() {"|"c})

        ' A row counts as blank only when field 0 is blank and field 1 is missing or blank; a row
        ' with an empty first field but a filled second one is still processed.
        If mValori(0).Trim = "" AndAlso (mValori.Length < 2 OrElse mValori(1).Trim = "") Then
          'Se vuota la riga salto
        Else
          'Verifico se la riga contiene il nome della ditta e non il recapito
          Dim mIsRagSoc As Boolean = Not IsNumeric(mValori(1).Trim)

          ' A heading needs a non-numeric field 1 and a first field with no lowercase letters, so
          ' a postcode row such as "|20100|MILANO|MI" is never taken for a heading.
          If mIsRagSoc AndAlso Trim(mValori(0)).ToUpper = Trim(mValori(0)) Then
            ' When a new heading arrives while the previous new company was never saved, that
            ' company is reported as incomplete and discarded. Because the check runs only at a
            ' heading, the last company in the file gets no such message.
            If mEsisteInsiemeVuoto Then
              Dim mTesto As String = mAnag.RagioneSociale & " non è stato completato, mancano dati (es. indirizzo)?"
              mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
              mMessaggio.Gruppo = "Errori"
              mLista.Add(mMessaggio)
              mEsisteInsiemeVuoto = False
            End If

            ' This is the reverse of the other importers: an existing company is skipped, and only
            ' a name not yet in the database produces a new supplier record.
            mAnag = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", Trim(mValori(0) & " " & mValori(2)), False)
            If mAnag Is Nothing Then
              'Nuova anagrafica
              mAnag = New CAnagrafica
              mIndirDomFisc = Nothing
              mSaltaAnaErrata = False
              mEsisteInsiemeVuoto = True
              mAnag.RagioneSociale = Trim(mValori(0) & " " & mValori(2))
              mAnag.LinkTitolo = mTitolo
              mAnag.Fornitore = True
            Else
              mSaltaAnaErrata = True
            End If
          ElseIf Not mSaltaAnaErrata Then
            'Aggiungo i dettagli all'anagrafica
            If mValori(0).Trim.StartsWith("Domicilio fiscale") Then
              ' A "Domicilio fiscale" row supplies the street, taken from field 1, for the
              ' residence address.
              mIndirDomFisc = mAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
              mIndirDomFisc.Indirizzo = mValori(1).Trim
            ElseIf IsNumeric(mValori(1).Trim) Then
              ' A numeric field 1 marks the postcode row, with comune and provincia in fields 2
              ' and 3. The residence address is fetched here if no "Domicilio fiscale" row came
              ' first.
              If mIndirDomFisc Is Nothing Then mIndirDomFisc = mAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
              mIndirDomFisc.CAP = mValori(1).Trim
              mIndirDomFisc.Comune = mValori(2).Trim
              mIndirDomFisc.Provincia = mValori(3).Trim

              mIndirDomicilio = mAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
              ' The completed residence address is copied into the domicile address and, next,
              ' into the postal address, so all three carry the same data.
              mIndirDomFisc.Clona(False, mIndirDomicilio, "", True, False, False, Nothing)

              mIndir = mAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
              mIndirDomFisc.Clona(False, mIndir, "", True, False, False, Nothing)

              ' The supplier is saved once, at its postcode row, which is therefore required for
              ' the record to reach the database.
              If mAnag.Persisti(True) = SqlRisultato.srOk Then
                mTotImportati += 1
                mMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, mAnag.RagioneSociale & " - OK")
                mMessaggio.Gruppo = "Importati"
                mLista.Add(mMessaggio)
              Else
                Dim mTesto As String = mAnag.RagioneSociale & " è stato importato ma non è stato salvato nel database"
                mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, mTesto)
                mMessaggio.Gruppo = "Errori"
                mLista.Add(mMessaggio)
              End If
              ' After the save, rows up to the next heading are skipped and the incomplete marker
              ' is cleared, so the company is not reported as unfinished.
              mSaltaAnaErrata = True
              mEsisteInsiemeVuoto = False
            End If
          End If
        End If
        If pMostraProgresso Then
          If mCount Mod 20 = 0 Then frmP.Aggiorna(mCount, "Importazione dati", "Importati " & mCount & " elementi...")
        End If
      Next

      If pMostraProgresso Then frmP.Close()

      If mLista.Count > 0 Then
        Dim mTesto As String = "Importate " & mTotImportati & " anagrafiche"
        frmMessaggio.Carica(eTipoFrmMessaggio.SoloInformazione, mLista, "IMPOSTAZIONE ANAGRAFICHE GSI", , "Risultato importazione anagrafiche", mTesto)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Imposta W o R su tutta l'impostazione delle proprietà di un report
  ''' in modo tale da rendere più veloce l'apertura
  ''' </summary>
  Public Function CR_AggiornaImpostazioniReport(pNomeProprietà As String, pValore As String) As Boolean
    ' Nothing changes unless the user confirms; on No the function returns the default False.
    If MSMsgBox("Si desidera applicare questa impostazione a tutti i report per cui sono state definite delle impostazioni personalizzate?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
      Dim mSql As String

      ' One UPDATE sets Valore_Stringa on every row in group 'Report' with the given property
      ' name, so every report with stored settings gets the same value; both values pass through
      ' MainDB.SqlString.
      mSql = "Update Parametri Set Valore_Stringa = " & MainDB.SqlString(pValore)
      mSql &= " Where Gruppo = 'Report' And Nome_Proprieta = " & MainDB.SqlString(pNomeProprietà) & ""

      Dim mRis As SqlRisultato = MainDB.EseguiSql(mSql)

      If mRis <> SqlRisultato.srOk Then MSMsgBox("Errore durante il salvataggio dei dati, operazione annullata", , MsgBoxStyle.Exclamation)

      ' True only when the statement succeeded; on failure the user has already been warned.
      Return mRis = SqlRisultato.srOk
    End If
  End Function

  ''' <summary>
  ''' Stampa o mostra tutti i testi con lo stesso prifisso
  ''' </summary>
  Public Sub CR_AggiornaTextObject(ByRef pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pPrefisso As String, pColoreSfondo As Color, Optional pOmbreggiatura As Boolean = False, Optional pTesto As String = Nothing, Optional pMostra As Boolean = True)
    ' Every section and object of the report is visited, but only text objects are changed.
    For Each mSection As CrystalDecisions.CrystalReports.Engine.Section In pReport.ReportDefinition.Sections
      For Each mOggetto As CrystalDecisions.CrystalReports.Engine.ReportObject In mSection.ReportObjects
        If mOggetto.Kind = CrystalDecisions.Shared.ReportObjectKind.TextObject Then
          ' An empty prefix selects every text object; otherwise the name prefix is compared
          ' case-insensitively under the current culture.
          If pPrefisso = "" OrElse mOggetto.Name.StartsWith(pPrefisso, StringComparison.CurrentCultureIgnoreCase) Then
            Dim mText As CrystalDecisions.CrystalReports.Engine.TextObject = CType(mOggetto, CrystalDecisions.CrystalReports.Engine.TextObject)
            mText.Border.BackgroundColor = pColoreSfondo
            mText.Border.HasDropShadow = pOmbreggiatura

            ' Suppression is the inverse of pMostra, so passing False hides the matched objects.
            mText.ObjectFormat.EnableSuppress = Not pMostra
            ' Passing Nothing for pTesto leaves the current text unchanged.
            If pTesto IsNot Nothing Then mText.Text = pTesto
          End If
        End If
      Next
    Next

    ' Recursion starts only from the main report. Subreports get the same prefix, colour and
    ' shadow, but pTesto is omitted and pMostra is True, so their text is never replaced and their
    ' matches are always shown.
    If Not pReport.IsSubreport Then
      For Each mSub As CrystalDecisions.CrystalReports.Engine.ReportDocument In pReport.Subreports
        CR_AggiornaTextObject(mSub, pPrefisso, pColoreSfondo, pOmbreggiatura, , True)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Imposta un testo specifico
  ''' </summary>
  Public Sub CR_TestoTextObject(ByRef pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pNome As String, pTesto As String)
    ' The name must match exactly, ignoring case, since both sides are uppercased; for example
    ' "titolo" matches an object named "Titolo" but not "Titolo2".
    Dim mPref As String = UCase(pNome)
    For Each mSection As CrystalDecisions.CrystalReports.Engine.Section In pReport.ReportDefinition.Sections
      For Each mOggetto As CrystalDecisions.CrystalReports.Engine.ReportObject In mSection.ReportObjects
        If mOggetto.Kind = CrystalDecisions.Shared.ReportObjectKind.TextObject Then
          If UCase(mOggetto.Name) = mPref Then
            Dim mText As CrystalDecisions.CrystalReports.Engine.TextObject = CType(mOggetto, CrystalDecisions.CrystalReports.Engine.TextObject)
            If pTesto IsNot Nothing Then mText.Text = pTesto
          End If
        End If
      Next
    Next

    ' Subreports of the main report get the same name and text, so a same-named object in any
    ' subreport is updated too.
    If Not pReport.IsSubreport Then
      For Each mSub As CrystalDecisions.CrystalReports.Engine.ReportDocument In pReport.Subreports
        CR_TestoTextObject(mSub, pNome, pTesto)
      Next
    End If
  End Sub

End Module
