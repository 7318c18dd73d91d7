' Stand-in for the Jet engine (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0), which cannot run here:
' Mono's own OleDb types exist but throw NotImplementedException. These types are thin wrappers over
' Mono.Data.Sqlite, and an .mdb file is, for this stand-in, a SQLite database file.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Private m_ConnectionString As String = ""
        Friend Sqlite As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The file named by the Jet connection string's Data Source; the password is not used, as
        ''' SQLite has none.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim builder As New DbConnectionStringBuilder
                builder.ConnectionString = m_ConnectionString
                If Not builder.ContainsKey("Data Source") Then Return ""
                Return CStr(builder("Data Source")).Replace("\"c, Path.DirectorySeparatorChar)
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property

        ''' <summary>
        ''' As Jet does, fails on a file that does not exist instead of creating it, and on a file
        ''' that is not a database.
        ''' </summary>
        Public Overrides Sub Open()
            Dim file As String = DataSource
            If Not IO.File.Exists(file) Then
                Throw New FileNotFoundException("Could not find file '" & file & "'.", file)
            End If
            Sqlite = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
            Sqlite.Open()
            Call New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", Sqlite).ExecuteScalar()
        End Sub

        Public Overrides Sub Close()
            If Sqlite IsNot Nothing Then
                Sqlite.Close()
                Sqlite = Nothing
            End If
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return Sqlite.BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("", Me)
        End Function

        ''' <summary>
        ''' The Tables schema (TABLE_NAME, TABLE_TYPE; restrictions catalog, schema, table, type) and
        ''' the Columns schema (TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION; restrictions catalog,
        ''' schema, table, column). A Nothing restriction matches all; names match in any case.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim tabella As Object = Restrizione(restrictions, 2)
            Dim result As New DataTable(If(schema = OleDbSchemaGuid.Tables, "Tables", "Columns"))
            result.Columns.Add("TABLE_NAME", GetType(String))
            If schema = OleDbSchemaGuid.Tables Then
                result.Columns.Add("TABLE_TYPE", GetType(String))
                Dim tipo As Object = Restrizione(restrictions, 3)
                For Each nomeTabella As String In JetSql.ListaTabelle(Me)
                    If Not Corrisponde(nomeTabella, tabella) OrElse Not Corrisponde("TABLE", tipo) Then Continue For
                    result.Rows.Add(nomeTabella, "TABLE")
                Next
            ElseIf schema = OleDbSchemaGuid.Columns Then
                result.Columns.Add("COLUMN_NAME", GetType(String))
                result.Columns.Add("ORDINAL_POSITION", GetType(Integer))
                Dim colonna As Object = Restrizione(restrictions, 3)
                For Each nomeTabella As String In JetSql.ListaTabelle(Me)
                    If Not Corrisponde(nomeTabella, tabella) Then Continue For
                    Dim ordinale As Integer = 0
                    For Each nomeColonna As String In JetSql.ListaColonne(Me, nomeTabella, False)
                        ordinale += 1
                        If Corrisponde(nomeColonna, colonna) Then result.Rows.Add(nomeTabella, nomeColonna, ordinale)
                    Next
                Next
            Else
                Throw New NotSupportedException()
            End If
            Return result
        End Function

        Private Shared Function Restrizione(ByVal restrictions As Object(), ByVal indice As Integer) As Object
            If restrictions Is Nothing OrElse restrictions.Length <= indice Then Return Nothing
            Return restrictions(indice)
        End Function

        Private Shared Function Corrisponde(ByVal nome As String, ByVal restrizione As Object) As Boolean
            Return restrizione Is Nothing OrElse String.Compare(nome, CStr(restrizione), True) = 0
        End Function

    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

End Namespace
