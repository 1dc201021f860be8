''' <summary>
''' Condizione di una query: [Tabella.]Campo Operatore Valore. Il valore entra nell'SQL così com'è
''' (i chiamanti passano letterali già quotati, numeri, sotto-select o nomi di colonna); con
''' CampoValore il valore è letto da quel campo quando la query viene costruita.
''' </summary>
Public Class CPerFiltro

    Public Property Tabella As String = ""
    Public Property Campo As String = ""
    Public Property Operatore As String = " = "
    Private fValore As Object
    Private fValoreImpostato As Boolean
    Private fValoreApplicato As Object
    Public Property Valore As Object
        Get
            If CampoValore IsNot Nothing AndAlso Not fValoreImpostato Then Return fValoreApplicato
            Return fValore
        End Get
        Set(value As Object)
            fValore = value
            fValoreImpostato = True
        End Set
    End Property
    Public Property Nome As String = ""
    Public Property Connettore As String = " AND "
    Public Property CampoValore As CField
    Public Property Opzione As Boolean = True
    Public Property Extra As String = ""

    Public Sub New(vTabella As String, vCampo As String, vOperatore As String, vValore As Object, Optional p5 As Boolean = True, Optional p6 As String = "", Optional vNome As String = "",
                   Optional vCampoValore As CField = Nothing)
        Tabella = If(vTabella, "")
        Campo = If(vCampo, "")
        Operatore = If(vOperatore, " = ")
        ' With a field and no value, Valore is the field's value the condition was last built with (CDistribuzioneSpesa.
        ' CambiaEsercizio compares it with the new year before reloading the choices); the SQL always reads the field.
        If vCampoValore Is Nothing OrElse Not (vValore Is Nothing OrElse "".Equals(vValore)) Then Valore = vValore
        Opzione = p5
        Extra = If(p6, "")
        Nome = If(vNome, "")
        CampoValore = vCampoValore
    End Sub

    ''' <summary>
    ''' True per il segnaposto "FiltroInutile" che il programma mette in un elenco finché una ricerca non lo sostituisce
    ''' (frmSceltaAnagrafica lo toglie per nome): resta nell'elenco, dove lo si trova per nome, ma non entra nella query.
    ''' </summary>
    Public ReadOnly Property Segnaposto As Boolean
        Get
            Return String.Equals(Nome, "FiltroInutile", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Il valore come testo SQL.</summary>
    Public Function ValoreSql() As String
        If CampoValore IsNot Nothing Then
            Dim v As Object = CampoValore.FieldValue
            fValoreApplicato = v
            If CampoValore.IsNumericField Then Return CGestoreDB.NumeroSql(v)
            If TypeOf v Is Date Then Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            Return "'" & CStr(If(v, "")).Replace("'", "''") & "'"
        End If
        If Valore Is Nothing OrElse TypeOf Valore Is DBNull Then Return "null"
        If TypeOf Valore Is Boolean Then Return If(CBool(Valore), "true", "false")
        If TypeOf Valore Is Date Then Return "'" & CDate(Valore).ToString("yyyy-MM-dd HH:mm:ss") & "'"
        If TypeOf Valore Is [Enum] Then Return CInt(Valore).ToString()
        If TypeOf Valore Is String Then Return CStr(Valore)
        Return CGestoreDB.NumeroSql(Valore)
    End Function

    ''' <summary>La condizione come testo SQL; vTabellaPrincipale prefissa i nomi di campo semplici.</summary>
    Public Function ToSql(vTabellaPrincipale As String) As String
        Dim vCampo As String = Campo
        If IsNomeSemplice(vCampo) Then
            If Tabella <> "" Then
                vCampo = Tabella & "." & vCampo
            ElseIf vTabellaPrincipale <> "" AndAlso IsNomeSemplice(vTabellaPrincipale) Then
                vCampo = vTabellaPrincipale & "." & vCampo
            End If
        End If
        Dim vValore As String = ValoreSql()
        If vValore = "" AndAlso CampoValore Is Nothing Then vValore = "''"
        Return "(" & vCampo & " " & Operatore.Trim & " " & vValore & ")"
    End Function

    Friend Shared Function IsNomeSemplice(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For Each c As Char In s
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
        Next
        Return True
    End Function

End Class
