' Stand-in for the database helpers of the outside Utility assembly, written from their callers in
' src/: every member they call, in every form, over the OleDb (Jet) stand-in.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Namespace Global.Utility

    Public Class CUtilityDB

        Public Shared IsDBReadOnly As Boolean

        ''' <summary>
        ''' Opens the Jet database file. Returns Nothing when it cannot be opened (a missing file
        ''' included). The SQL Server arguments are not used: these databases are files.
        ''' </summary>
        Public Shared Function ConnettiDatabase(ByVal PercorsoDB As String, ByVal Password As String, Optional ByVal bServerDSN As Boolean = False, Optional ByVal sqlServerParameters As List(Of String) = Nothing, Optional ByVal NomeDSN As String = "") As OleDbConnection
            Dim conn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PercorsoDB & ";User ID=Admin;Jet OLEDB:Database Password=" & Password)
            Try
                conn.Open()
                Return conn
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when the query fails.
        ''' </summary>
        Public Function OpenDataReader(ByVal conn As OleDbConnection, ByVal sql As String) As OleDbDataReader
            Try
                Return New OleDbCommand(sql, conn).ExecuteReader()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when the query fails.
        ''' </summary>
        Public Shared Function GetFilledTable(ByVal sql As String, ByVal conn As OleDbConnection) As DataTable
            Try
                Dim dt As New DataTable
                Dim da As New OleDbDataAdapter(sql, conn)
                da.Fill(dt)
                Return dt
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The user tables (TABLE_NAME), with the system tables too when asked.
        ''' </summary>
        Public Function GetTablesList(ByVal conn As OleDbConnection, ByVal bTabelleDiSistema As Boolean) As DataTable
            Dim tabelle As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, If(bTabelleDiSistema, Nothing, "TABLE")})
            Return tabelle
        End Function

        ''' <summary>
        ''' Whether the database has the table; False when it cannot be told (no connection).
        ''' </summary>
        Public Function ControllaEsistanzaTabella(ByVal NomeTabella As String, ByVal conn As OleDbConnection) As Boolean
            Try
                Return conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, NomeTabella, Nothing}).Rows.Count > 0
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Whether the table has the field; with bCrea a missing field is added as text.
        ''' </summary>
        Public Function ControllaEsistenzaCampo(ByVal conn As OleDbConnection, ByVal NomeTabella As String, ByVal NomeCampo As String, ByVal bCrea As Boolean, ByVal bMessaggio As Boolean) As Boolean
            Return ControllaEsistenzaCampo(conn, NomeTabella, NomeCampo, "TEXT", bCrea, Nothing)
        End Function

        ''' <summary>
        ''' Whether the table has the field; with bCrea a missing field is added with the given
        ''' Jet type and default value, which the rows already there take.
        ''' </summary>
        Public Function ControllaEsistenzaCampo(ByVal conn As OleDbConnection, ByVal NomeTabella As String, ByVal NomeCampo As String, ByVal TipoCampo As String, ByVal bCrea As Boolean, ByVal ValoreDefault As Object) As Boolean
            Try
                If conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NomeTabella, NomeCampo}).Rows.Count > 0 Then Return True
                If Not bCrea Then Return False

                Dim sql As String = "ALTER TABLE [" & NomeTabella & "] ADD COLUMN [" & NomeCampo & "] " & Replace(Replace(TipoCampo, "[", "("), "]", ")")
                If Regex.IsMatch(TipoCampo, "CHAR|TEXT|MEMO", RegexOptions.IgnoreCase) Then sql &= " COLLATE NOCASE"
                If ValoreDefault IsNot Nothing Then sql &= " DEFAULT " & LetteraleSQL(ValoreDefault)
                Call New OleDbCommand(sql, conn).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A DDL default value cannot be a parameter, so it is written as a literal.
        ''' </summary>
        Private Shared Function LetteraleSQL(ByVal valore As Object) As String
            If TypeOf valore Is Boolean Then Return If(CBool(valore), "-1", "0")
            If TypeOf valore Is String Then Return "'" & Replace(CStr(valore), "'", "''") & "'"
            Return Convert.ToString(CDbl(valore), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function ControllaEsistenzaCampo(ByVal reader As OleDbDataReader, ByVal NomeCampo As String) As Boolean
            For i As Integer = 0 To reader.FieldCount - 1
                If String.Compare(reader.GetName(i), NomeCampo, True) = 0 Then Return True
            Next
            Return False
        End Function

        Public Function ControllaEsistenzaCampo(ByVal riga As DataRow, ByVal NomeCampo As String) As Boolean
            Return riga.Table.Columns.Contains(NomeCampo)
        End Function

        ''' <summary>
        ''' Makes sure the table has the GUID column and gives a new GUID to every row without one.
        ''' </summary>
        Public Function ControllaGUID(ByVal conn As OleDbConnection, ByVal NomeTabella As String, ByVal NomeCampo As String) As Boolean
            If Not ControllaEsistenzaCampo(conn, NomeTabella, NomeCampo, True, False) Then Return False
            Dim righe As OleDbDataReader = OpenDataReader(conn, "SELECT rowid FROM [" & NomeTabella & "] WHERE [" & NomeCampo & "] IS NULL OR [" & NomeCampo & "] = ''")
            While righe.Read()
                Dim cmd As New OleDbCommand("UPDATE [" & NomeTabella & "] SET [" & NomeCampo & "] = ? WHERE rowid = ?", conn)
                cmd.Parameters.AddWithValue("?", CreateGUID())
                cmd.Parameters.AddWithValue("?", righe(0))
                cmd.ExecuteNonQuery()
            End While
            righe.Close()
            Return True
        End Function

        Public Shared Function CreateGUID() As String
            Return Guid.NewGuid().ToString().ToUpper()
        End Function

        ''' <summary>
        ''' The next id of the column: its highest value plus one, 1 for an empty table.
        ''' </summary>
        Public Function NewId(ByVal conn As OleDbConnection, ByVal NomeTabella As String, ByVal NomeCampo As String) As Integer
            Dim massimo As Object = New OleDbCommand("SELECT MAX([" & NomeCampo & "]) FROM [" & NomeTabella & "]", conn).ExecuteScalar()
            If IsDBNull(massimo) Then Return 1
            Return CInt(massimo) + 1
        End Function

        ''' <summary>
        ''' The name with every character that a table name cannot hold turned into "_".
        ''' </summary>
        Public Function ControllaNomeTabella(ByVal Nome As String) As String
            Return Regex.Replace(Nome, "[^A-Za-z0-9_]", "_")
        End Function

    End Class

End Namespace
