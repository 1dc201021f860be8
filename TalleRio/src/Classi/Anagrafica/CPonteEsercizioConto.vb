''' <summary>
''' Un conto del condominio usato in un esercizio (tabella ContiEsercizi): attivo o no, il
''' predefinito dell'esercizio e il predefinito per gli F24.
''' </summary>
Public Class CPonteEsercizioConto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "ContiEsercizi"
        DescrizioneTabella = "Conti correnti degli esercizi"
        NomeSingolo = "Conto corrente dell'esercizio"
        NomeSequence = "Seq" & NomeTabella

        ' The exercise link is one side of the bridge; CEsercizio.ContiEsercizio holds these rows,
        ' as CPonteCondominioConto.CreaContoEsercizio shows.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", "")
        ' The account is reached through the condominium bridge, not directly. Bank data and
        ' descriptions below therefore go through two links: this row, then CPonteCondominioConto,
        ' then CContoCorrente.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto_Condominio", PerFieldType.ftInteger, GetType(CPonteCondominioConto), "Conto corrente", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ' Both default flags start as "N". Only Predefinito_F24 has a property here, and
        ' Predefinito is read and written only as a field.
        ElencoCampi.CreaEAggiungiCampo("Predefinito", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Predefinito_F24", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    Public Property PredefinitoF24 As Boolean
        Get
            Return getCampo("Predefinito_F24").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Predefinito_F24").AsBoolean = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoCondominio As CPonteCondominioConto
        Get
            Return DirectCast(getCampo("Id_Conto_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteCondominioConto)
            DirectCast(getCampo("Id_Conto_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Scrive in Sender "Codice banca - Filiale - n. conto" del conto.
    ''' </summary>
    Public Sub CalcolaCodiceBancaNomeFilialeNumeroConto(ByRef Sender As Object)
        ' Both links must be set, because the bank text comes from the account behind the
        ' condominium bridge.
        If AssignedAndSet(LinkContoCondominio) AndAlso AssignedAndSet(LinkContoCondominio.LinkConto) Then
            ' Sender is passed ByRef down to the account, which writes the text into it.
            LinkContoCondominio.LinkConto.CalcolaCodiceBancaNomeFilialeNumeroConto(Sender)
        Else
            ' With either link missing, Sender is overwritten with "" rather than left holding
            ' whatever the caller passed in.
            Sender = ""
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Delegates to the condominium bridge, which itself shows its account, so the text is the
        ' account's when both links are set.
        If AssignedAndSet(LinkContoCondominio) Then Return LinkContoCondominio.CreaDescrizioneBreve(vFromEditor)
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Same two-step delegation for the long description, with the base text used when no
        ' condominium bridge is linked.
        If AssignedAndSet(LinkContoCondominio) Then Return LinkContoCondominio.CreaDescrizioneLunga(vFromEditor)
        Return MyBase.CreaDescrizioneLunga(vFromEditor)
    End Function

End Class
