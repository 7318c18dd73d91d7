' Part of the Jet engine's stand-in (see OleDbConnection.vb): a forward-only reader. It reads all
' rows at once and releases the SQLite statement, so a reader left open blocks no later command.
' Integers come back as Jet's Long (Int32), as Jet has no 64-bit integers.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly m_Nomi As New List(Of String)
        Private ReadOnly m_Tipi As New List(Of Type)
        Private ReadOnly m_Righe As New List(Of Object())
        Private ReadOnly m_Schema As DataTable
        Private ReadOnly m_RecordsAffected As Integer
        Private m_Indice As Integer = -1
        Private m_Chiuso As Boolean

        Friend Sub New(ByVal reader As SqliteDataReader)
            For i As Integer = 0 To reader.FieldCount - 1
                m_Nomi.Add(reader.GetName(i))
                m_Tipi.Add(TipoJet(reader.GetFieldType(i)))
            Next
            m_Schema = If(reader.FieldCount > 0, reader.GetSchemaTable(), Nothing)
            If m_Schema IsNot Nothing Then
                For Each riga As DataRow In m_Schema.Rows
                    riga("DataType") = TipoJet(CType(riga("DataType"), Type))
                Next
            End If
            While reader.Read()
                Dim valori(reader.FieldCount - 1) As Object
                For i As Integer = 0 To reader.FieldCount - 1
                    valori(i) = ValoreJet(reader.GetValue(i))
                Next
                m_Righe.Add(valori)
            End While
            m_RecordsAffected = reader.RecordsAffected
        End Sub

        Private Shared Function TipoJet(ByVal tipo As Type) As Type
            If tipo Is GetType(Long) Then Return GetType(Integer)
            Return tipo
        End Function

        Friend Shared Function ValoreJet(ByVal valore As Object) As Object
            If TypeOf valore Is Long AndAlso CLng(valore) >= Integer.MinValue AndAlso CLng(valore) <= Integer.MaxValue Then
                Return CInt(valore)
            End If
            If valore Is Nothing Then Return DBNull.Value
            Return valore
        End Function

        Public Overrides Function Read() As Boolean
            If m_Chiuso Then Throw New InvalidOperationException("The reader is closed.")
            If m_Indice < m_Righe.Count Then m_Indice += 1
            Return m_Indice < m_Righe.Count
        End Function

        Public Overrides Sub Close()
            m_Chiuso = True
        End Sub

        Public Overrides Function NextResult() As Boolean
            Return False
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return m_Nomi.Count
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return m_Righe.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_Chiuso
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return m_RecordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function GetSchemaTable() As DataTable
            Return m_Schema
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return m_Nomi(ordinal)
        End Function

        ''' <summary>
        ''' The exact name first, then the name in any case, as OLE DB does.
        ''' </summary>
        Public Overrides Function GetOrdinal(name As String) As Integer
            Dim i As Integer = m_Nomi.IndexOf(name)
            If i < 0 Then i = m_Nomi.FindIndex(Function(n) String.Compare(n, name, True) = 0)
            If i < 0 Then Throw New IndexOutOfRangeException(name)
            Return i
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return m_Tipi(ordinal)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            ' Gives the .NET type name, such as Int32 or String, unlike OleDbDataReader, which
            ' gives the OLE DB type name, such as DBTYPE_I4 or DBTYPE_WVARCHAR.
            Return m_Tipi(ordinal).Name
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            If m_Indice < 0 OrElse m_Indice >= m_Righe.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return m_Righe(m_Indice)(ordinal)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf GetValue(ordinal) Is DBNull
        End Function

        ''' <summary>
        ''' This getter and the typed getters below it convert the stored value with Convert. For
        ''' example, GetInt32 on a Double of 2.6 gives 3. OleDbDataReader instead throws
        ''' InvalidCastException when the column's type is not the one asked for.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(ordinal))
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(GetValue(ordinal))
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Dim dati() As Byte = CType(GetValue(ordinal), Byte())
            If buffer Is Nothing Then Return dati.Length
            Dim n As Integer = CInt(Math.Max(0, Math.Min(length, dati.Length - dataOffset)))
            Array.Copy(dati, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Convert.ToChar(GetValue(ordinal))
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Dim dati() As Char = GetString(ordinal).ToCharArray()
            If buffer Is Nothing Then Return dati.Length
            Dim n As Integer = CInt(Math.Max(0, Math.Min(length, dati.Length - dataOffset)))
            Array.Copy(dati, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Convert.ToDateTime(GetValue(ordinal))
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(ordinal))
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(GetValue(ordinal))
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(GetValue(ordinal))
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            ' Parses the value's text as a GUID, so a text column holding a GUID string is read as
            ' a Guid. OleDbDataReader throws InvalidCastException unless the column itself holds a
            ' Guid.
            Return New Guid(GetValue(ordinal).ToString())
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(GetValue(ordinal))
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(GetValue(ordinal))
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

    End Class

End Namespace
