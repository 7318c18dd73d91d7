' Part of the Jet engine's stand-in (see OleDbConnection.vb): the Jet SQL that the drivers send and
' SQLite rejects or reads otherwise, rewritten for SQLite, and the catalogue of a database.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Module JetSql

        ''' <summary>
        ''' Rewrites the parts of a Jet statement outside its string literals and [names]:
        ''' DELETE * FROM, WITH COMPRESSION, a number glued to a keyword (=5AND), True/False (-1/0).
        ''' </summary>
        Public Function Traduci(ByVal sql As String) As String
            Dim risultato As New StringBuilder
            Dim parte As New StringBuilder
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c OrElse c = """"c OrElse c = "["c Then
                    risultato.Append(TraduciParte(parte.ToString()))
                    parte.Clear()
                    Dim chiusura As Char = If(c = "["c, "]"c, c)
                    Dim fine As Integer = sql.IndexOf(chiusura, i + 1)
                    ' A doubled quote inside a literal is part of it.
                    While fine >= 0 AndAlso chiusura <> "]"c AndAlso fine + 1 < sql.Length AndAlso sql(fine + 1) = chiusura
                        fine = sql.IndexOf(chiusura, fine + 2)
                    End While
                    If fine < 0 Then fine = sql.Length - 1
                    risultato.Append(sql, i, fine - i + 1)
                    i = fine + 1
                Else
                    parte.Append(c)
                    i += 1
                End If
            End While
            risultato.Append(TraduciParte(parte.ToString()))
            Return risultato.ToString()
        End Function

        Private Function TraduciParte(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bDELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bWITH\s+COMPRESSION\b", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "(?<![\w.])(\d+(?:\.\d+)?)(AND|OR|ORDER|GROUP)\b", "$1 $2", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bTrue\b", "-1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bFalse\b", "0", RegexOptions.IgnoreCase)
            Return sql
        End Function

        Public Function ListaTabelle(ByVal conn As OleDbConnection) As List(Of String)
            Dim tabelle As New List(Of String)
            Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name", conn.Sqlite)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        tabelle.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return tabelle
        End Function

        ''' <summary>
        ''' The table's columns in order, or only those of its primary key, or only those that take no NULL.
        ''' </summary>
        Public Function ListaColonne(ByVal conn As OleDbConnection, ByVal tabella As String, ByVal soloChiave As Boolean, Optional ByVal soloNotNull As Boolean = False) As List(Of String)
            Dim colonne As New List(Of String)
            Using cmd As New SqliteCommand("SELECT name, pk, ""notnull"" FROM pragma_table_info(?) ORDER BY cid", conn.Sqlite)
                cmd.Parameters.Add(New SqliteParameter() With {.Value = tabella})
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        If (Not soloChiave OrElse Convert.ToInt64(reader.GetValue(1)) > 0) AndAlso (Not soloNotNull OrElse Convert.ToInt64(reader.GetValue(2)) > 0) Then colonne.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return colonne
        End Function

    End Module

End Namespace
