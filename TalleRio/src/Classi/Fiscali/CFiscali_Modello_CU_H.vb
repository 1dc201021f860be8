''' <summary>
''' Record H of a CU: the amounts of one payee for one causale (self-employment frame AU).
''' </summary>
Public Class CFiscali_Modello_CU_H
    Inherits CVirtualElement

    ''' <summary>
    ''' Defines the eight fields of the record. The properties below read and write them by these
    ''' exact names, so renaming a field here means renaming it in its property too.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Causale and the code of sums not subject are 2-character strings. The amounts are
            ' currency defaulting to 0, and CreaTesto leaves out any amount that is 0.
            .CreaEAggiungiCampo("Causale", PerFieldType.ftString, 2, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Lordo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Codice_Non_Soggetto_RA", PerFieldType.ftString, 2, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Non_Soggetto_RA", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Non_Soggetto_RA_Per_Convenzione", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Codice_Somme_No_Reddito", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Non_Soggetto_RA_Ma_Soggetto_IVA", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' The D record (payee) that owns this H. CreaTesto reaches the B record, the agent's fiscal
    ''' code and the model through it.
    ''' </summary>
    Public Property LinkRecordD As CFiscali_Modello_CU_D

    ''' <summary>
    ''' An extra H of the same D, for the sums that are not income (pCodice).
    ''' </summary>
    Public Sub InizializzaDati(ByVal pRecordD As CFiscali_Modello_CU_D, ByVal pCausale As String, ByVal pCodice As Object)
        ' Only the link, the causale and the code are set here; the amounts keep their defaults
        ' until the caller fills them.
        LinkRecordD = pRecordD
        Causale = pCausale
        CodiceNonSoggettoRA = CStr(pCodice)
    End Sub

    Public Property Causale As String
        Get
            Return Me.getCampo("Causale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Causale").AsString = value
        End Set
    End Property

    Public Property Lordo As Decimal
        Get
            Return Me.getCampo("Lordo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Lordo").AsCurrency = value
        End Set
    End Property

    Public Property CodiceNonSoggettoRA As String
        Get
            Return Me.getCampo("Codice_Non_Soggetto_RA").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice_Non_Soggetto_RA").AsString = value
        End Set
    End Property

    Public Property ImportoNonSoggettoRA As Decimal
        Get
            Return Me.getCampo("Importo_Non_Soggetto_RA").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Non_Soggetto_RA").AsCurrency = value
        End Set
    End Property

    Public Property ImportoNonSoggettoRAPerConvenzione As Decimal
        Get
            Return Me.getCampo("Importo_Non_Soggetto_RA_Per_Convenzione").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Non_Soggetto_RA_Per_Convenzione").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCodiceSommeNoReddito As Decimal
        Get
            Return Me.getCampo("Importo_Codice_Somme_No_Reddito").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Codice_Somme_No_Reddito").AsCurrency = value
        End Set
    End Property

    Public Property NonSoggettoRA_MaSoggettoIVA As Decimal
        Get
            Return Me.getCampo("Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency = value
        End Set
    End Property

    Public Property Ritenuta As Decimal
        Get
            Return Me.getCampo("Ritenuta").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Imponibile: gross less the sums not subject to withholding.
    ''' </summary>
    Public Function GetImponibile() As Decimal
        ' GetImponibile subtracts only the two amounts not subject to withholding. For example,
        ' Lordo 1000 with ImportoNonSoggettoRA 200 and ImportoNonSoggettoRAPerConvenzione 50 gives
        ' 750. ImportoCodiceSommeNoReddito and NonSoggettoRA_MaSoggettoIVA do not lower it.
        Return Lordo - ImportoNonSoggettoRA - ImportoNonSoggettoRAPerConvenzione
    End Function

    ''' <summary>
    ''' Record H. Positional part: "H", agent's fiscal code (16), module number (8), payee's code
    ''' (16), certification number (5), H number (5). Fields AU001001 causale, AU001004 gross,
    ''' AU001005 code of the sums not subject, AU001006 (or AU001007 by agreement) amount not
    ''' subject, AU001008 taxable amount, AU001009 withholding.
    ''' </summary>
    Public Function CreaTesto(ByVal pProgressivoD As Integer, ByVal pProgressivoH As Integer, ByRef pGruppoLog As String) As String
        Dim lD As CFiscali_Modello_CU_D = LinkRecordD
        ' Without D or its B there is no agent code for the positional part, so the record is
        ' skipped silently, with no log message.
        If lD Is Nothing OrElse lD.LinkRecordB Is Nothing Then Return ""
        Dim lModello As CFiscali_Modello = lD.LinkRecordB.LinkModello
        Dim lCampi As New List(Of String)

        ' A missing causale is logged as an error in the model's log under pGruppoLog, and no
        ' record is written.
        If Causale = "" Then
            LOG_AggiungiMessaggio(lModello.Log, New CMessaggio(My.Resources.Lvw_Errore16, "Record H: causale non indicata", pGruppoLog))
            Return ""
        End If
        lCampi.Add(lModello.CreaCampoNonPosizionale("AU001001", Causale, False))
        If Lordo <> 0 Then lCampi.Add(lModello.CreaCampoNonPosizionale("AU001004", FISCALI_ImportoNP(Lordo), True))
        ' AU001005 goes out only together with a nonzero AU001006. A code with a zero amount is
        ' dropped, and an amount with an empty code is written without it.
        If ImportoNonSoggettoRA <> 0 Then
            If CodiceNonSoggettoRA <> "" Then lCampi.Add(lModello.CreaCampoNonPosizionale("AU001005", CodiceNonSoggettoRA, True))
            lCampi.Add(lModello.CreaCampoNonPosizionale("AU001006", FISCALI_ImportoNP(ImportoNonSoggettoRA), True))
        End If
        If ImportoNonSoggettoRAPerConvenzione <> 0 Then lCampi.Add(lModello.CreaCampoNonPosizionale("AU001007", FISCALI_ImportoNP(ImportoNonSoggettoRAPerConvenzione), True))
        ' The taxable amount is computed, not stored. With Lordo 1000 and 200 not subject,
        ' AU001008 gets 800; when the sums not subject equal the gross, the field is omitted.
        If GetImponibile() <> 0 Then lCampi.Add(lModello.CreaCampoNonPosizionale("AU001008", FISCALI_ImportoNP(GetImponibile), True))
        If Ritenuta <> 0 Then lCampi.Add(lModello.CreaCampoNonPosizionale("AU001009", FISCALI_ImportoNP(Ritenuta), True))

        ' Positional part: "H", the agent code in 16 characters, module number fixed at 1 in 8
        ' digits, the payee code from D in 16, then pProgressivoD and pProgressivoH in 5 digits
        ' each. The caller supplies both counters.
        Dim lTesto As String = FISCALI_CreaRecord("H" & FISCALI_CampoAN(lD.LinkRecordB.GetCFSostituto, 16) & FISCALI_CampoNU(1, 8) &
                                                  FISCALI_CampoAN(lD.GetCampoCFPIVAPercipiente, 16) & FISCALI_CampoNU(pProgressivoD, 5) & FISCALI_CampoNU(pProgressivoH, 5), lCampi)
        ' A Nothing from FISCALI_CreaRecord reaches the caller as "", the same value as the other
        ' skip cases.
        If lTesto Is Nothing Then Return ""
        Return lTesto
    End Function
End Class
