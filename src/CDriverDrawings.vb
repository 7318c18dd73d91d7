' Reads and writes the drawing-related tables of one project database: the variable list,
' dimension sets in Tbl_Quote, drawing records in Tbl_Disegni, and the association tables that
' link models and geometry elements to drawings and dimension sets. Every public member first
' resolves its database through TrovaDB, using the fixed category and the connection string kept
' from the constructor. It stops early when either the database or its connection is missing. The
' class never opens or closes that connection itself. Reads go through UtilityDB readers or filled
' tables. The bulk saves delete the matching rows and reinsert the caller's rows inside one
' transaction.
Imports System.Data.OleDb


'''<summary>
'''Gestisce tutto ciò che riguarda le quote
'''</summary>
Public Class CDriverDrawings : Implements Common.IDriverDrawings


    '****  DICHIARAZIONI VARIABILI, COSTANTI E STRUTTURE UTENTE  ****

    '*** VARIABILI ***
    'variabili di comodo
    Private in_conn As String 'stringa di connessione al database del progetto corrente
    ''' <summary>
    ''' Category handed to every TrovaDB call, so all methods here work on the Drawings database at
    ''' the given index; being Friend, other code in the assembly can redirect the whole class to
    ''' another category.
    ''' </summary>
    Friend c_CategoriaDB As Common.Tipi.CategorieDiDatabase = Common.Tipi.CategorieDiDatabase.Drawings


    '****  METODI CLASSE ****
    '**********************************************    
    'costruttore
    Public Sub New(ByVal MyInnConn As String)
        ' Only the connection string is stored; no database is looked up or opened until a method
        ' runs.
        in_conn = MyInnConn
    End Sub


    '*** FUNZIONI ***


    '**********************************************
    Public Function CaricaListaVariabili(ByVal index_db As Integer, Optional ByVal Modalita As Integer = -1) As Common.CUniList Implements Common.IDriverDrawings.CaricaListaVariabili
        ' Returns Nothing rather than an empty list when the database or its connection is absent,
        ' so callers must check for Nothing.
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return Nothing
        End If

        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        'carico le quote
        Dim datRd As OleDb.OleDbDataReader
        ' A Modalita of -1 (the default) means no filter; any other value restricts the rows to
        ' that mode, concatenated as a number into the SQL.
        If Not Modalita = -1 Then
            datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_Variabili WHERE Modalita = " & Modalita & " ORDER BY IdDimensione")
        Else
            datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_Variabili ORDER BY IdDimensione")
        End If

        Dim lst As New Common.CUniList

        ' Each row becomes one list item built from IdTraduzione, IdDimensione, Variabile and
        ' Dimensione in that order, and the items keep the IdDimensione ordering from the query.
        While datRd.Read
            lst.AddItem(datRd("IdTraduzione"), datRd("IdDimensione"), datRd("Variabile"), datRd("Dimensione"))
        End While
        datRd.Close()
        datRd = Nothing

        Return lst

    End Function


    '**********************************************
    '*** FUNZIONE DI CONTROLLO DEL DATABASE ***
    '*********************************************
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements Common.IDriverDrawings.ControllaDatabase
        ' Returns True once the association table has been checked or created; False only when the
        ' database or its connection cannot be found.
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return False
        End If

        If db.Connessione Is Nothing Then
            Return False
        End If

        ' Must run before the Get/Salva/Rimuovi association methods, which query
        ' Tbl_Associazioni_Disegni_Elementi directly and assume it exists.
        ControllaCreaTabellaAssociazioniDisegni(db.Connessione)

        Return True
    End Function

    
    Private Sub ControllaCreaTabellaAssociazioniDisegni(ByRef cn As OleDbConnection)

        ' The table is created only when absent, so calling this on every check leaves existing
        ' data untouched.
        If UtilityDB.ControllaEsistanzaTabella("Tbl_Associazioni_Disegni_Elementi", cn) = False Then

            Dim sSql As String
            ' ID is the primary key; SalvaAssociazioneModelloDisegno fills it via UtilityDB.NewId,
            ' since the column is a plain INT with no automatic numbering.
            sSql = "CREATE TABLE Tbl_Associazioni_Disegni_Elementi ("
            sSql = sSql & " ID INT,"
            sSql = sSql & " ElementGeometryGUID CHAR,"
            sSql = sSql & " Disegno CHAR,"
            sSql = sSql & " PRIMARY KEY (ID));"

            If Not sSql = "" Then
                Dim cm As OleDbCommand = New OleDbCommand(sSql, cn)
                Try
                    ' Any error from the CREATE is swallowed, so ControllaDatabase reports True
                    ' even if the table could not be made.
                    cm.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub


    '*********************************************
    Friend Function GetVariabile(ByVal index_db As Integer, ByVal IdDimensione As Integer) As String
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return False
        End If

        If db.Connessione Is Nothing Then
            Return False
        End If

        Dim datRd As OleDb.OleDbDataReader
        ' Only the first row for the given IdDimensione is read; the value is returned via
        ' ToString, so a null Variabile comes back as an empty string, while no row at all yields
        ' Nothing.
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_Variabili WHERE IdDimensione = " & IdDimensione)
        If datRd.Read Then
            GetVariabile = datRd("Variabile").ToString
            datRd.Close()
            Return GetVariabile
        End If
        datRd.Close()

        Return Nothing
    End Function

    ''' <summary>
    ''' Return contract: "-1" (the Integer converted to String) when the database or connection is
    ''' missing, "" when no association row matches, otherwise the stored IDSetQuote as text.
    ''' </summary>
    Public Function GetIDSetQuote(ByVal index_db As Integer, ByVal idTipologia As Integer, ByVal guidSerie As String, ByVal guidModello As String) As String Implements Common.IDriverDrawings.GetIDSetQuote
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return -1
        End If

        If db.Connessione Is Nothing Then
            Return -1
        End If

        Dim datRd As OleDb.OleDbDataReader
        ' Each GUID has its single quotes doubled so the value stays inside its SQL literal, e.g.
        ' A'B becomes 'A''B'; the tipologia is an Integer and is concatenated bare.
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_AssociazioneQuoteDisegniModelli WHERE IDTipologiaScambiatore = " & idTipologia & " AND GUIDSerie='" & Replace(guidSerie, "'", "''") & "' AND GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'")
        If Not datRd Is Nothing Then
            If datRd.Read Then
                ' Concatenating with "" turns a DBNull IDSetQuote into "" instead of throwing, so
                ' a row with an empty set also reads as no set.
                GetIDSetQuote = datRd("IDSetQuote") & ""
                datRd.Close()
                Return GetIDSetQuote
            End If
            datRd.Close()
            datRd = Nothing
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Same lookup as GetIDSetQuote but keyed on the model GUID alone; if several series or
    ''' tipologie share that model, whichever row the reader returns first wins.
    ''' </summary>
    Public Function GetIDSetQuote_NoSerie(ByVal index_db As Integer, ByVal guidModello As String) As String Implements Common.IDriverDrawings.GetIDSetQuote_NoSerie
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return -1
        End If

        If db.Connessione Is Nothing Then
            Return -1
        End If

        Dim datRd As OleDb.OleDbDataReader
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_AssociazioneQuoteDisegniModelli WHERE GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'")
        If Not datRd Is Nothing Then
            If datRd.Read Then
                GetIDSetQuote_NoSerie = datRd("IDSetQuote") & ""
                datRd.Close()
                Return GetIDSetQuote_NoSerie
            End If
            datRd.Close()
            datRd = Nothing
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Returns every Tbl_Quote row of one dimension set; an unknown code gives a table with the
    ''' columns but no rows.
    ''' </summary>
    Public Function GetDatatableSetQuote(ByVal index_db As Integer, ByVal codiceSet As String) As DataTable Implements Common.IDriverDrawings.GetDatatableSetQuote
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return Nothing
        End If

        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        'aggiunta metodo veloce (26-02-2011)
        Return UtilityDB.GetFilledTable("SELECT * FROM Tbl_Quote WHERE CodiceSet = '" & Replace(codiceSet, "'", "''") & "'", db.Connessione)

    End Function

    ''' <summary>
    ''' Returns -1 when the database is missing, no row matches, or the first matching row has no
    ''' numeric IDDisegno; later matching rows are never examined.
    ''' </summary>
    Public Function GetIDDisegno(ByVal index_db As Integer, ByVal idTipologia As Integer, ByVal guidSerie As String, ByVal guidModello As String) As Integer Implements Common.IDriverDrawings.GetIDDisegno
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return -1
        End If

        If db.Connessione Is Nothing Then
            Return -1
        End If

        Dim datRd As OleDb.OleDbDataReader
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_AssociazioneQuoteDisegniModelli WHERE IDTipologiaScambiatore = " & idTipologia & " AND GUIDSerie='" & Replace(guidSerie, "'", "''") & "' AND GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'")
        If Not datRd Is Nothing Then
            If datRd.Read Then
                ' Appending "" makes a DBNull read as "", which IsNumeric rejects, so CInt is
                ' never reached with a null value.
                If IsNumeric(datRd("IDDisegno") & "") Then
                    GetIDDisegno = CInt(datRd("IDDisegno"))
                    datRd.Close()
                    Return GetIDDisegno
                End If
            End If
            datRd.Close()
            datRd = Nothing
        End If

        Return -1

    End Function
    ''' <summary>
    ''' Model-only variant of GetIDDisegno, with the same first-row and -1 rules.
    ''' </summary>
    Public Function GetIDDisegno_NoSerie(ByVal index_db As Integer, ByVal guidModello As String) As Integer Implements Common.IDriverDrawings.GetIDDisegno_NoSerie
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return -1
        End If

        If db.Connessione Is Nothing Then
            Return -1
        End If

        Dim datRd As OleDb.OleDbDataReader
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_AssociazioneQuoteDisegniModelli WHERE GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'")
        If Not datRd Is Nothing Then
            If datRd.Read Then
                If IsNumeric(datRd("IDDisegno") & "") Then
                    GetIDDisegno_NoSerie = CInt(datRd("IDDisegno"))
                    datRd.Close()
                    Return GetIDDisegno_NoSerie
                End If
            End If
            datRd.Close()
            datRd = Nothing
        End If

        Return -1

    End Function

    Public Function GetDatatableDisegni(ByVal index_db As Integer) As DataTable Implements Common.IDriverDrawings.GetDatatableDisegni
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return Nothing
        End If

        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        'aggiunta metodo veloce (26-02-2011)
        Return UtilityDB.GetFilledTable("SELECT * FROM Tbl_Disegni", db.Connessione)

    End Function

    ''' <summary>
    ''' GROUP BY collapses Tbl_Quote to one row per distinct CodiceSet, sorted, e.g. rows with codes
    ''' B, A, A give two rows A and B.
    ''' </summary>
    Public Function GetDatatableListaSetQuote(ByVal index_db As Integer) As DataTable Implements Common.IDriverDrawings.GetDatatableListaSetQuote
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return Nothing
        End If

        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        'aggiunta metodo veloce (26-02-2011)
        Return UtilityDB.GetFilledTable("SELECT CodiceSet FROM Tbl_Quote GROUP BY CodiceSet ORDER BY CodiceSet", db.Connessione)

    End Function

    ''' <summary>
    ''' Returns the stored PathDisegno, or "-1" (Integer converted to String) when the database, the
    ''' drawing row or a non-empty path is missing.
    ''' </summary>
    Public Function GetNomeFileDisegno(ByVal index_db As Integer, ByVal idDisegno As Integer) As String Implements Common.IDriverDrawings.GetNomeFileDisegno
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return -1
        End If

        If db.Connessione Is Nothing Then
            Return -1
        End If

        Dim datRd As OleDb.OleDbDataReader
        datRd = UtilityDB.OpenDataReader(db.Connessione, "SELECT * FROM Tbl_Disegni WHERE IDDisegno = " & idDisegno)
        If Not datRd Is Nothing Then
            If datRd.Read Then
                ' Both DBNull and an empty path compare equal to "" after concatenation, so either
                ' falls through to the -1 result.
                If datRd("PathDisegno") & "" <> "" Then
                    GetNomeFileDisegno = CStr(datRd("PathDisegno"))
                    datRd.Close()
                    Return GetNomeFileDisegno
                End If
            End If
            datRd.Close()
            datRd = Nothing
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Replaces the whole Tbl_Disegni table with the rows of dt; every column of dt must exist in
    ''' the table under the same name, otherwise the column assignment throws and the transaction is
    ''' rolled back.
    ''' </summary>
    Public Sub SalvaDatatableDisegni(ByVal index_db As Integer, dt As DataTable) Implements Common.IDriverDrawings.SalvaDatatableDisegni
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_Disegni" 'recupera il nome della tabella da passare

        '‘‘ CANCELLA LA TABELLA ‘‘‘'

        ' The delete and the insert run in one transaction: if the insert fails, the deleted rows
        ' come back.
        Dim tr = db.Connessione.BeginTransaction()
        ' BeginTransaction above sits outside the Try, so if it fails nothing has been deleted and
        ' the exception reaches the caller directly.
        Try
            Dim cm As New OleDbCommand
            ' Unfiltered delete: all existing drawings are removed before the caller's rows are
            ' written back.
            cm.CommandText = "DELETE * FROM " & sNomeTabella
            cm.Connection = db.Connessione
            cm.Transaction = tr
            cm.ExecuteNonQuery()
            cm.Dispose()

            '‘‘ RIEMPIE LA TABELLA ‘‘‘'

            'RIEMPIE LA TABELLA TEMPORANEA CON I VALORI ATTUALI
            Dim da As New OleDbDataAdapter("SELECT * From " & sNomeTabella, db.Connessione)
            ' A command on a connection with a pending transaction must carry that transaction, or
            ' OleDb refuses to execute it.
            da.SelectCommand.Transaction = tr
            Dim ds As New DataSet()
            ' Run after the delete inside the same transaction, this Fill returns no rows and only
            ' supplies the table schema the new rows are added to.
            da.Fill(ds, sNomeTabella)

            Dim dtKeys As DataTable = ds.Tables(sNomeTabella)
            Dim rwKey As DataRow

            ' Example: dt with 3 rows adds 3 rows in Added state here, so Update later issues
            ' exactly 3 INSERTs; an empty dt leaves the table empty.
            For o As Integer = 0 To dt.Rows.Count - 1 '' CICLA TUTTI I RECORD
                rwKey = dtKeys.Rows.Add()
                For i As Integer = 0 To dt.Columns.Count - 1
                    ' Columns are matched by name, so dt may order them differently; table columns
                    ' missing from dt are left unset in the new row.
                    rwKey(dt.Columns(i).ColumnName) = dt.Rows(o)(dt.Columns(i).ColumnName)
                Next
            Next

            ' The builder is never used directly, but creating it attaches it to the adapter,
            ' which then derives the INSERT command from the select text when Update runs.
            Dim cb As New OleDbCommandBuilder(da)
            da.Update(ds, sNomeTabella)
            ' Commit only after every row is inserted; until then the delete is not visible as
            ' final.
            tr.Commit()

            da = Nothing
            ds = Nothing
        Catch
            ' Rolling back restores the deleted rows, and the rethrow hands the original error to
            ' the caller.
            tr.Rollback()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the rows of one dimension set only; other sets in Tbl_Quote are left untouched.
    ''' </summary>
    Public Sub SalvaDatatableSetQuote(ByVal index_db As Integer, dt As DataTable, ByVal codice As String) Implements Common.IDriverDrawings.SalvaDatatableSetQuote
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_Quote" 'recupera il nome della tabella da passare

        '‘‘ CANCELLA LA TABELLA ‘‘‘'

        ' The delete and the insert run in one transaction: if the insert fails, the deleted rows
        ' come back.
        Dim tr = db.Connessione.BeginTransaction()
        Try
            Dim cm As New OleDbCommand
            ' Only rows whose CodiceSet equals codice are deleted, but the reinserted rows take
            ' CodiceSet from dt, not from codice, so dt must already carry the right code.
            cm.CommandText = "DELETE * FROM " & sNomeTabella & " WHERE CodiceSet='" & Replace(codice, "'", "''") & "'"
            cm.Connection = db.Connessione
            cm.Transaction = tr
            cm.ExecuteNonQuery()
            cm.Dispose()

            '‘‘ RIEMPIE LA TABELLA ‘‘‘'

            'RIEMPIE LA TABELLA TEMPORANEA CON I VALORI ATTUALI
            Dim da As New OleDbDataAdapter("SELECT * From " & sNomeTabella & " WHERE CodiceSet='" & Replace(codice, "'", "''") & "'", db.Connessione)
            da.SelectCommand.Transaction = tr
            Dim ds As New DataSet()
            da.Fill(ds, sNomeTabella)

            Dim dtKeys As DataTable = ds.Tables(sNomeTabella)
            Dim rwKey As DataRow

            For o As Integer = 0 To dt.Rows.Count - 1 '' CICLA TUTTI I RECORD
                rwKey = dtKeys.Rows.Add()
                For i As Integer = 0 To dt.Columns.Count - 1
                    rwKey(dt.Columns(i).ColumnName) = dt.Rows(o)(dt.Columns(i).ColumnName)
                Next
            Next

            ' Rows added under this filtered select are inserted into Tbl_Quote as a whole; the
            ' WHERE clause limits what Fill read, not what Update may write.
            Dim cb As New OleDbCommandBuilder(da)
            da.Update(ds, sNomeTabella)
            tr.Commit()

            da = Nothing
            ds = Nothing
        Catch
            tr.Rollback()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty DataTable rather than Nothing when the database is missing, so callers can
    ''' loop over the rows without a null check.
    ''' </summary>
    Public Function GetAssociazioni_ByDisegno(ByVal index_db As Integer, ByVal Disegno As String) As DataTable Implements Common.IDriverDrawings.GetAssociazioni_ByDisegno
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return New DataTable
        End If

        If db.Connessione Is Nothing Then
            Return New DataTable
        End If

        Return UtilityDB.GetFilledTable("Select * FROM Tbl_Associazioni_Disegni_Elementi WHERE Disegno='" & Replace(Disegno, "'", "''") & "'", db.Connessione)

    End Function
    ''' <summary>
    ''' Same contract as the lookup by drawing, filtered on the element GUID instead.
    ''' </summary>
    Public Function GetAssociazioni_ByElemento(ByVal index_db As Integer, ByVal GUID_Elemento As String) As DataTable Implements Common.IDriverDrawings.GetAssociazioni_ByElemento
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then
            Return New DataTable
        End If

        If db.Connessione Is Nothing Then
            Return New DataTable
        End If

        Return UtilityDB.GetFilledTable("Select * FROM Tbl_Associazioni_Disegni_Elementi WHERE ElementGeometryGUID='" & Replace(GUID_Elemento, "'", "''") & "'", db.Connessione)

    End Function

    ''' <summary>
    ''' Deletes every row matching both the element and the drawing, so a pair stored more than once
    ''' is removed completely; a pair that is not stored is a no-op.
    ''' </summary>
    Public Sub RimuoviAssociazioneModelloDisegno(ByVal index_db As Integer, ByVal GUID_Elemento As String, ByVal Disegno As String) Implements Common.IDriverDrawings.RimuoviAssociazioneModelloDisegno
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_Associazioni_Disegni_Elementi" 'recupera il nome della tabella da passare

        '‘‘ CANCELLA LA TABELLA ‘‘‘'

        Dim cm As New OleDbCommand
        cm.CommandText = "DELETE * FROM " & sNomeTabella & " WHERE ElementGeometryGUID='" & Replace(GUID_Elemento, "'", "''") & "' AND Disegno='" & Replace(Disegno, "'", "''") & "';"
        cm.Connection = db.Connessione
        cm.ExecuteNonQuery()
        cm.Dispose()

    End Sub

    ''' <summary>
    ''' Adds one element–drawing link without checking for an existing identical pair, so repeated
    ''' calls store duplicates; there is no transaction here.
    ''' </summary>
    Public Sub SalvaAssociazioneModelloDisegno(ByVal index_db As Integer, ByVal GUID_Elemento As String, ByVal Disegno As String) Implements Common.IDriverDrawings.SalvaAssociazioneModelloDisegno
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_Associazioni_Disegni_Elementi" 'recupera il nome della tabella da passare

        '‘‘ RIEMPIE LA TABELLA ‘‘‘'

        'RIEMPIE LA TABELLA TEMPORANEA CON I VALORI ATTUALI
        Dim da As New OleDbDataAdapter("SELECT * From " & sNomeTabella & " WHERE ElementGeometryGUID='" & Replace(GUID_Elemento, "'", "''") & "';", db.Connessione)
        Dim ds As New DataSet()
        ' The element's existing links are loaded but stay Unchanged, so Update writes only the
        ' single row added below.
        da.Fill(ds, sNomeTabella)

        Dim dtKeys As DataTable = ds.Tables(sNomeTabella)
        Dim rwKey As DataRow
        rwKey = dtKeys.Rows.Add()


        ' NewId is taken from the connection at this moment, so two callers saving at once could
        ' obtain the same ID before either row is written.
        rwKey("ID") = UtilityDB.NewId(db.Connessione, sNomeTabella, "ID")

        rwKey("ElementGeometryGUID") = GUID_Elemento
        rwKey("Disegno") = Disegno

        Dim cb As New OleDbCommandBuilder(da)
        ' With the builder attached, Update turns the one Added row into a single INSERT; a
        ' failure leaves nothing written.
        da.Update(ds, sNomeTabella)

        da = Nothing
        ds = Nothing
    End Sub

    
    ''' <summary>
    ''' Replaces the association rows for one tipologia, series and model triple using the rows of
    ''' dt; columns are copied by name as in SalvaDatatableDisegni.
    ''' </summary>
    Public Sub SalvaAssociazioneModelloDisegnoQuote(ByVal index_db As Integer, ByVal dt As DataTable, ByVal idTipologia As Integer, ByVal guidSerie As String, ByVal guidModello As String)
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_AssociazioneQuoteDisegniModelli" 'recupera il nome della tabella da passare

        '‘‘ CANCELLA LA TABELLA ‘‘‘'

        ' The delete and the insert run in one transaction: if the insert fails, the deleted rows
        ' come back.
        Dim tr = db.Connessione.BeginTransaction()
        Try
            Dim cm As New OleDbCommand
            ' The delete and the later select use the same three conditions, so only this triple's
            ' rows are replaced; dt's own key values are written as given and are not forced to
            ' match.
            cm.CommandText = "DELETE * FROM " & sNomeTabella & " WHERE IDTipologiaScambiatore=" & idTipologia & " AND GUIDSerie='" & Replace(guidSerie, "'", "''") & "' AND GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'"
            cm.Connection = db.Connessione
            cm.Transaction = tr
            cm.ExecuteNonQuery()
            cm.Dispose()

            '‘‘ RIEMPIE LA TABELLA ‘‘‘'

            'RIEMPIE LA TABELLA TEMPORANEA CON I VALORI ATTUALI
            Dim da As New OleDbDataAdapter("SELECT * From " & sNomeTabella & " WHERE IDTipologiaScambiatore=" & idTipologia & " AND GUIDSerie='" & Replace(guidSerie, "'", "''") & "' AND GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'", db.Connessione)
            da.SelectCommand.Transaction = tr
            Dim ds As New DataSet()
            da.Fill(ds, sNomeTabella)

            Dim dtKeys As DataTable = ds.Tables(sNomeTabella)
            Dim rwKey As DataRow

            ' Each dt row becomes a new Added row; zero rows in dt simply removes the triple's
            ' associations.
            For o As Integer = 0 To dt.Rows.Count - 1 '' CICLA TUTTI I RECORD
                rwKey = dtKeys.Rows.Add()
                For i As Integer = 0 To dt.Columns.Count - 1
                    rwKey(dt.Columns(i).ColumnName) = dt.Rows(o)(dt.Columns(i).ColumnName)
                Next
            Next

            Dim cb As New OleDbCommandBuilder(da)
            da.Update(ds, sNomeTabella)
            tr.Commit()

            da = Nothing
            ds = Nothing
        Catch
            tr.Rollback()
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Model-only variant of the triple save; it deletes every association of the model regardless
    ''' of series or tipologia before reinserting dt.
    ''' </summary>
    Public Sub SalvaAssociazioneModelloDisegnoQuote_NoSerie(ByVal index_db As Integer, ByVal dt As DataTable, ByVal guidModello As String)
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, in_conn)
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sNomeTabella As String = "Tbl_AssociazioneQuoteDisegniModelli" 'recupera il nome della tabella da passare

        '‘‘ CANCELLA LA TABELLA ‘‘‘'

        ' The delete and the insert run in one transaction: if the insert fails, the deleted rows
        ' come back.
        Dim tr = db.Connessione.BeginTransaction()
        Try
            Dim cm As New OleDbCommand
            ' This broader delete also removes rows that GetIDSetQuote and GetIDDisegno would have
            ' found for other series of the same model.
            cm.CommandText = "DELETE * FROM " & sNomeTabella & " WHERE GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'"
            cm.Connection = db.Connessione
            cm.Transaction = tr
            cm.ExecuteNonQuery()
            cm.Dispose()

            '‘‘ RIEMPIE LA TABELLA ‘‘‘'

            'RIEMPIE LA TABELLA TEMPORANEA CON I VALORI ATTUALI
            Dim da As New OleDbDataAdapter("SELECT * From " & sNomeTabella & " WHERE GUIDScambiatore='" & Replace(guidModello, "'", "''") & "'", db.Connessione)
            da.SelectCommand.Transaction = tr
            Dim ds As New DataSet()
            da.Fill(ds, sNomeTabella)

            Dim dtKeys As DataTable = ds.Tables(sNomeTabella)
            Dim rwKey As DataRow

            For o As Integer = 0 To dt.Rows.Count - 1 '' CICLA TUTTI I RECORD
                rwKey = dtKeys.Rows.Add()
                For i As Integer = 0 To dt.Columns.Count - 1
                    rwKey(dt.Columns(i).ColumnName) = dt.Rows(o)(dt.Columns(i).ColumnName)
                Next
            Next

            Dim cb As New OleDbCommandBuilder(da)
            da.Update(ds, sNomeTabella)
            tr.Commit()

            da = Nothing
            ds = Nothing
        Catch
            tr.Rollback()
            Throw
        End Try

    End Sub


End Class
