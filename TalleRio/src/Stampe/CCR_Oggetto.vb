''' <summary>
''' Un oggetto (testo, campo, riquadro) di una sezione di un report, con il nome del report e
''' del sottoreport che lo contengono e il testo da mostrare per riconoscerlo.
''' </summary>
Public Class CCR_Oggetto

    Public Property Oggetto As CrystalDecisions.CrystalReports.Engine.ReportObject
    Public Property LinkSezione As CCR_Sezione
    Public Property NomeReport As String = ""
    Public Property NomeSottoreport As String = ""

    Public Sub New(pOggetto As CrystalDecisions.CrystalReports.Engine.ReportObject, pSezione As CCR_Sezione, pNomeReport As String, pNomeSottoreport As String)
        Oggetto = pOggetto
        LinkSezione = pSezione
        NomeReport = pNomeReport
        NomeSottoreport = pNomeSottoreport
    End Sub

    ''' <summary>Il nome dell'oggetto e, per un testo, il testo stesso.</summary>
    Public ReadOnly Property TestoDaVisualizzare As String
        Get
            Dim r As String = Oggetto.Name
            If TypeOf Oggetto Is CrystalDecisions.CrystalReports.Engine.TextObject Then
                r = Txt_ConcatenaStringa(r, CType(Oggetto, CrystalDecisions.CrystalReports.Engine.TextObject).Text, ": ", False)
            End If
            Return r
        End Get
    End Property

End Class
