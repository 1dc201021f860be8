''' <summary>
''' A credit transfer or invoice discount (option of the CIR communication) of one person's
''' bonus-expense line: to whom (supplier or other party), when, of which kind, for how much
''' (the amount set by hand, else all the deduction of the line) and whether it was accepted.
''' </summary>
Public Class CCLPC_CreditoCeduto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "CLPCCreditiCeduti"
        DescrizioneTabella = "CLPC - crediti ceduti"
        NomeSingolo = "CLPC - credito ceduto"
        ' The sequence name is derived from the table name.
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' The person's bonus-expense line; GetImportoDaCedere takes the deduction from this
            ' line's record when no amount is set by hand.
            .CreaEAggiungiCampoLinker("Id_Dettaglio_Personale", PerFieldType.ftInteger, GetType(CCLPC_DettaglioPersonale), "", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Cessionario", 0, True, False, 0, "", Nothing)
            ' Sixteen characters, the length of an Italian personal fiscal code; the setter
            ' normalises the input.
            .CreaEAggiungiCampo("Codice_Fiscale_Cessionario", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. cessionario", Nothing, "")
            .CreaEAggiungiCampo("Riferimento_Cessionario", PerFieldType.ftString, 255, False, True, "", Nothing, "Cessionario", Nothing, "")
            .CreaEAggiungiCampo("Data_Cessione", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data", Nothing, "")
            ' The default 0 makes a new option transfer the computed deduction.
            .CreaEAggiungiCampo("Importo_Manuale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Tipo_Cessione", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "CLPC_TipoCessioneCredito", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Cessionario", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo cessionario", 0, True, False, 0, "CLPC_TipoCessionario", Nothing)
            ' A one-character yes/no field with default "N", so a new option is not accepted and
            ' declares 0 in the CIR.
            .CreaEAggiungiCampo("Accettato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Accettato", Nothing, "")
        End With
    End Sub

    Public Property LinkDettaglioPersonale As CCLPC_DettaglioPersonale
        Get
            Return DirectCast(getCampo("Id_Dettaglio_Personale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCLPC_DettaglioPersonale)
            DirectCast(getCampo("Id_Dettaglio_Personale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property CodiceFiscaleCessionario As String
        Get
            Return getCampo("Codice_Fiscale_Cessionario").AsString
        End Get
        Set(value As String)
            ' Nothing becomes an empty string before Trim, and the code is upper-cased: " ab12 "
            ' is stored as "AB12".
            getCampo("Codice_Fiscale_Cessionario").AsString = If(value, "").ToUpper.Trim
        End Set
    End Property

    Public Property RiferimentoCessionario As String
        Get
            Return getCampo("Riferimento_Cessionario").AsString
        End Get
        Set(value As String)
            getCampo("Riferimento_Cessionario").AsString = value
        End Set
    End Property

    Public Property DataCessione As Date
        Get
            Return getCampo("Data_Cessione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Cessione").AsDateTime = value
        End Set
    End Property

    ''' <summary>The amount of the option set by hand; 0 means all the deduction of the line.</summary>
    Public Property ImportoManuale As Decimal
        Get
            Return getCampo("Importo_Manuale").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Manuale").AsCurrency = value
        End Set
    End Property

    Public Property LinkTipoCessione As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Cessione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Cessione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoCessionario As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Cessionario"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Cessionario"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Accettato As Boolean
        Get
            Return getCampo("Accettato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Accettato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the personal line to its record; the result is Nothing when no line is linked.
    ''' </summary>
    Private Function GetRecord1() As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim lDP As CCLPC_DettaglioPersonale = LinkDettaglioPersonale
        If lDP Is Nothing Then Return Nothing
        Return lDP.LinkRecord1
    End Function

    ''' <summary>
    ''' The credit transferred: the amount set by hand, else the deduction on the amount assigned
    ''' to the line.
    ''' </summary>
    Public Function GetImportoDaCedere() As Decimal
        ' Any nonzero manual amount takes precedence, a negative one included.
        If ImportoManuale <> 0 Then Return ImportoManuale
        Dim lRec As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()
        ' With neither a manual amount nor a record, the credit is 0.
        If lRec Is Nothing Then Return 0
        Return lRec.GetDetrazione(lRec.ImportoAssegnato)
    End Function

    ''' <summary>The expense matching the credit (credit divided by the deduction rate).</summary>
    Public Function GetImportoSpesa() As Decimal
        Dim lRec As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()
        ' Without a record there is no rate, so the credit itself is returned; this is the manual
        ' amount or 0.
        If lRec Is Nothing Then Return GetImportoDaCedere()
        Dim lAliquota As Double = lRec.GetAliquota
        ' A zero rate gives 0 and avoids a division by zero.
        If lAliquota = 0 Then Return 0
        ' A credit of 650 at a rate of 65 gives 650 × 100 / 65 = 1000.00; the result is rounded to
        ' cents, with halves rounded away from zero.
        Return Math.Round(GetImportoDaCedere() * 100D / CDec(lAliquota), 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The amount of the option to declare in the CIR: the credit, for an accepted option.
    ''' </summary>
    Public Function GetCIR_ImportoDaDichiarare_Opzione() As Decimal
        ' An option that has not been accepted declares nothing.
        If Not Accettato Then Return 0
        Return GetImportoDaCedere()
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTipo As String = ""
        If AssignedAndSet(LinkTipoCessione) Then lTipo = LinkTipoCessione.DescrizioneBreve
        ' The type and the transferee reference are joined first; the amount is always appended
        ' after " - ".
        Return Txt_ConcatenaStringa(lTipo, RiferimentoCessionario, " - ") & " - " & FormattaValuta(GetImportoDaCedere, True)
    End Function
End Class
