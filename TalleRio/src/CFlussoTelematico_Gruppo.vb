' Persistent group of dispositions within a telematic flow, stored in FlussiTelematiciGruppi and
' linked to its flow through Id_Flusso. DoLoadDetails registers a "Disposizioni" detail joined on
' Id_Gruppo but does not load it automatically. Disposizioni() fetches that detail on demand, and
' the aggregate methods for condominium, esercizio, bank account, anagrafiche and totals all
' iterate it. The computed Calc_ fields are created in DoCreaCampiNonPersistenti and bound by name
' to their Calcola handlers in DoAssegnaEventiACampi, so both lists must change together.
' Subclasses supply real behaviour through InizializzaValoriGruppo and the overridable Get stubs.
Option Strict Off
Option Explicit On

Imports MessaggiTrayGeco

Public Class CFlussoTelematico_Gruppo
	Inherits CPerElement
	
    ''' <summary>
    ''' Holds the "Disposizioni" detail; it is refreshed by every call to Disposizioni(), so read it
    ''' only through that method.
    ''' </summary>
    Private mDisposizioni As CPerDetails

    Public Sub New()
        Me.DescrizioneTabella = "Flussi telematici - gruppo"
        Me.NomeTabella = "FlussiTelematiciGruppi"
        Me.NomeSingolo = "Flusso telematico - gruppo"
        ' Gives "SeqFlussiTelematiciGruppi", since it is derived from NomeTabella set just above.
        Me.NomeSequence = "Seq" & Me.NomeTabella

        Dim CampoId As CPerField
        Dim Campo As CPerField

        'Campi tabella gruppi
        CampoId = Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoTelematico))

        ' Testa and Coda are plain string columns exposed by the matching properties below.
        Campo = Me.ElencoCampi.CreaEAggiungiCampo("Testa", PerFieldType.ftString)
        Campo = Me.ElencoCampi.CreaEAggiungiCampo("Coda", PerFieldType.ftString)

    End Sub

    'Nota: Il DoCreaCampiNonPersistenti va sempre dichiarato, se						***
    'non utilizzato verra' richiamata la classe base ed quindi non fara' nulla.			***
    'Per questo motivo va sempre assegnato, quindi dichiarato e richiamato				***
    'anche se non si vuole (per scelta diretta o perche' non si posssono				***
    'utilizzare i campi non persistenti in quanto "per ora" manca il codice ).			***

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        '************************************************
        '* Richiamo DoCreaCampiNonPersistenti della classe base 
        '************************************************
        MyBase.DoCreaCampiNonPersistenti(vSender)

        '************************************************
        '* Crea i campi da utilizzare per il calcolo
        '* 
        '* Questi campi non sono mappati in nessuna tabella del DB e sono calcolati
        '* allo scopo di avere campi "comodi" da visualizzare in stampe / griglie
        '************************************************
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NomeCondominio")
        ' Each name here must match a getCampo lookup in DoAssegnaEventiACampi, or the handler
        ' binding fails to find the field.
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_ContoCorrente")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroDisposizioni")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_TotaleImportoNegativo")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_TotaleImportoPositivo")
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        '************************************************
        '* Richiamo DoAssegnaEventiACampi della classe base 
        '************************************************
        MyBase.DoAssegnaEventiACampi(vSender)

        '************************************************
        '* Assegna gli eventi per il calcolo dei campi non persistenti
        '************************************************
        Me.ElencoCampiNonPersistenti.getCampo("Calc_NomeCondominio").EventManager.OnCalcolaCampo = AddressOf CalcolaNomeCondominio
        ' Each handler returns its value through its ByRef Sender argument, which becomes the
        ' computed field's value.
        Me.ElencoCampiNonPersistenti.getCampo("Calc_ContoCorrente").EventManager.OnCalcolaCampo = AddressOf CalcolaContoCorrente
        Me.ElencoCampiNonPersistenti.getCampo("Calc_NumeroDisposizioni").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroDisposizioni
        Me.ElencoCampiNonPersistenti.getCampo("Calc_TotaleImportoNegativo").EventManager.OnCalcolaCampo = AddressOf CalcolaTotaleImportoNegativo
        Me.ElencoCampiNonPersistenti.getCampo("Calc_TotaleImportoPositivo").EventManager.OnCalcolaCampo = AddressOf CalcolaTotaleImportoPositivo
    End Sub

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property
	
    Public Property Ora As Date
        Get
            ' Ora is read and written as a time of day through AsTime, separately from the Data
            ' date.
            Return Me.getCampo("Ora").AsTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora").AsTime = value
        End Set
    End Property

	Public Property Descrizione As String
	
		Get
			Return Me.getCampo("Descrizione").AsString
		End Get
		Set(value As String)
			Me.getCampo("Descrizione").AsString = value
		End Set
	End Property

    Public Property Testa As String
        Get
            Return Me.getCampo("Testa").AsString
        End Get
        Set(value As String)
            Me.getCampo("Testa").AsString = value
        End Set
    End Property

    Public Property Coda As String
        Get
            Return Me.getCampo("Coda").AsString
        End Get
        Set(value As String)
            Me.getCampo("Coda").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Subclasses change ClasseElemento on Id_Flusso and shadow this property so it returns their
    ''' own flow type.
    ''' </summary>
    Public Property LinkFlusso As CFlussoTelematico
		Get
			'LINK
			Return Me.getCampo("Id_Flusso").LinkedElement
		End Get
		
		Set(Value As CFlussoTelematico)
			'LINK
			Me.getCampo("Id_Flusso").LinkedElement = Value
		End Set
		
	End Property


    Public Overrides Sub DoLoadDetails(vSender As Object)
        '************************************************************
        'Carica i dettagli di questa classe 
        '************************************************************

        MyBase.DoLoadDetails(vSender)

        Dim Dove As CPerCollDetails = vSender
        Dim pAnagrafiche As CPerDetail
        Dim pCampiJoin As CPerListaJoins

        pCampiJoin = New CPerListaJoins

        ' Links child rows whose Id_Gruppo equals this group's Id field.
        pCampiJoin.Add(New CPerJoin("Id_Gruppo", Me.getCampo("Id"), "", "", ""))
        ' Registered under the name "Disposizioni", which Disposizioni() and subclasses use to
        ' look it up; subclasses can replace its element class there.
        pAnagrafiche = Dove.AggiungiDettagli(0, 0, GetType(CFlussoTelematico_Disposizione), pCampiJoin, "Disposizioni")
        ' Not loaded together with the group; Disposizioni() loads it when first needed.
        pAnagrafiche.AutoCaricamento = False
    End Sub


    ''' <summary>
    ''' No-op in the base class; subclasses fill the group here before it is saved or exported.
    ''' </summary>
    Public Overridable Sub InizializzaValoriGruppo()
        'Non fa nulla di base, ma e' fondamentale per esplicitare il concetto di 
        'inizializzazione del gruppo (nei figli fara' qualcosa)
    End Sub

    ''' <summary>
    ''' These defaults return an empty string until a subclass overrides them.
    ''' </summary>
    Public Overridable Function GetNomeSupporto() As String
        Return ""
    End Function

    Public Overridable Function GetDataCreazione() As String
        Return ""
    End Function

    Public Overridable Function GetMittente() As String
        Return ""
    End Function

    Public Overridable Function GetRicevente() As String
        Return ""
    End Function


    Public Overridable Function GetCondominio() As CCondominio
        Dim Cond As CCondominio = Nothing

        ' Returns a condominium only when every disposition has one and all share the same Id. For
        ' Ids 5, 5, 7 it returns Nothing at the third; an empty group also gives Nothing.
        For Each curr As CFlussoTelematico_Disposizione In Me.Disposizioni()
            If Not AssignedAndSet(curr.LinkCondominio) Then
                'Un pagamento non ha un condominio, quindi il gruppo e' nullo
                Return Nothing
            End If

            If Not AssignedAndSet(Cond) Then
                'assegna il primo riferimento a condominio
                Cond = curr.LinkCondominio
            Else
                'Ha gia' un condominio
                If Cond.Id <> curr.LinkCondominio.Id Then
                    Return Nothing
                End If
            End If
        Next

        Return Cond
    End Function

    Public Function GetEsercizio() As CEsercizio
        Dim Esercizio As CEsercizio = Nothing

        For Each curr As CFlussoTelematico_Disposizione In Me.Disposizioni()
            If Not AssignedAndSet(curr.LinkBarcode) Then
                'Un pagamento non ha barcode, quindi il gruppo e' nullo
                Return Nothing
            End If

            ' Needs the barcode to be linked, which the check above ensures. Exercises are
            ' compared with CPERELEMENT_RappresentaStessoElemento, not by Id.
            Dim EsercizioCurr As CEsercizio = curr.LinkBarcode.GetEsercizio()

            If Not AssignedAndSet(Esercizio) Then
                'assegna il primo riferimento a esercizio
                Esercizio = EsercizioCurr
            Else
                'Ha gia' un esercizio
                If Not CPERELEMENT_RappresentaStessoElemento(EsercizioCurr, Esercizio) Then
                    Return Nothing
                End If
            End If
        Next

        Return Esercizio
    End Function


    ''' <summary>
    ''' The two flags work independently, so one disposition can add both its own anagrafica and its
    ''' barcode's.
    ''' </summary>
    Public Function GetAnagrafiche(pCercaInLinkAnagrafica As Boolean, pCercaInLinkBarcode As Boolean) As CPerCollection
        Dim Tmp As New CPerCollection(GetType(CAnagrafica))
        Dim Curr As CFlussoTelematico_Disposizione
        For Each Curr In Me.Disposizioni
            If pCercaInLinkAnagrafica AndAlso AssignedAndSet(Curr.LinkAnagrafica) Then Tmp.AggiungiNuovo(Curr.LinkAnagrafica)
            If pCercaInLinkBarcode AndAlso AssignedAndSet(Curr.LinkBarcode) AndAlso AssignedAndSet(Curr.LinkBarcode.LinkAnagrafica) Then Tmp.AggiungiNuovo(Curr.LinkBarcode.LinkAnagrafica)
        Next

        Return Tmp
    End Function

    Public Function GetDisposizioni(ByRef pAnagrafica As CAnagrafica) As CPerCollection
        Dim Tmp As New CPerCollection(GetType(CFlussoTelematico_Disposizione))
        Dim CurrDisp As CFlussoTelematico_Disposizione
        ' pAnagrafica must not be Nothing; matching is by Id alone, and the argument is never
        ' reassigned.
        Dim pIdAnagrafica As Integer = pAnagrafica.Id
        Dim CurrAnagrafica As CAnagrafica

        For Each CurrDisp In Me.Disposizioni
            ' Dispositions whose resolved anagrafica is missing are skipped.
            CurrAnagrafica = CurrDisp.GetAnagrafica(True, True)
            If AssignedAndSet(CurrAnagrafica) AndAlso CurrAnagrafica.Id = pIdAnagrafica Then
                Tmp.AggiungiNuovo(CurrDisp)
            End If
        Next

        Return Tmp
    End Function

    Public Function GetContoCorrente() As CContoCorrente
        Dim LinkContoCorrente As CContoCorrente = Nothing

        ' Same rule as GetCondominio, applied to the bank account Id: one missing or differing
        ' account gives Nothing.
        For Each CurrDisp As CFlussoTelematico_Disposizione In Me.Disposizioni()
            If Not AssignedAndSet(CurrDisp.LinkContoCorrente) Then
                'Un pagamento non e' legato ad un conto corrente, quindi il gruppo e' nullo
                Return Nothing
            End If

            If Not AssignedAndSet(LinkContoCorrente) Then
                'assegna il primo riferimento ad un conto corrente
                LinkContoCorrente = CurrDisp.LinkContoCorrente
            Else
                'Ha gia' un conto corrente associato
                If LinkContoCorrente.Id <> CurrDisp.LinkContoCorrente.Id Then
                    Return Nothing
                End If
            End If
        Next

        Return LinkContoCorrente
    End Function

    Public Overridable Sub CalcolaNomeCondominio(ByRef Sender As Object)
        Dim Condominio As CCondominio = Me.GetCondominio

        If AssignedAndSet(Condominio) Then
            Sender = Condominio.Nome
        Else
            Sender = ""
        End If
    End Sub

    Public Overridable Sub CalcolaContoCorrente(ByRef Sender As Object)
        Dim LinkContoCorrente As CContoCorrente = Me.GetContoCorrente()

        If AssignedAndSet(LinkContoCorrente) Then
            ' The account formats the bank code, branch name and IBAN into Sender.
            LinkContoCorrente.CalcolaCodiceBancaNomeFilialeIBAN(Sender)
        Else
            Sender = ""
        End If
    End Sub

    Public Sub CalcolaNumeroDisposizioni(ByRef Sender As Object)
        ' Counts every loaded disposition, while the totals below use only the Validi(True)
        ' subset.
        Sender = Me.Disposizioni.Count
    End Sub

    Public Overridable Function GetTotaleImportoNegativo() As Decimal
        Dim TotaleImportoNegativo As Decimal = 0
        Dim Importo As Decimal

        ' Sums only negative amounts among Validi(True) dispositions. Amounts -10, 25 and -5 give
        ' -15 here and 25 in GetTotaleImportoPositivo.
        For Each curr As CFlussoTelematico_Disposizione In Me.Disposizioni.Validi(True)

            Importo = curr.GetImporto()

            If Importo < 0 Then TotaleImportoNegativo = TotaleImportoNegativo + Importo
        Next

        Return TotaleImportoNegativo
    End Function

    Public Overridable Sub CalcolaTotaleImportoNegativo(ByRef Sender As Object)
        ' Formats the total as currency text for grids and printouts.
        Sender = FormattaValuta(GetTotaleImportoNegativo(), False)
    End Sub

    Public Overridable Function GetTotaleImportoPositivo() As Decimal
        Dim TotaleImportoPositivo As Decimal = 0
        Dim Importo As Decimal

        For Each curr As CFlussoTelematico_Disposizione In Me.Disposizioni.Validi(True)

            Importo = curr.GetImporto()

            ' Zero amounts fall into neither total.
            If Importo > 0 Then TotaleImportoPositivo = TotaleImportoPositivo + Importo
        Next

        Return TotaleImportoPositivo
    End Function

    Public Overridable Sub CalcolaTotaleImportoPositivo(ByRef Sender As Object)
        Sender = FormattaValuta(GetTotaleImportoPositivo(), False)
    End Sub

    Public Overridable Function Disposizioni() As CPerDetails
        ' Resolves the detail registered as "Disposizioni" in DoLoadDetails into mDisposizioni on
        ' every call before returning it.
        Me.ElencoDettagli.CaricaDalNome(mDisposizioni, "Disposizioni", True)

        Return mDisposizioni
    End Function

End Class
