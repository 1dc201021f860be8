Imports System.Data.Common

''' <summary>
''' Lettore di sola andata sulle righe già lette da una query (CGestoreDB.CaricaDataReader): la
''' connessione resta libera mentre lo si scorre. Se si legge un valore prima di Read, il lettore si
''' porta sulla prima riga, e il Read successivo resta su quella riga invece di avanzare.
''' </summary>
Public Class CPerDataReader
    Inherits DbDataReader

    ''' <summary>
    ''' Holds every row of the query result in memory, so reading never goes back to the database.
    ''' </summary>
    Private ReadOnly fTabella As DataTable
    ''' <summary>
    ''' A value of -1 means the reader is before the first row, and the first Read takes it to 0.
    ''' When the value equals Rows.Count, the reader is past the last row.
    ''' </summary>
    Private fPosizione As Integer = -1
    ''' <summary>
    ''' Set only when RigaCorrente moves the reader to row 0 before any Read. The next Read clears
    ''' the flag instead of advancing.
    ''' </summary>
    Private fPosizionatoSenzaRead As Boolean
    Private fChiuso As Boolean

    Public Sub New(vTabella As DataTable)
        fTabella = vTabella
    End Sub

    ''' <summary>
    ''' Every value accessor goes through this property. For example, with 3 rows, GetValue(0)
    ''' before Read sets the position to 0 and the flag. The following Read returns True and stays
    ''' on row 0, and the Read after that moves to row 1.
    ''' </summary>
    Private ReadOnly Property RigaCorrente As DataRow
        Get
            If fPosizione < 0 AndAlso fTabella.Rows.Count > 0 Then
                fPosizione = 0
                fPosizionatoSenzaRead = True
            End If
            ' An empty table leaves the position at -1, and a reader that has run past its last
            ' row sits at Rows.Count. Both cases throw.
            If fPosizione < 0 OrElse fPosizione >= fTabella.Rows.Count Then Throw New InvalidOperationException("Nessuna riga corrente")
            Return fTabella.Rows(fPosizione)
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        If fPosizionatoSenzaRead Then
            fPosizionatoSenzaRead = False
            ' The flag is set only when the table had rows, so this normally returns True for row
            ' 0.
            Return fPosizione < fTabella.Rows.Count
        End If
        ' Further calls after the end keep increasing the position and keep returning False.
        fPosizione += 1
        Return fPosizione < fTabella.Rows.Count
    End Function

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return RigaCorrente(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return RigaCorrente(name)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            ' The rows are flat, so there is never any nesting.
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return fTabella.Columns.Count
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            ' Reports whether the table has rows at all, whatever the current position.
            Return fTabella.Rows.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return fChiuso
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            ' Returns -1, as for a query that only reads.
            Return -1
        End Get
    End Property

    Public Overrides Sub Close()
        ' Only changes what IsClosed reports. The table and the position stay as they are.
        fChiuso = True
    End Sub

    Public Overrides Function NextResult() As Boolean
        ' There is a single result set, so no later result is ever available.
        Return False
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return fTabella.Columns(ordinal).ColumnName
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Dim vIndice As Integer = fTabella.Columns.IndexOf(name)
        ' A missing column name throws IndexOutOfRangeException rather than returning -1.
        If vIndice < 0 Then Throw New IndexOutOfRangeException(name)
        Return vIndice
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return fTabella.Columns(ordinal).DataType
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return fTabella.Columns(ordinal).DataType.Name
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return RigaCorrente(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim vRiga As DataRow = RigaCorrente
        ' Copies no more values than the array holds. For example, a 5-slot array with 3 columns
        ' fills slots 0 to 2 and returns 3.
        Dim n As Integer = Math.Min(values.Length, fTabella.Columns.Count)
        For i As Integer = 0 To n - 1
            values(i) = vRiga(i)
        Next
        Return n
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return RigaCorrente.IsNull(ordinal)
    End Function

    ''' <summary>
    ''' The typed getters use VB conversions, not casts, so a value stored in another type is
    ''' converted when a conversion exists.
    ''' </summary>
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return CBool(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return CByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Dim vDati() As Byte = CType(GetValue(ordinal), Byte())
        ' Passing no buffer asks only for the total length of the value.
        If buffer Is Nothing Then Return vDati.Length
        ' Copies what is left from dataOffset, capped at length. For example, 10 bytes, offset 4
        ' and length 8 give n = 6.
        Dim n As Integer = CInt(Math.Min(length, vDati.Length - dataOffset))
        Array.Copy(vDati, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        ' Returns the first character of the value's string form.
        Return CStr(GetValue(ordinal))(0)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Dim vDati() As Char = CStr(GetValue(ordinal)).ToCharArray()
        If buffer Is Nothing Then Return vDati.Length
        Dim n As Integer = CInt(Math.Min(length, vDati.Length - dataOffset))
        Array.Copy(vDati, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return CDate(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return CDec(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return CDbl(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return CSng(GetValue(ordinal))
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Dim v As Object = GetValue(ordinal)
        ' Accepts a value stored as a Guid or as text, which is parsed.
        If TypeOf v Is Guid Then Return CType(v, Guid)
        Return New Guid(CStr(v))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return CShort(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return CInt(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return CLng(GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return CStr(GetValue(ordinal))
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        ' The False argument means enumerating the rows does not close this reader.
        Return New DbEnumerator(Me, False)
    End Function

End Class
