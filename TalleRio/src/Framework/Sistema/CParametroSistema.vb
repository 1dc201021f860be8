''' <summary>
''' A system parameter (table parametri). Rows are grouped by purpose: Gruppo='PATCH' records
''' the patches run, 'Parametri programma' the program settings (MainController.ParametriProgramma),
''' 'Parametri locali' the settings of one workstation, whose Nome_Classe is the computer name
''' (MainController.ParametriLocali), 'Set' the parameter sets; Nome_Classe='CParametriDiVersione'
''' with Nome_Oggetto='Versione_Attuale_DB' holds the database version.
''' </summary>
Public Class CParametroSistema
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Parametri"
        Me.DescrizioneTabella = "Parametri di sistema"
        Me.NomeSingolo = "Parametro di sistema"
        ' The sequence name follows the table name, so it is "SeqParametri".
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' Gruppo through Nome_Proprieta are the text columns that place a row; the descriptions
        ' below use only Gruppo, Sotto_Gruppo and Nome_Proprieta.
        Me.ElencoCampi.CreaEAggiungiCampo("Gruppo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Sotto_Gruppo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Classe", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Padre_Oggetto", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Oggetto", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Proprieta", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        ' The value has one column per type, from Valore_Stringa to Valore_Booleano; the
        ' properties read each column on its own with no conversion, so a caller must read back
        ' the column it wrote, for example a value set through ValoreNumerico is not seen by
        ' ValoreStringa.
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Stringa", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Numerico", PerFieldType.ftDouble, 0, False, True, 0)
        ' The date default is the text "null", not a date, unlike the 0 of Valore_Numerico.
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ' Valore_Path has its own field type, ftPath, but ValorePath reads and writes it as plain
        ' text.
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Path", PerFieldType.ftPath, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Booleano", PerFieldType.ftStrBool, 1, False, True, "N")
        ' Attivo starts as "S" while Valore_Booleano starts as "N"; no property exposes Attivo, so
        ' it is reached through getCampo("Attivo").
        Me.ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Macchina", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
    End Sub

    Public Property Gruppo As String
        Get
            Return Me.getCampo("Gruppo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Gruppo").AsString = value
        End Set
    End Property

    Public Property SottoGruppo As String
        Get
            Return Me.getCampo("Sotto_Gruppo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Sotto_Gruppo").AsString = value
        End Set
    End Property

    Public Property NomeClasse As String
        Get
            Return Me.getCampo("Nome_Classe").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Classe").AsString = value
        End Set
    End Property

    Public Property NomePadreOggetto As String
        Get
            Return Me.getCampo("Nome_Padre_Oggetto").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Padre_Oggetto").AsString = value
        End Set
    End Property

    Public Property NomeOggetto As String
        Get
            Return Me.getCampo("Nome_Oggetto").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Oggetto").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The property name carries an accent but the column does not, so filters and queries must use
    ''' Nome_Proprieta.
    ''' </summary>
    Public Property NomeProprietà As String
        Get
            Return Me.getCampo("Nome_Proprieta").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Proprieta").AsString = value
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

    Public Property ValoreStringa As String
        Get
            Return Me.getCampo("Valore_Stringa").AsString
        End Get
        Set(value As String)
            Me.getCampo("Valore_Stringa").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Valore_Numerico is a Double and defaults to 0, so an unset value cannot be told apart from a
    ''' stored 0.
    ''' </summary>
    Public Property ValoreNumerico As Double
        Get
            Return Me.getCampo("Valore_Numerico").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Valore_Numerico").AsDouble = value
        End Set
    End Property

    Public Property ValoreData As Date
        Get
            Return Me.getCampo("Valore_Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Valore_Data").AsDateTime = value
        End Set
    End Property

    Public Property ValorePath As String
        Get
            Return Me.getCampo("Valore_Path").AsString
        End Get
        Set(value As String)
            Me.getCampo("Valore_Path").AsString = value
        End Set
    End Property

    Public Property ValoreBooleano As Boolean
        Get
            Return Me.getCampo("Valore_Booleano").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Valore_Booleano").AsBoolean = value
        End Set
    End Property

    Public Property NomeMacchina As String
        Get
            Return Me.getCampo("Nome_Macchina").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Macchina").AsString = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Only sub-group and property name, joined by ".", make up the short form, so rows that
        ' differ only in Gruppo, Nome_Classe or Nome_Oggetto share the same short description.
        Return Txt_ConcatenaStringa(Me.SottoGruppo, Me.NomeProprietà, ".")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long form nests two joins with " - " to give group, sub-group and property in that
        ' order; Nome_Classe is still left out, so the local settings of two workstations, which
        ' differ by that column, read alike.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(Me.Gruppo, Me.SottoGruppo, " - "), Me.NomeProprietà, " - ")
    End Function

End Class
