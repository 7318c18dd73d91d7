' Stand-in for the JRO (Jet Replication Objects) COM library: compacts a database, here a SQLite
' file (see stubs/OleDb), into a new file with VACUUM INTO.
Imports System.Data.OleDb

Namespace Global.JRO

    Public Class JetEngine

        ''' <summary>
        ''' Both arguments are Jet connection strings; the destination file must not exist yet.
        ''' </summary>
        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
            Dim destinazione As New OleDbConnection(DestConnection)
            Using conn As New OleDbConnection(SourceConnection)
                conn.Open()
                Dim cmd As New OleDbCommand("VACUUM INTO ?", conn)
                cmd.Parameters.AddWithValue("?", destinazione.DataSource)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
