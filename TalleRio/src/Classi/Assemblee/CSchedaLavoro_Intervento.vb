''' <summary>Un intervento svolto per un incarico di una scheda lavoro (data, ora, descrizione, unità).</summary>
Public Class CSchedaLavoro_Intervento
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavoriInterventi"
        Me.DescrizioneTabella = "Interventi degli incarichi delle schede lavori"
        Me.NomeSingolo = "Intervento"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' The unit is chosen among those of the work order's condominium (a calculated field, not shown); a unit made
        ' new from that list takes the condominium in its Id_Condominio, so that its staircase can be chosen.
        Dim vCondominio As New CPerField("Id_Condominio", PerFieldType.ftInteger)
        ' The filter value is not stored. CalcolaIdCondominio computes it from the incarico's work
        ' order whenever the field is calculated.
        vCondominio.EventManager.OnCalcolaCampo = AddressOf CalcolaIdCondominio
        Dim vFiltri As New CPerListaFiltriSql
        ' These filters join the unit to its staircase and the staircase to its building. The
        ' third filter then keeps only the units whose building belongs to the computed
        ' condominium.
        vFiltri.Add(New CPerFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala"))
        vFiltri.Add(New CPerFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio"))
        ' The right-hand side is the calculated vCondominio field, passed under the name
        ' "FiltroCondominio", rather than a fixed column.
        vFiltri.Add(New CPerFiltro("Edifici", "Id_Condominio", " = ", "", True, "", "FiltroCondominio", vCondominio))
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro_Incarico", PerFieldType.ftInteger, GetType(CSchedaLavoro_Incarico))
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data")
            .CreaEAggiungiCampo("Ora", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora")
            ' The unit picker is the only field here that uses vFiltri, so the list of units is
            ' restricted to one condominium.
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, True, , , , vFiltri)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            ' Approval is stored as a one-character boolean string whose default is "S". No
            ' property of this class exposes it.
            .CreaEAggiungiCampo("Approvato", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "Approvato")
        End With
    End Sub

    ''' <summary>
    ''' Walks from the intervention to its incarico, then to the work order, then to its
    ''' condominium. If any link along the way is missing, Sender gets 0, so the filter compares
    ''' building condominiums against 0.
    ''' </summary>
    Private Sub CalcolaIdCondominio(ByRef Sender As Object)
        Dim vIncarico As CSchedaLavoro_Incarico = Me.LinkSchedaLavoroIncarico
        Dim vScheda As CSchedaLavoro = If(vIncarico IsNot Nothing, vIncarico.LinkSchedaLavoro, Nothing)
        Sender = If(vScheda IsNot Nothing AndAlso vScheda.LinkCondominio IsNot Nothing, vScheda.LinkCondominio.Id, 0)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vData As String = FormattaData(Me.Data)
        ' For a Date, Nothing means Date.MinValue, so the time is appended after a space only when
        ' one has been entered.
        If Me.Ora <> Nothing Then vData &= " " & FormattaOra(Me.Ora)
        ' The result is the date, or date and time, joined to the description with " - ".
        Return Txt_ConcatenaStringa(vData, Me.Descrizione, " - ")
    End Function

    Public Property LinkSchedaLavoroIncarico As CSchedaLavoro_Incarico
        Get
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro_Incarico"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro_Incarico)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro_Incarico"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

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
            Return Me.getCampo("Ora").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora").AsDateTime = value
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
End Class
