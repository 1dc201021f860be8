' Shared helpers for the Windows Forms layer and for program-wide settings. They fill, search and
' select combo boxes, read and write text and date controls, pick contact records by type, and
' look up or create catalog and parameter records. Settings come from GetParametroProgramma
' (program-level records, created with defaults when missing) and from MainInstaller's local
' parameters. AggiornaOpzioniProgramma copies them into the global objects
' GlobParametriComuniProgramma and GlobParametriInternazionali, which hold only their type
' defaults until it runs. Recapiti_GetPerTipo and Recapiti_GetPredefinito call each other, and the
' MS combo helpers resolve each item back to its persistent element through
' MainController.TrovaCaller.
Imports Microsoft.Win32
Imports System.Reflection


Module FunzioniFrameWorkMS

    ''' <summary>
    ''' Process-wide settings instance, created empty at module load; its values stay at False,
    ''' Nothing or 0 until AggiornaOpzioniProgramma copies the stored parameters into it.
    ''' </summary>
    Public GlobParametriComuniProgramma As New cParametriComuniProgramma
    ''' <summary>
    ''' International settings (currency symbol and decimals, country code, language), filled only
    ''' by AggiornaOpzioniProgramma, like the object above.
    ''' </summary>
    Public GlobParametriInternazionali As New mParametriInternazionali.cParametriInternazionali

    ''' <summary>
    ''' Plain holder of program-wide flags: every property reads and writes its own private field
    ''' with no validation, so the only logic here is MoltiplicatoreConabile; the values come from
    ''' AggiornaOpzioniProgramma.
    ''' </summary>
    Public Class cParametriComuniProgramma
        ''' <summary>
        ''' Backing fields. Inizializzato is set to True by AggiornaOpzioniProgramma before any
        ''' value is read, so it marks that a load has started, not that each value below has been
        ''' filled.
        ''' </summary>
        Private mInizializzato As Boolean, mInvertiSegno As Boolean, mDataITAInQuery As Boolean, mIgnoraSostituzioneCaratteriInQry As Boolean
        Private mIndirizzo_PrecedenzaLocalità As Boolean, mConcatena_Interno_Subalterno As Boolean
        ''' <summary>
        ''' SeparatoreInternoSubalterno is the only String among these fields; it is Nothing until
        ''' loaded, and GetParametroProgramma gives its record a dash as the default when the record
        ''' is first created.
        ''' </summary>
        Private mSeparatore_Interno_Subalterno As String, mIncludiCodiceInRiferimentoUI As Boolean, mAbilitaDebug As Boolean, mAbilitaLogCache As Boolean, mAbilitaOttimizzazione1 As Boolean
        Private mDisabilitaControlliCampiOggetto As Boolean, mSEPA_Marzo24 As Boolean, mFlussiTelematici_UsaDataOperazioneSeValutaMinore As Boolean, mFlussiTelematici_UsaDataOperazioneSeValutaMaggiore As Boolean, mCriterioBilancioInOrdinamentoPerPrimaUI As Boolean, mPiùDecimaliNelSaldoIniziale As Boolean
        Public Property AbilitaDebug As Boolean
            Get
                Return mAbilitaDebug
            End Get
            Set(value As Boolean)
                mAbilitaDebug = value
            End Set
        End Property
        Public Property AbilitaLogCache As Boolean
            Get
                Return mAbilitaLogCache
            End Get
            Set(value As Boolean)
                mAbilitaLogCache = value
            End Set
        End Property
        Public Property AbilitaOttimizzazione1 As Boolean
            Get
                Return mAbilitaOttimizzazione1
            End Get
            Set(value As Boolean)
                mAbilitaOttimizzazione1 = value
            End Set
        End Property
        Public Property DisabilitaControlliCampiOggetto As Boolean
            Get
                Return mDisabilitaControlliCampiOggetto
            End Get
            Set(value As Boolean)
                mDisabilitaControlliCampiOggetto = value
            End Set
        End Property
        Public Property SEPA_Marzo24 As Boolean
            Get
                Return mSEPA_Marzo24
            End Get
            Set(value As Boolean)
                mSEPA_Marzo24 = value
            End Set
        End Property
        Public Property FlussiTelematici_UsaDataOperazioneSeValutaMinore As Boolean
            Get
                Return mFlussiTelematici_UsaDataOperazioneSeValutaMinore
            End Get
            Set(value As Boolean)
                mFlussiTelematici_UsaDataOperazioneSeValutaMinore = value
            End Set
        End Property
        Public Property FlussiTelematici_UsaDataOperazioneSeValutaMaggiore As Boolean
            Get
                Return mFlussiTelematici_UsaDataOperazioneSeValutaMaggiore
            End Get
            Set(value As Boolean)
                mFlussiTelematici_UsaDataOperazioneSeValutaMaggiore = value
            End Set
        End Property
        Public Property CriterioBilancioInOrdinamentoPerPrimaUI As Boolean
            Get
                Return mCriterioBilancioInOrdinamentoPerPrimaUI
            End Get
            Set(value As Boolean)
                mCriterioBilancioInOrdinamentoPerPrimaUI = value
            End Set
        End Property
        Public Property Inizializzato As Boolean
            Get
                Return mInizializzato
            End Get
            Set(ByVal value As Boolean)
                mInizializzato = value
            End Set
        End Property
        Public Property InvertiSegno As Boolean
            Get
                Return mInvertiSegno
            End Get
            Set(value As Boolean)
                mInvertiSegno = value
            End Set
        End Property
        ''' <summary>
        ''' Returns -1 when InvertiSegno is set and 1 otherwise, so multiplying an amount by it
        ''' flips the sign only under that option: 150 becomes -150 when InvertiSegno is True. IIf
        ''' returns Object, hence the CInt.
        ''' </summary>
        Public Function MoltiplicatoreConabile() As Integer

            Return CInt(IIf(InvertiSegno, -1, 1))

        End Function
        Public Property DataITAInQuery As Boolean
            Get
                Return mDataITAInQuery
            End Get
            Set(value As Boolean)
                mDataITAInQuery = value
            End Set
        End Property
        Public Property IgnoraSostituzioneCaratteriInQry As Boolean
            Get
                Return mIgnoraSostituzioneCaratteriInQry
            End Get
            Set(value As Boolean)
                mIgnoraSostituzioneCaratteriInQry = value
            End Set
        End Property
        Public Property Indirizzo_PrecedenzaLocalità As Boolean
            Get
                Return mIndirizzo_PrecedenzaLocalità
            End Get
            Set(value As Boolean)
                mIndirizzo_PrecedenzaLocalità = value
            End Set
        End Property
        Public Property ConcatenaInternoSubalterno As Boolean
            Get
                Return mConcatena_Interno_Subalterno
            End Get
            Set(value As Boolean)
                mConcatena_Interno_Subalterno = value
            End Set
        End Property
        Public Property IncludiCodiceInRiferimentoUI As Boolean
            Get
                Return mIncludiCodiceInRiferimentoUI
            End Get
            Set(value As Boolean)
                mIncludiCodiceInRiferimentoUI = value
            End Set
        End Property
        Public Property SeparatoreInternoSubalterno As String
            Get
                Return mSeparatore_Interno_Subalterno
            End Get
            Set(value As String)
                mSeparatore_Interno_Subalterno = value
            End Set
        End Property

        Public Property PiùDecimaliNelSaldoIniziale As Boolean
            Get
                Return mPiùDecimaliNelSaldoIniziale
            End Get
            Set(value As Boolean)
                mPiùDecimaliNelSaldoIniziale = value
            End Set
        End Property
        ''' <summary>
        ''' Cache variation percentage read from local parameters; AggiornaOpzioniProgramma converts
        ''' it into a number of seconds for MainGarbage.
        ''' </summary>
        Private mPercentualeCache As Integer
        Public Property PercentualeCache As Integer
            Get
                Return mPercentualeCache
            End Get
            Set(value As Integer)
                mPercentualeCache = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Builds a collection whose prototype and database manager come from vElement, sets its
    ''' element class to vElement's runtime type so the collection works with that exact subclass,
    ''' and optionally adds vElement as a member. When vElement is not assigned nothing is built and
    ''' the function returns Nothing, its default result.
    ''' </summary>
    Public Function InizializzaCollezioneDaOggetto(ByRef vElement As CPerElement, ByVal vAggiungi As Boolean) As CPerCollection

        If Assigned(vElement) Then
            InizializzaCollezioneDaOggetto = New CPerCollection(False, vElement, vElement.GestoreDb)
            InizializzaCollezioneDaOggetto.ClasseElementi = vElement.GetType
            If vAggiungi Then
                InizializzaCollezioneDaOggetto.AggiungiNuovo(vElement)
            End If
        End If

    End Function

    ''' <summary>
    ''' What counts as initialized depends on storage. An element with VirtualDB set passes in any
    ''' state except deleted. A database-backed element passes in any state except new. Unassigned
    ''' input gives False.
    ''' </summary>
    Public Function AssignedAndInizialized(ByVal vObject As CPerElement) As Boolean
        If Not Assigned(vObject) Then
            AssignedAndInizialized = False
        Else
            If vObject.VirtualDB Then
                AssignedAndInizialized = (vObject.State <> PerState.psCancellato)
            Else
                AssignedAndInizialized = (vObject.State <> PerState.psNuovo)
            End If
        End If

    End Function

    ''' <summary>
    ''' Stricter than AssignedAndInizialized for database-backed elements: it needs a non-zero Id
    ''' and a state other than deleted, so an element with Id 0 fails whatever its state. VirtualDB
    ''' elements only need to be in a state other than deleted.
    ''' </summary>
    Public Function AssignedAndSet(ByVal vObject As CPerElement) As Boolean

        If Not Assigned(vObject) Then
            AssignedAndSet = False
        Else
            If vObject.VirtualDB Then
                AssignedAndSet = (vObject.State <> PerState.psCancellato)
            Else
                AssignedAndSet = (vObject.Id <> 0 AndAlso vObject.State <> PerState.psCancellato)
            End If
        End If

    End Function

    ''' <summary>
    ''' Any text IsNumeric rejects, including an empty box, reads as 0, so callers cannot tell an
    ''' empty field from a typed zero; IsNumeric and CDec both parse with the current culture.
    ''' </summary>
    Public Function Txt_LeggiNumero(ByVal pTxt As MSControls.MSTextBox) As Decimal

        If IsNumeric(pTxt.Text) Then
            Return CDec(pTxt.Text)
        Else
            Return 0D
        End If

    End Function

    ''' <summary>
    ''' Clamps a request past the end to the last item: with 3 items a request for 7 selects index
    ''' 2. On an empty combo the last index is -1, so the selection is cleared. Smaller indexes are
    ''' passed through unchanged.
    ''' </summary>
    Public Sub Cmb_SelezionaIndice(ByVal pCmb As ComboBox, ByVal pIndice As Integer)

        Dim vUltimoIndice As Integer
        vUltimoIndice = pCmb.Items.Count - 1
        If pIndice <= vUltimoIndice Then
            pCmb.SelectedIndex = pIndice
        Else
            pCmb.SelectedIndex = vUltimoIndice
        End If

    End Sub

    ''' <summary>
    ''' Never returns Nothing. When no row is selected it returns a new empty-text item whose key is
    ''' pValoreChiaveSeNullo ("0" by default), so callers can read its key directly. A selected row
    ''' is returned as stored in the combo, so combo rows must be CCmbItem.
    ''' </summary>
    Public Function Cmb_ItemSelezionato(ByVal pCmb As System.Windows.Forms.ComboBox, Optional ByVal pValoreChiaveSeNullo As String = "0") As CCmbItem

        If pCmb.SelectedIndex <> -1 Then
            Return pCmb.SelectedItem
        Else
            Return New CCmbItem("", pValoreChiaveSeNullo)
        End If

    End Function

    ''' <summary>
    ''' Removes every entry whose underlying element, resolved through MainController.TrovaCaller,
    ''' is the same instance as pOggettoDaRimuovere (reference comparison, not Id), then optionally
    ''' selects another element. When pOggettoDaRimuovere is Nothing, nothing happens, not even the
    ''' selection.
    ''' </summary>
    Public Sub Cmb_Rimuovi(ByRef pCmb As MSControls.MSComboBox, ByRef pOggettoDaRimuovere As CPerElement, Optional ByVal pOggettoDaSelezionare As CPerElement = Nothing)

        Dim vIndice As Integer
        Dim vOggetto As Object

        If pOggettoDaRimuovere IsNot Nothing Then
            ' Walks backwards so RemoveAt does not shift the indexes still to be visited; going
            ' forwards would skip the entry after each removed one.
            For vIndice = pCmb.Items.Count - 1 To 0 Step -1
                vOggetto = MainController.TrovaCaller(pCmb.Items(vIndice))
                If vOggetto Is pOggettoDaRimuovere Then pCmb.Items.RemoveAt(vIndice)
            Next
            If pOggettoDaSelezionare IsNot Nothing Then
                MainController.SelezionaInControllo(pOggettoDaSelezionare, pCmb)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selects and returns the first item flagged Predefinito, in list order. With no flagged item
    ''' it clears the selection (when pSeleziona) and returns an empty-text item with key 0. An
    ''' empty combo returns the same placeholder but leaves the selection alone.
    ''' </summary>
    Public Function Cmb_TrovaPredefinito(ByRef pCmb As ComboBox, Optional ByVal pSeleziona As Boolean = True) As CCmbItem

        Dim vCmbItemCorrente As CCmbItem

        If pCmb.Items.Count > 0 Then
            For Each vCmbItemCorrente In pCmb.Items
                If vCmbItemCorrente.Predefinito Then
                    If pSeleziona Then pCmb.SelectedItem = vCmbItemCorrente
                    Return vCmbItemCorrente
                End If
            Next
            If pSeleziona Then pCmb.SelectedIndex = -1
            Return New CCmbItem("", 0)
        Else
            Return New CCmbItem("", 0)
        End If

    End Function
    ''' <summary>
    ''' Fills an MS combo with CEsercizio records whose Id_Condominio equals pIdCondominio,
    ''' optionally only those marked Attivo. The collection is built with pSender as owner and
    ''' MainDB, declared for CEsercizio, then given its conditions and ordering before
    ''' CaricaComboConColl fills the combo; pSelezionaSeUnico is passed on to that call.
    ''' </summary>
    Public Sub MsCmb_CaricaEsercizi(ByVal pSender As Object, ByVal pCmb As MSControls.MSComboBox, ByVal pIdCondominio As Integer, _
                            Optional ByVal pAperti As Boolean = True, Optional ByVal pSelezionaSeUnico As Boolean = True)

        Dim vCollEsercizi As CPerCollection
        vCollEsercizi = New CPerCollection(True, pSender, MainDB)
        vCollEsercizi.CaricaElementi(GetType(CEsercizio), , , , , , , )

        vCollEsercizi.ListaCondizioni.AggiungiFiltro(, "Id_Condominio", " = ", pIdCondominio)
        If pAperti Then
            ' The Attivo column holds the text S, so the value goes through MainDB.SqlString to be
            ' written as a string literal in the condition.
            vCollEsercizi.ListaCondizioni.AggiungiFiltro(, "Attivo", " = ", MainDB.SqlString("S"))
        End If

        ' Descending Data_Fine puts the record with the latest end date first in the combo.
        vCollEsercizi.ListaOrdinamenti.Add("Data_Fine DESC")
        MainController.CaricaComboConColl(pCmb, vCollEsercizi, , pSelezionaSeUnico)

    End Sub

    ''' <summary>
    ''' Same pattern as MsCmb_CaricaEsercizi, for CTabellaMillesimale records of one Id_Esercizio
    ''' ordered by Posizione and then Descrizione. True is passed in the argument position where
    ''' MsCmb_CaricaEsercizi passes pSelezionaSeUnico.
    ''' </summary>
    Public Sub MsCmb_CaricaTabelle(ByVal pSender As Object, ByVal pCmb As MSControls.MSComboBox, ByVal pIdEsercizio As Integer)

        Dim vCollTabelle As CPerCollection
        vCollTabelle = New CPerCollection(True, pSender, MainDB)
        vCollTabelle.CaricaElementi(GetType(CTabellaMillesimale), , , , , , , )

        vCollTabelle.ListaCondizioni.AggiungiFiltro(, "Id_Esercizio", " = ", pIdEsercizio)

        vCollTabelle.ListaOrdinamenti.Add("Posizione")
        vCollTabelle.ListaOrdinamenti.Add("Descrizione")

        MainController.CaricaComboConColl(pCmb, vCollTabelle, , True)

    End Sub

    ''' <summary>
    ''' Case-insensitive search on Chiave: both sides go through UCase, so the key "ab1" matches an
    ''' item keyed "AB1". The first match is selected (when pSeleziona) and returned.
    ''' </summary>
    Public Function Cmb_TrovaPerChiave(ByRef pCmb As System.Windows.Forms.ComboBox, ByVal pChiave As String, _
        Optional ByVal pTrovaPredefinitoSeNonTrovato As Boolean = True, Optional ByVal pSeleziona As Boolean = True) As CCmbItem
        'gestisce l'item trovato marcandolo come selezionato (vedere l'uso fatto per l'abi)

        Dim vCmbItemCorrente As CCmbItem
        Dim vChiaveRicerca As String

        vChiaveRicerca = UCase(pChiave)

        If pCmb.Items.Count > 0 Then
            For Each vCmbItemCorrente In pCmb.Items
                If UCase(vCmbItemCorrente.Chiave) = vChiaveRicerca Then
                    If pSeleziona Then pCmb.SelectedItem = vCmbItemCorrente
                    Return vCmbItemCorrente
                End If
            Next
            ' Not found: either fall back to the default item (which itself returns a key-0
            ' placeholder when none is flagged), or clear the selection and return the empty
            ' placeholder with key 0.
            If pTrovaPredefinitoSeNonTrovato Then
                Return Cmb_TrovaPredefinito(pCmb, pSeleziona)
            Else
                If pSeleziona Then pCmb.SelectedIndex = -1
                Return New CCmbItem("", 0)
            End If
        Else
            ' On an empty combo neither the default search nor any selection change runs.
            Return New CCmbItem("", 0)
        End If

    End Function

    ''' <summary>
    ''' Matches on element Id after resolving each item through MainController.TrovaCaller, and
    ''' selects and returns the first match by index. Unlike Cmb_TrovaPerChiave, a miss returns
    ''' Nothing instead of a placeholder. An empty combo still reaches the fallback, so its
    ''' selection may be cleared.
    ''' </summary>
    Public Function MSCmb_TrovaPerId(ByRef pCmb As MSControls.MSComboBox, ByVal pId As Long, _
        Optional ByVal pTrovaPredefinitoSeNonTrovato As Boolean = True, Optional ByVal pSeleziona As Boolean = True) As CPerElement

        With pCmb
            Dim vElement As CPerElement
            For vIndice As Integer = 0 To .Items.Count - 1
                vElement = MainController.TrovaCaller(.Items(vIndice))
                If vElement.Id = pId Then
                    If pSeleziona Then .SelectedIndex = vIndice
                    Return vElement
                End If
            Next vIndice
        End With

        If pTrovaPredefinitoSeNonTrovato Then
            Return MSCmb_TrovaPredefinito(pCmb, pSeleziona)
        Else
            If pSeleziona Then pCmb.SelectedIndex = -1
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the first element whose GetPredefinito is true and selects its index. Otherwise it
    ''' clears the selection (when pSeleziona) and returns Nothing. An empty combo skips the loop
    ''' and lands in the same not-found branch.
    ''' </summary>
    Public Function MSCmb_TrovaPredefinito(ByRef pCmb As MSControls.MSComboBox, Optional ByVal pSeleziona As Boolean = True) As CPerElement

        With pCmb
            Dim vElement As CPerElement
            For vIndice As Integer = 0 To .Items.Count - 1
                vElement = MainController.TrovaCaller(.Items(vIndice))
                If vElement.GetPredefinito Then
                    If pSeleziona Then .SelectedIndex = vIndice
                    Return vElement
                End If
            Next vIndice
        End With

        If pSeleziona Then pCmb.SelectedIndex = -1
        Return Nothing

    End Function

    ''' <summary>
    ''' Opens a search window over the catalog texts of pTipo, plus the extra subtype if given, and
    ''' copies the chosen entry into the text box. Returns the chosen CCatalogoTesti, or Nothing
    ''' when the window yields no choice; in that case both text boxes are left untouched.
    ''' </summary>
    Public Function Txt_AssegnaCausaleDaCatalogoTesti(ByVal pTipo As eCausaliCatalogoTesti, ByRef pTextBoxTesto As MSControls.MSTextBox, _
                        Optional ByVal pSpostaFocusInFondo As Boolean = True, Optional ByRef pTextBoxCodice As MSControls.MSTextBox = Nothing, Optional ByVal pSottoTipoAggiuntivo As String = "", _
                        Optional ByVal pAssegnaCodiceInveceDiDescrizione As Boolean = False) As CCatalogoTesti

        Dim vCollCausali As CPerCollection
        Dim vCatalogo As CCatalogoTesti

        vCollCausali = CatalogoTesti_GetCollection(pTipo, pSottoTipoAggiuntivo)
        ' Marks the collection for search before the window is built. CreaForm receives the
        ' application's first open form and the text box's own form, and its result is taken as
        ' the picked entry.
        vCollCausali.StatoDiRicerca = True
        vCatalogo = MainController.CreaForm(vCollCausali, , , System.Windows.Forms.Application.OpenForms(0), , pTextBoxTesto.FindForm, , True, True, False)

        If Assigned(vCatalogo) Then
            ' With this flag the short description (Descrizionebreve) goes into the text box
            ' instead of the full Descrizione.
            If pAssegnaCodiceInveceDiDescrizione Then
                pTextBoxTesto.Text = vCatalogo.Descrizionebreve
            Else
                pTextBoxTesto.Text = vCatalogo.Descrizione
            End If
            ' Focus first, then put the caret after the last character, so further typing appends
            ' to the inserted text.
            If pSpostaFocusInFondo Then
                pTextBoxTesto.Focus()
                pTextBoxTesto.SelectionStart = pTextBoxTesto.Text.Length
            End If
            ' The code box is filled only when it is empty, so a code already typed by the user is
            ' kept.
            If Assigned(pTextBoxCodice) Then
                If pTextBoxCodice.Text = "" Then
                    pTextBoxCodice.Text = vCatalogo.Descrizionebreve
                End If
            End If
        End If

        Return vCatalogo

    End Function

    ''' <summary>
    ''' Same flow as the MSTextBox overload, for rich text boxes; a change to one should be mirrored
    ''' in the other.
    ''' </summary>
    Public Function Txt_AssegnaCausaleDaCatalogoTesti(ByVal pTipo As eCausaliCatalogoTesti, ByRef pTextBoxTesto As MSControls.MSRichTextBox, _
                        Optional ByVal pSpostaFocusInFondo As Boolean = True, Optional ByRef pTextBoxCodice As MSControls.MSRichTextBox = Nothing, Optional ByVal pSottoTipoAggiuntivo As String = "", _
                        Optional ByVal pAssegnaCodiceInveceDiDescrizione As Boolean = False) As CCatalogoTesti

        Dim vCollCausali As CPerCollection
        Dim vCatalogo As CCatalogoTesti

        vCollCausali = CatalogoTesti_GetCollection(pTipo, pSottoTipoAggiuntivo)
        vCollCausali.StatoDiRicerca = True
        vCatalogo = MainController.CreaForm(vCollCausali, , , System.Windows.Forms.Application.OpenForms(0), , pTextBoxTesto.FindForm, , True, True, False)

        If Assigned(vCatalogo) Then
            If pAssegnaCodiceInveceDiDescrizione Then
                pTextBoxTesto.Text = vCatalogo.Descrizionebreve
            Else
                pTextBoxTesto.Text = vCatalogo.Descrizione
            End If
            If pSpostaFocusInFondo Then
                pTextBoxTesto.Focus()
                pTextBoxTesto.SelectionStart = pTextBoxTesto.Text.Length
            End If
            If Assigned(pTextBoxCodice) Then
                If pTextBoxCodice.Text = "" Then
                    pTextBoxCodice.Text = vCatalogo.Descrizionebreve
                End If
            End If
        End If

        Return vCatalogo

    End Function


    ''' <summary>
    ''' Returns the picker value when IsDate accepts it, else pDataIfVuoto. That default is Nothing,
    ''' which for a DateTime is DateTime.MinValue, the same value Dtp_SetData treats as empty. So an
    ''' empty picker read and written back with defaults stays empty.
    ''' </summary>
    Public Function Dtp_GetData(ByRef pDtp As MSControls.MSDateTimePicker, Optional ByVal pDataIfVuoto As DateTime = Nothing) As DateTime

        If IsDate(pDtp.Value) Then
            Dtp_GetData = pDtp.Value
        Else
            Dtp_GetData = pDataIfVuoto
        End If

    End Function

    ''' <summary>
    ''' Takes the date as text. A value that does not parse as a date, or parses to
    ''' DateTime.MinValue, clears the picker by assigning an empty string. Anything else is assigned
    ''' as given.
    ''' </summary>
    Public Sub Dtp_SetData(ByRef pDtp As MSControls.MSDateTimePicker, ByVal pData As String)

        If IsDate(pData) AndAlso CDate(pData) <> DateTime.MinValue Then
            pDtp.Value = pData
        Else
            pDtp.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Returns a new working collection with the records of pRecapiti that belong to type pTipo
    ''' (matched on the type catalog's Valore) and pass the filters. An empty pTipo means every
    ''' type: the function calls itself once for each TipiRecapiti entry with a non-empty Valore and
    ''' merges the results. With pPredefiniti, each type adds at most one record, chosen by
    ''' Recapiti_GetPredefinito without creating one.
    ''' </summary>
    Public Function Recapiti_GetPerTipo(ByRef pRecapiti As CPerCollection, ByVal pTipo As String, Optional ByVal pPredefiniti As Boolean = False, Optional ByVal pEscludiPrivati As Boolean = False,
        Optional ByVal pSoloCertificati As Boolean = False, Optional ByVal pSoloValidi As Boolean = False) As CPerCollection

        Dim vRecapito As CRecapito
        Dim vCollRecapiti As CPerCollection
        Dim vTipoTrovati As CPerCollection
        Dim vTipo As CCatalogo

        vCollRecapiti = New CPerCollection(True, Nothing, MainDB)
        vCollRecapiti.CaricaElementi(GetType(CRecapito))
        ' A working list filled below from pRecapiti: it is never loaded from the table, even when nothing is added.
        vCollRecapiti.ForzaStatoDopoCaricamentoManuale()

        If pTipo = "" Then
            ' Recursion is one level deep: each nested call gets a non-empty type, so it takes the
            ' other branch.
            For Each vTipo In MainDB.TrovaCollezioneGlobale("TipiRecapiti")
                If vTipo.Valore <> "" Then
                    vCollRecapiti.AggiungiSottoCollezione(Recapiti_GetPerTipo(pRecapiti, vTipo.Valore, pPredefiniti, pEscludiPrivati, pSoloCertificati, pSoloValidi))
                End If
            Next
        Else
            If pPredefiniti Then
                ' Passing False for creation keeps newly built records out of the result.
                ' Recapiti_GetPredefinito calls back into this function with pPredefiniti False,
                ' which ends the mutual recursion.
                vRecapito = Recapiti_GetPredefinito(pRecapiti, pTipo, False, pEscludiPrivati, pSoloCertificati, pSoloValidi)
                If Assigned(vRecapito) Then
                    vCollRecapiti.AggiungiNuovo(vRecapito)
                End If
            Else
                ' The type is looked up by its Valore to get its Id, then pRecapiti is filtered on
                ' Id_Tipo_Recapito. Each remaining record must still pass VerificaProprietà with
                ' False as first argument, together with the privacy, certification and validity
                ' switches.
                vTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo, False)
                vTipoTrovati = pRecapiti.TrovaDalValoreDelCampo("Id_Tipo_Recapito", vTipo.Id)
                For Each vRecapito In vTipoTrovati
                    If vRecapito.VerificaProprietà(False, pEscludiPrivati, pSoloCertificati, pSoloValidi) Then
                        vCollRecapiti.AggiungiNuovo(vRecapito)
                    End If
                Next
            End If
        End If

        Recapiti_GetPerTipo = vCollRecapiti

    End Function


    ''' <summary>
    ''' Collects one preferred record per entry of pTipi, in pTipi order, using each entry's Valore
    ''' as the type. With vCrea True (the default), a type without a qualifying record adds a newly
    ''' created CRecapito linked to that type. With vCrea False, such types are skipped.
    ''' </summary>
    Public Function RECAPITI_GetPredefiniti(ByRef pRecapiti As CPerCollection, ByRef pTipi As CPerCollection, Optional ByVal vCrea As Boolean = True, _
                                            Optional ByVal pEscludiPrivati As Boolean = False, Optional ByVal pSoloCertificati As Boolean = False, _
                                            Optional ByVal pSoloValido As Boolean = False) As CPerCollection

        Dim vTipo As CCatalogo
        Dim vCollRecapitiPred As New CPerCollection(GetType(CRecapito))
        Dim vRecapito As CRecapito


        For Each vTipo In pTipi
            vRecapito = Recapiti_GetPredefinito(pRecapiti, vTipo.Valore, vCrea, pEscludiPrivati, pSoloCertificati, pSoloValido)
            If vRecapito IsNot Nothing Then vCollRecapitiPred.AggiungiNuovo(vRecapito)
        Next

        Return vCollRecapitiPred

    End Function

    ''' <summary>
    ''' Joins the ValoreVoce of each record in collection order through Txt_ConcatenaStringa with a
    ''' comma and space as separator. With pIncludiTipo, each value is prefixed by its type's
    ''' DescrizioneBreve and a space. An empty collection returns an empty string.
    ''' </summary>
    Public Function RECAPITI_GetStringa(ByRef pRecapiti As CPerCollection, ByVal pIncludiTipo As Boolean) As String

        Dim vRecapito As CRecapito
        Dim vStringa As String = ""
        Dim vStrRecapito As String

        For Each vRecapito In pRecapiti
            vStrRecapito = vRecapito.ValoreVoce
            If pIncludiTipo Then vStrRecapito = vRecapito.LinkTipoRecapito.DescrizioneBreve & " " & vStrRecapito
            vStringa = Txt_ConcatenaStringa(vStringa, vStrRecapito, ", ")
        Next

        Return vStringa

    End Function
    ''' <summary>
    ''' Picks one record in two passes over the candidates. It takes the first one that passes
    ''' VerificaProprietà with True as first argument, and only if none does, the first that passes
    ''' it with False. Candidates are the whole of pRecapiti when pTipo is empty, otherwise that
    ''' type's records from Recapiti_GetPerTipo, already filtered by the same switches.
    ''' </summary>
    Public Function Recapiti_GetPredefinito(pRecapiti As CPerCollection, Optional pTipo As String = "", Optional pCreaNuovoSeNonTrovato As Boolean = False, Optional pEscludiPrivato As Boolean = False, Optional pSoloCertificati As Boolean = False, Optional pSoloValidi As Boolean = False) As CRecapito
        Dim vBestRecapito As CRecapito = Nothing
        Dim vCollRecapiti As CPerCollection
        If pTipo = "" Then
            vCollRecapiti = pRecapiti
        Else
            vCollRecapiti = Recapiti_GetPerTipo(pRecapiti, pTipo, False, pEscludiPrivato, pSoloCertificati, pSoloValidi)
        End If
        Dim vRecapito As CRecapito
        ' An empty candidate set skips both passes and goes straight to the creation step.
        If vCollRecapiti.Count > 0 Then
            For Each vRecapito In vCollRecapiti
                If vRecapito.VerificaProprietà(True, pEscludiPrivato, pSoloCertificati, pSoloValidi) Then
                    vBestRecapito = vRecapito
                    Exit For
                End If
            Next
            If Not Assigned(vBestRecapito) Then
                For Each vRecapito In vCollRecapiti
                    If vRecapito.VerificaProprietà(False, pEscludiPrivato, pSoloCertificati, pSoloValidi) Then
                        vBestRecapito = vRecapito
                        Exit For
                    End If
                Next
            End If
        End If
        ' When nothing qualifies and creation is requested, a new CRecapito is built and linked to
        ' the type found by pTipo; it is only returned, not added to pRecapiti.
        If Not Assigned(vBestRecapito) Then
            If pCreaNuovoSeNonTrovato Then
                vBestRecapito = New CRecapito
                vBestRecapito.LinkTipoRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo)
            End If
        End If
        Return vBestRecapito
    End Function
    ''' <summary>
    ''' Copies the stored settings into the two global settings objects. GetParametroProgramma
    ''' creates any missing record with its default, so program parameters always yield a record.
    ''' The MainInstaller.GetParametroLocale values come from the local installation. The globals
    ''' reflect stored values only as of the last call.
    ''' </summary>
    Public Sub AggiornaOpzioniProgramma()


        ' The flag is raised before any value is read, so it stays True even if a later read
        ' throws.
        GlobParametriComuniProgramma.Inizializzato = True

        GlobParametriComuniProgramma.InvertiSegno = GetParametroProgramma("Contabilità", "InvertiSegno").ValoreBooleano
        ' DataITAInQuery is a local installation setting, unlike InvertiSegno above, which is a
        ' program parameter shared through ParametriProgramma.
        GlobParametriComuniProgramma.DataITAInQuery = MainInstaller.GetParametroLocale("DB", "DataITAInQuery").ValoreBooleano

        GlobParametriComuniProgramma.Indirizzo_PrecedenzaLocalità = GetParametroProgramma("Indirizzo", "PrecedenzaLocalità").ValoreBooleano
        GlobParametriComuniProgramma.ConcatenaInternoSubalterno = GetParametroProgramma("UI", "ConcatenaInternoSubalterno").ValoreBooleano
        GlobParametriComuniProgramma.IncludiCodiceInRiferimentoUI = GetParametroProgramma("UI", "IncludiCodiceInRiferimentoUI").ValoreBooleano
        GlobParametriComuniProgramma.SeparatoreInternoSubalterno = GetParametroProgramma("UI", "SeparatoreInternoSubalterno").ValoreStringa
        GlobParametriComuniProgramma.PiùDecimaliNelSaldoIniziale = GetParametroProgramma("Contabilità", "PiùDecimaliNelSaldoIniziale").ValoreBooleano

        ' The percentage is stored as a number and cut to Integer. The next line converts it into
        ' MainGarbage's SecondiDiVita_DaImpostazioni, so the two lines must stay in this order.
        GlobParametriComuniProgramma.PercentualeCache = CInt(MainInstaller.GetParametroLocale("Performance", "VariazionePercentualeCache").ValoreNumerico)
        MainGarbage.SecondiDiVita_DaImpostazioni = MainGarbage.GetSecondiDaPercentualeCache(GlobParametriComuniProgramma.PercentualeCache)

        GlobParametriComuniProgramma.AbilitaDebug = MainInstaller.GetParametroLocale("Debug", "Abilita").ValoreBooleano
        GlobParametriComuniProgramma.AbilitaLogCache = MainInstaller.GetParametroLocale("Debug", "LogCache").ValoreBooleano
        GlobParametriComuniProgramma.AbilitaOttimizzazione1 = MainInstaller.GetParametroLocale("Debug", "OttimizzazioniTipo1").ValoreBooleano
        GlobParametriComuniProgramma.DisabilitaControlliCampiOggetto = MainInstaller.GetParametroLocale("Performance", "DisabilitaControlliCampiOggetto").ValoreBooleano
        GlobParametriComuniProgramma.IgnoraSostituzioneCaratteriInQry = GetParametroProgramma("DB", "IgnoraSostituzioneCaratteriInQry").ValoreBooleano

        GlobParametriInternazionali.Inizializzato = True
        GlobParametriInternazionali.SimboloValuta = GetParametroProgramma("Contabilità", "SimboloValuta").ValoreStringa
        GlobParametriInternazionali.DecimaliValuta = CInt(GetParametroProgramma("Contabilità", "DecimaliValuta").ValoreNumerico)
        GlobParametriInternazionali.CodiceStato = GetParametroProgramma("Internazionali", "Stato").ValoreStringa
        ' Lingua is stored as text holding the enum's integer value (see its default in
        ' GetParametroProgramma). Val reads the leading number, and text with no leading digits
        ' gives 0 before the cast.
        GlobParametriInternazionali.Lingua = CType(Val(GetParametroProgramma("Internazionali", "Lingua").ValoreStringa), FunzioniEStampeBralaTix.eLingua)

        GlobParametriComuniProgramma.FlussiTelematici_UsaDataOperazioneSeValutaMinore = GetParametroProgramma("FlussiTelematici", "UsaDataOperazioneSeValutaMinore").ValoreBooleano
        GlobParametriComuniProgramma.FlussiTelematici_UsaDataOperazioneSeValutaMaggiore = GetParametroProgramma("FlussiTelematici", "UsaDataOperazioneSeValutaMaggiore").ValoreBooleano
        GlobParametriComuniProgramma.CriterioBilancioInOrdinamentoPerPrimaUI = GetParametroProgramma("Stampe", "CriterioBilancioInOrdinamentoPerPrimaUI").ValoreBooleano

        ' This property reads the BON_SupportoMarzo24 record, whose default is True when the
        ' record is first created.
        GlobParametriComuniProgramma.SEPA_Marzo24 = GetParametroProgramma("FlussiTelematici", "BON_SupportoMarzo24").ValoreBooleano
    End Sub
    ''' <summary>
    ''' Returns the Ids in collection order, with duplicates kept; an unassigned collection gives an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Function LISTOF_GetIdFromCollection(ByRef pCollection As CPerCollection) As List(Of Integer)

        Dim vIds As New List(Of Integer)
        Dim vOggetto As CPerElement

        If Assigned(pCollection) Then
            For Each vOggetto In pCollection
                vIds.Add(vOggetto.Id)
            Next
        End If

        Return vIds

    End Function

    ''' <summary>
    ''' Looks up a global catalog by name and returns the first record whose pNomeCampo equals
    ''' pValoreDaCercare. If none matches and pCreaSeMancante is set, it creates a record through
    ''' CatalogoGlobale_Crea. Only when searching on Descrizione does the searched value become the
    ''' description and, through Txt_Tronca with pCaratteriDescrizioneBreveTroncata, the short
    ''' description; otherwise both stay empty. Without creation the result is Nothing.
    ''' </summary>
    Public Function CatalogoGlobale_Esiste(ByVal pNomeCollezione As String, _
                                           ByVal pValoreDaCercare As String, _
                                           Optional ByVal pNomeCampo As String = "Descrizione", _
                                                   Optional ByVal pCreaSeMancante As Boolean = False, _
                                                   Optional ByRef pLog As List(Of CMessaggio) = Nothing, _
                                                   Optional pProtetto As Boolean = False, _
                                                   Optional pCaratteriDescrizioneBreveTroncata As Integer = 5) As CCatalogo

        Dim vColl As CPerCollection
        Dim vDescrizione As String = ""
        Dim vDescrizioneBreve As String = ""

        CatalogoGlobale_Esiste = Nothing

        ' The Assigned check on the result also covers a search that returns no collection, not
        ' only an empty one.
        vColl = MainDB.TrovaCollezioneGlobale(pNomeCollezione).TrovaDalValoreDelCampo(pNomeCampo, pValoreDaCercare)
        If Assigned(vColl) AndAlso vColl.Count > 0 Then
            CatalogoGlobale_Esiste = vColl.Item(0)
        Else
            If pCreaSeMancante Then
                ' The field name is compared in upper case, so "descrizione" and "Descrizione"
                ' both count.
                If UCase(pNomeCampo) = "DESCRIZIONE" Then
                    vDescrizione = pValoreDaCercare
                    vDescrizioneBreve = Txt_Tronca(pValoreDaCercare, pCaratteriDescrizioneBreveTroncata)
                End If
                CatalogoGlobale_Esiste = CatalogoGlobale_Crea(pNomeCollezione, vDescrizioneBreve, vDescrizione, False, pLog, pProtetto)
            End If
        End If

    End Function

    ''' <summary>
    ''' Finds a program parameter in MainController.ParametriProgramma by subgroup and property,
    ''' optionally narrowed by object and parent object names, and returns the first match. When
    ''' none matches and pCreaSeMancante is True (the default), it builds a record with a
    ''' per-setting default, adds it to ParametriProgramma and returns it. With pCreaSeMancante
    ''' False it returns Nothing.
    ''' </summary>
    Public Function GetParametroProgramma(ByVal pSottoGruppo As String, ByVal pProprietà As String, Optional ByVal pCreaSeMancante As Boolean = True,
    Optional ByVal pNomePadreOggetto As String = "", Optional ByVal pNomeOggetto As String = "") As CParametroSistema

        Dim vFiltro As String
        Dim vColl As CPerCollection
        Dim vParametroProgramma As CParametroSistema
        Dim vNomeGruppo As String


        ' The filter is a semicolon-separated list of field = value pairs: ("UI",
        ' "SeparatoreInternoSubalterno") gives "Sotto_Gruppo = UI;Nome_Proprieta =
        ' SeparatoreInternoSubalterno". The optional object names are appended the same way.
        vFiltro = "Sotto_Gruppo = " & pSottoGruppo & ";" & _
                          "Nome_Proprieta = " & pProprietà
        If pNomeOggetto <> "" Then
            vFiltro &= ";" & "nome_oggetto = " & pNomeOggetto
        End If
        If pNomePadreOggetto <> "" Then
            vFiltro &= ";" & "nome_padre_oggetto = " & pNomePadreOggetto
        End If
        vColl = MainController.ParametriProgramma.TrovaDalValoreDeiCampi(vFiltro, True, True)

        If vColl.Count > 0 Then
            Return vColl.Item(0)
        Else

            If pCreaSeMancante Then
                vParametroProgramma = New CParametroSistema
                vParametroProgramma.Descrizione = pSottoGruppo
                ' Group, class and (unless pNomeOggetto is given) object name all get the same
                ' fixed text.
                vNomeGruppo = "Parametri programma"

                vParametroProgramma.Gruppo = vNomeGruppo
                vParametroProgramma.NomeClasse = vNomeGruppo
                vParametroProgramma.NomeOggetto = IIf(pNomeOggetto = "", vNomeGruppo, pNomeOggetto)

                vParametroProgramma.NomeProprietà = pProprietà
                vParametroProgramma.SottoGruppo = pSottoGruppo
                If pNomePadreOggetto <> "" Then vParametroProgramma.NomePadreOggetto = pNomePadreOggetto

                ' Default values by subgroup and property; a property not listed is created with
                ' whatever a new CParametroSistema starts with. Some numeric and enum defaults go
                ' into ValoreStringa, so readers must parse them, as AggiornaOpzioniProgramma does
                ' for Lingua.
                Select Case pSottoGruppo
                    Case "Debug"
                        If pProprietà = "IndirizzoServerTest" Then vParametroProgramma.ValoreStringa = "www.testserver.example"

                    Case "PagoPA"
                        If pProprietà = "UltimaVerificaStato" Then vParametroProgramma.ValoreData = "01/01/2024"

                    Case "Contabilità"
                        ' The currency symbol and two decimals set here are the values
                        ' AggiornaOpzioniProgramma copies into GlobParametriInternazionali when no
                        ' record exists yet.
                        If pProprietà = "SimboloValuta" Then
                            vParametroProgramma.ValoreStringa = "€"
                        ElseIf pProprietà = "DecimaliValuta" Then
                            vParametroProgramma.ValoreNumerico = 2
                        ElseIf pProprietà = "NumRifRegistrazioneContabile" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "DataRegistrazioneContabile" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "DataPagamentoRegistrazioneContabile" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "UsaNomeColonnaRipartoGirocontoConguaglio" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "AggiornaDicituraRitenutaAcconto" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "AssegnaCCFornitoreInFattura" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "PiùDecimaliNelSaldoIniziale" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If

                    Case "UI"
                        If pProprietà = "SeparatoreSubalterno" OrElse pProprietà = "SeparatoreInternoSubalterno" Then
                            vParametroProgramma.ValoreStringa = "-"
                        End If

                    Case "DURC"
                        If pProprietà = "Timeout" Then
                            vParametroProgramma.ValoreNumerico = "180"
                        End If

                    Case "Internazionali"
                        If pProprietà = "Stato" Then
                            vParametroProgramma.ValoreStringa = "IT"
                        ElseIf pProprietà = "Lingua" Then
                            ' The language default is the integer value of eLingua.Italiano,
                            ' stored as text.
                            vParametroProgramma.ValoreStringa = CType(FunzioniEStampeBralaTix.eLingua.Italiano, Integer)
                        End If

                    Case "ModuloOnline"
                        If pProprietà = "URL" Then
                            ' The URL default is computed by MainInstaller at the moment the
                            ' record is created, not fixed.
                            vParametroProgramma.ValoreStringa = MainInstaller.Applicazione_GetURLGestioneOnline(False, False)
                        ElseIf pProprietà = "DestinatariInvioEmail" Then
                            vParametroProgramma.ValoreStringa = CType(eGestioneDestinatariInvioEmail.MostraFinestra, Integer)
                        End If
                    Case "Comunicazioni"
                        If pProprietà = "IncludiNudiProprietariInOrdinario" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "AbilitaAccountEmailAmministratore" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    Case "Assemblee"
                        If pProprietà = "NumeroODG" Then
                            vParametroProgramma.ValoreStringa = "0"
                        ElseIf pProprietà = "GiorniSecondaConvocazione" Then
                            vParametroProgramma.ValoreNumerico = 15
                        End If

                    Case "Arrotondamenti"
                        If pProprietà = "Criterio" Then
                            vParametroProgramma.ValoreStringa = "2" 'parametri valorizzati in classe. (qui per retro compatibilità)
                        End If
                    Case "Stampe"
                        If pProprietà = "DicituraFirma" Then
                            vParametroProgramma.ValoreStringa = "l'Amministratore"
                        ElseIf pProprietà = "LogoENome" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "PrefissoStudioInIntestazione" Then
                            vParametroProgramma.ValoreStringa = "c/o"
                        ElseIf pProprietà = "IncludiCFPIVAInIntestazioniStampe" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "IncludiCFInIntestazioniStampe" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "IncludiPIVAInIntestazioniStampe" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "IncludiEMAILInIntestazioniStampe" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "IncludiPECInIntestazioniStampe" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "IncludiPECCondominialeAlPostoDiQuellaAmministratore" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    Case "MAV"
                        If pProprietà = "VerificaCodiceProgrammaEsiti" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If


                    Case "770 Entratel"
                        If pProprietà = "Causale_H_1040" Then
                            vParametroProgramma.ValoreStringa = "A"
                        ElseIf pProprietà = "Causale_H_1019_1020" Then
                            vParametroProgramma.ValoreStringa = "W"
                        ElseIf pProprietà = "UsaF24" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "Usa_Recapiti_Rappresentate_Fiscale" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    Case "Fiscali"
                        If pProprietà = "UsaDataPagamentoInRitenuteDaVersare" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "EFATT_AvvisaNecessitaBollo" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "EFATT_ImportoSogliaBollo" Then
                            vParametroProgramma.ValoreNumerico = 77.47
                        ElseIf pProprietà = "EFATT_ImportoBollo" Then
                            vParametroProgramma.ValoreNumerico = 2
                        ElseIf pProprietà = "F24_SogliaPagamentoCumulativo" Then
                            vParametroProgramma.ValoreNumerico = 500
                        End If
                    Case "FlussiTelematici"
                        If pProprietà = "BON_GiorniScadenza" Then
                            vParametroProgramma.ValoreNumerico = 2
                        ElseIf pProprietà = "UsaSempreCCEsercizioEmissione" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "BON_AttivaSEPA" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "RegistrazioneConDataOperazione" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "BON_SupportoMarzo24" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    Case "Creazione F24"
                        If pProprietà = "DelegaAutomatica" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "ProponiDataPagamento" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "StampaModelli" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "ApriListaModelli" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "RaggruppamentoCreazioneF24" Then
                            ' These two defaults store the Id of a catalog entry found by its
                            ' Valore in the matching global catalog, so the stored number depends
                            ' on that catalog's data.
                            Dim vRaggruppamento As CCatalogo
                            vRaggruppamento = CType(MainDB.TrovaCollezioneGlobale("RaggruppamentoCreazioneF24").TrovaIlPrimoDalValoreDelCampo("Valore", "COND", False), CCatalogo)
                            vParametroProgramma.ValoreNumerico = vRaggruppamento.Id
                        ElseIf pProprietà = "RaggruppamentoCreazioneF24Erario" Then
                            Dim vRaggruppamento As CCatalogo
                            vRaggruppamento = CType(MainDB.TrovaCollezioneGlobale("RaggruppamentoCreazioneF24Erario").TrovaIlPrimoDalValoreDelCampo("Valore", "TRIB", False), CCatalogo)
                            vParametroProgramma.ValoreNumerico = vRaggruppamento.Id
                        End If
                    Case "FattureStudio"
                        If pProprietà = "IncludiAnnoInNumero" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    ' Separate Ifs rather than ElseIf; each compares pProprietà with a different
                    ' name, so at most one applies.
                    Case "Rate"
                        If pProprietà = "ApprossimaConTroncamento" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                        If pProprietà = "SceltaRataPerSubentroVenditore" Then
                            vParametroProgramma.ValoreStringa = CType(MSDw.eSceltaRata.useAttuale, Integer)
                        End If
                        If pProprietà = "SceltaRataPerSubentroAcquirente" Then
                            vParametroProgramma.ValoreStringa = CType(MSDw.eSceltaRata.useAttuale, Integer)
                        End If
                        If pProprietà = "NuoveRate_RaccogliDecimali" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                        If pProprietà = "NuoveRate_ApprossimaEuro" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                    Case "Avvisi"
                        If pProprietà = "RegistroSolleciti" Then
                            vParametroProgramma.ValoreNumerico = 60
                        ElseIf pProprietà = "GiorniSollecito" Then
                            vParametroProgramma.ValoreNumerico = 10
                        End If
                    Case "Multidialogo"
                        If pProprietà = "API_TimeoutInvio" Then
                            vParametroProgramma.ValoreNumerico = 100000
                        ElseIf pProprietà = "SMS_Auto_SoloDestinatariConPercentualeValida" Then
                            vParametroProgramma.ValoreBooleano = True
                        ElseIf pProprietà = "SMS_VerificaUtilizzoSMS" Then
                            vParametroProgramma.ValoreBooleano = True
                        End If
                End Select


                ' Adding the new record to the shared list lets the next lookup with the same
                ' filter find it instead of building another.
                MainController.ParametriProgramma.AggiungiNuovo(vParametroProgramma)

                Return vParametroProgramma
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Shows the metadata structure dialog modally, seeded with the folder text and the prototype.
    ''' Only on OK are vOutNomeCartella and vOutOnlyOne overwritten and the tree's nodes returned.
    ''' On any other result the ByRef arguments keep their values and the function returns Nothing.
    ''' </summary>
    Public Function GetListaMetadatiSelezionati(ByRef vOutNomeCartella As String, ByRef vOutOnlyOne As Boolean, vSingoloPrototipo As CPerElement) As System.Windows.Forms.TreeNodeCollection
        Dim frm As New frmStrutturaMetaDati
        frm.txtPercorso.Text = vOutNomeCartella
        frm.fSingoloPrototipo = vSingoloPrototipo
        If frm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            vOutNomeCartella = frm.txtPercorso.Text
            vOutOnlyOne = frm.CheckBox1.Checked
            Return frm.Lista.Nodes()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Empties the database after two Yes/No confirmations, each with the second button (No) as
    ''' default, so pressing Enter cancels. vAncheTabelleSistema chooses a complete wipe; otherwise
    ''' system data is protected. Answering No at either prompt leaves the data untouched.
    ''' </summary>
    Public Sub RipulisciDB(Optional ByVal vAncheTabelleSistema As Boolean = False)

        Dim vStringaMSG As String
        Dim vRispMsgBox As MsgBoxResult


        Dim _PerProc As New CPerProcedureList

        If vAncheTabelleSistema Then
            vStringaMSG = "Attenzione: tutti i dati presenti in archivio verranno eliminati, si desidera procedere con l'operazione?"
        Else
            vStringaMSG = "Attenzione: i dati presenti in archivio (tranne le tabelle di sistema) verranno eliminati, si desidera procedere con l'operazione?"
        End If
        vRispMsgBox = MSMsgBox(vStringaMSG, , MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2)
        If vRispMsgBox = MsgBoxResult.Yes Then
            vStringaMSG = "Si conferma di voler procedere con la pulizia dell'archivio?"
            vRispMsgBox = MSMsgBox(vStringaMSG, , MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2)
            If vRispMsgBox = MsgBoxResult.Yes Then

                Dim vTipoSvuotamento As TipoSvuotamentoDB = TipoSvuotamentoDB.ProteggiDatiSistema
                If vAncheTabelleSistema Then vTipoSvuotamento = TipoSvuotamentoDB.Completo

                MainDB.SvuotaDB(vTipoSvuotamento)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the stored database version text: valore_stringa from the parametri row whose class is
    ''' CParametriDiVersione and object Versione_Attuale_DB. It uses the given database manager
    ''' rather than MainDB, and reuses the query string variable for the result.
    ''' </summary>
    Public Function SelectVersioneDalDb(vgestoredb As CGestoreDB) As String

        Dim vstr As String = "select valore_stringa from parametri where nome_classe = 'CParametriDiVersione' and nome_oggetto = 'Versione_Attuale_DB'"


        vstr = vgestoredb.LeggiDaSql(vstr, True)

        Return vstr

    End Function
End Module
