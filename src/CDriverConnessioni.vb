' Reads and maintains a set of Access-style connection databases through OleDb, all reached by
' index with TrovaDB under the Connessioni category. Database indexes run from 0 upward. Passing
' -1 to a loader or lookup either merges every database found or locates the one holding a given
' GUID or ID, by scanning 0, 1, 2… until TrovaDB returns nothing. ControllaDatabase brings a
' database's schema up to date. InizializzaConnessione and SalvaConnessione map one
' Tbl_Connections row to and from a CConnessione. GeneraFileConnessioni uses the loaders to write
' a fixed 200-line text file of pressure and diameter values.
Imports System.IO
Imports System.Data.OleDb
Imports Common.Tipi

Public Class CDriverConnessioni
    Implements Common.IDriverConnessioni

    Private Const c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Connessioni

    ''' <summary>
    ''' Picks the table and key column that GetIndexDB_ByGUID and GetIndexDB_ByID search when they
    ''' locate the database holding an object.
    ''' </summary>
    Private Enum eTipoOggetto
        etoConnessione = 1
        etoType = 2
        etoPressione = 3
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes gAppPath\CID_&lt;NomeApp&gt;.sfi with exactly 200 lines when at least one connection
    ''' is enabled for NomeApp, or leaves it empty when none is. Each line is "PressioneID
    ''' DiamInterno DiamEsterno" in millimetres, and the connections are taken in ascending
    ''' inner-diameter order.
    ''' </summary>
    Public Sub GeneraFileConnessioni(NomeApp As String, gAppPath As String) Implements Common.IDriverConnessioni.GeneraFileConnessioni

        Dim conn As Common.CConnessione

        ' NomeApp is used both in the file name and, below, as the application column to filter
        ' on. So it should be one of the keys from GetCollectionApps, such as "PHE".
        Dim percorso_file As String = Path.GetFullPath(gAppPath & "\CID_" & NomeApp & ".sfi")
        ' FileMode.Create truncates any existing file, so the file is always rebuilt from scratch.
        Dim fs_l As New IO.FileStream(percorso_file, FileMode.Create, FileAccess.Write)
        Dim sw_l As New StreamWriter(fs_l)

        ' The connection object is the key, and ConfrontaConnessioni keeps the keys sorted by
        ' inner diameter. The value is the connection's PressioneID, which becomes the first field
        ' of each line.
        Dim ordered_list_create As New SortedList(New ConfrontaConnessioni())
        ' Index -1 merges the lists of every database, keeping only rows whose NomeApp column
        ' equals -1, with no pressure filter.
        Dim connessioni_list As Common.CUniList = CaricaListaConnessioni(-1, NomeApp, -1)
        For i% = 0 To connessioni_list.Count - 1
            ' Index -1 makes InizializzaConnessione find the database that holds this GUID before
            ' reading the full record.
            conn = InizializzaConnessione(-1, connessioni_list.Item(i).GUID, False)
            ' ConfrontaConnessioni never returns 0 for two existing connections, so equal inner
            ' diameters do not make Add throw a duplicate-key error.
            ordered_list_create.Add(conn, conn.PressioneID)
        Next

        ' With no connections the loop is skipped, and the file is closed with zero bytes written.
        If ordered_list_create.Count > 0 Then
            Dim i As Integer = 0

            ' Always runs i from 0 to 199, giving 200 output lines however many connections exist.
            Do While i <= 199
                ' Real entries come first, in sorted order. When there are 200 or more, only the
                ' first 200 are written.
                If i < ordered_list_create.Count Then
                    conn = CType(ordered_list_create.GetKey(i), Common.CConnessione)
                    ' Replace turns the decimal comma of a comma-decimal locale into a dot. For
                    ' example, 12,5 and 20 become "3 12.5 20" when PressioneID is 3.
                    sw_l.WriteLine(CStr(ordered_list_create.GetByIndex(i)) & " " & Replace(CStr(conn.DiametroInterno.ValD("mm")) & " " & CStr(conn.DiametroEsterno.ValD("mm")), ",", "."))
                ElseIf ordered_list_create.Count < 2 Then
                    conn = CType(ordered_list_create.GetKey(ordered_list_create.Count - 1), Common.CConnessione)
                    ' The 200th line (i = 199) is written without a trailing newline, so the file
                    ' does not end with an empty line.
                    If i < 199 Then
                        sw_l.WriteLine(CStr(ordered_list_create.GetByIndex(ordered_list_create.Count - 1)) & " " & Replace(CStr(conn.DiametroInterno.ValD("mm")) & " " & CStr(conn.DiametroEsterno.ValD("mm")), ",", "."))
                    Else
                        sw_l.Write(CStr(ordered_list_create.GetByIndex(ordered_list_create.Count - 1)) & " " & Replace(CStr(conn.DiametroInterno.ValD("mm")) & " " & CStr(conn.DiametroEsterno.ValD("mm")), ",", "."))
                    End If
                Else
                    ' Padding alternates between the last two sorted entries: even i takes Count-2
                    ' and odd i takes Count-1. With 3 connections, i = 3 writes entry 2, i = 4
                    ' entry 1, i = 5 entry 2, and so on to 199.
                    conn = CType(ordered_list_create.GetKey(ordered_list_create.Count - IIf(i Mod 2 = 0, 2, 1)), Common.CConnessione)
                    ' As in the single-entry case, the final padded line is written with Write,
                    ' with no newline.
                    If i < 199 Then
                        sw_l.WriteLine(CStr(ordered_list_create.GetByIndex(ordered_list_create.Count - IIf(i Mod 2 = 0, 2, 1))) & " " & Replace(CStr(conn.DiametroInterno.ValD("mm")) & " " & CStr(conn.DiametroEsterno.ValD("mm")), ",", "."))
                    Else
                        sw_l.Write(CStr(ordered_list_create.GetByIndex(ordered_list_create.Count - IIf(i Mod 2 = 0, 2, 1))) & " " & Replace(CStr(conn.DiametroInterno.ValD("mm")) & " " & CStr(conn.DiametroEsterno.ValD("mm")), ",", "."))
                    End If
                End If

                i += 1
            Loop

        End If

        ' Closing the writer also closes the underlying FileStream and flushes the buffered text
        ' to disk.
        sw_l.Close()

        'Apro il file CID_XXX.sfi e lo completo a 200 connessioni
    End Sub

    ''' <summary>
    ''' Returns False when the database or its connection is missing. Otherwise it only tests
    ''' whether nome_campo is a column of Tbl_Connections, without creating it.
    ''' </summary>
    Public Function EsisteCampoApp(ByVal index_db As Integer, ByVal nome_campo As String) As Boolean Implements Common.IDriverConnessioni.EsisteCampoApp

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return False

        If db.Connessione Is Nothing Then Return False

        ' The two False arguments make this a pure existence check, unlike the creating overload
        ' used in ControllaDatabase.
        Return UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", nome_campo, False, False)

    End Function

    ''' <summary>
    ''' Brings one database's schema up to date: the GUID column, the six application flag columns,
    ''' and the connection-type table and column. It returns False only when the database or its
    ''' connection cannot be found, and True otherwise, even if a step did not change anything.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements Common.IDriverConnessioni.ControllaDatabase
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return False

        If db.Connessione Is Nothing Then Return False
        'campo con la connectionUID
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Connections", "ConnectionUID")

        'campi di applicazione delle connessioni
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "EHE", "INT", True, -1)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "PHE", "INT", True, -1)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "SHELL", "INT", True, -1)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "TT", "INT", True, -1)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "TTnew", "INT", True, -1)
        ' The flags use the Access boolean convention, where -1 means enabled. New columns default
        ' to -1 for every application except COAX, which starts disabled at 0.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Connections", "COAX", "INT", True, 0)

        'Se non esiste lo creo. Questo là dove non esiste il campo Conn_Type_GUI
        ControllaCreaTabella_TIPOLOGIA_CONNESSIONI(db.Connessione, index_db = 0)

        ' Reached only after every schema step has been attempted. The steps report nothing back,
        ' so True does not confirm that they changed anything.
        Return True
    End Function

    ''' <summary>
    ''' Creates Tbl_Connections_Type when it is absent and, in the database flagged isSTD (index 0
    ''' in ControllaDatabase), seeds the "STANDARD" type row. It then ensures Tbl_Connections has a
    ''' Conn_Type_GUID column defaulting to "STANDARD".
    ''' </summary>
    Private Sub ControllaCreaTabella_TIPOLOGIA_CONNESSIONI(ByRef cn As OleDbConnection, ByVal isSTD As Boolean)
        ' The table creation and seeding run only when the table is missing, so the STANDARD row
        ' is inserted at most once per database.
        If UtilityDB.ControllaEsistanzaTabella("Tbl_Connections_Type", cn) = False Then
            Dim sql As String
            Dim mycommand As OleDbCommand

            sql = "CREATE TABLE Tbl_Connections_Type ("
            sql = sql & " Conn_Type_GUID CHAR(255) NOT NULL,"
            sql = sql & " Descr CHAR(255),"
            sql = sql & " ID_Descr INT,"
            sql = sql & " PRIMARY KEY (Conn_Type_GUID));"

            If sql <> "" Then
                mycommand = New OleDbCommand(sql, cn)
                ' A failing CREATE TABLE is swallowed, pausing only under the debugger, so the
                ' method carries on to the seeding step.
                Try
                    mycommand.ExecuteNonQuery()
                Catch ex As Exception
                    If ModUtility.isDebugMode() Then
                        Stop
                    End If
                End Try
            End If

            ' Only the database treated as the standard one receives the universal "STANDARD"
            ' type. Other databases get an empty type table.
            If isSTD Then
                Dim ds As New DataSet()

                ' Selecting just the STANDARD key both tests for the row and gives the adapter the
                ' schema it needs to insert one.
                Dim da As OleDbDataAdapter = New OleDbDataAdapter("SELECT * From  Tbl_Connections_Type WHERE Conn_Type_GUID = 'STANDARD'", cn)
                da.Fill(ds, "Tbl_Connections_Type")

                Dim dt As DataTable = ds.Tables("Tbl_Connections_Type")
                ' An empty result means the row is missing. Adding it to the DataTable marks it as
                ' Added, and the later Update turns it into an INSERT.
                If dt.Rows.Count = 0 Then
                    Dim row As DataRow = dt.NewRow
                    row("Conn_Type_GUID") = "STANDARD"
                    row("Descr") = "Universal connection"
                    row("ID_Descr") = -1
                    dt.Rows.Add(row)

                    ' The command builder attaches to the adapter and generates the INSERT that
                    ' Update needs. Without it, Update fails because the adapter only has a SELECT
                    ' command.
                    Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, "Tbl_Connections_Type")
                End If

                ds = Nothing
                da = Nothing
            End If
        End If

        ' Runs even when the type table already existed, so databases created before type support
        ' still get the column. Existing rows then read "STANDARD".
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_Connections", "Conn_Type_GUID", "CHAR", True, "STANDARD")
    End Sub

    ''' <summary>
    ''' Returns one entry per application flag column, keyed by the column name, with every value
    ''' starting at False. The keys match the names read into and written from CConnessione.iApp.
    ''' </summary>
    Public Function GetCollectionApps() As Microsoft.VisualBasic.Collection Implements Common.IDriverConnessioni.GetCollectionApps

        Return New Microsoft.VisualBasic.Collection() From {{False, "EHE"}, _
                                        {False, "PHE"}, _
                                        {False, "SHELL"}, _
                                        {False, "TT"}, _
                                        {False, "TTnew"}, _
                                        {False, "COAX"}}

    End Function

    ''' <summary>
    ''' Returns True once the DELETE has run, even if no row matched the GUID. When the database or
    ''' its connection is missing, the function falls through and returns the Boolean default,
    ''' False.
    ''' </summary>
    Public Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements Common.IDriverConnessioni.EliminaConnessione

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing = False AndAlso db.Connessione Is Nothing = False Then
            Dim sql As String
            Dim mycommand As OleDbCommand

            sql = "DELETE FROM Tbl_Connections WHERE ConnectionUID = ?"

            mycommand = New OleDbCommand(sql, db.Connessione)
            ' The GUID is bound as a positional OleDb parameter, and a Nothing GUID becomes an
            ' empty string so the binding never receives a null.
            mycommand.Parameters.AddWithValue("@ConnectionUID", If(GUID, ""))
            mycommand.ExecuteNonQuery()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Reads one Tbl_Connections row by its numeric IdConnessione into a CConnessionePiastra,
    ''' searching every database when index_db is -1. Returns Nothing when the database or the row
    ''' is not found.
    ''' </summary>
    Public Function InizializzaConnessioneByID(ByVal index_db As Integer, ByVal id As Integer) As Common.CConnessionePiastra

        ' If no database holds the id, the scan yields -1, and that value is what reaches TrovaDB.
        If index_db = -1 Then
            index_db = Me.GetIndexDB_ByID(eTipoOggetto.etoConnessione, id)
        End If
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        ' The id is an Integer, so concatenating it into the SQL only ever produces digits.
        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connections WHERE IdConnessione = " & id & "")
        If dataConn.Read Then

            Dim conn As New Common.CConnessionePiastra
            conn.IdDescrizione = dataConn("IdDescrizione")
            conn.DiametroEsterno.ValD("mm") = dataConn("DiamEsterno")
            conn.DiametroInterno.ValD("mm") = dataConn("DiamInterno")
            conn.IDConnessione = CInt(dataConn("IdConnessione"))
            conn.OrderID = CInt(dataConn("OrderID"))
            conn.NomeConnessione = CInt(dataConn("NomeConnessione"))

            ' The reader is closed on both the found and not-found paths before returning, so the
            ' connection is free for the next command.
            dataConn.Close()
            dataConn = Nothing

            Return conn

        End If

        dataConn.Close()
        dataConn = Nothing

        Return Nothing


    End Function

    ''' <summary>
    ''' Builds a CConnessione from the Tbl_Connections row whose ConnectionUID equals GUID,
    ''' searching all databases when index_db is -1. With bypass_app the application flags are not
    ''' loaded. Optional columns fall back to defaults, so older schemas still load.
    ''' </summary>
    Public Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String, Optional ByVal bypass_app As Boolean = False) As Common.CConnessione Implements Common.IDriverConnessioni.InizializzaConnessione

        ' GetIndexDB_ByGUID returns the first database, counting from 0, whose Tbl_Connections
        ' holds this GUID. So when the same GUID exists in several databases, the lowest index
        ' wins.
        If index_db = -1 Then
            index_db = Me.GetIndexDB_ByGUID(eTipoOggetto.etoConnessione, GUID, "")
        End If
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        ' Single quotes are doubled so a GUID containing an apostrophe still forms a valid string
        ' literal.
        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connections WHERE ConnectionUID = '" & Replace(GUID, "'", "''") & "'")
        If dataConn.Read Then

            Dim conn As Common.CConnessione = New Common.CConnessione
            conn.Descrizione = CType(dataConn.Item("Descrizione"), String)
            conn.DiametroEsterno.ValD("mm") = CType(dataConn.Item("DiamEsterno"), Double)
            conn.DiametroInterno.ValD("mm") = CType(dataConn.Item("DiamInterno"), Double)
            conn.GUID = CType(dataConn.Item("ConnectionUID"), String)
            conn.IDConnessione = CType(dataConn.Item("IdConnessione"), Integer)
            conn.OrderID = CType(dataConn.Item("OrderID"), Integer)

            'mappa di bit delle applicazioni
            If bypass_app = False Then
                ' Each flag value is stored under its column name, so callers and SalvaConnessione
                ' can index iApp by "EHE", "PHE" and the other names.
                conn.iApp.Add(dataConn.Item("EHE"), "EHE")
                conn.iApp.Add(dataConn.Item("PHE"), "PHE")
                conn.iApp.Add(dataConn.Item("SHELL"), "SHELL")
                conn.iApp.Add(dataConn.Item("TT"), "TT")
                conn.iApp.Add(dataConn.Item("TTnew"), "TTnew")
                conn.iApp.Add(dataConn.Item("COAX"), "COAX")
            End If
            'tabella pressione in cui è presente
            If UtilityDB.ControllaEsistenzaCampo(dataConn, "PressureID") Then
                ' Concatenating with "" turns a DBNull into an empty string, so a null PressureID
                ' leaves PressioneID at its default instead of failing the Integer conversion.
                If dataConn.Item("PressureID") & "" <> "" Then
                    conn.PressioneID = CType(dataConn.Item("PressureID"), Integer)
                End If
            End If
            'Tipologia di connessione
            conn.Guid_Type = "STANDARD"
            ' Conn_Type_GUID exists only in databases already processed by
            ' ControllaCreaTabella_TIPOLOGIA_CONNESSIONI. Without the column, or with a blank
            ' value, the type stays "STANDARD".
            If UtilityDB.ControllaEsistenzaCampo(dataConn, "Conn_Type_GUID") Then
                ' Trim makes a value of only spaces count as blank, and the stored GUID is trimmed
                ' too.
                If Trim(dataConn.Item("Conn_Type_GUID") & "") <> "" Then
                    conn.Guid_Type = Trim(CType(dataConn.Item("Conn_Type_GUID"), String))
                End If
            End If

            dataConn.Close()
            dataConn = Nothing

            Return conn

        End If

        dataConn.Close()
        dataConn = Nothing

        Return Nothing


    End Function

    ''' <summary>
    ''' Inserts or updates the Tbl_Connections row matching Conn.GUID and returns the GUID that was
    ''' written. It returns Nothing when the database or its connection is missing. Unlike the
    ''' loaders, index_db -1 is not resolved here, so the caller must name the target database.
    ''' </summary>
    Public Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As Common.CConnessione, Optional ByVal bypass_app As Boolean = False) As String Implements Common.IDriverConnessioni.SalvaConnessione

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet()

        ' Filling by GUID yields either the existing row to update or an empty table whose schema
        ' is used to build a new row.
        Dim da As OleDbDataAdapter = New OleDbDataAdapter("SELECT * From  Tbl_Connections WHERE ConnectionUID = ?", db.Connessione)
        ' A Nothing GUID is bound as an empty string, which matches no row, so a new record is
        ' created.
        da.SelectCommand.Parameters.AddWithValue("@ConnectionUID", If(Conn.GUID, ""))
        da.Fill(ds, "Tbl_Connections")

        Dim dt As DataTable = ds.Tables("Tbl_Connections")
        Dim row As DataRow
        ' An existing row is changed in place and marked Modified. A new row takes the next id
        ' from UtilityDB.NewId and is marked Added.
        If dt.Rows.Count > 0 Then
            row = dt.Rows(0)
        Else
            row = dt.NewRow
            row("IdConnessione") = UtilityDB.NewId(db.Connessione, "Tbl_Connections", "IdConnessione")
            dt.Rows.Add(row)
        End If
        If bypass_app = False Then
            ' True is stored as -1 and False as 0, the same convention the list filters test with
            ' "=-1". Each key must exist in Conn.iApp, as it does when GetCollectionApps or
            ' InizializzaConnessione filled it.
            row("EHE") = IIf(Conn.iApp("EHE") = True, -1, 0)
            row("PHE") = IIf(Conn.iApp("PHE") = True, -1, 0)
            row("SHELL") = IIf(Conn.iApp("SHELL") = True, -1, 0)
            row("TT") = IIf(Conn.iApp("TT") = True, -1, 0)
            row("TTnew") = IIf(Conn.iApp("TTnew") = True, -1, 0)
            row("COAX") = IIf(Conn.iApp("COAX") = True, -1, 0)
        End If
        row("Descrizione") = Conn.Descrizione
        row("DiamEsterno") = Conn.DiametroEsterno.ValD("mm")
        row("DiamInterno") = Conn.DiametroInterno.ValD("mm")
        row("ConnectionUID") = Conn.GUID
        ' The GUID is read back from the row, so the return value is what is actually stored and
        ' not the caller's object.
        Dim ris As String = row("ConnectionUID")
        row("OrderID") = Conn.OrderID

        ' Checking the filled row's columns lets a save into a database without PressureID skip
        ' the field instead of failing.
        If UtilityDB.ControllaEsistenzaCampo(row, "PressureID") Then
            row("PressureID") = Conn.PressioneID
        End If

        ' Same guard for the connection type, which is present only after the type column was
        ' added to this database.
        If UtilityDB.ControllaEsistenzaCampo(row, "Conn_Type_GUID") Then
            row("Conn_Type_GUID") = Conn.Guid_Type
        End If

        ' The builder gives the adapter INSERT and UPDATE commands derived from the SELECT. Update
        ' then applies whichever one the row state calls for.
        Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(da)
        da.Update(ds, "Tbl_Connections")

        ds = Nothing

        ' The DataSet reference is dropped but the adapter is not disposed; the stored GUID is
        ' handed back to the caller.
        Return ris

    End Function

    ''' <summary>
    ''' Lists connections as (Descrizione, IdConnessione, ConnectionUID) in OrderID order,
    ''' optionally limited to one application flag and/or one PressureID. A concrete index reads one
    ''' database. -1 concatenates the lists of every database from 0 upward.
    ''' </summary>
    Public Function CaricaListaConnessioni(ByVal index_db As Integer, _
                                           Optional ByVal iApp As String = "", Optional ByVal pres_id As Integer = -1) As Common.CUniList Implements Common.IDriverConnessioni.CaricaListaConnessioni

        Dim que As String
        Dim lista As New Common.CUniList


        ' A concrete index that TrovaDB cannot resolve returns Nothing. The -1 branch relies on
        ' this value to know when to stop.
        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            ' An empty iApp means no application filter, and pres_id -1 means no pressure filter,
            ' which gives four query shapes.
            If iApp = "" Then
                If pres_id = -1 Then
                    que = "SELECT * From  Tbl_Connections ORDER BY OrderID"
                Else
                    que = "SELECT * From  Tbl_Connections WHERE PressureID=" & pres_id & " ORDER BY OrderID"
                End If
            Else
                If pres_id = -1 Then
                    ' iApp is inserted as a column name, so it must be one of the flag columns.
                    ' Rows where that flag is -1 are the ones enabled for the application.
                    que = "SELECT * From  Tbl_Connections WHERE " & iApp & "=-1 ORDER BY OrderID"
                Else
                    que = "SELECT * From  Tbl_Connections WHERE " & iApp & "=-1 AND PressureID=" & pres_id & " ORDER BY OrderID"
                End If
            End If

            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)

            Do While dataConn.Read
                ' Each row becomes one list item, with the description as text, the numeric id as
                ' ID and the GUID as GUID.
                lista.AddItem(dataConn.Item("Descrizione"), dataConn.Item("IdConnessione"), dataConn.Item("ConnectionUID"), Nothing)
            Loop

            dataConn.Close()
            dataConn = Nothing


        Else

            'Ciclo su lista di nomi connessione presenti in tabella per ogni db
            Dim index_db_scan As Integer = 0
            ' The recursive call gets a non-negative index, so it always takes the single-database
            ' branch and never recurses further.
            Dim lista_connessioni As Common.CUniList = Me.CaricaListaConnessioni(index_db_scan, iApp, pres_id)
            ' Databases are scanned until the first index without a database. For example, with
            ' databases 0 and 1, index 2 returns Nothing and the merged list holds the rows of
            ' both.
            Do While (lista_connessioni Is Nothing) = False
                For ii As Integer = 0 To lista_connessioni.Count - 1
                    Dim item As Common.CUniListItem = lista_connessioni.Item(ii)
                    lista.AddItem(item.Text, item.ID, item.GUID, Nothing)
                Next

                index_db_scan += 1
                lista_connessioni = Me.CaricaListaConnessioni(index_db_scan, iApp, pres_id)
            Loop


        End If

        Return lista

    End Function

    ''' <summary>
    ''' Lists connection types as (Descr, ID_Descr, Conn_Type_GUID) from one database, or from all
    ''' databases when index_db is -1, using the same stop-at-Nothing scan as
    ''' CaricaListaConnessioni.
    ''' </summary>
    Public Function CaricaListeTipologie(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverConnessioni.CaricaListeTipologie

        Dim que As String
        Dim lista As New Common.CUniList

        If index_db <> -1 Then


            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            que = "SELECT * From Tbl_Connections_Type"

            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)

            Do While dataConn.Read
                ' No ORDER BY is given, so the order of types within a database is whatever the
                ' provider returns.
                lista.AddItem(dataConn.Item("Descr"), dataConn.Item("ID_Descr"), dataConn.Item("Conn_Type_GUID"), Nothing)
            Loop

            dataConn.Close()
            dataConn = Nothing

        Else

            'Ciclo su lista di nomi connessione presenti in tabella per ogni db
            Dim index_db_scan As Integer = 0
            ' A database without Tbl_Connections_Type is not skipped here. Only a missing database
            ' or connection ends the scan.
            Dim lista_tipologie As Common.CUniList = Me.CaricaListeTipologie(index_db_scan)
            Do While (lista_tipologie Is Nothing) = False
                For ii As Integer = 0 To lista_tipologie.Count - 1
                    Dim item As Common.CUniListItem = lista_tipologie.Item(ii)
                    lista.AddItem(item.Text, item.ID, item.GUID, Nothing)
                Next

                index_db_scan += 1
                lista_tipologie = Me.CaricaListeTipologie(index_db_scan)
            Loop

        End If


        Return lista

    End Function


    ''' <summary>
    ''' Returns a two-column table (Text, Tag) for binding. Without idConnessione1 it holds each
    ''' Tbl_Connections row as (Descrizione, ConnectionUID). With idConnessione1 it holds that
    ''' connection's associations instead.
    ''' </summary>
    Public Function CaricaListaConnessioni_DataTable(ByVal index_db As Integer, Optional ByVal idConnessione1 As Integer = -1) As DataTable Implements Common.IDriverConnessioni.CaricaListaConnessioni_DataTable

        Dim dt As New DataTable
        dt.Columns.Add("Text")
        dt.Columns.Add("Tag")

        ' With index_db -1 no database is read, and the empty two-column table is returned.
        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            Dim que = "SELECT * From  Tbl_Connections ORDER BY OrderID"
            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)

            Do While dataConn.Read
                ' The check repeats for every row, although the association branch does not use
                ' the current row.
                If idConnessione1 = -1 Then
                    dt.Rows.Add(dataConn.Item("Descrizione"), dataConn.Item("ConnectionUID"))
                Else
                    ' Each pass replaces dt with a freshly built association table, so the result
                    ' is that table when Tbl_Connections has at least one row, and stays empty
                    ' otherwise.
                    dt = TrovaAssociazioniConnessione(db, idConnessione1)
                End If
            Loop

            dataConn.Close()
            dataConn = Nothing

        End If

        ' Nothing is returned only when a concrete index has no database or connection.
        Return dt

    End Function

    ''' <summary>
    ''' Builds (Text, Tag) rows from Tbl_AssociazioneConnessioni, one for each plate connection in
    ''' Tbl_Connections_PP linked to idConn1 through IdConnessione2.
    ''' </summary>
    Private Function TrovaAssociazioniConnessione(ByRef db As CDatabaseMDB, ByVal idConn1 As Integer) As DataTable

        Dim dt As New DataTable
        dt.Columns.Add("Text")
        dt.Columns.Add("Tag")

        ' The inner join drops associations whose target id has no row in Tbl_Connections_PP.
        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT C.IdConnessione AS ID, C.NomeConnessione AS Nome From Tbl_AssociazioneConnessioni AS AC INNER JOIN Tbl_Connections_PP AS C ON AC.IdConnessione2=C.IdConnessione WHERE AC.IdConnessione1=" & idConn1 & "")
        Do While dataConn.Read()

            dt.Rows.Add(dataConn.Item("Nome"), dataConn.Item("ID"))

        Loop
        dataConn.Close()
        dataConn = Nothing

        Return dt

    End Function

    ''' <summary>
    ''' Returns the Codice of the first Tbl_Connections_PP row named NomeConnessione, "" when no row
    ''' matches, and Nothing when the database cannot be opened.
    ''' </summary>
    Public Function GetCodiceConnessione(ByVal index_db As Integer, ByVal NomeConnessione As String) As String Implements Common.IDriverConnessioni.GetCodiceConnessione

        Dim codice As String = ""

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connections_PP WHERE NomeConnessione='" & Replace(NomeConnessione, "'", "''") & "'")
        If dataConn.Read() Then
            ' Only the first matching row is read, so with duplicate names the provider's first
            ' row decides.
            codice = dataConn.Item("Codice")
        End If
        dataConn.Close()
        dataConn = Nothing

        ' The reader is closed before returning whichever value was found.
        Return codice

    End Function

    ''' <summary>
    ''' Returns column nomeCampo of the first Tbl_Connections_PP row named NomeConnessione. It falls
    ''' back to campoRitornoDefault ("-1" unless given) when no row matches, and returns Nothing
    ''' when the database is missing.
    ''' </summary>
    Public Function GetInfoConnessione(ByVal index_db As Integer, ByVal NomeConnessione As String, ByVal nomeCampo As String, Optional ByVal campoRitornoDefault As String = "-1") As String Implements Common.IDriverConnessioni.GetInfoConnessione

        Dim valoreDaRitornare As String = campoRitornoDefault

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        ' nomeCampo goes straight into the SELECT list and is then used as the reader key, so it
        ' must be a single plain column name.
        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT " & nomeCampo & " From Tbl_Connections_PP WHERE NomeConnessione='" & Replace(NomeConnessione, "'", "''") & "'")
        If dataConn.Read() Then
            ' The column value is converted to String on assignment.
            valoreDaRitornare = dataConn.Item(nomeCampo)
        End If
        dataConn.Close()
        dataConn = Nothing

        Return valoreDaRitornare

    End Function

    ''' <summary>
    ''' Lists pressures as (Pressione, IdTraduzione, IdPressione) in OrderID order, from one
    ''' database or, with -1, from every database in index order.
    ''' </summary>
    Public Function CaricaListaPressioni(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverConnessioni.CaricaListaPressioni

        Dim que As String
        Dim lista As New Common.CUniList

        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            que = "SELECT * From Tbl_ConnectionsPressure ORDER BY OrderID"

            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)
            Do While dataConn.Read
                ' The text, ID and GUID slots of each item hold the pressure label, its
                ' translation id and the pressure's own id.
                lista.AddItem(dataConn.Item("Pressione"), dataConn.Item("IdTraduzione"), dataConn.Item("IdPressione"), Nothing)
            Loop

            dataConn.Close()
            dataConn = Nothing

        Else

            'Ciclo su lista di nomi pressione presenti in tabella per ogni db
            Dim index_db_scan As Integer = 0
            ' Same scan as CaricaListaConnessioni: indexes increase until a database or its
            ' connection is missing.
            Dim lista_pressioni As Common.CUniList = Me.CaricaListaPressioni(index_db_scan)
            Do While (lista_pressioni Is Nothing) = False
                For ii As Integer = 0 To lista_pressioni.Count - 1
                    Dim item As Common.CUniListItem = lista_pressioni.Item(ii)
                    lista.AddItem(item.Text, item.ID, item.GUID, Nothing)
                Next

                index_db_scan += 1
                lista_pressioni = Me.CaricaListaPressioni(index_db_scan)
            Loop

        End If


        Return lista

    End Function

    ''' <summary>
    ''' Returns the IdPressione of the first Tbl_ConnectionsPressure row labelled pressione, or -1
    ''' when none matches.
    ''' </summary>
    Public Function GetIDPressione(ByVal index_db As Integer, ByVal pressione As String) As Integer Implements Common.IDriverConnessioni.GetIDPressione

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        ' In an Integer function Return Nothing yields 0. So a missing database gives 0, while an
        ' unknown label gives -1.
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_ConnectionsPressure WHERE Pressione='" & Replace(pressione, "'", "''") & "'")
        If dataConn.Read() Then
            ' Assigning to the function name and then returning it gives the id found.
            GetIDPressione = CInt(dataConn.Item("IdPressione"))
            dataConn.Close()
            Return GetIDPressione
        Else
            dataConn.Close()
            dataConn = Nothing
            ' -1 is the not-found value for an unknown pressure label.
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Returns the Pressione label for pressione_id in the given database, "" when the id is
    ''' absent, and Nothing when the database is missing.
    ''' </summary>
    Public Function GetPressioneByID(ByVal index_db As Integer, ByVal pressione_id As Integer) As String Implements Common.IDriverConnessioni.GetPressioneByID

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_ConnectionsPressure WHERE IdPressione=" & pressione_id & "")
        If dataConn.Read() Then
            GetPressioneByID = CStr(dataConn.Item("Pressione"))
            dataConn.Close()
            Return GetPressioneByID
        Else
            dataConn.Close()
            dataConn = Nothing
            ' An empty string marks an unknown id.
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Finds the first database containing pressione_id before reading its label. If none does, -1
    ''' is what is passed on.
    ''' </summary>
    Public Function GetPressioneByID(pressione_id As Integer) As String Implements Common.IDriverConnessioni.GetPressioneByID
        Dim index_db As Integer = GetIndexDB_ByID(eTipoOggetto.etoPressione, pressione_id)
        Return GetPressioneByID(index_db, pressione_id)
    End Function

    ''' <summary>
    ''' Returns the Conn_Type_GUID whose Descr equals the trimmed Tipologia, or "STANDARD" when no
    ''' database holds that description.
    ''' </summary>
    Public Function GetGUID_Tipologia(ByVal Tipologia As String) As String Implements Common.IDriverConnessioni.GetGUID_Tipologia

        ' Passing "Descr" as the search field makes the database scan match on the description
        ' instead of the GUID column.
        Dim index_db As Integer = GetIndexDB_ByGUID(eTipoOggetto.etoType, Trim(Tipologia), "Descr")
        ' An unknown description maps to the universal type, not to an error value.
        If index_db = -1 Then Return "STANDARD"

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connections_Type WHERE Descr='" & Replace(Trim(Tipologia), "'", "''") & "'")
        If dataConn.Read Then
            GetGUID_Tipologia = dataConn.Item("Conn_Type_GUID")
            dataConn.Close()
            Return GetGUID_Tipologia
        Else

            dataConn.Close()
            dataConn = Nothing

            ' Reached only if the row is not found again in the database the scan located. The
            ' Integer -1 becomes the string "-1" through the String return type.
            Return -1

        End If

    End Function

    ''' <summary>
    ''' Returns the Descr of a connection type GUID from the first database that has it, or "" when
    ''' none does.
    ''' </summary>
    Public Function GetTipologiaByGUID(ByVal Guid_type As String) As String Implements Common.IDriverConnessioni.GetTipologiaByGUID

        Dim index_db As Integer = GetIndexDB_ByGUID(eTipoOggetto.etoType, Guid_type, "")
        ' "" here matches the not-found result below, so callers see a single empty value for an
        ' unknown GUID.
        If index_db = -1 Then Return ""

        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connections_Type WHERE Conn_Type_GUID='" & Replace(Guid_type, "'", "''") & "'")
        If dataConn.Read Then
            GetTipologiaByGUID = dataConn.Item("Descr")
            dataConn.Close()
            Return GetTipologiaByGUID
        Else

            dataConn.Close()
            dataConn = Nothing

            Return ""

        End If

    End Function


    ''' <summary>
    ''' Scans databases from index 0 upward and returns the first index whose table has a row where
    ''' the key field, or campoRicerca when given, equals guid_oggetto. It returns -1 once TrovaDB
    ''' finds no database. Pressure objects are not searched here and give 0.
    ''' </summary>
    Private Function GetIndexDB_ByGUID(ByVal tipo_oggetto As eTipoOggetto, ByVal guid_oggetto As String, Optional ByVal campoRicerca As String = "") As Integer
        Dim index_db As Integer = 0
        Dim tabella As String, campoGUID As String

        Select Case tipo_oggetto
            Case eTipoOggetto.etoConnessione
                tabella = "Tbl_Connections" : campoGUID = "ConnectionUID"
            Case eTipoOggetto.etoType
                tabella = "Tbl_Connections_Type" : campoGUID = "Conn_Type_GUID"
            Case Else
                ' Object types without a GUID mapping return 0, the first database, without
                ' reading anything.
                Return 0
        End Select

        ' An override changes only the column searched, never the table.
        If campoRicerca <> "" Then
            campoGUID = campoRicerca
        End If

        If tabella <> "" Then
            'scansiono i db fino a trovare la connessione e setto l'indice corrispondente
            Dim db As CDatabaseMDB
            ' The loop has no exit condition of its own. It ends only by returning either a
            ' matching index or -1 at the first index without a database.
            While 1
                db = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

                ' A database without an open connection also ends the scan, so later databases are
                ' never searched.
                If db Is Nothing Then Return -1
                If db.Connessione Is Nothing Then Return -1

                'Effetuo ricerca del guid all'intenro della USR
                Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & tabella & " WHERE " & campoGUID & "='" & Replace(guid_oggetto, "'", "''") & "';")

                ' Only whether a row exists matters. The reader is closed before returning the
                ' current index.
                If dataConn.Read Then
                    dataConn.Close()
                    dataConn = Nothing
                    Return index_db
                End If
                dataConn.Close()
                dataConn = Nothing

                index_db += 1
            End While
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Same scan as GetIndexDB_ByGUID, but matching a numeric id column for connections or
    ''' pressures. Connection types give 0.
    ''' </summary>
    Private Function GetIndexDB_ByID(ByVal tipo_oggetto As eTipoOggetto, ByVal id_oggetto As Integer) As Integer
        Dim index_db As Integer = 0
        Dim tabella As String, campoID As String

        Select Case tipo_oggetto
            Case eTipoOggetto.etoConnessione
                tabella = "Tbl_Connections" : campoID = "IdConnessione"
            Case eTipoOggetto.etoPressione
                tabella = "Tbl_ConnectionsPressure" : campoID = "IdPressione"
            Case Else
                ' Types without an id mapping, such as etoType, return index 0 without querying.
                Return 0
        End Select

        If tabella <> "" Then
            'scansiono i db fino a trovare la connessione e setto l'indice corrispondente
            Dim db As CDatabaseMDB
            While 1
                db = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

                If db Is Nothing Then Return -1
                If db.Connessione Is Nothing Then Return -1

                'Effetuo ricerca del guid all'intenro della USR
                Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & tabella & " WHERE " & campoID & "=" & id_oggetto & ";")

                ' The first database containing the id wins, even if later databases reuse the
                ' same number.
                If dataConn.Read Then
                    dataConn.Close()
                    dataConn = Nothing
                    Return index_db
                End If
                dataConn.Close()
                dataConn = Nothing

                index_db += 1
            End While
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Returns the database's OleDb connection as Object, or Nothing when no database exists at
    ''' index_db.
    ''' </summary>
    Public Function GetConnection(index_db As Integer) As Object Implements Common.IDriverConnessioni.GetConnection
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

        If db Is Nothing Then Return Nothing

        ' The connection itself may also be Nothing. Callers get it as Object and must cast it to
        ' OleDbConnection.
        Return db.Connessione
    End Function

    ''' <summary>
    ''' Same (Text, Tag) table as CaricaListaConnessioni_DataTable but for plate connections: rows
    ''' of Tbl_Connections_PP as (NomeConnessione, IdConnessione), or, with idConnessione1, the
    ''' connections associated with that id.
    ''' </summary>
    Public Function CaricaListaConnessioni_DataTable_PP(ByVal index_db As Integer, Optional ByVal idConnessione1 As Integer = -1) As DataTable Implements Common.IDriverConnessioni.CaricaListaConnessioni_DataTable_PP

        Dim dt As New DataTable
        dt.Columns.Add("Text")
        dt.Columns.Add("Tag")

        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            Dim que = "SELECT * From  Tbl_Connections_PP ORDER BY OrderID"
            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)

            Do While dataConn.Read
                If idConnessione1 = -1 Then
                    dt.Rows.Add(dataConn.Item("NomeConnessione"), dataConn.Item("IdConnessione"))
                Else
                    ' The association table is rebuilt and replaces dt once per row of
                    ' Tbl_Connections_PP, so it is returned only when that table has rows.
                    dt = TrovaAssociazioniConnessione(db, idConnessione1)
                End If
            Loop

            dataConn.Close()
            dataConn = Nothing

        End If

        Return dt

    End Function
    ''' <summary>
    ''' Reads Tbl_Connections_PP in OrderID order into a (Text, Tag) table, switching to the
    ''' association list for idConnessione1 in the same way as CaricaListaConnessioni_DataTable_PP.
    ''' </summary>
    Public Function CaricaListaConnessioni_DataTable_PP_Telaio(ByVal index_db As Integer,
                                                               ByVal idPiastra As Integer,
                                                               ByVal idTelaio As Integer,
                                                               Optional ByVal idConnessione1 As Integer = -1) As DataTable Implements Common.IDriverConnessioni.CaricaListaConnessioni_DataTable_PP_Telaio

        Dim dt As New DataTable
        dt.Columns.Add("Text")
        dt.Columns.Add("Tag")

        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            Dim que = "SELECT * From  Tbl_Connections_PP ORDER BY OrderID"
            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)

            Do While dataConn.Read
                If idConnessione1 = -1 Then
                    dt.Rows.Add(dataConn.Item("NomeConnessione"), dataConn.Item("IdConnessione"))
                Else
                    dt = TrovaAssociazioniConnessione(db, idConnessione1)
                End If
            Loop

            dataConn.Close()
            dataConn = Nothing

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Returns every Tbl_Connections_PP row whose NomeConnessione equals connessione, as
    ''' (NomeConnessione, IdConnessione) items. It returns an empty list for index_db -1 and Nothing
    ''' when the database is missing.
    ''' </summary>
    Public Function CaricaConnessioneById(ByVal index_db As Integer, ByVal connessione As String) As Common.CUniList Implements Common.IDriverConnessioni.CaricaConnessioneById
        Dim lista As New Common.CUniList
        If index_db <> -1 Then

            Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.Connessioni, index_db, "")

            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            ' The lookup is by name, with apostrophes doubled for the SQL literal.
            Dim que = "SELECT * From  Tbl_Connections_PP WHERE NomeConnessione='" & Replace(connessione, "'", "''") & "';"
            Dim dataConn As OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, que)
            Do While dataConn.Read
                ' No GUID is stored, so these items carry only the text and the numeric id.
                lista.AddItem(dataConn.Item("NomeConnessione"), dataConn.Item("IdConnessione"), Nothing, Nothing)
            Loop
            dataConn.Close()
            dataConn = Nothing

        End If
        Return lista

    End Function

    ''' <summary>
    ''' Comparer for the SortedList in GeneraFileConnessioni, ordering connections by ascending
    ''' inner diameter in millimetres.
    ''' </summary>
    Private Class ConfrontaConnessioni
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Returns 1 when x has the larger inner diameter and -1 when it has the smaller one. Equal
        ''' diameters return 1 instead of 0, so the SortedList never sees two keys as duplicates.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim a As Common.CConnessione = CType(x, Common.CConnessione)
            Dim b As Common.CConnessione = CType(y, Common.CConnessione)

            If a.DiametroInterno.ValD("mm") > b.DiametroInterno.ValD("mm") Then
                Return 1
            ElseIf a.DiametroInterno.ValD("mm") < b.DiametroInterno.ValD("mm") Then
                Return -1
            ElseIf a.DiametroInterno.ValD("mm") = b.DiametroInterno.ValD("mm") Then
                ' Treating equal diameters as "greater" is what allows several connections of the
                ' same size to be added to the SortedList.
                Return 1
            End If

        End Function
    End Class

End Class
