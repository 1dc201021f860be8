''' <summary>
''' The fiscal settings of the program (menu Fiscali - Opzioni, frmFiscali_ImpostazioniGlobali):
''' tax drawer and CU/770 comparison switches, the CU causali, the CLPC options. Stored as a
''' parameter set (table parametri) like the other global settings.
''' </summary>
Public Class CFiscali_ImpostazioniGlobali
    Inherits CSetDiParametri

    ''' <summary>
    ''' Registers the fiscal settings fields. No base constructor is named, so the language calls
    ''' the parameterless CSetDiParametri constructor first. The string used for each field is the
    ''' key its property passes to getCampo.
    ''' </summary>
    Public Sub New()
        NomeSingolo = "Impostazioni fiscali"
        DescrizioneTabella = "Impostazioni fiscali"

        ' The boolean getters below read through GetControlValueBooleanoValido. In each of them
        ' the fallback argument equals the starting value registered here for the same field:
        ' False for most, and True for CLPC_Verifica_Presenza_Fine_Anno, Mod770_Accorpa_ST,
        ' Segnala_Fatture_Minimi_Con_Importi_Esenti and Verifica_Codice_Tributo_Generico_Minimi.
        ' When a default changes, change both places together.
        ElencoCampi.CreaEAggiungiCampo("Abilita_Cassetto_Fiscale", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Abilita_Confronto_CU_770", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ' The four H causali start as "A" and the occasional-service causale as "M". The fields
        ' are 10 characters wide, and the values are stored and returned without any check.
        ElencoCampi.CreaEAggiungiCampo("Causale_H_1019_1020", PerFieldType.ftString, 10, False, True, "A", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Causale_H_1040", PerFieldType.ftString, 10, False, True, "A", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Causale_H_Minimi", PerFieldType.ftString, 10, False, True, "A", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Causale_H_Esteri", PerFieldType.ftString, 10, False, True, "A", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Causale_Prestazione_Occasionale", PerFieldType.ftString, 10, False, True, "M", Nothing, "", Nothing, "")
        ' Codice_Attivita starts empty. Its getter applies no fallback, so an empty value reaches
        ' callers as an empty string.
        ElencoCampi.CreaEAggiungiCampo("Codice_Attivita", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CLPC_Imposta_Tutti_Versati", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CLPC_Usa_Comune_Catastale_In_Sezione", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CLPC_Verifica_Presenza_Fine_Anno", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CU_Accorpa_Modelli_Per_Percipiente", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Mod770_Accorpa_ST", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Non_Controllare_Differenza_RA_Operata_Versata", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Segnala_Fatture_Minimi_Con_Importi_Esenti", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ' The connection timeout starts at 60. Its property reads and writes the integer as it
        ' stands, with no lower or upper bound, so 0 or a negative value passes through unchanged.
        ElencoCampi.CreaEAggiungiCampo("Timeout_Connessione", PerFieldType.ftInteger, 0, False, True, 60, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Usa_Recapiti_Rappresentante_Fiscale", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Vecchia_Versione_Verifica_Cassetto_Fiscale", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Verifica_Codice_Tributo_Generico_Minimi", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ' The linker field name spells "Citerio" exactly this way.
        ' LinkCLPCCiterioAccorpamentoInterventi reads the same string, so the two must match. The
        ' linked element comes from the "CLPC_CriterioAccorpamentoInterventi" catalogue.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_CLPC_Citerio_Accorpamento_Interventi", PerFieldType.ftInteger, GetType(CCatalogo), "Criterio di accorpamento degli interventi", 0, True, False, 0, "CLPC_CriterioAccorpamentoInterventi", Nothing)
    End Sub

    Public Property AbilitaCassettoFiscale As Boolean
        Get
            ' Unlike the string and integer getters, the boolean getters do not use AsBoolean on
            ' read. The setter still writes with AsBoolean.
            Return getCampo("Abilita_Cassetto_Fiscale").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Cassetto_Fiscale").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaConfronto_CU_770 As Boolean
        Get
            Return getCampo("Abilita_Confronto_CU_770").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Confronto_CU_770").AsBoolean = value
        End Set
    End Property

    Public Property CausaleH_1019_1020 As String
        Get
            ' The string getters return the stored text with no fallback to "A" or "M". A value
            ' cleared by the user comes back empty.
            Return getCampo("Causale_H_1019_1020").AsString
        End Get
        Set(value As String)
            getCampo("Causale_H_1019_1020").AsString = value
        End Set
    End Property

    Public Property CausaleH_1040 As String
        Get
            Return getCampo("Causale_H_1040").AsString
        End Get
        Set(value As String)
            getCampo("Causale_H_1040").AsString = value
        End Set
    End Property

    Public Property CausaleH_Minimi As String
        Get
            Return getCampo("Causale_H_Minimi").AsString
        End Get
        Set(value As String)
            getCampo("Causale_H_Minimi").AsString = value
        End Set
    End Property

    Public Property CausaleH_Esteri As String
        Get
            Return getCampo("Causale_H_Esteri").AsString
        End Get
        Set(value As String)
            getCampo("Causale_H_Esteri").AsString = value
        End Set
    End Property

    Public Property CausaleH_PrestazioneOccasionale As String
        Get
            Return getCampo("Causale_Prestazione_Occasionale").AsString
        End Get
        Set(value As String)
            getCampo("Causale_Prestazione_Occasionale").AsString = value
        End Set
    End Property

    Public Property CodiceAttivita As String
        Get
            Return getCampo("Codice_Attivita").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Attivita").AsString = value
        End Set
    End Property

    Public Property CLPC_ImpostaTuttiVersati As Boolean
        Get
            ' When the stored value cannot be read as a boolean, the fallback False applies, which
            ' matches this field's starting value.
            Return getCampo("CLPC_Imposta_Tutti_Versati").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("CLPC_Imposta_Tutti_Versati").AsBoolean = value
        End Set
    End Property

    Public Property CLPC_UsaComuneCatastaleInSezione As Boolean
        Get
            Return getCampo("CLPC_Usa_Comune_Catastale_In_Sezione").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("CLPC_Usa_Comune_Catastale_In_Sezione").AsBoolean = value
        End Set
    End Property

    Public Property CLPC_VerificaPresenzaFineAnno As Boolean
        Get
            ' This fallback is True, which matches the True registered for
            ' CLPC_Verifica_Presenza_Fine_Anno in the constructor.
            Return getCampo("CLPC_Verifica_Presenza_Fine_Anno").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("CLPC_Verifica_Presenza_Fine_Anno").AsBoolean = value
        End Set
    End Property

    Public Property CU_AccorpaModelliPerPercipiente As Boolean
        Get
            Return getCampo("CU_Accorpa_Modelli_Per_Percipiente").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("CU_Accorpa_Modelli_Per_Percipiente").AsBoolean = value
        End Set
    End Property

    Public Property Mod770_AccorpaST As Boolean
        Get
            ' This fallback is True, the same as the starting value of Mod770_Accorpa_ST.
            Return getCampo("Mod770_Accorpa_ST").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Mod770_Accorpa_ST").AsBoolean = value
        End Set
    End Property

    Public Property NonControllareDifferenzaRAOperataVersata As Boolean
        Get
            Return getCampo("Non_Controllare_Differenza_RA_Operata_Versata").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("Non_Controllare_Differenza_RA_Operata_Versata").AsBoolean = value
        End Set
    End Property

    Public Property SegnalaFattureMinimiConImportiEsenti As Boolean
        Get
            ' This fallback is True, consistent with the constructor default for this field.
            Return getCampo("Segnala_Fatture_Minimi_Con_Importi_Esenti").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Segnala_Fatture_Minimi_Con_Importi_Esenti").AsBoolean = value
        End Set
    End Property

    Public Property TimeoutConnessione As Integer
        Get
            ' Read with AsInteger, with no fallback and no range check.
            Return getCampo("Timeout_Connessione").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Timeout_Connessione").AsInteger = value
        End Set
    End Property

    Public Property UsaRecapitiRappresentanteFiscale As Boolean
        Get
            Return getCampo("Usa_Recapiti_Rappresentante_Fiscale").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("Usa_Recapiti_Rappresentante_Fiscale").AsBoolean = value
        End Set
    End Property

    Public Property VecchiaVersioneVerificaCassettoFiscale As Boolean
        Get
            Return getCampo("Vecchia_Versione_Verifica_Cassetto_Fiscale").GetControlValueBooleanoValido(False)
        End Get
        Set(value As Boolean)
            getCampo("Vecchia_Versione_Verifica_Cassetto_Fiscale").AsBoolean = value
        End Set
    End Property

    Public Property VerificaCodiceTributoGenericoMinimi As Boolean
        Get
            ' This fallback is True, consistent with the True registered for this field.
            Return getCampo("Verifica_Codice_Tributo_Generico_Minimi").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Verifica_Codice_Tributo_Generico_Minimi").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' How the CLPC merges the interventions of the same code (catalogue
    ''' "CLPC_CriterioAccorpamentoInterventi"; value ESE keeps the accounting years apart).
    ''' </summary>
    Public Property LinkCLPCCiterioAccorpamentoInterventi As CCatalogo
        Get
            ' The outer CType narrows the linked element to CCatalogo. A different element type in
            ' the link would fail the cast here.
            Return CType(CType(getCampo("Id_CLPC_Citerio_Accorpamento_Interventi"), CPerLinkField).LinkedElement, CCatalogo)
        End Get
        Set(value As CCatalogo)
            ' The setter writes the catalogue entry directly to the link field. Assigning Nothing
            ' clears the criterion.
            CType(getCampo("Id_CLPC_Citerio_Accorpamento_Interventi"), CPerLinkField).LinkedElement = value
        End Set
    End Property
End Class
