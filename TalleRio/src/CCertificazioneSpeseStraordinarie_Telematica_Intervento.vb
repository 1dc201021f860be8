Public Class CCertificazioneSpeseStraordinarie_Telematica_Intervento
    Inherits CVirtualElement


    ''' <summary>
    ''' Cache for the "UI" detail collection; it stays Nothing until the first call to UI() loads
    ''' it.
    ''' </summary>
    Private mUI As CPerDetails

    ''' <summary>
    ''' Declares the persisted fields in order. Properties further down read and write them by these
    ''' exact names, so renaming a field here means changing every getCampo call that uses it.
    ''' </summary>
    Public Sub New()

        ' Link to the owning header; LinkTesta follows it, and nearly every rule below reaches the
        ' fiscal year and the certification through it.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Testa", PerFieldType.ftInteger, GetType(CCertificazioneSpeseStraordinarie_Telematica_Testa), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Certificazione_Registrazione", PerFieldType.ftInteger, GetType(CCertificazioneSpeseStraordinarie_Registrazione), "", 0, True, False, 0, "", Nothing)

        ElencoCampi.CreaEAggiungiCampo("Progressivo_Intervento", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Anno_Inizio", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")

        ' Link to the catalogue entry for the intervention type, restricted to the
        ' "TipoSpesaCertificazioneStraordinaria" catalogue; its Valore is the code that every
        ' Select Case in this class tests.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipoSpesaCertificazioneStraordinaria", Nothing)
        ' This amount is created with 1 where the other currency amounts below are created with 0.
        ElencoCampi.CreaEAggiungiCampo("Proporzione_Accorpamento", PerFieldType.ftCurrency, 0, False, True, 1, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Bonifici", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Altri", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Ceduto", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Scontato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        ' The Boolean flags are stored as one-character "N"/"S"-style strings (ftStrBool), each
        ' created with "N"; the Boolean properties convert them.
        ElencoCampi.CreaEAggiungiCampo("Superbonus", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Aliquota_Superbonus", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")


        ' These three flags report problems found in the payments behind the intervention;
        ' VerificaInvioTelematico turns each one that is set into a blocking error.
        ElencoCampi.CreaEAggiungiCampo("Presenza_Tipo_Pagamento_Obsoleto", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Presenza_Tipo_Pagamento_Mancante", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Presenza_Pagamento_Su_Conto_Errato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Progressivo_Edificio", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")

        ElencoCampi.CreaEAggiungiCampo("Codice_Tipo_Intervento_18", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property Superbonus As Boolean
        Get
            ' Reads the flag through GetControlValueBooleanoValido rather than AsBoolean, while
            ' the setter writes AsBoolean.
            Return getCampo("Superbonus").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Superbonus").AsBoolean = value
        End Set
    End Property

    Public Property AliquotaSuperbonus As Decimal
        Get
            Return getCampo("Aliquota_Superbonus").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            getCampo("Aliquota_Superbonus").AsCurrency = value
        End Set
    End Property

    Public Property PresenzaTipoPagamentoObsoleto As Boolean
        Get
            Return getCampo("Presenza_Tipo_Pagamento_Obsoleto").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Presenza_Tipo_Pagamento_Obsoleto").AsBoolean = value
        End Set
    End Property

    Public Property PresenzaTipoPagamentoMancante As Boolean
        Get
            Return getCampo("Presenza_Tipo_Pagamento_Mancante").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Presenza_Tipo_Pagamento_Mancante").AsBoolean = value
        End Set
    End Property

    Public Property PresenzaPagamentoSuContoErrato As Boolean
        Get
            Return getCampo("Presenza_Pagamento_Su_Conto_Errato").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Presenza_Pagamento_Su_Conto_Errato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the one-character Superbonus code for the telematic record: "2" for a 110% rate, "1"
    ''' for 70%, "0" when the type is eligible but Superbonus is off, and a blank when the type is
    ''' not eligible or the rate is neither 110 nor 70. Example: type "4" with Superbonus on and
    ''' rate 70 returns "1"; type "3" returns " " whatever the flags say.
    ''' </summary>
    Public Function GetValoreCampoSuperbonusDetrazione110() As String
        Dim vRisultato As String

        If MainController.IsDebugging AndAlso LinkCertificazioneRegistrazione.LinkCertificazioneStraordinaria.AnnoFiscale = 2025 Then
            System.Diagnostics.Debugger.Break()
        End If

        ' Eligibility is checked first, so a Superbonus flag left set on an ineligible type still
        ' gives a blank here and not "0".
        If PuòAccedereAlSuperbonus() Then
            If Superbonus Then
                If AliquotaSuperbonus = 110 Then
                    vRisultato = "2"
                ElseIf AliquotaSuperbonus = 70 Then
                    vRisultato = "1"
                Else
                    If MainController.IsDebugging Then
                        System.Diagnostics.Debugger.Break()
                    End If

                    ' A rate other than 110 or 70 cannot be encoded, so the field is left blank;
                    ' VerificaInvioTelematico reports the same rate as an error.
                    vRisultato = " "
                End If
            Else
                vRisultato = "0"
            End If
        Else
            vRisultato = " "
        End If


        Return vRisultato
    End Function

    Public Property CodiceTipoIntervento18 As String
        Get
            Return getCampo("Codice_Tipo_Intervento_18").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Tipo_Intervento_18").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Tells whether the intervention counts as a leading ("trainante") one. Codes "1" and "2"
    ''' always do; codes "13" to "15" depend on the other interventions the registration lists as
    ''' led ("trainati"); every other code does not.
    ''' </summary>
    Public Function IsTrainante() As Boolean

        Dim vRisultato As Boolean

        ' An unset LinkTipo is not guarded here, so the caller must make sure the type is linked.
        Select Case LinkTipo.Valore
            Case "1",
                 "2"

                vRisultato = True

            Case "13",
                 "14",
                 "15"

                'Caso particolare: l'intervento è un lavoro secondario: 
                ' se gli interventi trainanti sono di tipo "incremento energetico", allora il secondario è segnalato come trainante, altrimenti è segnalato come trainato
                For Each vInterventoDalBilancio As CRegistrazioneContabile In LinkCertificazioneRegistrazione.GetTrainati
                    ' Entries with no type are skipped, so only the first trainato whose type is
                    ' set decides the result; the loop returns at once with that answer.
                    If AssignedAndSet(vInterventoDalBilancio.LinkTipoCertificazioneStraordinaria) Then
                        Select Case vInterventoDalBilancio.LinkTipoCertificazioneStraordinaria.Valore
                            Case "19",
                                 "20"
                                'è un intervento trainante di "incremento energetico", l'attuale è da considerarsi trainante
                                vRisultato = True
                            Case Else
                                'è un intervento trainante con effetti ristrutturazione: il lavoro secondario è da considerarsi trainato
                                vRisultato = False
                        End Select
                        ' Returning inside the loop stops the search at the first typed entry; the
                        ' fall-through value below is reached only when no trainato has a type.
                        Return vRisultato
                    End If
                Next

                'Non ho trovato interventi trainanti per ristrutturazione edilizia ed il lavoro attuale è di risparmio energetico: lo considero PER ORA trainante:
                ' ULTERIORE COMPLICAZIONE: in caso di più lavori, questo può aumentare le aliquote dei trainati 
                vRisultato = True

            Case Else
                vRisultato = False
        End Select


        Return vRisultato
    End Function

    ''' <summary>
    ''' Tells whether Superbonus must be requested for this type: codes "1", "2", "19" and "20"
    ''' always, code "21" only from the fiscal year in the code onwards, any other code never.
    ''' VerificaInvioTelematico raises an error when this returns True and the flag is off.
    ''' </summary>
    Public Function IsSuperbonusObbligatorio() As Boolean
        Dim vRisultato As Boolean


        Dim vAnnoFiscale As Integer = LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale

        Select Case LinkTipo.Valore
            'Interventi trainanti:
            Case "1",
                 "2",
                 "19",
                 "20"
                vRisultato = True

            ' Before the threshold year vRisultato is never assigned in this branch, so it keeps
            ' its Boolean default False.
            Case "21"
                If vAnnoFiscale >= 2023 Then
                    vRisultato = True
                End If

            Case Else
                vRisultato = False
        End Select


        Return vRisultato
    End Function

    ''' <summary>
    ''' Lists the type codes that may request Superbonus: "1", "2", "4" to "16", "19", "20", "21"
    ''' and "28". Any other code, including "3", "17" and "18", returns False, and
    ''' VerificaInvioTelematico then warns when the flag is set.
    ''' </summary>
    Public Function PuòAccedereAlSuperbonus() As Boolean
        Dim vRisultato As Boolean

        Select Case LinkTipo.Valore
            Case "1",
                 "2"

                vRisultato = True

            Case "4", "5", "6", "7", "8", "9", "10", "11", "12", "21", "28"
                vRisultato = True
            Case "13", "14", "15" 'Case interventi con superbonus del 110% o del 70% (secondari)
                vRisultato = True
            Case "16" 'Case interventi con superbonus del 110% o del 70% (secondari) che possono accedere ad entrambe le percentuali
                vRisultato = True
            Case "19", "20" 'Tipologia che può accedere all'aliquota 70%
                vRisultato = True
            Case Else
                vRisultato = False
        End Select

        Return vRisultato

    End Function

    ''' <summary>
    ''' Delegates the deduction rate to the certification, passing the type, the fiscal year and
    ''' both Superbonus inputs; VerificaInvioTelematico multiplies declared amounts by this rate
    ''' divided by 100 for the 110% case.
    ''' </summary>
    Public Function GetAliquotaDetrazione() As Double

        Return LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.GetAliquotaDetrazione(LinkTipo,
                                                                                                                         LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale,
                                                                                                                         Superbonus,
                                                                                                                         AliquotaSuperbonus)

    End Function

    ''' <summary>
    ''' Thin wrapper over the certification's rule for this type and Superbonus flag.
    ''' </summary>
    Public Function IsCessioneOppureScontoPossibile() As Boolean
        If LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.IsCessioneOppureScontoPossibile(LinkTipo,
                                                                                                           Superbonus) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same delegation for credit transfer alone; IsScontoPossibile below does it for invoice
    ''' discount.
    ''' </summary>
    Public Function IsCessionePossibile() As Boolean
        Return LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.IsCessionePossibile(LinkTipo,
                                                                                                                       Superbonus)
    End Function

    Public Function IsScontoPossibile() As Boolean
        Return LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.IsScontoPossibile(LinkTipo,
                                                                                                                    Superbonus)
    End Function


    ''' <summary>
    ''' Decides whether a tax code may take the deduction. An empty code gives False; an all-numeric
    ''' code is treated as a VAT number and must also pass the company rule; any other code only has
    ''' to be a valid personal fiscal code.
    ''' </summary>
    Public Function IsDetrazionePossibilePerQuestoCF(pCF As String) As Boolean
        Dim vRisultato As Boolean


        If pCF <> "" Then
            ' IsNumeric is used to tell a VAT number from a personal code, so a numeric input
            ' never reaches ValidazioneCodiceFiscale.
            If IsNumeric(pCF) Then
                vRisultato = IsDetraibilePerAzienda(pCF)
            Else
                If ValidazioneCodiceFiscale(pCF, True) Then
                    vRisultato = True
                End If
            End If
        End If


        Return vRisultato
    End Function

    ''' <summary>
    ''' All three conditions must hold: the certification must allow company deductions for this
    ''' type, the code must be numeric and it must pass VAT number validation.
    ''' </summary>
    Public Function IsDetraibilePerAzienda(pCF As String) As Boolean

        If LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.IsDetraibilePerAzienda(LinkTipo) AndAlso
            IsNumeric(pCF) AndAlso
            ValidazionePartitaIVA(pCF) Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Function GetImportoMassimoQuotaPersonale() As Decimal
        Dim vRisultato As Decimal

        Return vRisultato

    End Function

    ''' <summary>
    ''' Builds the text key used to group interventions: progressive, type code,
    ''' started-in-earlier-years flag, optionally the building progressive, the code-18 subtype, the
    ''' Superbonus flag and optionally the rate, joined with "_". Example with progressive "3", type
    ''' "4", started this year, building 2, empty subtype, Superbonus on and no rate:
    ''' "3_4_False_2__True".
    ''' </summary>
    Public Function GetChiave(pIncludiProgressivoEdificio As Boolean, Optional pIncludiAliquotaSuperbonus As Boolean = True) As String
        ' VB string concatenation turns the Boolean into "True" or "False", so the key changes
        ' when AnnoInizio moves across the fiscal year.
        Dim vRisultato As String = ProgressivoIntervento & "_" & LinkTipo.Valore & "_" & IniziatoInAnniPrecedenti()

        If pIncludiProgressivoEdificio Then
            vRisultato = vRisultato & "_" & ProgressivoEdificio
        End If

        ' An empty subtype still adds its separator, so keys with and without the building part
        ' keep a fixed number of segments.
        vRisultato = vRisultato & "_" & CodiceTipoIntervento18
        vRisultato = vRisultato & "_" & Superbonus

        If pIncludiAliquotaSuperbonus Then
            vRisultato = vRisultato & "_" & AliquotaSuperbonus
        End If

        Return vRisultato
    End Function


    ''' <summary>
    ''' Compares this intervention with the given values. For types the certification marks as
    ''' merged by code the progressive is ignored but the building must match; for all other types
    ''' the progressive must match and the building is ignored. Type Id, started-earlier flag,
    ''' code-18 subtype, Superbonus flag and rate must match in both cases.
    ''' </summary>
    Public Function IsStessoIntervento(pProgressivoIntervento As String, ByRef pTipologiaIntervento As CCatalogo, _
                                       pIniziatoInAnniPrecedenti As Boolean, pProgressivoEdificio As Integer, _
                                       pCodiceTipoIntervento18 As String, pSuperbonus As Boolean, pAliquotaSuperbonus As Decimal) As Boolean

        ' Computed once because it decides both which identifier is compared (progressive or
        ' building) and which is skipped.
        Dim vInterventoAccorpabile As Boolean = LinkTesta.LinkCertificazioneStraordinariaTelematica.LinkCertificazioneStraordinaria.IsInterventoDaAccorparePerCodice(LinkTipo)


        If MainController.IsDebugging AndAlso LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale = 2021 Then
            If TimeOfDay.Date > #11/11/2021# Then
                System.Diagnostics.Debugger.Break()
            End If
        End If


        ' For mergeable types this test passes without looking at the progressive, so merged
        ' records from different progressives can match.
        If vInterventoAccorpabile OrElse ProgressivoIntervento = pProgressivoIntervento Then
            If LinkTipo.Id = pTipologiaIntervento.Id AndAlso
               IniziatoInAnniPrecedenti() = pIniziatoInAnniPrecedenti AndAlso
               CodiceTipoIntervento18 = pCodiceTipoIntervento18 Then
                ' The building check applies only to mergeable types; for the others the
                ' progressive compared above is enough.
                If vInterventoAccorpabile = False OrElse ProgressivoEdificio = pProgressivoEdificio Then
                    ' A Superbonus record and a non-Superbonus record, or two records with
                    ' different rates, never count as the same intervention.
                    If Superbonus = pSuperbonus AndAlso AliquotaSuperbonus = pAliquotaSuperbonus Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Registers the child units as a detail named "UI", joined on their
    ''' Id_Certificazione_Intervento field to this record's Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vListaDettagli As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        With CType(vSender, CPerCollDetails)
            vListaDettagli = New CPerListaJoins
            ' The join reads this record's Id field, so the detail set points at the right rows
            ' only once the record has an Id.
            vListaDettagli.Add(New CPerJoin("Id_Certificazione_Intervento", getCampo("Id")))
            ' AutoCaricamento is set to False so the units are not read with the intervention;
            ' UI() loads them by name the first time they are needed.
            .AggiungiDettagli(0,
                              0,
                              GetType(CCertificazioneSpeseStraordinarie_Telematica_UI),
                              vListaDettagli,
                              "UI",
                              False).AutoCaricamento = False

        End With
    End Sub

    ''' <summary>
    ''' Loads the "UI" detail by name on first use and caches it in mUI; later calls return the same
    ''' collection, so units added through it (as AggiungiDato_UI does) remain visible to every
    ''' caller.
    ''' </summary>
    Public Function UI() As CPerDetails
        If Not Assigned(mUI) Then
            ElencoDettagli.CaricaDalNome(mUI, "UI")
        End If
        Return mUI
    End Function

    ''' <summary>
    ''' Returns the certification's log list, so messages written from any intervention end up in
    ''' the same log.
    ''' </summary>
    Public Function LOG() As List(Of CMessaggio)
        Return LinkTesta.LinkCertificazioneStraordinariaTelematica.LOG
    End Function


    ''' <summary>
    ''' Builds the label used in logs: the progressive followed by the registration's short
    ''' description, or by the type description when no registration is reached, joined with " - ".
    ''' </summary>
    Public Function GetTestoRiferimento() As String
        Dim vRisultato As String
        Dim vRegistrazioneContabile As CRegistrazioneContabile


        vRisultato = ProgressivoIntervento
        vRegistrazioneContabile = GetRegistrazioneContabile()
        ' GetRegistrazioneContabile returns Nothing when the registration link is empty, which
        ' selects the type description fallback.
        If AssignedAndSet(vRegistrazioneContabile) Then
            vRisultato = Txt_ConcatenaStringa(vRisultato, vRegistrazioneContabile.CreaDescrizioneBreve, " - ")
        Else
            vRisultato = Txt_ConcatenaStringa(vRisultato, LinkTipo.Descrizione, " - ")
        End If

        Return vRisultato
    End Function

    ''' <summary>
    ''' Checks the intervention before telematic submission and returns True when it passed. Errors
    ''' found here are appended to pRisultatoVerifica and written to the log; pIncludiVerificaFigli
    ''' also runs each unit's own check, pSegnalaCFPersonaliErrati is only passed on to the units,
    ''' and pVerificaModelloCIR adds the CIR amount comparison.
    ''' </summary>
    Public Function VerificaInvioTelematico(ByRef pRisultatoVerifica As List(Of Object), _
                                            Optional pIncludiVerificaFigli As Boolean = True, _
                                            Optional pSegnalaCFPersonaliErrati As Boolean = False, _
                                            Optional pVerificaModelloCIR As Boolean = False) As Boolean
        Dim vRisultato As Boolean = False
        Dim vGruppoLog As String
        Dim vElementoDominio As CLPC_VerificaCampoDaInviare
        Dim vListaErrori As New List(Of Object)
        Dim vUIPerReport As CCertificazioneSpeseStraordinarie_Telematica_UI
        Dim vDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim vRegistrazioneContabile As CRegistrazioneContabile


        ' The group name ties every log message of this intervention together, both the header
        ' written first and the problems appended at the end.
        vGruppoLog = LinkTesta.GetGruppoLog()

        Dim vTestoLog As String = GetTestoRiferimento() + vbNewLine
        vTestoLog += "Importo bonifici speciali: " & FormattaValuta(ImportoBonifici) & " / "
        vTestoLog += "Importo altre modalità:" & FormattaValuta(ImportoAltri)

        ' Logs the reference and the two payment amounts before any check, so every intervention
        ' appears in the log even when it passes.
        LOG_AggiungiMessaggio(LOG, New CMessaggio(My.Resources.Lvw_Info16, vTestoLog, vGruppoLog), 999, StringSplitOptions.RemoveEmptyEntries, -1)

        ' Without a type none of the type checks can run, so they all sit in the Else branch; the
        ' year and amount checks after it run in both cases.
        If Not AssignedAndSet(LinkTipo) Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = "Non impostato"
            vElementoDominio.Tipo = eCLPC_TipoCampo.Intervento_Tipo
            vElementoDominio.Icona = My.Resources.Lvw_Errore16
            vElementoDominio.Nome = "Tipologia intervento"
            vElementoDominio.MessaggioErrore = vbNewLine & "Tipologia intervento mancante"
            vListaErrori.Add(vElementoDominio)
        Else

            ' An obsolete code gets a blocking error naming the fiscal year whose valid types
            ' should be used instead.
            If LinkTipo.IsObsoleto Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = True
                vElementoDominio.Tipo = eCLPC_TipoCampo.CodiceInterventoObsoleto
                vElementoDominio.Nome = "Tipo intervento obsoleto"
                vElementoDominio.MessaggioErrore = vbNewLine & "Il codice dell'intervento (""" & LinkTipo.Valore & """) è obsoleto, utilizzare uno dei tipi validi per l'anno fiscale " & LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vListaErrori.Add(vElementoDominio)
            End If

            If PresenzaTipoPagamentoObsoleto Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = LinkTipo.Descrizione
                vElementoDominio.Tipo = eCLPC_TipoCampo.TipoPagamentoObsoleto
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vElementoDominio.Nome = "Tipologia pagamento"
                vElementoDominio.MessaggioErrore = vbNewLine & "E' presente un pagamento con tipologia ""obsoleta"""
                vListaErrori.Add(vElementoDominio)
            End If

            If PresenzaTipoPagamentoMancante Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = LinkTipo.Descrizione
                vElementoDominio.Tipo = eCLPC_TipoCampo.TipoPagamentoMancante
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vElementoDominio.Nome = "Tipologia pagamento"
                vElementoDominio.MessaggioErrore = vbNewLine & "E' presente un pagamento senza ""tipologia"""
                vListaErrori.Add(vElementoDominio)
            End If

            If PresenzaPagamentoSuContoErrato Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = LinkTipo.Descrizione
                vElementoDominio.Tipo = eCLPC_TipoCampo.PagamentoSuTipoContoErrato
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vElementoDominio.Nome = "Tipologia conto pagamento"
                vElementoDominio.MessaggioErrore = vbNewLine & "E' presente un pagamento collegato ad un conto NON associato a cassa/banca/posta"
                vListaErrori.Add(vElementoDominio)
            End If


            ' "?" is handled as the temporary code: it is reported under the same field kind as an
            ' obsolete code, but with the short description in the message.
            If LinkTipo.Valore = "?" Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = True
                vElementoDominio.Tipo = eCLPC_TipoCampo.CodiceInterventoObsoleto
                vElementoDominio.Nome = "Tipo intervento temporaneo"
                vElementoDominio.MessaggioErrore = vbNewLine & "Questo intervento utilizza il codice temporaneo (""" & LinkTipo.DescrizioneBreve & """), utilizzare uno dei tipi validi per l'anno fiscale " & LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vListaErrori.Add(vElementoDominio)
            End If


            ' Ineligible type with the flag set is raised only as a warning (Warning = True), so
            ' it alone does not fail the check, assuming IsVerificaConErrori ignores warnings.
            If PuòAccedereAlSuperbonus() = False AndAlso
               Superbonus = True Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = True
                vElementoDominio.Tipo = eCLPC_TipoCampo.IncoerenzaStatoSuperbonus
                vElementoDominio.Nome = "Superbonus non applicabile"
                vElementoDominio.MessaggioErrore = vbNewLine & "E' stato chiesto di usufruire del Superbonus per un intervento che sembra non averne diritto..."
                vElementoDominio.Icona = My.Resources.Lvw_WarningRed16
                vElementoDominio.Warning = True
                vListaErrori.Add(vElementoDominio)
            End If

            ' Any intervention with Superbonus on gets an informational warning, so the user sees
            ' that it was requested even when every other check passes.
            If Superbonus = True Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = ImportoAltri
                vElementoDominio.Tipo = eCLPC_TipoCampo.Superbonus_NonUsufruisce
                vElementoDominio.Nome = "Superbonus"
                vElementoDominio.MessaggioErrore = _
                    vbNewLine & "*** E' stata chiesta l'applicazione del Superbonus ***"
                vElementoDominio.Icona = My.Resources.Lvw_Info16
                vElementoDominio.Warning = True
                vListaErrori.Add(vElementoDominio)

                If MainController.IsDebugging AndAlso LinkCertificazioneRegistrazione.LinkCertificazioneStraordinaria.AnnoFiscale = 2025 Then
                    System.Diagnostics.Debugger.Break()
                End If

                ' Only 110 and 70 are accepted rates, matching the codes produced by
                ' GetValoreCampoSuperbonusDetrazione110.
                If (AliquotaSuperbonus = 110 Or AliquotaSuperbonus = 70) = False Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = AliquotaSuperbonus
                    vElementoDominio.Tipo = eCLPC_TipoCampo.Superbonus_Percentuale
                    vElementoDominio.Nome = "Percentuale superbonus"
                    vElementoDominio.MessaggioErrore = _
                        vbNewLine & "Aliquota errata (valori ammessi 70% o 110%)"
                    vElementoDominio.Icona = My.Resources.Lvw_Errore16
                    vListaErrori.Add(vElementoDominio)

                End If

            End If

            ' The code-18 subtype must be filled exactly when the type is "18": missing for "18"
            ' is an error, and a value left over on any other type is an error too.
            If LinkTipo.Valore = "18" Then
                If CodiceTipoIntervento18 = "" Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = "Non impostato"
                    vElementoDominio.Tipo = eCLPC_TipoCampo.FlagIntervento18
                    vElementoDominio.Nome = "Tipo intervento ""18"""
                    vElementoDominio.MessaggioErrore = vbNewLine & "Indicare se ristrutturazione edilizia o risparmio energetico"
                    vElementoDominio.Icona = My.Resources.Lvw_Errore16
                    vListaErrori.Add(vElementoDominio)
                End If
            Else
                'Dimenticati con l'intervento <> 18 ristrutturazione edilizia ? 
                If CodiceTipoIntervento18 <> "" Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = "Valore incongruente"
                    vElementoDominio.Tipo = eCLPC_TipoCampo.FlagIntervento18
                    vElementoDominio.Nome = "Tipo intervento ""18"""
                    vElementoDominio.MessaggioErrore = vbNewLine & "Per gli interventi di tipo diverso da ""18"" non va indicato la ""Tipologia intervento 18"""
                    vElementoDominio.Icona = My.Resources.Lvw_Errore16
                    vListaErrori.Add(vElementoDominio)
                End If
            End If


            ' A type that requires Superbonus but has the flag off is a blocking error, unlike the
            ' opposite case above, which is only a warning.
            If IsSuperbonusObbligatorio() AndAlso Superbonus = False Then
                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = False
                vElementoDominio.Tipo = eCLPC_TipoCampo.IncoerenzaStatoSuperbonus
                vElementoDominio.Nome = "Superbonus non assegnato"
                vElementoDominio.MessaggioErrore = vbNewLine & "Per il tipo di intervento " & LinkTipo.Valore & " è necessario assegnare alla registrazione contabile la tipologia ""Superbonus"""
                vElementoDominio.Icona = My.Resources.Lvw_Errore16
                vListaErrori.Add(vElementoDominio)
            End If

        End If

        ' The start year may not follow the fiscal year; equal years are allowed and make
        ' IniziatoInAnniPrecedenti False.
        If AnnoInizio > LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = AnnoInizio
            vElementoDominio.Tipo = eCLPC_TipoCampo.Intervento_AnnoInizio
            vElementoDominio.Nome = "Anno inizio detrazione"
            vElementoDominio.MessaggioErrore = vbNewLine & "Anno inizio detrazione maggiore di " & LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale
            vListaErrori.Add(vElementoDominio)
        End If

        ' The negative-amount checks set no icon, unlike the other errors, and are not flagged as
        ' warnings.
        If ImportoBonifici < 0 Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = ImportoBonifici
            vElementoDominio.Tipo = eCLPC_TipoCampo.ImportoInterventoErrato_Bonifici
            vElementoDominio.Nome = "Importo pagato con bonifico"
            vElementoDominio.MessaggioErrore = vbNewLine & "Importo pagato con altro bonifico - valore errato: " & FormattaValuta(ImportoBonifici)
            vListaErrori.Add(vElementoDominio)
        End If

        If ImportoAltri < 0 Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = ImportoAltri
            vElementoDominio.Tipo = eCLPC_TipoCampo.ImportoInterventoErrato_Altri
            vElementoDominio.Nome = "Importo pagato con altre modalità"
            vElementoDominio.MessaggioErrore = vbNewLine & " Importo pagato con altre modalità - valore errato: " & FormattaValuta(ImportoAltri)
            vListaErrori.Add(vElementoDominio)
        End If


        ' Total paid by the building's own payments; it is the reference for the per-person sum
        ' checked near the end.
        Dim vTotaleSpeseIntervento As Decimal = FormattaNumero(ImportoBonifici + ImportoAltri, 0)
        Dim vSommaImportoDetrazioneAssegnata As Decimal
        Dim vSommaImportoCedutoScontoAssegnato As Decimal
        Dim vTotaleDettagliTrainati As Decimal

        Dim vTotaleDetrazioneSperata As Decimal

        Dim vTotaleCreditoCeduto As Decimal
        Dim vTotalePersoneCoinvolte As Decimal
        Dim vSommaDaValutareConSconto As Decimal

        Dim vTipoCessioneSconto As Boolean = False

        Dim vUIPerReportOriginale As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_UI))

        ' Looks up the catalogue entries with value "CES" and "SCO"; they are passed to
        ' GetTotaleCredito to split each person's credits into transfers and invoice discounts.
        Dim vTipoCessioneCredito As CCatalogo = MainDB.TrovaCollezioneGlobale("CLPC_TipoCessioneCredito").TrovaIlPrimoDalValoreDelCampo("valore", "CES", False, "", False)
        Dim vTipoSconto As CCatalogo = MainDB.TrovaCollezioneGlobale("CLPC_TipoCessioneCredito").TrovaIlPrimoDalValoreDelCampo("valore", "SCO", False, "", False)

        Dim vCreditoCeduto As Decimal
        Dim vScontoInFattura As Decimal

        ' All the running totals below are filled from the units of this intervention and their
        ' person details.
        vUIPerReportOriginale = UI()

        vSommaImportoDetrazioneAssegnata = 0
        vSommaDaValutareConSconto = 0
        vTotaleCreditoCeduto = 0
        vTotalePersoneCoinvolte = 0
        vTotaleDettagliTrainati = 0
        vSommaImportoCedutoScontoAssegnato = 0
        vTotaleDetrazioneSperata = 0

        ' Walks every person detail of every unit, adding each assigned amount and, for details
        ' linked to a personal record, the transfer, discount and CIR figures.
        For Each vUIPerReport In vUIPerReportOriginale
            For Each vDettaglio In vUIPerReport.Dettagli()

                ' Every detail's assigned amount enters the sum, whether or not it is linked to a
                ' personal record.
                vSommaImportoDetrazioneAssegnata += FormattaNumero(vDettaglio.ImportoAssegnato, 0)

                ' Details without a personal record give no transfer, discount or CIR figures and
                ' do not affect the manual-flag test.
                If vDettaglio.LinkCLPDettaglioPersonale IsNot Nothing Then

                    ' Once any linked detail has a transfer/discount flag other than Nessuno the
                    ' value stays True; that sends the whole reconciliation below to the
                    ' manual-flag branches.
                    vTipoCessioneSconto = vTipoCessioneSconto Or vDettaglio.FlagCessioneSconto <> enumCLPC_TipoCessioneCredito.Nessuno

                    If vDettaglio.SituazioneParticolare AndAlso vDettaglio.DetrazionePossibile = False Then

                        'Il totale della spesa viene calcolato come se fosse 100% e poi diviso per l'aliquota:
                        ' laddove un intervento di 100, con 35% di detrazione (75/35 %), una volta lavorato, con aliquota del 50%
                        ' il sistema mi dice che l'utente ha alla fine un rimborso di 37.5: 35% di 75: pertanto i 100 di spese sono al 75% di detrazione
                        'Tuttavia, COMPLICANDOLA, l'utente che non ha i soldi per anticipare la parte non detraibile della spesa 
                        '"corretta" (nel mio esempio 25) visto che dovrebbe pagare 100-37.5 = 62.5 anzicchè 75 del condominio 
                        'quindi si reputa detraibile la quota dei 100 del condominio in base all'aliquota sui 75% di detrazione
                        vTotaleDetrazioneSperata += CDec(FormattaNumero((GetAliquotaDetrazione() * vDettaglio.ImportoAssegnato) / 100, 0))

                    End If


                    ' GetTotaleCredito is asked for this person's credits of the discount type
                    ' only; the next call asks for the transfer type.
                    vScontoInFattura = vDettaglio.LinkCLPDettaglioPersonale.GetTotaleCredito(Nothing, Nothing, vTipoSconto)
                    If vScontoInFattura <> 0 Then
                        vSommaDaValutareConSconto += vScontoInFattura
                    End If

                    vCreditoCeduto = vDettaglio.LinkCLPDettaglioPersonale.GetTotaleCredito(Nothing, Nothing, vTipoCessioneCredito)
                    If vCreditoCeduto <> 0 Then
                        vTotaleCreditoCeduto += vCreditoCeduto
                    End If

                    ' Collects the amounts already declared in the CIR forms, compared later
                    ' against transfers plus discounts when pVerificaModelloCIR is set.
                    vTotaleDettagliTrainati += vDettaglio.GetTotaleCIR()
                End If

                ' Adds half a unit of tolerance for each detail with a non-zero assigned amount;
                ' every comparison below accepts differences up to this total. Example: four such
                ' details give a tolerance of 2.0, so a mismatch of 1.8 passes and one of 2.1 does
                ' not.
                If vDettaglio.ImportoAssegnato <> 0 Then
                    vTotalePersoneCoinvolte += 0.5
                End If

            Next
        Next

        ' Transfers and discounts together form the amount the CIR check and the final
        ' transfer/discount comparison look at.
        vSommaImportoCedutoScontoAssegnato = vTotaleCreditoCeduto + vSommaDaValutareConSconto

        ' With no manual flags the program can rebuild the transfer and discount totals itself and
        ' compare them with the amounts declared on the intervention.
        If vTipoCessioneSconto = False Then

            'SCONTO IN FATTURA

            If Superbonus AndAlso AliquotaSuperbonus = 110 Then
                ' At the 110% rate the per-person discounts are compared with the declared
                ' discount scaled by the deduction rate. Example: declared 1,000 with rate 110
                ' expects 1,100 from the people, so per-person discounts of 1,100 give a
                ' difference of 0.
                vScontoInFattura = ( _
                                        vSommaDaValutareConSconto - _
                                        ((ImportoScontato * GetAliquotaDetrazione) / 100) _
                                     )
            Else
                vScontoInFattura = (vSommaDaValutareConSconto - _
                                    ImportoScontato)
            End If
            ' A zero difference skips the check; any other difference still has to exceed the
            ' tolerance before it is reported.
            If vScontoInFattura <> 0 Then

                ' The message shows the declared discount unscaled, so at 110% it does not equal
                ' the number compared here.
                If Math.Abs(vScontoInFattura) > vTotalePersoneCoinvolte Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = ImportoScontato
                    vElementoDominio.Tipo = eCLPC_TipoCampo.ScontoInterventoScontoPersoneNonCoerenti
                    vElementoDominio.Nome = "Differenza dichiarazione sconto: " & FormattaValuta(ImportoScontato)
                    vElementoDominio.MessaggioErrore = vbNewLine & "Lo sconto in fattura (" & FormattaValuta(ImportoScontato) & ") è diverso dalla somma degli sconti dichiarati nei vari soggetti (" & FormattaValuta(vSommaDaValutareConSconto) & ")"
                    vListaErrori.Add(vElementoDominio)
                End If

            End If


            'CESSIONE CREDITO

            If Superbonus AndAlso AliquotaSuperbonus = 110 Then
                ' Same scaling as for the discount: at 110% the declared transfer is multiplied by
                ' the deduction rate over 100 before it is compared with the per-person transfers.
                vCreditoCeduto = ( _
                                      vTotaleCreditoCeduto - _
                                      ((ImportoCeduto * GetAliquotaDetrazione) / 100) _
                                   )
            Else
                vCreditoCeduto = (vTotaleCreditoCeduto - _
                                  ImportoCeduto)
            End If

            If vCreditoCeduto <> 0 Then

                ' Compared on absolute value, so the people having either more or less transfer
                ' than declared are both reported.
                If Math.Abs(vCreditoCeduto) > vTotalePersoneCoinvolte Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = vTotaleSpeseIntervento
                    vElementoDominio.Tipo = eCLPC_TipoCampo.CessioneCreditoSconto_NonAbilitatoPerQuestoNominativo
                    vElementoDominio.Nome = "Differenza dichiarazione cessione: " & FormattaValuta(vCreditoCeduto)
                    vElementoDominio.MessaggioErrore = vbNewLine & "La cessione del credito nell'intervento (" & FormattaValuta(ImportoCeduto) & ") è diverso dalla somma delle cessioni dichiarate nei vari soggetti (" & FormattaValuta(vTotaleCreditoCeduto) & ")"
                    vListaErrori.Add(vElementoDominio)
                End If

            End If


            ' Raised only when requested and with the same per-person tolerance; it is a warning,
            ' telling the user to send corrected data to the revenue agency.
            If pVerificaModelloCIR AndAlso Math.Abs(vTotaleDettagliTrainati - vSommaImportoCedutoScontoAssegnato) > vTotalePersoneCoinvolte Then

                Dim vModelloCIR As New CFiscali_Modello_CIR
                vModelloCIR.AnnoFiscale = LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale

                vElementoDominio = New CLPC_VerificaCampoDaInviare
                vElementoDominio.ValoreAttuale = vTotaleDettagliTrainati
                vElementoDominio.Tipo = eCLPC_TipoCampo.CIR_ImportoDichiaratoNonCoerente
                vElementoDominio.Nome = "Comunicazione cessione credito / sconto in fattura / superbonus"
                vTestoLog = vbNewLine & "Importo presente nei modelli CIR (" & FormattaValuta(vTotaleDettagliTrainati) & ") non coerente con l'importo da dichiarare (" & FormattaValuta(vSommaImportoCedutoScontoAssegnato) & ")"
                vTestoLog += vbNewLine & "Ricordarsi di inviare i dati corretti all'A.d.E. entro la scadenza prevista."
                vElementoDominio.MessaggioErrore = vTestoLog
                vElementoDominio.Icona = My.Resources.Lvw_WarningRed16
                vElementoDominio.Warning = True
                vListaErrori.Add(vElementoDominio)

            End If

        ElseIf ImportoCeduto = 0 AndAlso ImportoScontato = 0 Then
            'NESSUNO DEI PAGAMENTI E' STATO SALVATO COME SCONTO O CESSIONE: ERRORE MADORNALE
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            ' Reached when flags were set by hand but the intervention declares neither a transfer
            ' nor a discount, which is a blocking error.
            vElementoDominio.ValoreAttuale = 0
            vElementoDominio.Tipo = eCLPC_TipoCampo.CessioneCredito_Mancante
            vElementoDominio.Nome = "Nessun pagamento indicato come sconto o cessione"
            vElementoDominio.MessaggioErrore = vbNewLine & "Nessun pagamento è stato impostato come ""cessione"" o ""sconto"""
            vElementoDominio.Icona = My.Resources.Lvw_Errore16
            vListaErrori.Add(vElementoDominio)

        Else
            ' Flags set by hand together with declared amounts: the amounts cannot be reconciled,
            ' so only a warning is added and the reconciliation above is skipped.
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = ImportoAltri
            vElementoDominio.Tipo = eCLPC_TipoCampo.CessioneSconto_PresenzaFlagPersonalizzato
            vElementoDominio.Nome = "Flag cessione/sconto impostato manualmente"
            vTestoLog = "Il valore del flag relativo a cessioni/sconti è stato impostata manualmente: il programma non può " & vbNewLine
            vTestoLog += "effettuare controlli di congruenza degli importi ceduti/scontati con i valori inseriti a bilancio"
            vElementoDominio.MessaggioErrore = vbNewLine & vTestoLog
            vElementoDominio.Icona = My.Resources.Lvw_Warning16
            vElementoDominio.Warning = True
            vListaErrori.Add(vElementoDominio)

        End If

        ' Payments made other than by the special transfers exceeding those transfers are only
        ' flagged for review, as a warning.
        If ImportoAltri > ImportoBonifici Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = ImportoAltri
            vElementoDominio.Tipo = eCLPC_TipoCampo.Intervento_ImportoNonBonificoDaVerificare
            vElementoDominio.Nome = "Altre modalità di pagamento"
            vElementoDominio.MessaggioErrore = vbNewLine & "Altre modalità di pagamento (" & FormattaValuta(ImportoAltri) & ") superiori ai bonifici speciali effettuati (" & FormattaValuta(ImportoBonifici) & ")"
            vElementoDominio.Icona = My.Resources.Lvw_Warning16
            vElementoDominio.Warning = True
            vListaErrori.Add(vElementoDominio)
        End If

        ' Combined check of declared transfer plus discount against the per-person total, again
        ' only when no flags were set by hand.
        If vTipoCessioneSconto = False Then
            ' Uses the non-short-circuit And, so both sides are always evaluated. At 110% each
            ' declared amount is scaled by the deduction rate over 100; otherwise the raw sum is
            ' compared.
            If Superbonus And AliquotaSuperbonus = 110 Then
                vScontoInFattura = ( _
                                        ( _
                                            (ImportoCeduto * GetAliquotaDetrazione) / 100 + _
                                            (ImportoScontato * GetAliquotaDetrazione) / 100 _
                                        ) - _
                                        vSommaImportoCedutoScontoAssegnato _
                                    )
            Else
                vScontoInFattura = ((ImportoCeduto + ImportoScontato) - vSommaImportoCedutoScontoAssegnato)
            End If

            If vScontoInFattura <> 0 Then
                If Math.Abs(vScontoInFattura) > vTotalePersoneCoinvolte Then
                    vElementoDominio = New CLPC_VerificaCampoDaInviare
                    vElementoDominio.ValoreAttuale = vSommaImportoCedutoScontoAssegnato
                    vElementoDominio.Tipo = eCLPC_TipoCampo.CreditoCedutoNonCoerente
                    vElementoDominio.Nome = "Cessione del credito"
                    vTestoLog = vbNewLine & "Credito ceduto / sconto (" & FormattaValuta(vSommaImportoCedutoScontoAssegnato) & ") diverso da quello indicato a bilancio (" & FormattaValuta(ImportoCeduto + ImportoScontato) & ")"
                    vTestoLog += vbNewLine & " - nella spesa a rendiconto impostare il tipo corretto nei pagamenti"
                    vElementoDominio.MessaggioErrore = vTestoLog
                    vListaErrori.Add(vElementoDominio)
                End If
            End If
        End If

        ' The final check requires the per-person assigned total to equal the building's payments
        ' plus the declared invoice discount, within the half-unit-per-person tolerance. Example:
        ' payments 10,000, discount 2,000 and three non-zero details give tolerance 1.5, so an
        ' assigned total of 11,999 passes and 11,998 fails.
        Dim vScontoInFatturaFormattato As Decimal = FormattaNumero(ImportoScontato, 0)


        'Decimal differenza con tollerazzna: Bug n° 288
        If Math.Abs(vSommaImportoDetrazioneAssegnata - vTotaleSpeseIntervento - vScontoInFatturaFormattato) > vTotalePersoneCoinvolte Then
            vElementoDominio = New CLPC_VerificaCampoDaInviare
            vElementoDominio.ValoreAttuale = vSommaImportoDetrazioneAssegnata - vTotaleSpeseIntervento
            vElementoDominio.Tipo = eCLPC_TipoCampo.Intervento_SommaImporti
            vElementoDominio.Nome = "Importo intervento: " & FormattaValuta(vTotaleSpeseIntervento)
            vElementoDominio.MessaggioErrore = vbNewLine & "La somma degli importi assegnati alle persone (" & FormattaValuta(vSommaImportoDetrazioneAssegnata)
            vElementoDominio.MessaggioErrore += ") non corrisponde all'importo " & vbNewLine & "pagato dal condominio + lo sconto in fattura (" & FormattaValuta(vTotaleSpeseIntervento) & " + " & FormattaValuta(vScontoInFatturaFormattato) & " = " & FormattaValuta(vTotaleSpeseIntervento + vScontoInFatturaFormattato) & ")" & vbNewLine & _
                                                ": la tollerazza massima accettata è di " & FormattaValuta(vTotalePersoneCoinvolte)
            vListaErrori.Add(vElementoDominio)
        End If


        ' Copies this intervention's findings into the caller's list before the units run theirs,
        ' so the units add after these.
        ListOf_CopiaInAltraLista(vListaErrori, pRisultatoVerifica)



        'Log problemi
        vRegistrazioneContabile = GetRegistrazioneContabile()
        ' Writes the problems to the shared log under the same group as the opening message, with
        ' the registration and the reference text.
        LinkTesta.LinkCertificazioneStraordinariaTelematica.AggiornaLogConVerificaCampi(vListaErrori, LOG, vGruppoLog, vRegistrazioneContabile, GetTestoRiferimento)

        ' Each unit's check appends to the same result list; vRisultato becomes True once any unit
        ' returns False and stays True.
        If pIncludiVerificaFigli Then
            For Each vUIPerReport In UI()
                vRisultato = vRisultato Or (vUIPerReport.VerificaInvioTelematico(pRisultatoVerifica, , pSegnalaCFPersonaliErrati, pVerificaModelloCIR) = False)
            Next
        End If

        ' Fails when any unit failed or when the certification judges this intervention's own list
        ' to contain errors, so warnings here can leave the overall result True.
        Return Not (vRisultato Or LinkTesta.LinkCertificazioneStraordinariaTelematica.IsVerificaConErrori(vListaErrori))
    End Function

    ''' <summary>
    ''' Finds or creates the unit that matches the given property data and returns it. Lookup order:
    ''' the principal property's unit, then by code when no cadastral data is available, then by
    ''' cadastral identity when a subalterno is given, then by the linked property's Id. A unit is
    ''' created only when all of these miss; a match may gain or lose annexes.
    ''' </summary>
    Function AggiungiDato_UI(pUIGeco As CUnitàImmobiliare, _
                        pCodice As String, _
                        pDisponibilitàDatiCatastali As Boolean, _
                        pSezione As String, _
                        pFoglio As String, _
                        pParticella As String, _
                        pEstensioneParticella As String, _
                        pSubalterno As String, _
                        pTipologiaImmobile As CCatalogo, _
                        pTipologiaAbitativa As CCatalogo, _
                       pDataDomandaAccatastamento As Date, _
                        pNumeroDomandaAccatastamento As String, _
                       pProvinciaDomandaAccatastamento As String, _
                        pNumeroPertinenze As Integer) As CCertificazioneSpeseStraordinarie_Telematica_UI


        Dim vRisultato As CCertificazioneSpeseStraordinarie_Telematica_UI = Nothing
        Dim vUI As CCertificazioneSpeseStraordinarie_Telematica_UI
        Dim vIDUIGeco As Integer

        ' pUIGeco is dereferenced here before the AssignedAndSet check further down, so callers
        ' must pass an object.
        If AssignedAndSet(pUIGeco.LinkUIPrincipale) Then

            ' The loop has no early exit, so if several units link to the principal property the
            ' last one wins.
            For Each vUI In UI
                If AssignedAndSet(vUI.LinkUI) AndAlso vUI.LinkUI.Id = pUIGeco.LinkUIPrincipale.Id Then
                    vRisultato = vUI
                End If
            Next

        End If


        ' Each later lookup runs only while nothing has been found yet.
        If vRisultato Is Nothing Then
            ' Without cadastral data the user-entered code is the only key available.
            If pDisponibilitàDatiCatastali = False Then
                vRisultato = UI.TrovaIlPrimoDalValoreDelCampo("Codice", _
                                                              pCodice, _
                                                            False, "", False)
            Else
                ' Cadastral matching is attempted only with a subalterno; otherwise it falls
                ' through to the Id match.
                If pSubalterno <> "" Then
                    For Each vUI In UI
                        If vUI.IsStessaUICatastale(pSezione, _
                                                     pFoglio, _
                                                     pParticella, _
                                                     pEstensioneParticella, _
                                                     pSubalterno) Then

                            vRisultato = vUI

                            Exit For

                        End If

                    Next
                End If

                ' Last chance before creating a unit: a unit already linked to this very property.
                If vRisultato Is Nothing Then
                    If AssignedAndSet(pUIGeco) Then
                        vIDUIGeco = pUIGeco.Id
                        For Each vUI In UI
                            If AssignedAndSet(vUI.LinkUI) AndAlso _
                               vUI.LinkUI.Id = vIDUIGeco Then

                                vRisultato = vUI
                                Exit For

                            End If
                        Next
                    End If
                End If
            End If
        End If


        ' A new unit takes every supplied value, including the property link, so later calls with
        ' the same property find it through the Id lookup.
        If vRisultato Is Nothing Then
            vRisultato = UI.AggiungiNuovo(Nothing)

            vRisultato.Codice = pCodice

            vRisultato.Sezione = pSezione
            vRisultato.Foglio = pFoglio
            vRisultato.Particella = pParticella
            vRisultato.EstensioneParticella = pEstensioneParticella
            vRisultato.Subalterno = pSubalterno

            vRisultato.DisponibilitàDatiCatastali = pDisponibilitàDatiCatastali
            vRisultato.LinkTipoCatastale = pTipologiaImmobile

            vRisultato.LinkUI = pUIGeco
            vRisultato.DataDomandaAccatastamento = pDataDomandaAccatastamento
            vRisultato.NumeroDomandaAccatastamento = pNumeroDomandaAccatastamento
            vRisultato.ProvinciaDomandaAccatastamento = pProvinciaDomandaAccatastamento

            vRisultato.LinkTipologiaAbitativa = pTipologiaAbitativa


            vRisultato.NumeroPertinenze = pNumeroPertinenze


        Else
            ' On an existing unit the annex list is updated only when the property belongs to a
            ' principal property; otherwise a mismatched link is removed.
            If AssignedAndSet(pUIGeco) Then
                If AssignedAndSet(pUIGeco.LinkUIPrincipale) Then
                    If AssignedAndSet(vRisultato.LinkUI) Then
                        ' The property is added as an annex only when it is not the object already
                        ' linked and no annex has its Id, so repeated calls do not duplicate
                        ' entries.
                        If pUIGeco Is vRisultato.LinkUI = False Then
                            If vRisultato.Pertinenze.TrovaIlPrimoDalValoreDelCampo("id", pUIGeco.Id, False, "", False) Is Nothing Then
                                vRisultato.Pertinenze.AggiungiNuovo(pUIGeco)
                            End If
                        End If
                        ' The count is reset from the list after every call, so the stored number
                        ' of annexes always equals the actual annexes.
                        vRisultato.NumeroPertinenze = vRisultato.Pertinenze.Count
                    End If

                Else
                    ' A stand-alone property that matched a unit linked to a different property:
                    ' the link and annex data no longer apply and are cleared.
                    If AssignedAndSet(vRisultato.LinkUI) Then
                        If AssignedAndSet(pUIGeco) Then
                            If pUIGeco.Id <> vRisultato.LinkUI.Id Then

                                If MainController.IsDebugging AndAlso MainInstaller.AnagraficaStudio.IsIxnoto AndAlso vRisultato.LinkUI.Id = 306 Then
                                    System.Diagnostics.Debugger.Break()
                                End If

                                ' Clearing the link, the count and the list together keeps
                                ' NumeroPertinenze equal to Pertinenze.Count.
                                vRisultato.LinkUI = Nothing
                                vRisultato.NumeroPertinenze = 0
                                vRisultato.Pertinenze.Clear()
                            End If
                        End If
                    End If
                End If
            End If
        End If


        Return vRisultato

    End Function

    ''' <summary>
    ''' Both accessors pause the debugger when the application runs in debug mode, so any read or
    ''' write of this value stops execution there.
    ''' </summary>
    Public Property ProporzioneAccorpamento As Decimal
        Get
            If MainController.IsDebugging Then
                System.Diagnostics.Debugger.Break()
            End If

            Return getCampo("Proporzione_Accorpamento").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            If MainController.IsDebugging Then
                System.Diagnostics.Debugger.Break()
            End If

            getCampo("Proporzione_Accorpamento").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' The amount properties read through GetControlValueValido and write through AsCurrency;
    ''' VerificaInvioTelematico compares them with the per-person totals.
    ''' </summary>
    Public Property ImportoBonifici As Decimal
        Get
            Return getCampo("Importo_Bonifici").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            getCampo("Importo_Bonifici").AsCurrency = value
        End Set
    End Property

    Public Property ImportoAltri As Decimal
        Get
            Return getCampo("Importo_Altri").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            getCampo("Importo_Altri").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCeduto As Decimal
        Get
            Return getCampo("Importo_Ceduto").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            getCampo("Importo_Ceduto").AsCurrency = value
        End Set
    End Property

    Public Property ImportoScontato As Decimal
        Get
            Return getCampo("Importo_Scontato").GetControlValueValido(True, True)
        End Get
        Set(value As Decimal)
            getCampo("Importo_Scontato").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Written with AsInteger although the field is declared as currency; IniziatoInAnniPrecedenti
    ''' and the start-year check compare it with the fiscal year.
    ''' </summary>
    Public Property AnnoInizio As Integer
        Get
            Return getCampo("Anno_Inizio").GetControlValueValido(True, True)
        End Get
        Set(value As Integer)
            getCampo("Anno_Inizio").AsInteger = value
        End Set
    End Property


    Public Property ProgressivoEdificio As Integer
        Get
            Return getCampo("Progressivo_Edificio").GetControlValueValido(True, True)
        End Get
        Set(value As Integer)
            getCampo("Progressivo_Edificio").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the start year is strictly earlier than the fiscal year. Example: start one
    ''' year before the fiscal year gives True, the same year gives False.
    ''' </summary>
    Public Function IniziatoInAnniPrecedenti() As Boolean
        Return AnnoInizio < LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale
    End Function

    ''' <summary>
    ''' The progressive is a string, so IsStessoIntervento compares it as text and "01" does not
    ''' equal "1".
    ''' </summary>
    Public Property ProgressivoIntervento As String
        Get
            Return getCampo("Progressivo_Intervento").GetControlValueValido(True, True)
        End Get
        Set(value As String)
            getCampo("Progressivo_Intervento").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The linked header; the other rules reach the fiscal year, the log and the certification
    ''' through its LinkCertificazioneStraordinariaTelematica.
    ''' </summary>
    Public Property LinkTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa
        Get
            Return CType(getCampo("Id_Testa"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCertificazioneSpeseStraordinarie_Telematica_Testa)
            CType(getCampo("Id_Testa"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    ''' <summary>
    ''' Returns Nothing instead of failing when no registration is linked; GetTestoRiferimento and
    ''' VerificaInvioTelematico depend on this.
    ''' </summary>
    Public Function GetRegistrazioneContabile() As CRegistrazioneContabile
        If LinkCertificazioneRegistrazione IsNot Nothing Then
            Return LinkCertificazioneRegistrazione.LinkRegistrazioneContabile
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The registration link; IsTrainante uses its GetTrainati list and GetRegistrazioneContabile
    ''' reads its accounting entry.
    ''' </summary>
    Public Property LinkCertificazioneRegistrazione As CCertificazioneSpeseStraordinarie_Registrazione
        Get
            Return CType(getCampo("Id_Certificazione_Registrazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCertificazioneSpeseStraordinarie_Registrazione)
            CType(getCampo("Id_Certificazione_Registrazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The type link whose Valore code drives IsTrainante, the Superbonus rules, the keys and the
    ''' checks.
    ''' </summary>
    Public Property LinkTipo As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class
