' Patch routines that bring an existing database up to date by seeding catalogue entries,
' regenerating stored descriptions, realigning work-sheet visibility flags, setting program
' parameters and importing message-text templates from files. The catalogue patches share one
' sequence: find or create a protected domain record under 'Catalogo'/'Tipi_Dominio', then find or
' create its sub-domain record, whose Dominio is the domain's Descrizione, then add each value
' through CatalogoGlobale_Crea, stopping at the first failure. The description patches load every
' record of one type, recompute its short and long descriptions and save only records whose state
' no longer reads psNoModificato. Template import runs in order: GetCollTestiComunicazioni loads
' the existing models for a layout type, then ImportaTestoModelloStampa adds each missing title
' from a text file.
Imports System.Net.Mail
Imports ZXing

Partial Public Module mMSPatch



  ''' <summary>
  ''' Builds the DatiMancanti catalogue chain and its three values ANA_UI, ANA_PERS and ANA_FORN.
  ''' Every failure logs and leaves through Exit Function, so the Boolean result is then its default
  ''' False; True is returned only after all steps succeed.
  ''' </summary>
  Public Function PatchCreaCatalogoDatiMancanti(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim aCatalogo_TipiDominio As CCatalogo
    Dim aCatalogo_TipiDatiMancanti As CCatalogo
    Dim aQuery As String

    'Catalogo.DatiMancanti.TipiSottoDominio.DatiMancanti
    Dim CollComboDatiMancanti As New CPerCollection(true, Nothing, mainDb)
    aQuery = "Select * From Catalogo"
    aQuery &= " Where Catalogo.Dominio = 'Catalogo'"
    aQuery &= " And Catalogo.Descrizione = 'DatiMancanti'"
    aQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    ' Looks up the domain record; running the patch again finds it and reuses it instead of
    ' creating a duplicate.
    Call CollComboDatiMancanti.CaricaDaQuery(aQuery, True, mainDb, GetType(CCatalogo))
    If CollComboDatiMancanti.Count = 0 Then
      aCatalogo_TipiDominio = New CCatalogo()
      aCatalogo_TipiDominio.Dominio = "Catalogo"
      aCatalogo_TipiDominio.SottoDominio = "Tipi_Dominio"
      aCatalogo_TipiDominio.Proteggi = True
      aCatalogo_TipiDominio.Descrizione = "DatiMancanti"
      aCatalogo_TipiDominio.DescrizioneBreve = "DatiMancanti"
      aCatalogo_TipiDominio.DescrizionePlurale = "DatiMancanti"
      ' A Persisti result of 0 is treated as success here; any other value aborts the whole patch
      ' before the sub-domain and values are created.
      If aCatalogo_TipiDominio.Persisti() = 0 Then
      Else
        mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': dominio 'Catalogo'", "Patch")
        Exit Function
      End If
    Else
      ' If several records match, only the first one loaded is used.
      aCatalogo_TipiDominio = CollComboDatiMancanti(0)
    End If
    aQuery = "Select * From Catalogo"
    ' The sub-domain lookup keys on the domain's Descrizione, 'DatiMancanti', quoted through
    ' SqlString, which ties the two records together.
    aQuery &= " Where Catalogo.Dominio = " & mainDb.SqlString(aCatalogo_TipiDominio.Descrizione)
    aQuery &= " And Catalogo.Descrizione = 'CategoriaDatiMancanti'"
    aQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    Call CollComboDatiMancanti.CaricaDaQuery(aQuery, True, mainDb, GetType(CCatalogo))
    If CollComboDatiMancanti.Count = 0 Then
      aCatalogo_TipiDatiMancanti = New CCatalogo()
      aCatalogo_TipiDatiMancanti.Dominio = aCatalogo_TipiDominio.Descrizione
      aCatalogo_TipiDatiMancanti.SottoDominio = "Tipi_Sotto_Dominio"
      aCatalogo_TipiDatiMancanti.Proteggi = True
      aCatalogo_TipiDatiMancanti.Descrizione = "CategoriaDatiMancanti"
      aCatalogo_TipiDatiMancanti.DescrizioneBreve = "CategoriaDatiMancanti"
      aCatalogo_TipiDatiMancanti.DescrizionePlurale = "CategoriaDatiMancanti"
      If aCatalogo_TipiDatiMancanti.Persisti() = 0 Then
      Else
        mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': sottodominio '" & aCatalogo_TipiDatiMancanti.descrizione & "'", "Patch")
        Exit Function
      End If
    End If

    ' Values are created in order; if ANA_UI fails, ANA_PERS and ANA_FORN are not attempted.
    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("CategoriaDatiMancanti", "ANA_UI", "Anagrafica Unità immobiliari", True, Nothing, True, False, 1)) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': CategoriaDatiMancanti 'ANA_UI' ", "Patch")
      Exit Function
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("CategoriaDatiMancanti", "ANA_PERS", "Anagrafica persone", True, Nothing, True, False, 2)) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': CategoriaDatiMancanti 'ANA_PERS' ", "Patch")
      Exit Function
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("CategoriaDatiMancanti", "ANA_FORN", "Anagrafica fornitori", True, Nothing, True, False, 3)) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': CategoriaDatiMancanti 'ANA_FORN' ", "Patch")
      Exit Function
    End If
    Return True
  End Function

  ''' <summary>
  ''' Rewrites the stored short and long descriptions of every building from CreaDescrizioneBreve
  ''' and CreaDescrizioneLunga.
  ''' </summary>
  Public Function PatchAggiornaDescrizioneEdifici(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    'Se alla prima patch il DB è già aggiornato, le 'cose da fare' sono in mMsPatch 
    Dim pColl As New CPerCollection(True, Nothing, mainDb)
    pColl.CaricaElementi(GetType(CEdificio))

    Dim mItem As CEdificio
    For Each mItem In pColl
      mItem.SysDescrizioneBreve = mItem.CreaDescrizioneBreve()
      mItem.SysDescrizioneLunga = mItem.CreaDescrizioneLunga()
      ' Records still marked psNoModificato after the assignments are skipped, so only those that
      ' changed are written.
      If mItem.State = PerState.psNoModificato Then
      Else
        mItem.Persisti(True, True, True)
      End If
    Next

    ' Returns True whatever the outcome of the individual saves.
    Return True
  End Function

  ''' <summary>
  ''' Same sequence as the building patch, applied to every CScala record.
  ''' </summary>
  Public Function PatchAggiornaDescrizioneScale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    'Se alla prima patch il DB è già aggiornato, le 'cose da fare' sono in mMsPatch 
    Dim pColl As New CPerCollection(True, Nothing, mainDb)
    pColl.CaricaElementi(GetType(CScala))
    Dim mItem As CScala
    For Each mItem In pColl
      mItem.SysDescrizioneBreve = mItem.CreaDescrizioneBreve()
      mItem.SysDescrizioneLunga = mItem.CreaDescrizioneLunga()
      If mItem.State = PerState.psNoModificato Then
      Else
        mItem.Persisti(True, True, True)
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Same description rebuild for CPolizza, but with the loop inside a Try block.
  ''' </summary>
  Public Function PatchAggiornaDescrizionePolizze(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim pColl As New CPerCollection(True, Nothing, mainDb)
    Try

    pColl.CaricaElementi(GetType(CPolizza))
    Dim mItem As CPolizza
    For Each mItem In pColl
      mItem.SysDescrizioneBreve = mItem.CreaDescrizioneBreve()
      mItem.SysDescrizioneLunga = mItem.CreaDescrizioneLunga()
      If mItem.State = PerState.psNoModificato Then
      Else
        ' Passes False as the first Persisti argument, where the building and staircase patches
        ' pass True.
        mItem.Persisti(False, True, True)
      End If
    Next
    Catch ex As Exception

    End Try
    ' Any exception raised while loading or saving is caught and discarded, so the patch still
    ' returns True and later policies in the loop are not processed.
    Return True
  End Function

	''' <summary>
	''' Aligns both site-visibility flags of work sheets with Non_Spedire_Su_Sito, in two UPDATE
	''' statements run in sequence; if the first does not return 0, the second is not run.
	''' </summary>
	Public Function Patch_AggiornaVisibilitàOnlineSchedeLavoro2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim aQuery As String

		' Example: a row with Non_Spedire_Su_Sito 'N' and both visibility flags 'N' becomes
		' visible to both. A row with mixed flags, such as Condomini 'S' and Fornitori 'N',
		' matches neither statement and is left as it is.
		aQuery = "Update SchedeLavori Set Sito_Visibile_Condomini = 'S', Sito_Visibile_Fornitori = 'S'"
		aQuery &= " Where (Non_Spedire_Su_Sito = 'N')"
		aQuery &= " And (Sito_Visibile_Condomini = 'N' And Sito_Visibile_Fornitori = 'N')"
		If mainDb.ExecuteSqlNow(Nothing, aQuery) = 0 Then
		Else
			Return False
		End If

		' The reverse case: rows excluded from the site that are still visible to both are hidden
		' from both.
		aQuery = "Update SchedeLavori Set Sito_Visibile_Condomini = 'N', Sito_Visibile_Fornitori = 'N'"
		aQuery &= " Where (Non_Spedire_Su_Sito = 'S')"
		aQuery &= " And (Sito_Visibile_Condomini = 'S' And Sito_Visibile_Fornitori = 'S')"
		If mainDb.ExecuteSqlNow(Nothing, aQuery) = SqlRisultato.srOk Then
			Return True
		Else
			Return False
		End If
	End Function

  ''' <summary>
  ''' Adds the TMAXL value to the Rivenditori catalogue, logging and returning False when
  ''' CatalogoGlobale_Crea gives back nothing.
  ''' </summary>
  Public Function PatchAggiungiRivenditoreTMAXLab(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    
    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("Rivenditori", "TMAXL", "Rivenditore Demo", True, Nothing, True, False, 4)) Then
      Return True
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo Rivenditori: Rivenditore Demo", "Patch")
      Return False
    End If
  End Function

  ''' <summary>
  ''' Turns the older DestinatariInvioEmail program parameter into the two Gecoonline communication
  ''' settings, then saves them.
  ''' </summary>
  Public Function PatchGecoonline_InizializzaPubblicazionePubblicabili(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

    Dim DestinatariMail As String = GetParametroProgramma("ModuloOnline", "DestinatariInvioEmail").valorestringa
    If DestinatariMail = "2" Then 'solo utenti abilitati
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_AvvisaPubblicazione_Notizia = True
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_SoloUtentiAbilitati = True
    ElseIf DestinatariMail = "1" Then 'solo condomini
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_AvvisaPubblicazione_Notizia = True
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_SoloUtentiAbilitati = False
    Else 'tutti
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_AvvisaPubblicazione_Notizia = False
      MainGecoonline.ImpostazioniProgramma.Comunicazioni_SoloUtentiAbilitati = True
    End If

    ' The result of Persisti is not checked, so the patch returns True even if the save fails.
    MainGecoonline.ImpostazioniProgramma.Persisti()
    Return True
  End Function

  Public Function PatchAggiornaCatalogoTipoSchedaLavoro_Online(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

    
    ' Creates the ONLINE work-sheet type; PatchNonProteggereTipiSchedeLavori later leaves this
    ' value protected.
    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiSchedeLavori", "ONLINE", "Segnalazione Gecoonline", True, Nothing, True, False, "ONLINE")) Then
      Return True
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo scheda lavoro - online: TipiSchedeLavori 'ONLINE' ", "Patch")
      Return False
    End If
  End Function

  ''' <summary>
  ''' Builds the ModelliAvvisi catalogue chain in the same find-or-create sequence as the
  ''' DatiMancanti patch, but returns False explicitly on each failure. It then adds thirteen
  ''' notice-model types, each passing its own code as the final argument, and stops at the first
  ''' one CatalogoGlobale_Crea does not return.
  ''' </summary>
  Public Function PatchCreaCatalogoModelliAvvisi(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean

    Dim aCatalogo_TipiDominio As CCatalogo
    Dim aCatalogo_TipiModelliAvvisi As CCatalogo
    Dim aQuery As String

    'Catalogo.ModelliAvvisi.TipiSottoDominio.TipiModelliAvvisi
    Dim CollComboTipiAvvisi As New CPerCollection(True, Nothing, mainDb)
    aQuery = "Select * From Catalogo"
    aQuery &= " Where Catalogo.Dominio = 'Catalogo'"
    aQuery &= " And Catalogo.Descrizione = 'ModelliAvvisi'"
    aQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    Call CollComboTipiAvvisi.CaricaDaQuery(aQuery, True, mainDb, GetType(CCatalogo))
    If CollComboTipiAvvisi.Count = 0 Then
      aCatalogo_TipiDominio = New CCatalogo()
      aCatalogo_TipiDominio.Dominio = "Catalogo"
      aCatalogo_TipiDominio.SottoDominio = "Tipi_Dominio"
      aCatalogo_TipiDominio.Proteggi = True
      aCatalogo_TipiDominio.Descrizione = "ModelliAvvisi"
      aCatalogo_TipiDominio.DescrizioneBreve = "ModelliAvvisi"
      aCatalogo_TipiDominio.DescrizionePlurale = "ModelliAvvisi"
      If aCatalogo_TipiDominio.Persisti() = 0 Then
      Else
        mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': dominio 'Catalogo'", "Patch")
        Return False
      End If
    Else
      aCatalogo_TipiDominio = CollComboTipiAvvisi(0)
    End If
    aQuery = "Select * From Catalogo"
    ' The sub-domain record is matched on the domain's Descrizione, 'ModelliAvvisi'.
    aQuery &= " Where Catalogo.Dominio = " & mainDb.SqlString(aCatalogo_TipiDominio.Descrizione)
    aQuery &= " And Catalogo.Descrizione = 'TipiModelliAvvisi'"
    aQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    Call CollComboTipiAvvisi.CaricaDaQuery(aQuery, True, mainDb, GetType(CCatalogo))
    If CollComboTipiAvvisi.Count = 0 Then
      aCatalogo_TipiModelliAvvisi = New CCatalogo()
      aCatalogo_TipiModelliAvvisi.Dominio = aCatalogo_TipiDominio.Descrizione
      aCatalogo_TipiModelliAvvisi.SottoDominio = "Tipi_Sotto_Dominio"
      aCatalogo_TipiModelliAvvisi.Proteggi = True
      aCatalogo_TipiModelliAvvisi.Descrizione = "TipiModelliAvvisi"
      aCatalogo_TipiModelliAvvisi.DescrizioneBreve = "TipiModelliAvvisi"
      aCatalogo_TipiModelliAvvisi.DescrizionePlurale = "TipiModelliAvvisi"
      If aCatalogo_TipiModelliAvvisi.Persisti() = 0 Then
      Else
        mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': sottodominio '" & aCatalogo_TipiModelliAvvisi.descrizione & "'", "Patch")
        Return False
      End If
    End If

    ' From here on, each value depends on the previous ones succeeding; a failure on DEL, for
    ' example, means none of the other twelve types are created.
    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "DEL", "Delibera", True, Nothing, True, False, "DEL")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'DEL' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "TRAS", "Trasloco", True, Nothing, True, False, "TRAS")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'TRAS' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "SOSPSERV", "Sospensione servizi", True, Nothing, True, False, "SOSPSERV")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'SOSPSERV' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "RIST", "Ristrutturazione", True, Nothing, True, False, "RIST")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'RIST' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "ORARIS", "Orario riscaldamento", True, Nothing, True, False, "ORARIS")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'ORARIS' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "SIN", "Denuncia sinistro", True, Nothing, True, False, "SIN")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'SIN' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "PERD", "Perdita", True, Nothing, True, False, "PERD")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'PERD' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "ORD", "Ordine", True, Nothing, True, False, "ORD")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'ORD' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "DISP", "Dispersione", True, Nothing, True, False, "DISP")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'DISP' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "COVER", "Controller Cover", True, Nothing, True, False, "COVER")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'COVER' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "INFR", "Infrazione", True, Nothing, True, False, "INFR")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'INFR' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "PER", "Permesso", True, Nothing, True, False, "PER")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'PER' ", "Patch")
      Return False
    End If

    If FunzioniGlobali.Assigned(CatalogoGlobale_Crea("TipiModelliAvvisi", "NEC", "Necrologio", True, Nothing, True, False, "NEC")) Then
    Else
      mainController.ScriviLog(TipoLog.errore, "Errore nella creazione del catalogo '" & aCatalogo_TipiDominio.descrizione & "': TipiModelliAvvisi 'NEC' ", "Patch")
      Return False
    End If

    Return True
  End Function

	''' <summary>
	''' Links the Energrid invoice settings to the supplier record returned by GetFornitore for the
	''' ENERGRID flow code.
	''' </summary>
	Public Function PatchIAF_InizializzaEnergrid(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean

		Dim fornitoreEnergrid As CAnagrafica = New CFlussoFatture With {.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENERGRID}.GetFornitore()
		' When no supplier record is found, nothing is created and the patch still reports
		' success.
		If AssignedAndSet(fornitoreEnergrid) Then
			Dim impostazioneEnergrid = New CFattureTelematiche_Energrid_ImpostazioniGlobali With {
					.LinkEnergrid = fornitoreEnergrid
			}
			' The settings are saved only when their state is no longer psNoModificato; a nonzero
			' Persisti result is logged and makes the patch fail.
			If impostazioneEnergrid.State <> PerState.psNoModificato Then
				If impostazioneEnergrid.Persisti() <> 0 Then
					mainController.ScriviLog(TipoLog.errore, "Errore inizializzazione IAF - Energrid' ", "Patch")
					Return False
				End If
			End If
		End If

		Return True
	End Function

	Public Function PatchLasciaAttivoVecchioModuloOnline(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean


		' The check is a substring match of the studio's client code against the comma-separated
		' list, and it runs only for a non-empty code.
		If Not String.IsNullOrEmpty(mainInstaller.AnagraficaStudio.CodiceCliente) AndAlso "000010,000013,000025,000027,000029,000043,000060,000066,000068,000079,000082,000085,000096,000100,000106,000113,000140,000162,000164,000170,000174,000185,000187,000200,000210,000211,000214,000216,000218,000229,000231,000246,000254,000257,000298,000353,000361,000380,000381,000387,000398,000399,000407,000410,000412,000413,000448,000464,000471,000477,000507,000531,000538,000564".Contains(mainInstaller.AnagraficaStudio.CodiceCliente) Then
			' Sets UsaVecchiaVersione to True and saves it only if that changed its state; a
			' failed save logs an error and returns False.
			Dim impostazione = GetParametroProgramma("ModuloOnline", "UsaVecchiaVersione", True)
			impostazione.ValoreBooleano = True
			If impostazione.State <> PerState.psNoModificato Then
				If impostazione.Persisti() <> 0 Then
					mainController.ScriviLog(TipoLog.errore, "Errore impostazione - Usa vecchio gecooline' ", "Patch")
					Return False

				End If
			End If
		End If

		Return True

	End Function

  ''' <summary>
  ''' Returns the text-editor print models of one layout type, found by matching the given code
  ''' against the Valore field of the TipiImpaginazioneTesto global collection.
  ''' </summary>
  Public Function GetCollTestiComunicazioni(ByVal pCodiceCategoria As String) As CPerCollection
    Dim CatalogoTipoImpaginazione As CCatalogo
    Dim ColModelli As CPerCollection
    CatalogoTipoImpaginazione = CType(MainDb.TrovaCollezioneGlobale("TipiImpaginazioneTesto").TrovaIlPrimoDalValoreDelCampo("Valore", pCodiceCategoria), CCatalogo)
    ColModelli = New CPerCollection(False, Nothing, MainDb)
    ColModelli.CaricaElementi(GetType(CModelloStampa))
    ' When no layout type matches, no filters are added and Carica is not called, so the caller
    ' gets the collection as CaricaElementi left it.
    If AssignedAndSet(CatalogoTipoImpaginazione) Then
      ' The two filters are joined with AND: Editor_Testo must be 'S' and Id_Tipo_Impaginazione
      ' must equal the layout type's Id.
      ColModelli.ListaCondizioni.AggiungiFiltro("", "Editor_Testo", " = ", "'S'", "", True, " AND ", "", "EditorTesto")
      ColModelli.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Impaginazione", " = ", CatalogoTipoImpaginazione.Id, "", True, " AND ")
      ColModelli.Carica()
    End If
    Return ColModelli
  End Function

  ''' <summary>
  ''' For the DURC and VISURA expiry postings, loads the existing models once per type, then imports
  ''' the EMAIL and SMS texts. Both calls share that collection, so a model added by the first call
  ''' is already in it when the second call checks.
  ''' </summary>
  Public Function PatchAggiungiTestiModelliComunicazioniDUCRVISURA(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean
    Dim CodiceTipoimpaginazione As String
    Dim CollAttuali As CPerCollection
    'PostalizzazioneScadenzaDURC
    CodiceTipoimpaginazione = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneScadenzaDURC)
    CollAttuali = GetCollTestiComunicazioni(CodiceTipoimpaginazione)
    ImportaTestoModelloStampa(CodiceTipoimpaginazione, "Testo EMAIL", CollAttuali)
    ImportaTestoModelloStampa(CodiceTipoimpaginazione, "Testo SMS", CollAttuali)
    'PostalizzazioneScadenzaVISURA
    CodiceTipoimpaginazione = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneScadenzaVISURA)
    CollAttuali = GetCollTestiComunicazioni(CodiceTipoimpaginazione)
    ImportaTestoModelloStampa(CodiceTipoimpaginazione, "Testo EMAIL", CollAttuali)
    ImportaTestoModelloStampa(CodiceTipoimpaginazione, "Testo SMS", CollAttuali)
    Return True
  End Function

  ''' <summary>
  ''' Adds a print model named pTitolo to pModelliEsistenti unless one with that name already
  ''' exists. The names are compared case-insensitively, so 'testo sms' and 'Testo SMS' count as the
  ''' same model.
  ''' </summary>
  Public Function ImportaTestoModelloStampa(ByVal pCodiceTipoModello As String, ByVal pTitolo As String, ByRef pModelliEsistenti As CPerCollection) As Boolean
    Dim mModello As CModelloStampa
    Dim Trovato As Boolean
    Trovato = False
    For Each cModello As CModelloStampa In pModelliEsistenti
      If cModello.Nome.ToLower = pTitolo.ToLower Then Trovato = True : Exit For
    Next
    If Trovato = False Then
      Dim NomePath As String
      ' Example: code ABC and title 'Testo EMAIL' read 'ABC_Testo EMAIL.txt' from the 'Testi
      ' modelli stampa' folder under the application directory.
      NomePath = My.Application.Info.DirectoryPath & "\Testi modelli stampa\" & pCodiceTipoModello & "_" & pTitolo & ".txt"
      If My.Computer.FileSystem.FileExists(NomePath) Then
        ' AggiungiNuovo places the new model inside the passed collection, so later calls given
        ' the same collection see it and do not add it again.
        mModello = CType(pModelliEsistenti.AggiungiNuovo(Nothing, -1, Nothing, True), CModelloStampa)
        mModello.Nome = pTitolo
        mModello.TestoRTF = My.Computer.FileSystem.ReadAllText(NomePath)
        ' A nonzero Persisti result is only logged as a notice; the function still returns True.
        If (mModello.Persisti(False, False, False) = 0) Then
        Else : MainController.ScriviLog(TipoLog.notifica, "Crea modello comunicazione: codice """ & pCodiceTipoModello & """ non riuscito")
          If MainController.IsDebugging() Then Stop
        End If
      Else
        ' A missing template file creates nothing; Stop breaks into the debugger only when
        ' IsDebugging is true, and normal runs continue silently.
        If MainController.IsDebugging() Then Stop
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Clears the protection flag on every work-sheet type except ONLINE.
  ''' </summary>
  Public Function PatchNonProteggereTipiSchedeLavori(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean
    Dim pcat As CCatalogo
    Dim cv As String

    Dim ret As Boolean = True

    For Each pcat In MainDb.TrovaCollezioneGlobale("TipiSchedeLavori")
      cv = pcat.valore

      If cv <> "ONLINE" Then
        pcat.Proteggi = False
        If pcat.State = PerState.psNoModificato Then
        Else
          ' A failed save does not stop the loop; it only clears ret, so the remaining types are
          ' still processed and a single error is logged at the end.
          If pcat.Persisti() = 0 Then

          Else

            ret = False
          End If
        End If
      End If
    Next
    If ret = False Then
      mainController.ScriviLog(TipoLog.errore, "Errore impostazione protezione nei tipi scheda lavoro ", "Patch")
    End If

    Return ret
  End Function

#Region "GECO-410"
  ''' <summary>
  ''' Reports success without touching the database.
  ''' </summary>
  Public Function PatchEliminaTabellaAccountEmail(ByRef vSender As Object, ByVal vCheckList As windows.Forms.CheckedListBox) As Boolean

    Return True
  End Function
#End Region

End Module
