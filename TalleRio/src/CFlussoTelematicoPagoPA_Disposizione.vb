' Disposition record for PagoPA flows. The constructor points the inherited group link at the
' PagoPA group class, so LinkGruppo yields a PagoPA group. Whether the record can change state, be
' printed or be deleted is decided by FunzioniEStampeBralaTix helpers keyed on StatoPagoPA.
' Amount, dates, IBAN and causale are read from the linked barcode. Most of these getters use
' LinkBarcode without checking it, so they expect a barcode to be linked. GetDescrizione and
' GetDescrizioneAggiuntiva are the exceptions and fall back when it is absent.
Option Strict Off
Option Explicit On

Public Class CFlussoTelematicoPagoPA_Disposizione
	Inherits CFlussoTelematico_Disposizione
	
    Public Sub New()
        MyBase.New()

        ' Retargets the Id_Gruppo field created by the base constructor, so it must run after
        ' MyBase.New.
        Me.ElencoCampi.getCampo("Id_Gruppo").ClasseElemento = GetType(CFlussoTelematicoPagoPA_Gruppo)

    End Sub

    Public Overrides Function GetOggettiCollegati() As CPerCollection
        'torna gli oggetti collegati senza i barcode in quanto quelli
        'NON possono essere cancellati date di reversali o mandati

        'Torna la collection delle registrazioni collegate
        Dim Coll As New CPerCollection(GetType(CRegistrazioneContabile))
        Dim GestoreFlussi As CGestoreFlussiTelematici = FunzioniEStampeBralaTix.MainGestoreFlussiTelematici

        ' Registrations are looked up only for a disposition in a paid state; in any other state
        ' the empty typed collection above is returned.
        If GestoreFlussi.PagoPA_GetStatiPagati.Contains(Me.StatoPagoPA) Then
            ' Replaces the empty collection with the registrations found from this disposition's
            ' bollettino code.
            Coll = FunzioniEStampeBralaTix.PagoPA_GetRegistrazioniDaBarcode(Me.CodiceBollettino)
        End If

        Return Coll

    End Function

    Public Overrides Function PuòCambiareStato() As Boolean
        Return FunzioniEStampeBralaTix.PagoPA_PuòCambiareStato(Me.StatoPagoPA)
    End Function

    Public Overrides Function PuòEssereStampata() As Boolean
        Return FunzioniEStampeBralaTix.PagoPA_PuòEssereStampata(Me.StatoPagoPA)
    End Function

    Public Overrides Function PuòEssereCancellata() As Boolean
        Return FunzioniEStampeBralaTix.PagoPA_PuòEssereCancellata(Me.StatoPagoPA)
    End Function

    Public Overrides Sub CalcolaGruppoRiferimento(ByRef Sender As Object)

        If AssignedAndSet(Me.LinkAnagrafica) Then
            Sender = Me.LinkAnagrafica.RagioneSociale
        Else
            Sender = "*** Nominativo non rionosciuto ***"
        End If
    End Sub


    Public Overrides Function GetDescrizioneAggiuntiva() As String
        'Stringa composta dall'interno e stabile
        Dim Tmp As String = ""

        ' Tmp stays empty when no barcode is linked or the barcode has no property unit.
        If AssignedAndSet(Me.LinkBarcode) Then
            Dim Unità As CUnitàImmobiliare = Me.LinkBarcode.GetUnitàImmobiliare
            If AssignedAndSet(Unità) Then Tmp = Unità.GetStringaInterno
        End If

        Return Txt_ConcatenaStringa(Me.GetRagioneSociale, Tmp, " - ")
    End Function

    Public Overrides Function GetImporto() As Decimal
        ' Needs LinkBarcode set; the amount is the total of the barcode's detail lines.
        Return FunzioniEStampeBralaTix.FormattaValuta(Me.LinkBarcode.TotaleDettagli(), False)
    End Function

    ''' <summary>
    ''' The value date and the operation date are both the barcode's due date (Scadenza).
    ''' </summary>
    Public Overrides Function GetDataValuta(Optional pUsaCriteriDaOpzioni As Boolean = True) As Date
        'Torna la data valuta in base alle preferenze scelte 
        Return Me.LinkBarcode.Scadenza
    End Function

    Public Overrides Function GetDataOperazione() As Date
        'Torna la data operazione in base alle preferenze scelte 
        Return Me.LinkBarcode.Scadenza
    End Function

    Public Overrides Function GetDescrizioneGruppo() As String
        Dim Tmp As String = ""

        ' Needs LinkGruppo set; the group returns Nothing when its dispositions lack a condominium
        ' or mix several, and then only the IBAN part is used.
        Dim Cond As CCondominio = Me.LinkGruppo.GetCondominio

        If AssignedAndSet(Cond) Then
            Tmp = Txt_ConcatenaStringa(Tmp, Cond.SysDescrizioneBreve, ", ")
        End If
        Tmp = Txt_ConcatenaStringa(Tmp, Me.GetIBAN, " - ")

        Return Tmp
    End Function


    Public Overrides Function GetIBAN() As String
        ' Needs both the barcode and its bank account to be linked.
        Return Me.LinkBarcode.LinkContoCorrente.GetIBANPulito
    End Function

    Public Overrides Function GetDescrizione() As String
        'La descrizione e' formata per i pagoPA dalla causale usata per il barcode
        Dim Causale As String = "?????"

        If Assigned(Me.LinkBarcode) Then
            Causale = Me.LinkBarcode.Causale
        End If

        Return Causale
    End Function

    Public Shadows Property LinkGruppo As CFlussoTelematicoPagoPA_Gruppo
        Get
            'LINK
            Return MyBase.getCampo("Id_Gruppo").LinkedElement
        End Get

        Set(Value As CFlussoTelematicoPagoPA_Gruppo)
            'LINK
            MyBase.getCampo("Id_Gruppo").LinkedElement = Value
        End Set

    End Property

    Public Overrides Function GetTipoCausale() As eTipoCausaleDisposizione
        ' Follows disposition, then group, then flow, then flow type. Only an Invio flow type
        ' gives Invio; every other type maps to Pagata.
        Dim Tipo As eTipoBollettinoTelematico = FunzioniEStampeBralaTix.MainGestoreFlussiTelematici.GetEnumTipo(Me.LinkGruppo.LinkFlusso.LinkTipo)

        If Tipo = eTipoBollettinoTelematico.Invio Then
            Return eTipoCausaleDisposizione.Invio
        End If

        Return eTipoCausaleDisposizione.Pagata
    End Function

    Public Overrides Function GetDescrizioneCausale() As String
        Dim Tmp As String

        Select Case Me.GetTipoCausale()
            Case eTipoCausaleDisposizione.Invio
                Tmp = "Invio"
            Case eTipoCausaleDisposizione.Pagata
                Tmp = "Pagato"
            Case Else
                Tmp = "n.d."
        End Select

        Return Tmp
    End Function


    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Built from the inside out: ragione sociale, then value date after " - ", amount and full
        ' description after two spaces, then IBAN with " C/C ". Needs LinkAnagrafica and
        ' LinkBarcode set.
        Return _
            Txt_ConcatenaStringa(Txt_ConcatenaStringa(Txt_ConcatenaStringa(Txt_ConcatenaStringa(Txt_ConcatenaStringa("", 
                    Me.LinkAnagrafica.RagioneSociale, ", "), CStr(Me.GetDataValuta()), " - "), FormattaValuta(Me.GetImporto, True), "  "), Me.GetDescrizioneCompleta(), "  "), 
                    Me.GetIBAN(), " C/C ")
    End Function

End Class
