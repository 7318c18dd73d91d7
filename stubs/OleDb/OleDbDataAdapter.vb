' Part of the Jet engine's stand-in (see OleDbConnection.vb): the data adapter (Fill and Update
' through ADO.NET's own DbDataAdapter) and the command builder that gives it the INSERT, UPDATE
' and DELETE of the table its SELECT reads, with names quoted in [ ].
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Friend Builder As OleDbCommandBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            MyBase.SelectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            MyBase.SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        ''' <summary>
        ''' A row with no command of its own gets the one of the command builder, if there is one.
        ''' </summary>
        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            If value.Command Is Nothing AndAlso Builder IsNot Nothing Then
                value.Command = Builder.GetCommand(value.StatementType, value.Row)
            End If
            MyBase.OnRowUpdating(value)
        End Sub

    End Class

    Public Class OleDbCommandBuilder
        Implements IDisposable

        Private ReadOnly m_Adapter As OleDbDataAdapter

        Public Property QuotePrefix As String = "["
        Public Property QuoteSuffix As String = "]"

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            m_Adapter = adapter
            adapter.Builder = Me
        End Sub

        Private Function Quota(ByVal nome As String) As String
            Return QuotePrefix & nome & QuoteSuffix
        End Function

        ''' <summary>
        ''' Builds the command for the row on the columns that both the table and the filled
        ''' DataTable have. As with Jet, UPDATE and DELETE need the table's primary key among them.
        ''' </summary>
        Friend Function GetCommand(ByVal tipo As StatementType, ByVal riga As DataRow) As OleDbCommand
            Dim dati As DataTable = riga.Table
            Dim selezione As OleDbCommand = m_Adapter.SelectCommand
            Dim m As Match = Regex.Match(selezione.CommandText, "\bFROM\s+(\[[^\]]+\]|[^\s;,()]+)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New InvalidOperationException("The SELECT names no table.")
            Dim tabella As String = m.Groups(1).Value.Trim("["c, "]"c)
            Dim conn As OleDbConnection = selezione.Connection

            Dim colonne As List(Of String) = JetSql.ListaColonne(conn, tabella, False).FindAll(Function(c) dati.Columns.Contains(c))
            Dim chiave As List(Of String) = JetSql.ListaColonne(conn, tabella, True).FindAll(Function(c) dati.Columns.Contains(c))
            If tipo <> StatementType.Insert AndAlso chiave.Count = 0 Then
                Throw New InvalidOperationException("Dynamic SQL generation is not supported against a SelectCommand that does not return any key column information.")
            End If

            Dim cmd As New OleDbCommand("", conn)
            Select Case tipo
                Case StatementType.Insert
                    ' As ADO.NET's builder does, a NULL for a column that takes none is left out, so the
                    ' table's default goes in (Jet's Yes/No columns get No).
                    Dim notNull As List(Of String) = JetSql.ListaColonne(conn, tabella, False, True)
                    colonne = colonne.FindAll(Function(c) Not (notNull.Contains(c) AndAlso IsDBNull(riga(c))))
                    cmd.CommandText = "INSERT INTO " & Quota(tabella) & " (" & String.Join(", ", colonne.ConvertAll(AddressOf Quota)) &
                        ") VALUES (" & String.Join(", ", colonne.ConvertAll(Function(c) "?")) & ")"
                    AggiungiParametri(cmd, colonne, riga, DataRowVersion.Current)
                Case StatementType.Update
                    cmd.CommandText = "UPDATE " & Quota(tabella) & " SET " & String.Join(", ", colonne.ConvertAll(Function(c) Quota(c) & " = ?")) &
                        " WHERE " & String.Join(" AND ", chiave.ConvertAll(Function(c) Quota(c) & " = ?"))
                    AggiungiParametri(cmd, colonne, riga, DataRowVersion.Current)
                    AggiungiParametri(cmd, chiave, riga, DataRowVersion.Original)
                Case StatementType.Delete
                    cmd.CommandText = "DELETE FROM " & Quota(tabella) & " WHERE " & String.Join(" AND ", chiave.ConvertAll(Function(c) Quota(c) & " = ?"))
                    AggiungiParametri(cmd, chiave, riga, DataRowVersion.Original)
                Case Else
                    Return Nothing
            End Select
            Return cmd
        End Function

        Private Sub AggiungiParametri(ByVal cmd As OleDbCommand, ByVal colonne As List(Of String), ByVal riga As DataRow, ByVal versione As DataRowVersion)
            For Each c As String In colonne
                cmd.Parameters.AddWithValue("?", riga(c, versione))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Adapter.Builder Is Me Then m_Adapter.Builder = Nothing
        End Sub

    End Class

End Namespace
