' Part of the Jet engine's stand-in (see OleDbConnection.vb): a command in Jet SQL, run by SQLite
' after JetSql.Traduci. "?" parameters are bound by position, as Jet does; Yes/No values are
' stored as Jet stores them (-1/0).
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits DbCommand

        Private m_Connection As OleDbConnection
        Private ReadOnly m_Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            m_Connection = connection
        End Sub

        Public Overrides Property CommandText As String
        ''' <summary>
        ''' Neither this timeout nor CommandType is ever read: the timeout is not passed to SQLite
        ''' (OleDb defaults to 30 seconds), and every command runs as text.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

        Public Shadows Property Connection As OleDbConnection
            Get
                Return m_Connection
            End Get
            Set(value As OleDbConnection)
                m_Connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return m_Connection
            End Get
            Set(value As DbConnection)
                m_Connection = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return m_Parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return m_Parameters
            End Get
        End Property

        ''' <summary>
        ''' The transaction is only stored here and is never handed to the SQLite command.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction

        Private Function CreaComandoSqlite() As SqliteCommand
            If m_Connection Is Nothing OrElse m_Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            ' An unset CommandText reaches Traduci as Nothing, so Regex.IsMatch throws
            ' ArgumentNullException, while OleDb throws InvalidOperationException.
            Dim cmd As New SqliteCommand(JetSql.Traduci(CommandText), m_Connection.Sqlite)
            For Each p As OleDbParameter In m_Parameters
                Dim valore As Object = p.Value
                If valore Is Nothing Then
                    valore = DBNull.Value
                ElseIf TypeOf valore Is Boolean Then
                    valore = If(CBool(valore), -1, 0)
                End If
                cmd.Parameters.Add(New SqliteParameter() With {.Value = valore})
            Next
            Return cmd
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using cmd = CreaComandoSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using cmd = CreaComandoSqlite()
                Return OleDbDataReader.ValoreJet(cmd.ExecuteScalar())
            End Using
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        ''' <summary>
        ''' The behavior argument is ignored, so flags such as CloseConnection have no effect here.
        ''' </summary>
        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Using cmd = CreaComandoSqlite()
                Using reader = cmd.ExecuteReader()
                    Return New OleDbDataReader(reader)
                End Using
            End Using
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter
        End Function

        ''' <summary>
        ''' Does nothing in this stub, unlike OleDb, which tries to cancel the running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

    End Class

    Public Class OleDbParameter
        Inherits DbParameter

        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        ''' <summary>
        ''' Does nothing here, and DbType is never inferred from Value, as it is in OleDb.
        ''' </summary>
        Public Overrides Sub ResetDbType()
        End Sub

    End Class

    Public Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly m_Items As New List(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
            m_Items.Add(p)
            Return p
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return m_Items
            End Get
        End Property

        ''' <summary>
        ''' Accepts a parameter already held by another collection, which OleDb rejects with
        ''' ArgumentException.
        ''' </summary>
        Public Overrides Function Add(value As Object) As Integer
            m_Items.Add(CType(value, OleDbParameter))
            Return m_Items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            m_Items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return m_Items.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(m_Items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return m_Items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return m_Items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return m_Items.IndexOf(TryCast(value, OleDbParameter))
        End Function

        ''' <summary>
        ''' A missing name gives -1, so the by-name GetParameter, RemoveAt and SetParameter throw
        ''' ArgumentOutOfRangeException, where OleDb throws IndexOutOfRangeException.
        ''' </summary>
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return m_Items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            m_Items.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            m_Items.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            m_Items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            m_Items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            m_Items(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            m_Items(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub

    End Class

End Namespace
