' Looks up open database objects by category and numeric id through the module-wide manager, and
' adds helpers for renaming files, checking reader columns, compacting a Jet database via a
' temporary copy, deleting a lock file and copying a DataRow between tables. GestoreCorrente must
' be assigned before TrovaDB or ListaIndiciDatabase run, as both read it without a null check.
Imports System.Data
Imports System.Data.OleDb
Imports Interfacce.Presentation.DB.Gestione.GestDatabase

Module ModGenerale


    Public GestoreCorrente As CGestDatabase


    Public UtilityDB As New Utility.CUtilityDB

    ''' <summary>
    ''' Returns the obj of the first entry, in list order, whose Id equals indice_db. When in_conn
    ''' is given, such an entry counts only if its Percorso contains in_conn; otherwise the scan
    ''' moves on to later entries. Returns Nothing when the category has no list or no entry
    ''' matches.
    ''' </summary>
    Function TrovaDB(ByVal categoriaDB As Common.Tipi.CategorieDiDatabase, ByVal indice_db As Integer, Optional ByVal in_conn As String = "") As CDatabaseMDB
        Dim uniListDB As Common.CUniList
        Dim i As Integer


        uniListDB = GestoreCorrente.ListaDatabase(categoriaDB)
        If uniListDB Is Nothing Then
            Return Nothing
        End If


        For i = 0 To uniListDB.Count - 1
            If uniListDB.Item(i).Id = indice_db Then
                If in_conn = "" Then
                    Return uniListDB.Item(i).obj
                Else
                    If InStr(uniListDB.Item(i).Obj.Percorso, in_conn) > 0 Then
                        Return uniListDB.Item(i).obj
                    End If
                End If

            End If

        Next i

        Return Nothing

    End Function
    ''' <summary>
    ''' Ids come back in list order with duplicates kept; the result is Nothing when the category
    ''' has no list.
    ''' </summary>
    Public Function ListaIndiciDatabase(ByVal categoriaDB As Common.Tipi.CategorieDiDatabase) As List(Of Integer)
        Dim uniListDB As Common.CUniList
        Dim i As Integer
        Dim lstId As List(Of Integer)

        uniListDB = GestoreCorrente.ListaDatabase(categoriaDB)
        If uniListDB Is Nothing Then
            Return Nothing
        End If

        lstId = New List(Of Integer)
        For i = 0 To uniListDB.Count - 1
            lstId.Add(uniListDB.Item(i).Id)
        Next i

        Return lstId

    End Function
    Public Sub RinominaFile(ByVal filePath As String, ByVal newName As String)

        Dim filePercorsoFinale As String
        ' newName is joined to the original directory, so only the file name changes.
        filePercorsoFinale = IO.Path.Combine(IO.Path.GetDirectoryName(filePath), newName)
        IO.File.Move(filePath, filePercorsoFinale)

    End Sub


    Public Function EsisteColonna(ByVal dr As OleDbDataReader, ByVal colonna As String) As Boolean
        If (dr IsNot Nothing) Then
            For i = 0 To dr.FieldCount - 1
                If dr.GetName(i) = colonna Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public Sub CompattaDatabase(ByVal pathDB As String, ByVal password As String)
        If IO.File.Exists(pathDB) = False Or Utility.CUtilityDB.IsDBReadOnly = True Then Exit Sub

        Dim objJetEngine As New JRO.JetEngine
        Dim original As String
        Dim compacted As String
        Dim pathDBTemp As String

        ' For example, dati.mdb gets the temp copy dati_TEMP.mdb in the same folder.
        pathDBTemp = IO.Path.GetDirectoryName(pathDB) & "\" & IO.Path.GetFileNameWithoutExtension(pathDB) & "_TEMP" & IO.Path.GetExtension(pathDB)

        ' A leftover temp file is cleared so that compaction can create it anew.
        If IO.File.Exists(pathDBTemp) Then Kill(pathDBTemp)

        original = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & pathDB & ";User ID=Admin;Jet OLEDB:Database Password=" & password
        compacted = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & pathDBTemp & ";User ID=Admin;Jet OLEDB:Database Password=" & password


        objJetEngine.CompactDatabase(original, compacted)
        objJetEngine = Nothing

        ' The original is overwritten only if the compacted copy was produced.
        If IO.File.Exists(pathDBTemp) Then
            If IO.File.Exists(pathDB) Then Kill(pathDB)
            IO.File.Copy(pathDBTemp, pathDB)
            Kill(pathDBTemp)
        End If


    End Sub
    Public Sub EliminaLDB_Database(ByVal pathLdb As String)
        If IO.File.Exists(pathLdb) Then Kill(pathLdb)
    End Sub


    Public Sub CopiaRigaDT(ByRef dtInCuiCopiare As DataTable, ByVal drDaCopiare As DataRow, Optional ByVal allaFine As Boolean = False)

        Dim nomeCol As String
        Dim dt As DataTable
        Dim newRow As DataRow
        Dim i As Integer

        If drDaCopiare Is Nothing Then Exit Sub

        dt = drDaCopiare.Table
        ' With no target, an empty clone of the source table's schema is created and, being ByRef,
        ' handed back to the caller.
        If dtInCuiCopiare Is Nothing Then
            dtInCuiCopiare = dt.Clone
        End If


        newRow = dtInCuiCopiare.NewRow
        For i = 0 To dt.Columns.Count - 1
            nomeCol = dt.Columns(i).ColumnName
            newRow.Item(nomeCol) = drDaCopiare.Item(nomeCol)

        Next


        ' The row is inserted at index Count - 1, before the current last row: with 3 rows the new
        ' one becomes index 2.
        If allaFine And dtInCuiCopiare.Rows.Count > 0 Then
            dtInCuiCopiare.Rows.InsertAt(newRow, dtInCuiCopiare.Rows.Count - 1)
        Else
            dtInCuiCopiare.Rows.Add(newRow)
        End If

    End Sub


End Module
