' Declares four persistent elements that describe content published online, each tied to a COnline
' through an Id_Online link: per-condominio site settings, a folder tree, documents and news
' items. Every class builds its field list in the constructor through ElencoCampi. Each property
' reads or writes its field through getCampo using the same name string, so a field name has to
' change in both places together. Link properties go through CPerLinkField.LinkedElement and cast
' to the linked type. Documents build a display reference from their links and title, and news
' items load their collections of condomini and recipients on first access.
Imports System.Windows.Forms
Imports TalleRio.modMessaggi
''' <summary>
''' Site-side settings for one condominio: the tax code and name used on the site, the expiry date,
''' the active flag and the Numero_Utenti and Numero_UI counters, linked to both a COnline and a
''' CCondominio.
''' </summary>
Public Class cOnline_Condominio
    Inherits CVirtualElement

    Const cSEPARATORE As String = "|"

    Private mModuli As CPerDetails

    ''' <summary>
    ''' The names registered here are the keys every property passes to getCampo and must match them
    ''' exactly. Data_Scadenza defaults to Date.MinValue, Attivo defaults to False and both counters
    ''' default to 0.
    ''' </summary>
    Public Sub New()

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Online", PerFieldType.ftInteger, GetType(COnline), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale_Su_Sito", PerFieldType.ftString, 0, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome_Su_Sito", PerFieldType.ftString, 0, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, Date.MinValue, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Numero_Utenti", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Numero_UI", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")

    End Sub


    ''' <summary>
    ''' Like the other scalar properties of these classes, this reads and writes the underlying
    ''' field through its typed accessor, AsString here, with no extra validation.
    ''' </summary>
    Public Property CodiceFiscaleSuSito As String
        Get
            Return getCampo("Codice_Fiscale_Su_Sito").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Fiscale_Su_Sito").AsString = value
        End Set
    End Property

    Public Property NomeSuSito As String
        Get
            Return getCampo("Nome_Su_Sito").AsString
        End Get
        Set(value As String)
            getCampo("Nome_Su_Sito").AsString = value
        End Set
    End Property

    Public Property NumeroUtenti As Integer
        Get
            Return getCampo("Numero_Utenti").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Utenti").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' An unset expiry reads back as Date.MinValue, the default declared in the constructor.
    ''' </summary>
    Public Property DataScadenza As Date
        Get
            Return getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza").AsDateTime = value
        End Set
    End Property

    Public Property NumeroUI As Integer
        Get
            Return getCampo("Numero_UI").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_UI").AsInteger = value
        End Set
    End Property


    Public Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Casts the Id_Online field to CPerLinkField and returns its linked element as COnline;
    ''' assigning an element sets the link on a field declared as ftInteger.
    ''' </summary>
    Public Property LinkOnline As COnline
        Get
            Return CType(CType(getCampo("Id_Online"), CPerLinkField).LinkedElement, COnline)
        End Get
        Set(value As COnline)
            CType(getCampo("Id_Online"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Same link pattern as LinkOnline, over the Id_Condominio field and the CCondominio type.
    ''' </summary>
    Public Property LinkCondominio As CCondominio
        Get
            Return CType(CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement, CCondominio)
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class

''' <summary>
''' A folder of the online area. Id_Padre links to another cOnline_Cartella, so folders form a tree
''' through LinkPadre, while Id_Cartella is a plain integer field and not a link.
''' </summary>
Public Class cOnline_Cartella
    Inherits CVirtualElement

    Public Sub New()

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Online", PerFieldType.ftInteger, GetType(COnline), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(cOnline_Cartella), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Id_Cartella", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Percorso", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")

    End Sub

    Public Property IdCartella As Integer
        Get
            Return getCampo("Id_Cartella").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Cartella").AsInteger = value
        End Set
    End Property

    Public Property LinkOnline As COnline
        Get
            Return CType(CType(getCampo("Id_Online"), CPerLinkField).LinkedElement, COnline)
        End Get
        Set(value As COnline)
            CType(getCampo("Id_Online"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the parent folder through the self-referencing Id_Padre link; walking LinkPadre
    ''' upward climbs the folder tree.
    ''' </summary>
    Public Property LinkPadre As cOnline_Cartella
        Get
            Return CType(CType(getCampo("Id_Padre"), CPerLinkField).LinkedElement, cOnline_Cartella)
        End Get
        Set(value As cOnline_Cartella)
            CType(getCampo("Id_Padre"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property Percorso As String
        Get
            Return getCampo("Percorso").AsString
        End Get
        Set(value As String)
            getCampo("Percorso").AsString = value
        End Set
    End Property

End Class

''' <summary>
''' A document published online. Besides the mandatory-looking Id_Online link, it can point to a
''' condominio, an esercizio and an anagrafica, and it carries title, description, local path, file
''' name for the site, folder id and date.
''' </summary>
Public Class cOnline_Documento
    Inherits CVirtualElement

    Public Sub New()

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Online", PerFieldType.ftInteger, GetType(COnline), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True, False, 0, "", Nothing)
        ' The text and path lengths come from MainDB().MaxStringLength(), which is evaluated every
        ' time an instance is constructed.
        ElencoCampi.CreaEAggiungiCampo("Titolo", PerFieldType.ftString, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, False, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Percorso", PerFieldType.ftPath, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, False, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome_File_Per_Sito", PerFieldType.ftPath, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, False, "", Nothing, "", Nothing, "")
        ' Id_Cartella defaults to -1 here, while the field of the same name in cOnline_Cartella
        ' defaults to 0.
        ElencoCampi.CreaEAggiungiCampo("Id_Cartella", PerFieldType.ftInteger, 0, False, False, -1, Nothing, "", Nothing, "")
        ' Data is declared with Nothing as its default value.
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")


    End Sub


    ''' <summary>
    ''' The getter reads the date through GetControlValueValido(True, True) and casts it, while the
    ''' setter writes through AsDateTime, so reads and writes go through different accessors.
    ''' </summary>
    Public Property Data As Date
        Get
            Return CType(getCampo("Data").GetControlValueValido(True, True), Date)
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property


    Public Property LinkCondominio As CCondominio
        Get
            Return CType(CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement, CCondominio)
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return CType(CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(value As CEsercizio)
            CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return CType(CType(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement, CAnagrafica)
        End Get
        Set(value As CAnagrafica)
            CType(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Titolo As String
        Get
            Return getCampo("Titolo").AsString
        End Get
        Set(value As String)
            getCampo("Titolo").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Percorso As String
        Get
            Return getCampo("Percorso").AsString
        End Get
        Set(value As String)
            getCampo("Percorso").AsString = value
        End Set
    End Property

    Public Property NomeFilePerSito As String
        Get
            Return getCampo("Nome_File_Per_Sito").AsString
        End Get
        Set(value As String)
            getCampo("Nome_File_Per_Sito").AsString = value
        End Set
    End Property


    ''' <summary>
    ''' Holds a folder identifier as a plain integer, not as a link to cOnline_Cartella.
    ''' </summary>
    Public Property IdCartella As Integer
        Get
            Return getCampo("Id_Cartella").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Cartella").AsInteger = value
        End Set
    End Property

    Public Property LinkOnline As COnline
        Get
            Return CType(CType(getCampo("Id_Online"), CPerLinkField).LinkedElement, COnline)
        End Get
        Set(value As COnline)
            CType(getCampo("Id_Online"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    ''' <summary>
    ''' Builds a reference label. The condominio name, the esercizio name and the registry business
    ''' name are each added only when their link is assigned and set, joined by ", " through
    ''' Txt_ConcatenaStringa; the title is then appended with " - " as separator.
    ''' </summary>
    Public Function GetTestoRiferimento() As String
        Dim vRiferimento As String

        vRiferimento = ""
        If AssignedAndSet(LinkCondominio) Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, LinkCondominio.Nome, ", ", False)
        End If
        If AssignedAndSet(LinkEsercizio) Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, LinkEsercizio.Nome, ", ", False)
        End If
        If AssignedAndSet(LinkAnagrafica) Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, LinkAnagrafica.RagioneSociale, ", ", False)
        End If
        vRiferimento = Txt_ConcatenaStringa(vRiferimento, Titolo, " - ", False)

        Return vRiferimento
    End Function

End Class

''' <summary>
''' A news item for the online area with title, text, date and the Invia_A_Persone and
''' Invia_A_Fornitori flags, both defaulting to True. It also holds two collections, condomini and
''' specific recipients, kept outside the field list.
''' </summary>
Public Class cOnline_News
    Inherits CVirtualElement

    ''' <summary>
    ''' Cached collections, created on first access by the Condomini and DestinatariSpecifici
    ''' properties; they are not registered in ElencoCampi.
    ''' </summary>
    Dim mCondomini As CPerCollection
    Dim mDestinatariSpecifici As CPerCollection

    Public Sub New()

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Online", PerFieldType.ftInteger, GetType(COnline), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Titolo", PerFieldType.ftString, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, False, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, FunzioniEStampeBralaTix.MainDB().MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Invia_A_Persone", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Invia_A_Fornitori", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "", Nothing, "")

    End Sub


    ''' <summary>
    ''' Read through GetControlValueBooleanoValido(True) but written through AsBoolean, so reading
    ''' and writing use different accessors of the same field.
    ''' </summary>
    Public Property InviaAPersone As Boolean
        Get
            Return getCampo("Invia_A_Persone").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Invia_A_Persone").AsBoolean = value
        End Set
    End Property

    Public Property InviaAFornitori As Boolean
        Get
            Return getCampo("Invia_A_Fornitori").GetControlValueBooleanoValido(True)
        End Get
        Set(value As Boolean)
            getCampo("Invia_A_Fornitori").AsBoolean = value
        End Set
    End Property


    ''' <summary>
    ''' As in cOnline_Documento, the date is read through GetControlValueValido and written through
    ''' AsDateTime.
    ''' </summary>
    Public Property Data As Date
        Get
            Return CType(getCampo("Data").GetControlValueValido(True, True), Date)
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' On first read, creates a collection owned by this news item over MainDB and loads
    ''' CAnagrafica elements with delegated child loading; later reads return the same instance.
    ''' Assigning Nothing makes the next read build and load it again.
    ''' </summary>
    Public Property DestinatariSpecifici As CPerCollection
        Get
            If mDestinatariSpecifici Is Nothing Then
                mDestinatariSpecifici = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
                mDestinatariSpecifici.CaricaElementi(GetType(CAnagrafica), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            End If

            Return mDestinatariSpecifici
        End Get
        Set(value As CPerCollection)
            mDestinatariSpecifici = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as DestinatariSpecifici, but it loads CCondominio elements; assigning a
    ''' collection replaces the cached one.
    ''' </summary>
    Public Property Condomini As CPerCollection
        Get
            If mCondomini Is Nothing Then
                mCondomini = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
                mCondomini.CaricaElementi(GetType(CCondominio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            End If

            Return mCondomini
        End Get
        Set(value As CPerCollection)
            mCondomini = value
        End Set
    End Property

    Public Property Titolo As String
        Get
            Return getCampo("Titolo").AsString
        End Get
        Set(value As String)
            getCampo("Titolo").AsString = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return getCampo("Testo").AsString
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Same Id_Online link pattern used by the other three classes, casting the linked element to
    ''' COnline.
    ''' </summary>
    Public Property LinkOnline As COnline
        Get
            Return CType(CType(getCampo("Id_Online"), CPerLinkField).LinkedElement, COnline)
        End Get
        Set(value As COnline)
            CType(getCampo("Id_Online"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class
