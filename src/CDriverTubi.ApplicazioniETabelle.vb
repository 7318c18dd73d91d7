Imports Common
Imports Common.Tipi
Imports System.Data.OleDb
Imports Utility

Partial Public Class CDriverTubi

    ''' <summary>
    ''' Like GetIndexdb_byGUID, this returns the first database holding a row for this tube,
    ''' application, mode and calculation index, or -1.
    ''' </summary>
    Private Function GetIndexdb_byGUID_IdApp_IdModo_IndiceCalcolo(tube_guid As String, id_app As Integer, id_modo As Integer, indice_calcolo As Integer) As Integer
        ' The search starts at database 0 and moves up one index per pass. For example, if the row
        ' exists only in database 2, databases 0 and 1 read nothing and 2 is returned.
        Dim mIndexDB As Integer = 0
        Dim mTab As String = "Tbl_Applicazioni_Modalita_Tubo"

        If mTab = "" Then Return -1

        While (True)
            ' The loop ends at the first index TrovaDB cannot resolve, so a database numbered
            ' after such a gap is never tried.
            Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, mIndexDB, "")
            If mDB Is Nothing Then Return -1
            ' A database without a connection ends the whole search with -1; it is not skipped in
            ' favour of later ones.
            If mDB.Connessione Is Nothing Then Return -1

            ' Start the Data Reader
            Dim mRS As OleDbDataReader = ApriDataReader(mDB.Connessione, "SELECT * From  " & mTab & " WHERE GUIDTubo=? AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo & " AND IdIndiceCalcolo=" & indice_calcolo & ";", tube_guid)
            ' Only the presence of a row matters here; none of its columns are read, and the
            ' reader is closed before the index is returned.
            If mRS.Read = True Then
                mRS.Close()
                Return mIndexDB
            Else
                mRS.Close()
                mRS = Nothing
            End If
            ' Reached only when this database had no matching row, so the next index is tried on
            ' the following pass.
            mIndexDB += 1
        End While
    End Function

#Region "IDRIVER"

    ''' <summary>
    ''' This returns MultiCalc from the first matching row, or False when there is no row or no
    ''' database.
    ''' </summary>
    Public Function CaricaMultiCalcState(index_db As Integer, tube_guid As String, id_app As Integer, id_modo As Integer) As Boolean
        Dim mDB As CDatabaseMDB
        ' index_db is used as given. Unlike CaricaParametriTuboFile, -1 is not resolved by a
        ' search here.
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then
            ' This table and its GUIDTube column differ from the
            ' Tbl_Applicazioni_Modalita_Tubo/GUIDTubo pair used elsewhere in this class.
            ' SalvaMultiCalcState runs the same WHERE clause, so the two queries must be kept in
            ' step.
            Dim mRS As OleDbDataReader = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Applications_Comp WHERE GUIDTube=? AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo, tube_guid)
            If mRS.Read Then
                ' Assigning to the function name sets the return value. The field is converted
                ' implicitly to Boolean, so the Access value -1 gives True and 0 gives False.
                CaricaMultiCalcState = mRS.Item("MultiCalc")
                mRS.Close()
                Return CaricaMultiCalcState
            Else
                mRS.Close()
                mRS = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' This updates only an existing row and never creates one. It stores -1 or 0.
    ''' </summary>
    Public Sub SalvaMultiCalcState(ByVal index_db As Integer, ByVal tube_guid As String, ByVal id_app As Integer, ByVal id_modo As Integer, b_multicalc As Boolean)
        Dim mDB As CDatabaseMDB
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then

            ' The update works on a disconnected copy. It fills a DataSet, edits the row in
            ' memory, then pushes the change back with Update.
            Dim mDS As New DataSet
            Dim mAdp As OleDb.OleDbDataAdapter
            Dim mRow As DataRow
            Dim mTab As DataTable

            mAdp = New OleDb.OleDbDataAdapter("SELECT * FROM Tbl_Applications_Comp WHERE GUIDTube=? AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo, mDB.Connessione)
            ' OleDb binds parameters by position, not by name, so this value fills the single ? in
            ' the SELECT. A Nothing GUID is sent as an empty string instead of a missing value.
            mAdp.SelectCommand.Parameters.AddWithValue("@GUIDTube", If(tube_guid, ""))
            mAdp.Fill(mDS, "Tbl_Applications_Comp")
            mTab = mDS.Tables("Tbl_Applications_Comp")

            If mTab.Rows.Count > 0 Then
                ' If several rows match, only the first one is changed.
                mRow = mTab.Rows(0)
                ' IIf returns Object; -1 is the value Access stores for True, which
                ' CaricaMultiCalcState converts back to True.
                mRow.Item("MultiCalc") = IIf(b_multicalc, -1, 0)

                ' The builder is never referenced again, but creating it attaches generated UPDATE
                ' commands to mAdp. Update needs those commands and a primary key on the table.
                Dim mCom As New OleDb.OleDbCommandBuilder(mAdp)
                mAdp.Update(mDS, "Tbl_Applications_Comp")
            End If
        End If
    End Sub
#End Region

#Region "Tubo File"

    ''' <summary>
    ''' This returns the first loadable file. With b_search_single_file False only indice_calcolo is
    ''' considered; with True any calculation index of this application and mode is tried. Rows with
    ''' no filename or a missing file are skipped, and Nothing is returned if none loads.
    ''' </summary>
    Public Function CaricaParametriTuboFile(ByVal index_db As Integer, ByVal tube_guid As String, ByVal id_app As Integer, ByVal id_modo As Integer, ByVal indice_calcolo As Integer, Optional ByVal b_search_single_file As Boolean = False) As CTuboFile
        ' The search also filters on indice_calcolo, even when b_search_single_file is True. In
        ' that case a database is picked only if it holds this exact index, although any index may
        ' then be loaded from it.
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID_IdApp_IdModo_IndiceCalcolo(tube_guid, id_app, id_modo, indice_calcolo)
        End If

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then
            Dim mRS As OleDbDataReader
            Dim mTuboFile As CTuboFile

            If b_search_single_file = False Then
                ' The two queries differ only in the IdIndiceCalcolo filter. Neither has an ORDER
                ' BY, so the order in which rows are tried is whatever the database returns.
                mRS = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Applicazioni_Modalita_Tubo WHERE GUIDTubo=? AND IdIndiceCalcolo=" & indice_calcolo & " AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo, tube_guid)
            Else
                mRS = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Applicazioni_Modalita_Tubo WHERE GUIDTubo=? AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo, tube_guid)
            End If

            While mRS.Read
                ' Concatenating "" turns a DBNull Filename into an empty string, so null and empty
                ' filenames are both skipped.
                If mRS.Item("Filename") & "" <> "" Then
                    ' Application and mode come from the row; the WHERE clause already forces them
                    ' to equal id_app and id_modo.
                    mTuboFile = CaricaTuboFile(mRS.Item("IdApplicazione"), mRS.Item("IdModalita"), mRS.Item("Filename"))
                Else
                    mTuboFile = Nothing
                End If
                ' The first row whose file exists and parses wins. For example, with rows for
                ' indexes 3 and 5 where file 3 is missing, the file of index 5 is returned.
                If mTuboFile IsNot Nothing Then
                    mRS.Close()
                    Return mTuboFile
                End If
            End While
            mRS.Close()
            mRS = Nothing
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' This lists the calculation indexes stored for the tube, application and mode, or returns
    ''' Nothing without a database.
    ''' </summary>
    Public Function CaricaListaTuboFile(ByVal index_db As Integer, ByVal tube_guid As String, ByVal id_app As Integer, ByVal id_modo As Integer) As List(Of Integer)
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then
            Dim mRS As OleDbDataReader
            ' The list exists only once a connection is found. An empty list therefore means no
            ' rows, while Nothing means no database.
            Dim mList As New List(Of Integer)

            mRS = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Applicazioni_Modalita_Tubo WHERE GUIDTubo=? AND IdApplicazione=" & id_app & " AND IdModalita=" & id_modo, tube_guid)
            While mRS.Read
                ' Each matching row adds its index, so duplicated rows give duplicated entries.
                ' The order is unsorted.
                mList.Add(mRS.Item("IdIndiceCalcolo"))
            End While
            mRS.Close()
            Return mList
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' With b_multicalc False, every row for this tube, application and mode is deleted first, so
    ''' only the saved calculation index remains. With True, other indexes are kept, and only the
    ''' row for IndiceCalcolo(0) is inserted or updated. IndiceCalcolo(1) is stored only in the
    ''' file, which SalvaTuboFile writes.
    ''' </summary>
    Public Sub SalvaParametriTuboFile(ByVal index_db As Integer, ByRef guid_tubo As String, ByVal b_multicalc As Boolean, ByVal tubofile As CTuboFile)
        ' Unlike CaricaParametriTuboFile, index_db = -1 is not resolved to a database here.
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then
            Dim mDS As DataSet
            Dim mTab As DataTable
            Dim mRow As DataRow

            ' Example: with stored indexes 1, 2 and 3 and IndiceCalcolo(0) = 2, False leaves a
            ' single row for 2. True keeps 1, 2 and 3 and updates the row for 2.
            If b_multicalc = False Then
                Dim CmdTxt As String = "DELETE From Tbl_Applicazioni_Modalita_Tubo WHERE [GUIDTubo] = ? AND IdApplicazione=" & tubofile.IdApplicazione & " AND IdModalita=" & tubofile.IdModalita
                Dim Cmd As New OleDbCommand(CmdTxt, mDB.Connessione)
                ' guid_tubo is passed ByRef but is only read in this method.
                Cmd.Parameters.AddWithValue("@GUIDTubo", If(guid_tubo, ""))
                Cmd.ExecuteNonQuery()
            End If

            mDS = New DataSet
            ' The SELECT narrows to the single key (GUID, application, mode, index). Fill then
            ' yields either zero rows or the row to update.
            Dim mAdp As New OleDbDataAdapter("SELECT * FROM Tbl_Applicazioni_Modalita_Tubo WHERE GUIDTubo=?  AND IdApplicazione=" & tubofile.IdApplicazione & " AND IdModalita=" & tubofile.IdModalita & " AND IdIndiceCalcolo=" & tubofile.IndiceCalcolo(0), mDB.Connessione)
            mAdp.SelectCommand.Parameters.AddWithValue("@GUIDTubo", If(guid_tubo, ""))
            mAdp.Fill(mDS, "Tbl_Applicazioni_Modalita_Tubo")
            mTab = mDS.Tables("Tbl_Applicazioni_Modalita_Tubo")

            ' Rows.Count stays 0 until Add, so the same test below adds the new row only after all
            ' fields are set.
            If mTab.Rows.Count = 0 Then
                mRow = mTab.NewRow
            Else
                mRow = mTab.Rows(0)
            End If

            mRow.Item("IdIndiceCalcolo") = tubofile.IndiceCalcolo(0)
            mRow.Item("GUIDTubo") = guid_tubo
            mRow.Item("IdApplicazione") = tubofile.IdApplicazione
            mRow.Item("IdModalita") = tubofile.IdModalita
            ' Only the filename is stored in the table. The file contents are written separately
            ' by SalvaTuboFile.
            mRow.Item("Filename") = tubofile.Filename
            If mTab.Rows.Count = 0 Then mTab.Rows.Add(mRow)

            ' The builder supplies the INSERT or UPDATE command that Update runs, depending on
            ' whether the row was added or changed.
            Dim mCom As New OleDbCommandBuilder(mAdp)
            mAdp.Update(mDS, "Tbl_Applicazioni_Modalita_Tubo")
        End If
    End Sub

    Private Function CaricaTuboFile(ByVal id_applicazione As Integer, ByVal id_modo As Integer, ByVal filename As String) As CTuboFile
        ' The file lives in the program folder's Tubes subfolder. Returning Nothing when it is
        ' absent makes CaricaParametriTuboFile move on to the next row.
        If Not ModUtility.FileExists(GestoreCorrente.CartellaProgramma & "\Tubes\" & filename) Then Return Nothing

        ' The file has three lines split on CR LF, which is the layout SalvaTuboFile writes: two
        ' indexes, then 20 values for Parametro(0, …), then 20 for Parametro(1, …).
        Dim mRighe() As String = Split(ModUtility.ReadTextFileContents(GestoreCorrente.CartellaProgramma & "\Tubes\" & filename), vbCrLf)
        Dim mTuboFile As New CTuboFile
        Dim mIndici() As String
        Dim mParametri1() As String
        Dim mParametri2() As String
        Dim i As Integer

        With mTuboFile
            .Filename = filename
            .IdApplicazione = id_applicazione
            .IdModalita = id_modo
            ' A file with fewer than three lines, fewer than two indexes or fewer than 20 values
            ' per line makes the indexing below throw instead of returning Nothing.
            mIndici = Split(mRighe(0), ",")
            mParametri1 = Split(mRighe(1), ",")
            mParametri2 = Split(mRighe(2), ",")
            .IndiceCalcolo(0) = mIndici(0)
            .IndiceCalcolo(1) = mIndici(1)
            ' Exactly 20 values per line are read; any extra values on a line are ignored.
            For i = 0 To 19
                ' Val accepts only "." as the decimal separator, whatever the locale, so "0."
                ' reads 0 and "1.5" reads 1.5.
                .Parametro(0, i) = Val(mParametri1(i))
                .Parametro(1, i) = Val(mParametri2(i))
            Next
        End With
        ' Percorso is the same Tubes folder the file was read from, so the object records where it
        ' came from.
        mTuboFile.Percorso = GestoreCorrente.CartellaProgramma & "\Tubes\"

        Return mTuboFile
    End Function

    Public Sub SalvaTuboFile(ByRef MyTuboFile As CTuboFile)
        ' The target file is named by the object's Filename; its application, mode and database
        ' row are not involved.
        Dim mFilename As String = MyTuboFile.Filename
        Dim mRiga1 As String
        Dim mRiga2 As String
        Dim mRiga3 As String
        Dim i As Integer

        With MyTuboFile
            mRiga1 = .IndiceCalcolo(0) & "," & .IndiceCalcolo(1)
            mRiga2 = ""
            mRiga3 = ""
            For i = 0 To 19
                ' The first value is written without a leading comma. For example, the values 0,
                ' 1.5 and 2 become "0.,1.5,2".
                If i = 0 Then
                    mRiga2 = FormattaNumeroFile(.Parametro(0, i))
                    mRiga3 = FormattaNumeroFile(.Parametro(1, i))
                Else
                    mRiga2 = mRiga2 & "," & FormattaNumeroFile(.Parametro(0, i))
                    mRiga3 = mRiga3 & "," & FormattaNumeroFile(.Parametro(1, i))
                End If
            Next
        End With

        ' The three lines are joined by CR LF with no trailing line break. For example, "3,0" +
        ' CRLF + row one + CRLF + row two, which CaricaTuboFile splits back into indexes 3 and 0
        ' and the two parameter rows.
        ModUtility.WriteTextFileContents(mRiga1 & vbCrLf & mRiga2 & vbCrLf & mRiga3, GestoreCorrente.CartellaProgramma & "\Tubes\" & mFilename, False, False)
    End Sub

    ''' <summary>
    ''' CStr follows the current culture, so 1.5 may become "1,5". The replacement gives "1.5",
    ''' which Val can read back. Zero is written as "0.".
    ''' </summary>
    Private Function FormattaNumeroFile(ByVal valore As Double) As String
        If valore = 0 Then
            Return "0."
        Else
            Return Replace(CStr(valore), ",", ".")
        End If
    End Function

    Private Sub CopiaNodi(ByVal cCollectionSrc As CCollectionNodiTubo, ByVal tGrpDest As CGruppoTubi)
        ' Nodes are appended in enumeration order after any entries already in SubNodi; the
        ' destination is not cleared first.
        For Each mNodo As INodoTubo In cCollectionSrc
            tGrpDest.SubNodi.Add(mNodo)
        Next
    End Sub

#End Region

#Region "Applicazioni"

    Public Function CaricaApplicazioni(ByVal index_db As Integer) As CUniList Implements IDriverTubi.CaricaApplicazioni
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        ' Both failures return Nothing rather than an empty list, so callers can tell a missing
        ' database from an empty table.
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' Abilitato must equal -1 exactly here. The mode and index queries below accept any
        ' non-zero value.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_Applicazioni WHERE Abilitato=-1")
        While mRs.Read
            ' IdApplicazione is passed as both the second and third argument, and Descrizione
            ' supplies the text.
            mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdApplicazione"), mRs.Item("IdApplicazione"))
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    Public Function CaricaApplicazioni_Modalita(ByVal index_db As Integer, ByVal id_app As Integer) As CUniList Implements IDriverTubi.CaricaApplicazioni_Modalita
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' id_app is concatenated as a number. Disabled modes (Abilitato = 0) are left out.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_Applicazioni_Modalita WHERE Abilitato<>0 AND IdApplicazione = " & id_app)
        While mRs.Read
            ' The item text is IdTraduzione when it is positive, otherwise Descrizione.
            mCxList.AddItem(IIf(mRs.Item("IdTraduzione") > 0, mRs.Item("IdTraduzione"), mRs.Item("Descrizione")), mRs.Item("IdModalita"), mRs.Item("IdModalita"))
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    Public Function CaricaParametriTubo(ByVal index_db As Integer, ByVal tipo_tubo As ETipoTubo) As CUniList Implements IDriverTubi.CaricaParametriTubo
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' ORDER BY Ordine fixes the list order. tipo_tubo goes into the SQL as its numeric enum
        ' value.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_TubiParametri WHERE IdTipologia = " & tipo_tubo & " ORDER BY Ordine")
        While mRs.Read
            ' Here the text is IdTraduzione when it is non-zero. The key slot carries Chiave and
            ' the last argument carries Measure.
            mCxList.AddItem(IIf(mRs.Item("IdTraduzione") <> 0, mRs.Item("IdTraduzione"), mRs.Item("Descrizione")), mRs.Item("IdParametro"), "" & mRs.Item("Chiave"), "" & mRs.Item("Measure"))
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    ''' <summary>
    ''' The first phase keeps indexes whose Modalita lists id_modo as a whole "&lt;id_modo&gt;;"
    ''' entry. The second phase ignores id_modo and keeps indexes enabled for phase 2.
    ''' </summary>
    Public Function CaricaConfigurazioniTuboCalcolo(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_modo As Integer, Optional ByVal per_secondafase As Boolean = False) As CUniList Implements IDriverTubi.CaricaConfigurazioniTuboCalcolo
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        If per_secondafase = False Then
            mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_IndiciCalcolo WHERE IdApplicazione = " & id_app & " AND Abilitato<>0")
        Else
            ' Phase two adds the Abilitato2Fase filter and, in the loop below, drops the Modalita
            ' check entirely.
            mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_IndiciCalcolo WHERE IdApplicazione = " & id_app & " AND Abilitato<>0 AND Abilitato2Fase<>0")
        End If

        While mRs.Read
            If per_secondafase = False Then
                ' Prefixing ";" makes the search match whole entries only. For example, with
                ' Modalita "1;12;", id_modo 2 searches ";2;" in ";1;12;" and fails, while id_modo
                ' 12 finds ";12;". An entry without a trailing ";" never matches.
                If InStr(";" & mRs.Item("Modalita"), ";" & id_modo & ";") > 0 Then
                    mCxList.AddItem(IIf(mRs.Item("IdTraduzione") > 0, mRs.Item("IdTraduzione"), mRs.Item("Descrizione")), mRs.Item("IndiceCalcolo"), mRs.Item("IndiceCalcolo"))
                End If
            Else
                ' In phase two every enabled row for the application is added, whatever its
                ' Modalita.
                mCxList.AddItem(IIf(mRs.Item("IdTraduzione") > 0, mRs.Item("IdTraduzione"), mRs.Item("Descrizione")), mRs.Item("IndiceCalcolo"), mRs.Item("IndiceCalcolo"))
            End If
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    ''' <summary>
    ''' Tipo is returned as Boolean. This returns False when no enabled row exists.
    ''' </summary>
    Public Function Applicazione_Modalita_Richiede2Fase(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_modo As Integer) As Boolean Implements IDriverTubi.Applicazione_Modalita_Richiede2Fase
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return False
        If mDB.Connessione Is Nothing Then Return False

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_Applicazioni_Modalita WHERE IdApplicazione = " & id_app & " AND IdModalita=" & id_modo & " AND Abilitato<>0")
        If mRs.Read Then
            ' Only the first enabled row is read, and any non-zero Tipo converts to True.
            Applicazione_Modalita_Richiede2Fase = mRs.Item("Tipo")
            mRs.Close()
            Return Applicazione_Modalita_Richiede2Fase
        Else
            mRs.Close()
            mRs = Nothing
            Return False
        End If
    End Function

    Public Function IndiceCalcolo_Richiede2Fase(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_indicecalcolo As Integer) As Boolean Implements IDriverTubi.IndiceCalcolo_Richiede2Fase
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return False
        If mDB.Connessione Is Nothing Then Return False

        ' A disabled or missing index gives False, the same answer as a database that cannot be
        ' found.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_IndiciCalcolo WHERE IdApplicazione = " & id_app & " AND IndiceCalcolo=" & id_indicecalcolo & " AND Abilitato<>0")
        If mRs.Read Then
            IndiceCalcolo_Richiede2Fase = mRs.Item("Tipo")
            mRs.Close()
            Return IndiceCalcolo_Richiede2Fase
        Else
            mRs.Close()
            mRs = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' This returns "" when the calculation index is not found.
    ''' </summary>
    Public Function GetPicFilename(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_indicecalcolo As Integer) As String
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mPicture As String

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        ' Nothing is returned when the database is missing, and "" when the row is missing, so
        ' callers can tell the two cases apart.
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' There is no Abilitato filter here, so a disabled index still returns its picture.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_IndiciCalcolo WHERE IdApplicazione = " & id_app & " AND IndiceCalcolo=" & id_indicecalcolo)
        If mRs.Read Then
            ' Prefixing "" turns a DBNull Picture into an empty string.
            mPicture = "" & mRs.Item("Picture")
        Else
            mPicture = ""
        End If
        mRs.Close()
        mRs = Nothing

        Return mPicture
    End Function

    Public Function CaricaDatiParametri(ByVal index_db As Integer, ByVal id_indicecalcolo As Integer) As DataTable
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mTab As New DataTable

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' The filter is only IdIndiceCalcolo, with no application. Disabled parameters are
        ' included and show as Abilitato False.
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_IndiciCalcolo_Parametri WHERE IdIndiceCalcolo=" & id_indicecalcolo & " ORDER BY Ordine")
        mTab = New DataTable
        With mTab
            ' The typed columns make the DataTable convert the reader values on Add. The array
            ' order in the loop must match this column order.
            .Columns.Add("IdIndiceCalcolo", GetType(Integer))
            .Columns.Add("IdParametro", GetType(Integer))
            .Columns.Add("Descrizione", GetType(String))
            .Columns.Add("Abilitato", GetType(Boolean))
            .Columns.Add("IdTraduzione", GetType(Integer))
        End With
        While mRs.Read
            mTab.Rows.Add({mRs.Item("IdIndiceCalcolo"), mRs.Item("IdParametro"), mRs.Item("Descrizione"), mRs.Item("Abilitato"), mRs.Item("IdTraduzione")})
        End While
        mRs.Close()
        mRs = Nothing

        Return mTab
    End Function

#End Region

#Region "UserType"

    ''' <summary>
    ''' This reads database 0 only and filters by the numeric IdTipo, unlike the overload that takes
    ''' a text type.
    ''' </summary>
    Public Function CaricaSpessoriTubiByTipo(ByVal IdTipoSpessore As Integer) As DataTable
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As DataTable

        '
        ' Carica gli spessori disponibili nel database
        ' 
        mDB = TrovaDB(c_CategoriaDB, 0, "")
        ' Database 0 is fixed here; there is no index_db argument.
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRS = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_Spessori WHERE IdTipo=" & IdTipoSpessore & " ORDER BY IdSpessore")
        mCxList = New DataTable
        With mCxList
            ' These columns are created without a type, so they hold strings. Callers must convert
            ' id, Spessore and Default back to numbers or booleans.
            .Columns.Add("Text")
            .Columns.Add("id")
            .Columns.Add("Guid")
            .Columns.Add("Spessore")
            .Columns.Add("Default")
        End With
        While mRS.Read
            mCxList.Rows.Add({mRS.Item("Descrizione"), mRS.Item("IdSpessore"), mRS.Item("SpessoreUID"), mRS.Item("Spessore"), mRS.Item("Default")})
        End While
        mRS.Close()
        mRS = Nothing
        Return mCxList
    End Function

    ''' <summary>
    ''' The primary material is Material1UID for nRigati and Grooved and MaterialUID for every other type.
    ''' secondo_materiale reads Material2UID for any type. This returns "" when the table or row is
    ''' missing and Nothing without a database.
    ''' </summary>
    Public Function GetMaterialeDefautTubo(ByVal index_db As Integer, ByVal TubeGUID As String, id_sottotipologia As Integer, Optional ByVal secondo_materiale As Boolean = False) As String
        Dim mDB As CDatabaseMDB
        Dim mRs As OleDbDataReader
        Dim mGuidMaterial As String = ""
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer
        Dim mTab As String

        If index_db = -1 Then
            ' A -1 index is replaced by the result of the search on GUID and subtype before the
            ' lookup below.
            index_db = GetIndexdb_byGUID(TubeGUID, id_sottotipologia)
        End If
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' Tabella fills mType through its ByRef argument. If it returns Nothing because database 0
        ' is unavailable, the test below still holds, since VB compares Nothing equal to "", and
        ' "" is returned.
        mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
        If mTab = "" Then Return mGuidMaterial

        ' The table name comes from Tbl_SottoTipologie and is concatenated; the GUID fills the ?
        ' placeholder.
        mRs = ApriDataReader(mDB.Connessione, "SELECT * From  " & mTab & " WHERE TubeUID=?;", TubeGUID)
        If mRs.Read = True Then

            If secondo_materiale = False Then
                If mType = ETipoTubo.nRigati OrElse mType = ETipoTubo.Grooved Then
                    mGuidMaterial = mRs.Item("Material1UID")
                Else
                    mGuidMaterial = mRs.Item("MaterialUID")
                End If
            Else
                mGuidMaterial = mRs.Item("Material2UID")
            End If

            mRs.Close()
            mRs = Nothing
            Return mGuidMaterial
        Else
            mRs.Close()
            mRs = Nothing
        End If
        Return mGuidMaterial
    End Function


    ''' <summary>
    ''' This maps a subtype to its table name, tube type and type id, always reading database 0's
    ''' Tbl_SottoTipologie for every tube database. It returns Nothing when database 0 is
    ''' unavailable, leaving the ByRef outputs unchanged. For an unknown subtype it returns "" and
    ''' sets tipologia to -1. Callers concatenate the name into SQL.
    ''' </summary>
    Friend Function Tabella(ByVal Id_SottoTipologia As Integer, ByRef tipotubo_enumerato As ETipoTubo, ByRef tipologia As Integer) As String

        Dim mOleDbDataReader As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mNomeTabella As String
        Tabella = ""

        ' Database 0 is always used, whichever tube database the caller is working with.
        mDB = TrovaDB(c_CategoriaDB, 0, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mOleDbDataReader = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From Tbl_SottoTipologie WHERE IdSottoTipologia=" & Id_SottoTipologia)
        If mOleDbDataReader.Read() = True Then
            mNomeTabella = mOleDbDataReader.Item("Tabella")
            tipotubo_enumerato = mOleDbDataReader.Item("IndiceEnumerato")
            tipologia = mOleDbDataReader.Item("IdTipologia")
        Else
            mNomeTabella = ""
            ' Nothing assigned to the enum stores its zero value.
            tipotubo_enumerato = Nothing
            tipologia = -1
        End If
        mOleDbDataReader.Close()
        mOleDbDataReader = Nothing

        Return mNomeTabella

    End Function

    ''' <summary>
    ''' Nothing assigned to the enum gives its zero value, so an unknown subtype returns ETipoTubo
    ''' 0.
    ''' </summary>
    Public Function GetTipoTubo(index_db As Integer, Id_SottoTipologia As Integer) As ETipoTubo
        Dim mDB As CDatabaseMDB
        Dim mRs As OleDbDataReader
        Dim mTipo As ETipoTubo


        ' Unlike Tabella, this reads the given database rather than database 0.
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        ' Returning Nothing from an enum function also yields 0, so a missing database and an
        ' unknown subtype give the same result.
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From Tbl_SottoTipologie WHERE IdSottoTipologia=" & Id_SottoTipologia)
        If mRs.Read Then
            mTipo = mRs.Item("IndiceEnumerato")
        Else
            mTipo = Nothing
        End If
        mRs.Close()
        mRs = Nothing

        Return mTipo
    End Function

#End Region

    ''' <summary>
    ''' This upgrades a database in place. It fills GUID columns, adds missing Code and
    ''' SurfaceFactor columns (SurfaceFactor as DOUBLE with default 1), registers the surface factor
    ''' parameter and creates the spray tables. It returns True whenever a connection exists.
    ''' </summary>
    Public Function ControllaDatabase(index_db As Integer) As Boolean Implements IDriverTubi.ControllaDatabase
        Dim mDB As CDatabaseMDB

        ' A missing database or connection returns False before any change is made.
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return False
        If mDB.Connessione Is Nothing Then Return False

        ' GUID
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_TubiLisci", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_TubiLisci", "SpessoreUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Spessori", "SpessoreUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_TubiAletRad", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_TubiAletLong", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_TubiSpeciali", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Wieland_Evap", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Wieland_Cond", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Wolverine_Evap", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Wolverine_Cond", "TubeUID")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Wolverine_EvapAll", "TubeUID")

        ' Code
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_TubiLisci", "Code", True, False)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_TubiAletRad", "Code", True, False)

        ' SurfaceFactor
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_TubiLisci", "SurfaceFactor", "DOUBLE", True, 1)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_TubiGrooved", "SurfaceFactor", "DOUBLE", True, 1)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_Wieland_Grooved", "SurfaceFactor", "DOUBLE", True, 1)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_Wolverine_Grooved", "SurfaceFactor", "DOUBLE", True, 1)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_Wieland_Evap", "SurfaceFactor", "DOUBLE", True, 1)
        UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_Wolverine_Evap", "SurfaceFactor", "DOUBLE", True, 1)
        ' The arguments are IdTipologia, IdParametro, Descrizione, IdTraduzione, Ordine, Chiave
        ' and Measure. An existing row is updated, not duplicated.
        AggiungiParametroTubo(mDB.Connessione, 1, 13, "Surface factor", 1019, 11, "SurfaceFactor", 0)
        AggiungiParametroTubo(mDB.Connessione, 71, 11, "Surface factor", 1019, 11, "SurfaceFactor", 0)


        'Tubi Wieland e Wolverine - Evaporatori spray
        ControllaCreaTabelleTubiEvaporatoriSpray(mDB.Connessione)

        Return True
    End Function

    ''' <summary>
    ''' Each table is created only if absent. The columns match those read for Alettati tubes, and
    ''' IdTuboLiscio is the primary key that the command builder needs.
    ''' </summary>
    Public Sub ControllaCreaTabelleTubiEvaporatoriSpray(ByRef Connessione As OleDbConnection)

        Dim cmd As OleDbCommand
        ' This local string hides the Tabella function inside this sub.
        Dim Tabella As String = "Tbl_Wolverine_EvapSpray"

        If UtilityDB.ControllaEsistanzaTabella(Tabella, Connessione) = False Then
            ' The two CREATE statements are identical except for the table name; float and INT are
            ' Access DDL types.
            cmd = New OleDbCommand("CREATE TABLE [" & Tabella & "] (IdTuboLiscio INT, Descrizione TEXT(100), DEstZonaPiana float, DiamEstSottoAletta float, SpessoreSottoAletta float, AltezzaAletta float, SpessoreAletta float, RapAletteMetro INT, IdMaterialeTubo INT,MaterialUID TEXT(36), SupScambio_mq_m float, RapR1 float, RapR2 float, TubeUID TEXT(36), RapR3 float, SurfaceFactor float, GlobalFactor float, Code TEXT(36), ParteLisciaEsterna float, ParteLisciaInterna float, PRIMARY KEY(IdTuboLiscio))", Connessione)
            cmd.ExecuteNonQuery()
        End If

        Tabella = "Tbl_Wieland_EvapSpray"

        If UtilityDB.ControllaEsistanzaTabella(Tabella, Connessione) = False Then
            cmd = New OleDbCommand("CREATE TABLE [" & Tabella & "] (IdTuboLiscio INT, Descrizione TEXT(100), DEstZonaPiana float, DiamEstSottoAletta float, SpessoreSottoAletta float, AltezzaAletta float, SpessoreAletta float, RapAletteMetro INT, IdMaterialeTubo INT,MaterialUID TEXT(36), SupScambio_mq_m float, RapR1 float, RapR2 float, TubeUID TEXT(36), RapR3 float, SurfaceFactor float, GlobalFactor float, Code TEXT(36), ParteLisciaEsterna float, ParteLisciaInterna float, PRIMARY KEY(IdTuboLiscio))", Connessione)
            cmd.ExecuteNonQuery()
        End If


    End Sub

    ''' <summary>
    ''' This is an upsert keyed by IdTipologia plus IdParametro.
    ''' </summary>
    Private Sub AggiungiParametroTubo(ByRef Connessione As OleDbConnection, _
                                      ByVal IdTipologia As Integer, _
                                      ByVal IdParametro As Integer, _
                                      ByVal Descrizione As String, _
                                      ByVal IdTraduzione As Integer, _
                                      ByVal Ordine As Integer, _
                                      ByVal Chiave As String, _
                                      ByVal Measure As Integer)

        ' With no connection nothing is read or written.
        If Connessione Is Nothing Then Exit Sub

        ' Creo una copia temporanea
        Dim mDataSet As New DataSet
        ' The WHERE clause selects on the upsert key, so Fill returns either the existing row or
        ' nothing.
        Dim mAdp As OleDb.OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM Tbl_TubiParametri WHERE IdTipologia=" & IdTipologia & " AND IdParametro=" & IdParametro, Connessione)
        mAdp.Fill(mDataSet, "Tbl_TubiParametri")
        Dim mTable As DataTable = mDataSet.Tables("Tbl_TubiParametri")
        Dim mNewRow As DataRow
        ' cerco il record nel DB
        If mTable.Rows.Count = 0 Then
            mNewRow = mTable.NewRow
        Else
            mNewRow = mTable.Rows(0)
        End If

        ' Lo modifico
        mNewRow.Item("IdTipologia") = IdTipologia
        mNewRow.Item("IdParametro") = IdParametro
        mNewRow.Item("Descrizione") = Descrizione
        mNewRow.Item("IdTraduzione") = IdTraduzione
        mNewRow.Item("Ordine") = Ordine
        mNewRow.Item("Chiave") = Chiave
        mNewRow.Item("Measure") = Measure
        ' Se non esiste lo aggiungo
        If mTable.Rows.Count = 0 Then mTable.Rows.Add(mNewRow)

        ' Lo salvo
        Dim mCom As New OleDbCommandBuilder(mAdp)
        ' Update issues an INSERT for an added row or an UPDATE for a changed one, using commands
        ' from the builder created just before.
        mAdp.Update(mDataSet, "Tbl_TubiParametri")

    End Sub

    ''' <summary>
    ''' Only Tbl_TubiLisci is checked.
    ''' </summary>
    Public Function EsisteCampoApp(index_db As Integer, nome_campo As String) As Boolean
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return False
        If mDB.Connessione Is Nothing Then Return False

        ' The helper that adds columns in ControllaDatabase is called here with its first flag
        ' False, and its Boolean result is returned as is.
        Return UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, "Tbl_TubiLisci", nome_campo, False, False)
    End Function


End Class
