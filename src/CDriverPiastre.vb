' Reads and writes plate geometry records and their related data: connections, Tbl_Telai and
' Tbl_Guarnizioni rows, pressure categories, pressures and their limits, option values and angle
' coefficients. This data lives in one or more OleDb databases of the Piastre category, addressed
' by an integer index. Most methods resolve their database with TrovaDB and return Nothing, False,
' 0 or a caller default when it or its connection is missing. An index of -1 either searches
' databases 0, 1, 2... for a GUID or id, or, in the list loaders, merges the lists of successive
' indexes until one returns Nothing. Upserts fill a DataSet from a keyed SELECT, edit or append
' one row, then let an OleDbCommandBuilder generate the command. ControllaDatabase adds the
' columns and tables that other methods read without checking.
Imports Common.Tipi
Imports Common
Imports Utility

Public Class CDriverPiastre
    Implements Common.IDriverPiastre

    ''' <summary>
    ''' Every TrovaDB call in the class passes this category, so each index_db counts databases
    ''' within this category only. For example, index 0 is the first database of this category, not
    ''' the first database of the application.
    ''' </summary>
    Const c_CategoriaDB = Tipi.CategorieDiDatabase.Piastre

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal in the concatenated
    ''' SQL. For example, it's becomes it''s. Values concatenated as numbers, such as ids, angles
    ''' and enum values, do not go through this function.
    ''' </summary>
    Private Shared Function SqlText(ByVal valore As String) As String
        Return Replace(valore, "'", "''")
    End Function

    ''' <summary>
    ''' Upserts one option in Tbl_Opzioni of database 1, which is the only index where
    ''' ControllaDatabase creates that table. The lookup uses the name as passed, while a new row
    ''' stores it trimmed, and the value is always stored trimmed. A missing database or connection
    ''' makes the call return without writing anything.
    ''' </summary>
    Public Sub setOpzione(ByVal Opzione As String, ByVal Valore As String) Implements Common.IDriverPiastre.setOpzione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, 1, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim objDataSet As New DataSet
        ' The adapter's SELECT returns all columns, including the NomeOpzione primary key, which
        ' the command builder below needs in order to generate UPDATE and INSERT statements for
        ' this table.
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Opzioni WHERE NomeOpzione = '" & SqlText(Opzione) & "'", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Opzioni")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Opzioni")
        Dim mRow As DataRow

        ' An existing row is reused and only its Valore changes. Otherwise a new row is appended,
        ' so repeated calls with the same name update the row instead of adding another.
        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("NomeOpzione") = Trim(Opzione)
            mTable.Rows.Add(mRow)
        End If
        mRow("Valore") = Trim(Valore)

        ' The builder is not referenced again. Constructing it registers it with the adapter, and
        ' Update then issues an UPDATE for a modified row or an INSERT for an added one.
        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Opzioni")

        objDataSet = Nothing
    End Sub

    ''' <summary>
    ''' Reads an option from database 1. Valore is the fallback returned when there is no database,
    ''' no connection, a null table or no matching row. Example:
    ''' GetOpzione("FILTER_PLATENUMBER_INVERIFY", "NO") returns "NO" until setOpzione stores another
    ''' value under that name; a stored value comes back trimmed.
    ''' </summary>
    Public Function GetOpzione(ByVal Opzione As String, ByVal Valore As String) As String Implements Common.IDriverPiastre.GetOpzione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, 1, "")
        If db Is Nothing Then Return Valore
        If db.Connessione Is Nothing Then Return Valore

        Dim mTable As DataTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_Opzioni WHERE NomeOpzione = '" & SqlText(Opzione) & "'", db.Connessione)
        If mTable Is Nothing Then Return Valore
        If mTable.Rows.Count = 0 Then Return Valore
        Return Trim(mTable.Rows(0)("Valore"))

    End Function

    ''' <summary>
    ''' Brings database index_db up to the schema the rest of the class relies on: GUID columns,
    ''' columns with defaults, and extra tables. Some steps depend on the index: Tbl_Opzioni is
    ''' created only for database 1, and Tbl_Angle_Coeff with its seed rows only for database 0.
    ''' Returns False only when the database or its connection is missing; otherwise it returns True
    ''' regardless of what each helper did.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverPiastre.ControllaDatabase
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return False
        If db.Connessione Is Nothing Then Return False

        ' ControllaGUID is given the table and its GUID column. PlateGeometryGUID and Press_GUID
        ' are the keys that InizializzaGeometria, SalvaGeometria, SalvaPressione and the
        ' association methods use to find rows.
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_GeometriePiastra", "PlateGeometryGUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Pressioni", "Press_GUID")

        ' Each ControllaEsistenzaCampo call names a table, a column and its SQL type, then a flag
        ' and a default value. Here QuotaSerr gets Nothing as default, while the channel and
        ' surface columns below get 0.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "QuotaSerr", "DOUBLE", True, Nothing)

        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "PlateSurfaceP2", "DOUBLE", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "PlateChannelWidth", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "PlateChannelZoneHeight", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "PlateChannelZoneWidth", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "SurfaceCalculationType", "INT", True, 0)

        ' StepListaPiastre holds the plate-count list that FiltraNumeroPiastre parses, either a
        ' single number or values separated by semicolons, so an empty default means no list.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "StepListaPiastre", "CHAR(255)", True, "")

        ' Database 1 is the index that setOpzione and GetOpzione always use, so the options table
        ' is only needed there.
        If index_db = 1 Then
            ControllaCreaTabellaOpzioni(db.Connessione)
        End If

        ControllaCreaTabella_DATI_PED(db.Connessione)
        CreaCampiNuovoSistema(db.Connessione)
        ' Database 0 is the index that GetCoeffAngolo and Salva_Dati_Angolo_STD always open, so
        ' the angle-coefficient table is created and seeded only there.
        If index_db = 0 Then
            CreaTabellaDatiStandard(db.Connessione)
        End If
        CreaCampiPeso(db.Connessione)
        ControllaCreaTabella_SERIE(db.Connessione)

        ' Volume_Fluido is read by InizializzaGeometria with a "0" prefix and written by
        ' SalvaGeometria without a column check, so it must exist before any geometry is saved.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_GeometriePiastra", "Volume_Fluido", "DOUBLE", True, 0)

        Return True
    End Function
    ''' <summary>
    ''' Creates Tbl_Angle_Coeff keyed by ANGLE and seeds it with three rows, but only when the table
    ''' was missing on entry, so an existing table keeps the values it holds. An exception from the
    ''' CREATE is caught and ignored; the second existence check then decides whether seeding runs,
    ''' so a failed CREATE simply means no seeding.
    ''' </summary>
    Private Sub CreaTabellaDatiStandard(ByRef cn As OleDb.OleDbConnection)
        Dim Comando As String
        'Se la tabella Tbl_Angle_Coeff non esiste la creo

        If UtilityDB.ControllaEsistanzaTabella("Tbl_Angle_Coeff", cn) = False Then
            Comando = "CREATE TABLE Tbl_Angle_Coeff ("
            Comando = Comando & " ANGLE DOUBLE,"
            Comando = Comando & " CHt DOUBLE,"
            Comando = Comando & " Yt DOUBLE,"
            Comando = Comando & " CHl DOUBLE,"
            Comando = Comando & " Yl DOUBLE,"
            Comando = Comando & " KPt DOUBLE,"
            Comando = Comando & " Zt DOUBLE,"
            Comando = Comando & " KPl DOUBLE,"
            Comando = Comando & " Zl DOUBLE,"
            Comando = Comando & " Re DOUBLE,"
            Comando = Comando & " PRIMARY KEY (ANGLE));"

            If Comando <> "" Then
                Dim objCommand As New OleDb.OleDbCommand(Comando, cn)
                Try
                    objCommand.ExecuteNonQuery()

                Catch ex As Exception

                End Try

            End If

            ' se la tabella esiste riempio i dati 
            If UtilityDB.ControllaEsistanzaTabella("Tbl_Angle_Coeff", cn) Then


                ' Each call upserts one row by ANGLE through Salva_Dati_Angolo_STD, which opens
                ' database 0 itself instead of using cn. The two agree only because this method is
                ' called for index 0 alone. These rows are the points GetCoeffAngolo interpolates
                ' between.
                Salva_Dati_Angolo_STD(30, 0.348, 0.663, 0.718, 0.349, 2.99, 0.183, 19.4, 0.589, 100)
                Salva_Dati_Angolo_STD(45, 0.3, 0.663, 0.4, 0.598, 1.441, 0.206, 18.29, 0.652, 100)
                Salva_Dati_Angolo_STD(60, 0.108, 0.703, 0.306, 0.529, 0.76, 0.215, 3.24, 0.457, 100)


            End If
        End If
    End Sub

    ''' <summary>
    ''' Upserts one Tbl_Angle_Coeff row in database 0, keyed by ANGLE. A row for an angle already
    ''' stored has all nine coefficient columns overwritten. It is public, so callers can change the
    ''' table that GetCoeffAngolo interpolates from.
    ''' </summary>
    Public Sub Salva_Dati_Angolo_STD(ByVal ANGLE As Double, ByVal CHt As Double, ByVal Yt As Double, ByVal CHl As Double, ByVal Yl As Double, ByVal KPt As Double, ByVal Zt As Double, ByVal KPl As Double, ByVal Zl As Double, ByVal Re As Double)

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, 0, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim objDataSet As New DataSet
        ' ANGLE is the table's primary key, so this query returns at most one row, and the branch
        ' below either updates it or appends a new one.
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_Angle_Coeff WHERE ANGLE=" & ANGLE & ";", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Angle_Coeff")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Angle_Coeff")
        Dim mRow As DataRow

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("ANGLE") = ANGLE
            mTable.Rows.Add(mRow)
        End If

        mRow("CHt") = CHt
        mRow("Yt") = Yt
        mRow("CHl") = CHl
        mRow("Yl") = Yl
        mRow("KPt") = KPt
        mRow("Zt") = Zt
        mRow("KPl") = KPl
        mRow("Zl") = Zl
        mRow("Re") = Re

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Angle_Coeff")

    End Sub
    ''' <summary>
    ''' Adds Volume, Fixed_Weight and Fixed_QuotaSerr. InizializzaGeometria reads them through Vals
    ''' with a "0" prefix, and SalvaGeometria writes them without checking that the columns exist.
    ''' </summary>
    Private Sub CreaCampiPeso(ByRef cn As OleDb.OleDbConnection)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Volume", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Fixed_Weight", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Fixed_QuotaSerr", "DOUBLE", True, 0)
    End Sub

    ''' <summary>
    ''' Adds the columns of the Sistema_Nuovo model: a BIT switch, TipoPiastra, two angles, the
    ''' Coef_CUSTOM BIT and two sets of nine coefficients with the suffixes _1 and _2.
    ''' InizializzaGeometria reads them only when Sistema_Nuovo is set, and SalvaGeometria writes
    ''' the coefficient sets only when Coef_CUSTOM is set.
    ''' </summary>
    Private Sub CreaCampiNuovoSistema(ByRef cn As OleDb.OleDbConnection)
        'Nuovo Sistema di calcolo
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Sistema_Nuovo", "BIT", True, False)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "TipoPiastra", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Angolo_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Angolo_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Coef_CUSTOM", "BIT", True, False)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "CHt_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Yt_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "CHl_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Yl_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Re_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "KPt_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Zt_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "KPl_1", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Zl_1", "DOUBLE", True, 0)

        ' The _2 set mirrors the _1 set column for column: _1 maps to C_A1 for Angolo_1, and _2
        ' maps to C_A2 for Angolo_2.
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "CHt_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Yt_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "CHl_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Yl_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Re_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "KPt_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Zt_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "KPl_2", "DOUBLE", True, 0)
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "Zl_2", "DOUBLE", True, 0)
    End Sub


    ''' <summary>
    ''' Creates Tbl_GeometriePiastra_Serie keyed by SERIE_GUID when it is missing. It then adds a
    ''' SERIE_GUID column to Tbl_GeometriePiastra, which links each geometry to one series and is
    ''' the filter column of CaricaListaGeometrie. The column step runs even when the table already
    ''' existed.
    ''' </summary>
    Private Sub ControllaCreaTabella_SERIE(ByRef cn As OleDb.OleDbConnection)
        If UtilityDB.ControllaEsistanzaTabella("Tbl_GeometriePiastra_Serie", cn) = False Then
            Dim sCmd As String
            sCmd = "CREATE TABLE Tbl_GeometriePiastra_Serie ("
            sCmd = sCmd & " SERIE_GUID CHAR(255) NOT NULL,"
            sCmd = sCmd & " SERIE CHAR(255)  WITH COMPRESSION,"
            sCmd = sCmd & " PRIMARY KEY (SERIE_GUID));"
            If sCmd <> "" Then
                Dim objCommand As New OleDb.OleDbCommand(sCmd, cn)
                Try
                    objCommand.ExecuteNonQuery()
                Catch ex As Exception
                    ' In debug mode, a failed CREATE stops in the debugger. Otherwise the error is
                    ' ignored and the method continues with the column check.
                    If ModUtility.isDebugMode() Then Debugger.Break()
                End Try
            End If
        End If
        ' SalvaGeometria writes SERIE_GUID without checking for the column, so this step must have
        ' run on a database before geometries are saved to it.
        UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_GeometriePiastra", "SERIE_GUID", "CHAR(255)  WITH COMPRESSION", True, "")

    End Sub

    ''' <summary>
    ''' Creates two tables when they are missing. Tbl_Pressioni_Limiti holds one row per Press_GUID
    ''' and Guaina_GUID pair and serves Get_Limiti_Pressioni and Salva_Limiti_Pressioni.
    ''' Tbl_Pressioni_Piastre holds association rows linking a Press_GUID to a Piastra_GUID and
    ''' serves Get_Pressioni_byPiastre and the association methods.
    ''' </summary>
    Private Sub ControllaCreaTabella_DATI_PED(ByRef cn As OleDb.OleDbConnection)
        If UtilityDB.ControllaEsistanzaTabella("Tbl_Pressioni_Limiti", cn) = False Then
            Dim sCmd As String
            sCmd = "CREATE TABLE Tbl_Pressioni_Limiti ("
            sCmd = sCmd & " Press_GUID CHAR(255) NOT NULL,"
            sCmd = sCmd & " Guaina_GUID CHAR(255) NOT NULL,"
            sCmd = sCmd & " MaxT FLOAT,"
            sCmd = sCmd & " MinT FLOAT,"
            sCmd = sCmd & " MaxWorkPressure FLOAT,"
            sCmd = sCmd & " TestPressure FLOAT,"
            sCmd = sCmd & " Permitted_diff_press_diff FLOAT,"
            ' The composite primary key allows one limits row per pair, which is why
            ' Salva_Limiti_Pressioni finds at most one row to update.
            sCmd = sCmd & " PRIMARY KEY (Press_GUID,Guaina_GUID));"
            If sCmd <> "" Then
                Dim objCommand As New OleDb.OleDbCommand(sCmd, cn)
                Try
                    objCommand.ExecuteNonQuery()
                Catch ex As Exception
                    If ModUtility.isDebugMode() Then Debugger.Break()
                End Try
            End If
        End If

        If UtilityDB.ControllaEsistanzaTabella("Tbl_Pressioni_Piastre", cn) = False Then
            Dim sCmd As String
            sCmd = "CREATE TABLE Tbl_Pressioni_Piastre ("
            sCmd = sCmd & " IDASS INT,"
            sCmd = sCmd & " Press_GUID CHAR(255) WITH COMPRESSION,"
            sCmd = sCmd & " Piastra_GUID CHAR(255) WITH COMPRESSION,"
            ' The key is IDASS alone, so the schema does not stop a pair from repeating.
            ' SalvaAssociazioneModelloPressione checks for the pair before it inserts.
            sCmd = sCmd & " PRIMARY KEY (IDASS));"
            If sCmd <> "" Then
                Dim objCommand As New OleDb.OleDbCommand(sCmd, cn)
                Try
                    objCommand.ExecuteNonQuery()
                Catch ex As Exception
                    If ModUtility.isDebugMode() Then Debugger.Break()
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Creates Tbl_Opzioni keyed by NomeOpzione when it is missing. An exception from the CREATE is
    ''' ignored here without the debug break that the other table helpers use.
    ''' </summary>
    Private Sub ControllaCreaTabellaOpzioni(ByRef cn As OleDb.OleDbConnection)
        If UtilityDB.ControllaEsistanzaTabella("Tbl_Opzioni", cn) = False Then

            Dim sCmd As String
            sCmd = "CREATE TABLE Tbl_Opzioni ("
            sCmd = sCmd & " NomeOpzione CHAR(255) NOT NULL,"
            sCmd = sCmd & " Valore CHAR(255),"
            sCmd = sCmd & " PRIMARY KEY (NomeOpzione));"

            If sCmd <> "" Then
                Dim objCommand As New OleDb.OleDbCommand(sCmd, cn)
                Try
                    objCommand.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a fixed two-item list without touching any database: "Single" with id and key "2",
    ''' and "Mixed" with "1". Because mlist is declared As Object, the three-argument AddItem calls
    ''' are resolved late, at run time.
    ''' </summary>
    Public Function CaricaListaTipologieGeo() As Common.CUniList Implements Common.IDriverPiastre.CaricaListaTipologieGeo

        Dim mlist As Object = New Common.CUniList

        mlist.AddItem("Single", "2", "2")
        mlist.AddItem("Mixed", "1", "1")

        Return mlist

    End Function

    ''' <summary>
    ''' With an index, lists each series of that database, using SERIE as text, the trimmed
    ''' SERIE_GUID as key and -1 as id. It returns Nothing when that database or its connection is
    ''' missing. With -1, the default, it merges the lists of successive indexes.
    ''' </summary>
    Public Function CaricaListaSERIE(Optional ByVal index_db As Integer = -1) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaSERIE

        Dim mList As New Common.CUniList

        Dim i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                Return Nothing
            End If
            If db.Connessione Is Nothing Then
                Return Nothing
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_GeometriePiastra_Serie;")

            Do While myReader.Read
                ' SERIE_GUID is trimmed here. InizializzaGeometria trims the geometry's SERIE_GUID
                ' too, so keys taken from this list compare equal to a loaded geometry's series.
                mList.AddItem(myReader.Item("SERIE"), -1, Trim(myReader.Item("SERIE_GUID")), Nothing)
            Loop

            myReader.Close()
            myReader = Nothing

            Return mList

        Else
            ' Merge pattern shared by the list loaders: call this method for index 0, 1, 2... and
            ' append each result. The loop stops at the first index that returns Nothing, so the
            ' scan ends at the first index without a usable database. Items are copied without
            ' deduplication.
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaListaSERIE(i)

                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, -1, item.GUID, Nothing)
                    Next
                End If

                i = i + 1
            Loop

            Return mList


        End If

    End Function


    ''' <summary>
    ''' Lists Tbl_AngoliSpina in OrderID order, with Tipo_Angolo as text and Id_Angolo as both id
    ''' and key. With -1, the lists of successive databases are merged, so an angle stored in two
    ''' databases appears twice.
    ''' </summary>
    Public Function CaricaListaAngoli(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaAngoli

        Dim mList As New Common.CUniList

        Dim i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                Return Nothing
            End If
            If db.Connessione Is Nothing Then
                Return Nothing
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_AngoliSpina ORDER BY OrderID")

            While myReader.Read
                mList.AddItem(myReader.Item("Tipo_Angolo"), myReader.Item("Id_Angolo"), myReader.Item("Id_Angolo"), Nothing)
            End While

            myReader.Close()
            myReader = Nothing

            Return mList

        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaListaAngoli(i)

                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If

                i = i + 1
            Loop

            Return mList

        End If

    End Function

    ''' <summary>
    ''' Lists geometries, optionally filtered by the enabled flag of one project type and by series.
    ''' The WHERE clause is built before the database is chosen, so the -1 branch passes the same
    ''' filter to each index. Example: Clean with series G gives " WHERE Abilitata_CN &lt;&gt;0 AND
    ''' SERIE_GUID ='G'".
    ''' </summary>
    Public Function CaricaListaGeometrie(ByVal index_db As Integer, Optional ByVal TipoProgetto As Tipi.pTipoPiastre = 0, Optional ByVal GUID_Serie As String = "") As Common.CUniList Implements Common.IDriverPiastre.CaricaListaGeometrie

        Dim mList As New Common.CUniList
        Dim cWHERE As String

        ' Each project type has its own flag column. The same four columns are read into Abilitata
        ' by InizializzaGeometria and written by SalvaGeometria. Any other TipoProgetto value
        ' leaves the type filter out.
        Select Case TipoProgetto
            Case Tipi.pTipoPiastre.Fixed
                cWHERE = " WHERE Abilitata_FF <>0 "
            Case Tipi.pTipoPiastre.Expl
                cWHERE = " WHERE Abilitata_ES <>0 "
            Case Tipi.pTipoPiastre.Clean
                cWHERE = " WHERE Abilitata_CN <>0 "
            Case Tipi.pTipoPiastre.VapoPure
                cWHERE = " WHERE Abilitata_VP <>0 "

            Case Else
                cWHERE = ""
        End Select

        ' The series condition is joined with AND when a type filter exists; otherwise it opens
        ' the WHERE clause itself. An empty GUID_Serie adds no series condition.
        If GUID_Serie <> "" Then
            If cWHERE = "" Then
                cWHERE = " WHERE SERIE_GUID ='" & SqlText(GUID_Serie) & "'"
            Else
                cWHERE = cWHERE & " AND SERIE_GUID ='" & SqlText(GUID_Serie) & "'"
            End If

        End If

        Dim i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                Return Nothing
            End If
            If db.Connessione Is Nothing Then
                Return Nothing
            End If

            ' OrderID is the sort key because Sistema_Ordine_Piastre keeps it numbered 1 to n
            ' after every save, delete and move.
            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_GeometriePiastra " & cWHERE & " ORDER BY OrderID")

            While myReader.Read
                mList.AddItem(myReader.Item("Descrizione"), myReader.Item("IdGeometriaPiastra"), myReader.Item("PlateGeometryGUID"), Nothing)
            End While

            myReader.Close()
            myReader = Nothing

            Return mList

        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaListaGeometrie(i, TipoProgetto, GUID_Serie)

                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If

                i = i + 1
            Loop

            Return mList

        End If

    End Function


    ''' <summary>
    ''' Lists geometries whose LivelloAttivazioneMinSel is at or below profiloCorrente, so a higher
    ''' profile sees more geometries. Example: with profiloCorrente 2, rows at levels 0, 1 and 2 are
    ''' listed and a row at 3 is not. A null level fails the SQL comparison, so such rows are left
    ''' out.
    ''' </summary>
    Public Function CaricaListaGeometrie_ByProfilo(ByVal index_db As Integer, ByVal profiloCorrente As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaGeometrie_ByProfilo

        Dim mList As New Common.CUniList

        Dim i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                Return Nothing
            End If
            If db.Connessione Is Nothing Then
                Return Nothing
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_GeometriePiastra WHERE LivelloAttivazioneMinSel<=" & profiloCorrente & " ORDER BY OrderID")

            While myReader.Read
                mList.AddItem(myReader.Item("Descrizione"), myReader.Item("IdGeometriaPiastra"), myReader.Item("PlateGeometryGUID"), Nothing)
            End While

            myReader.Close()
            myReader = Nothing

            Return mList

        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaListaGeometrie_ByProfilo(i, profiloCorrente)

                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If

                i = i + 1
            Loop

            Return mList

        End If

    End Function
    ''' <summary>
    ''' Lists Tbl_Tipologie of one database in OrderID order, with IndiceEnumerato as both id and
    ''' key. This method has no -1 merge; -1 is passed straight to TrovaDB.
    ''' </summary>
    Public Function CaricaListaTipiGeometrie(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaTipiGeometrie

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Tipologie ORDER BY OrderID")

        Dim mList As Common.CUniList

        mList = New Common.CUniList

        Do While myReader.Read
            mList.AddItem(myReader.Item("Descrizione"), myReader.Item("IndiceEnumerato"), myReader.Item("IndiceEnumerato"), Nothing)
        Loop

        myReader.Close()
        myReader = Nothing

        Return mList


    End Function

    ''' <summary>
    ''' Returns the Tipo_Angolo text for an Id_Angolo. It returns an empty string when no row
    ''' matches and Nothing when the database or connection is missing, so callers see two different
    ''' empty results.
    ''' </summary>
    Public Function GetValoreAngolo(ByVal index_db As Integer, ByVal idAngolo As Integer) As String Implements Common.IDriverPiastre.GetValoreAngolo

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim rAngolo As String = ""
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_AngoliSpina WHERE Id_Angolo=" & idAngolo)

        If myReader.Read = True Then
            rAngolo = myReader.Item("Tipo_Angolo")
        End If

        myReader.Close()
        myReader = Nothing


        Return rAngolo

    End Function

    ''' <summary>
    ''' Builds a two-column table (Text, Tag) of the connections stored for one geometry on one
    ''' side. Only rows whose IndiceEnumerato is -1 contribute. Each stored UID is resolved against
    ''' the connection list of mdriverConnessioni to get its text. When the database cannot be
    ''' found, it returns the empty table rather than Nothing.
    ''' </summary>
    Public Function CaricaListaConnessioni_PerGeometria(ByVal index_db As Integer, ByVal mdriverConnessioni As CDriverConnessioni, ByVal GUIDGeometriaPiastra As String, ByVal Circ As Tipi.iCircuito, ByVal Out As Boolean) As Object Implements Common.IDriverPiastre.CaricaListaConnessioni_PerGeometria

        Dim mTable As New DataTable

        mTable.Columns.Add("Text")
        mTable.Columns.Add("Tag")

        If index_db = -1 Then
            ' With -1, the database holding the geometry's GUID is looked up first. If no database
            ' holds it, the search gives -1, and TrovaDB is then asked for index -1.
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoGeometriaPiastra, GUIDGeometriaPiastra)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return mTable
        If db.Connessione Is Nothing Then Return mTable

        Dim objListaConnessioni As Common.CUniList

        ' The connection list is loaded once, before the row loop, and scanned linearly for each
        ' row. It is loaded even when the geometry has no rows.
        objListaConnessioni = mdriverConnessioni.CaricaListaConnessioni(-1, "PHE", -1)

        Dim mTable1 As DataTable = CUtilityDB.GetFilledTable("SELECT * From Tbl_Connessioni_Piastre WHERE GUIDGeometriaPiastra = '" & SqlText(GUIDGeometriaPiastra) & "'", db.Connessione)
        Dim Sfx As String = ""

        ' Example: Out = True with Circ = Primario gives Sfx "_Out_P", so the column
        ' ConnessioneUID_Out_P is read. Any Circ other than Secondario counts as primary.
        If Out = False Then
            Sfx = Sfx & "_In"
        Else
            Sfx = Sfx & "_Out"
        End If

        If Circ <> Tipi.iCircuito.Secondario Then
            Sfx = Sfx & "_P"
        Else
            Sfx = Sfx & "_S"
        End If

        If Not mTable1 Is Nothing Then
            For i = 0 To mTable1.Rows.Count - 1
                ' Prefixing "" turns a DBNull into an empty string. An empty value then falls back
                ' to ConnessioneUID_In_P, because comparing an empty string with Nothing is True
                ' in VB.
                Dim conn As Object = "" & mTable1.Rows(i)("ConnessioneUID" & Sfx)

                If conn = Nothing Then
                    conn = "" & mTable1.Rows(i)("ConnessioneUID_In_P")
                End If

                ' Only rows marked -1 are used here. InizializzaGeometria does the opposite and
                ' skips rows marked -1, so the two methods read disjoint sets of rows.
                If mTable1.Rows(i)("IndiceEnumerato") = -1 Then

                    For j = 0 To objListaConnessioni.Count - 1
                        ' A UID that matches several list entries adds one row per match, and a
                        ' UID that matches none adds nothing.
                        If objListaConnessioni.Item(j).GUID = conn Then
                            mTable.Rows.Add(objListaConnessioni.Item(j).Text, objListaConnessioni.Item(j).GUID)
                        End If
                    Next
                End If

            Next
        End If

        Return mTable

    End Function

    ''' <summary>
    ''' Builds a CGeometriaPiastra from the Tbl_GeometriePiastra row with the given GUID, then adds
    ''' its factors from Tbl_Fattori and its connections from Tbl_Connessioni_Piastre. Columns a
    ''' database may lack are checked with EsisteColonna or ControllaEsistenzaCampo and left at
    ''' defaults. Other columns, including those ControllaDatabase adds, are read directly. Returns
    ''' Nothing when the database or the row is missing.
    ''' </summary>
    Public Function InizializzaGeometria(ByVal index_db As Integer, ByVal GUID As String, ByVal mdriverConnessioni As Object) As Common.CGeometriaPiastra Implements Common.IDriverPiastre.InizializzaGeometria

        If index_db = -1 Then
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoGeometriaPiastra, GUID)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim mPiastra As Common.CGeometriaPiastra = Nothing
        Dim myReader As OleDb.OleDbDataReader

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_GeometriePiastra WHERE PlateGeometryGUID = '" & SqlText(GUID) & "'")

        ' Only the first matching row is used. A GUID present more than once in the table gives
        ' the first row returned by the query.
        If myReader.Read Then
            mPiastra = New Common.CGeometriaPiastra
            mPiastra.Codice = myReader.Item("Codice")


            ' Defaults are assigned before the optional columns are read, so a column that is
            ' absent or holds a non-numeric value leaves these values in place.
            mPiastra.GUID_SERIE = ""

            If ModGenerale.EsisteColonna(myReader, "SERIE_GUID") Then
                mPiastra.GUID_SERIE = Trim("" & myReader.Item("SERIE_GUID"))
            End If

            mPiastra.Descrizione = myReader.Item("Descrizione")
            mPiastra.IdGeometria = myReader.Item("IdGeometriaPiastra")
            mPiastra.CodiceRiferimento = "" & myReader.Item("Riferimento")
            ' ValD is given the unit of each value. Surfaces are set in m², lengths in mm, and
            ' velocities below in m/s, matching the units SalvaGeometria writes back.
            mPiastra.SuperficieDiScambio.ValD("m²") = myReader.Item("PlateSurface")
            mPiastra.Spessore.ValD("mm") = myReader.Item("PlateThickness")
            mPiastra.Lunghezza.ValD("mm") = myReader.Item("PlateLenght")
            mPiastra.Larghezza.ValD("mm") = myReader.Item("PlateWidth")
            mPiastra.ProfonditaCanale.ValD("mm") = myReader.Item("PlateChannel")
            mPiastra.AngoloSpinadiPesce = myReader.Item("PlateAngle")
            mPiastra.PassoCanali.ValD("mm") = 0
            mPiastra.AltezzaZonaScambio.ValD("mm") = 0
            mPiastra.AmpiezzaZonaScambio.ValD("mm") = 0

            mPiastra.TipoCalcoloSuperficie = Tipi.eTipoCalcoloSuperficie.StandardTipoArea
            mPiastra.SuperficieDiScambioP2.ValD("mm") = 0

            If ModGenerale.EsisteColonna(myReader, "PlateChannelWidth") Then
                If IsNumeric(myReader.Item("PlateChannelWidth")) Then
                    mPiastra.PassoCanali.ValD("mm") = myReader.Item("PlateChannelWidth")
                End If
            End If

            If ModGenerale.EsisteColonna(myReader, "PlateChannelZoneHeight") Then
                If IsNumeric(myReader.Item("PlateChannelZoneHeight")) Then
                    mPiastra.AltezzaZonaScambio.ValD("mm") = myReader.Item("PlateChannelZoneHeight")
                End If
            End If

            If ModGenerale.EsisteColonna(myReader, "PlateChannelZoneWidth") Then
                If IsNumeric(myReader.Item("PlateChannelZoneWidth")) Then
                    mPiastra.AmpiezzaZonaScambio.ValD("mm") = myReader.Item("PlateChannelZoneWidth")
                End If
            End If

            If ModGenerale.EsisteColonna(myReader, "SurfaceCalculationType") Then
                If IsNumeric(myReader.Item("SurfaceCalculationType")) Then
                    mPiastra.TipoCalcoloSuperficie = myReader.Item("SurfaceCalculationType")
                End If
            End If

            If ModGenerale.EsisteColonna(myReader, "PlateSurfaceP2") Then
                If IsNumeric(myReader.Item("PlateSurfaceP2")) Then
                    mPiastra.SuperficieDiScambioP2.ValD("m²") = myReader.Item("PlateSurfaceP2")
                End If
            End If
            ' A second surface of zero falls back to PlateSurface, whether the zero comes from a
            ' missing column, a non-numeric value or a stored 0. SuperficieDiScambioP2 therefore
            ' equals the first surface unless a nonzero value is stored.
            If mPiastra.SuperficieDiScambioP2.ValD("m²") = 0 Then
                mPiastra.SuperficieDiScambioP2.ValD("m²") = myReader.Item("PlateSurface")
            End If

            'Nuovo Sistema di Calcolo
            mPiastra.Sistema_Nuovo = ModGenerale.EsisteColonna(myReader, "Sistema_Nuovo") AndAlso CBool(myReader.Item("Sistema_Nuovo"))

            ' AndAlso skips CBool when the Sistema_Nuovo column is absent. With the new system on,
            ' the two coefficient sets come either from the row's _1 and _2 columns, when
            ' Coef_CUSTOM is set, or from GetCoeffAngolo for Angolo_1 and Angolo_2.
            If mPiastra.Sistema_Nuovo Then
                mPiastra.TipoPiastra = myReader.Item("TipoPiastra")
                mPiastra.Angolo_1 = myReader.Item("Angolo_1")
                mPiastra.Angolo_2 = myReader.Item("Angolo_2")
                mPiastra.Coef_CUSTOM = CBool(myReader.Item("Coef_CUSTOM"))
                If mPiastra.Coef_CUSTOM Then
                    mPiastra.C_A1.CHt = myReader.Item("CHt_1")
                    mPiastra.C_A1.Yt = myReader.Item("Yt_1")
                    mPiastra.C_A1.CHl = myReader.Item("CHl_1")
                    mPiastra.C_A1.Yl = myReader.Item("Yl_1")
                    mPiastra.C_A1.Re = myReader.Item("Re_1")
                    mPiastra.C_A1.KPt = myReader.Item("KPt_1")
                    mPiastra.C_A1.Zt = myReader.Item("Zt_1")
                    mPiastra.C_A1.KPl = myReader.Item("KPl_1")
                    mPiastra.C_A1.Zl = myReader.Item("Zl_1")

                    mPiastra.C_A2.CHt = myReader.Item("CHt_2")
                    mPiastra.C_A2.Yt = myReader.Item("Yt_2")
                    mPiastra.C_A2.CHl = myReader.Item("CHl_2")
                    mPiastra.C_A2.Yl = myReader.Item("Yl_2")
                    mPiastra.C_A2.Re = myReader.Item("Re_2")
                    mPiastra.C_A2.KPt = myReader.Item("KPt_2")
                    mPiastra.C_A2.Zt = myReader.Item("Zt_2")
                    mPiastra.C_A2.KPl = myReader.Item("KPl_2")
                    mPiastra.C_A2.Zl = myReader.Item("Zl_2")

                Else
                    ' Without custom coefficients, each angle takes coefficients from database 0's
                    ' Tbl_Angle_Coeff, exact or interpolated. An angle of 0 with no stored row
                    ' gets the default Coeff_NuovoSistema value.
                    mPiastra.C_A1 = GetCoeffAngolo(mPiastra.Angolo_1)
                    mPiastra.C_A2 = GetCoeffAngolo(mPiastra.Angolo_2)
                End If
            End If


            mPiastra.NumeroMininoPiastre = myReader.Item("NPMin")
            mPiastra.NumeroMassimoPiastre = myReader.Item("NPMax")
            mPiastra.StepListaPiastre = Trim("" & myReader.Item("StepListaPiastre"))

            ' Concatenating "0" before the value turns a DBNull into "0" before ModUtility.Vals
            ' converts it. A stored 12.5 becomes the text "012.5". The same prefix is applied to
            ' the weight and volume columns below.
            mPiastra.QuotaSerraggio.ValD("mm") = ModUtility.Vals("0" & myReader.Item("QuotaSerr"))


            mPiastra.QuotaSerraggio_Fixed.ValD("mm") = ModUtility.Vals("0" & myReader.Item("Fixed_QuotaSerr"))
            mPiastra.Volume_per_Weight = ModUtility.Vals("0" & myReader.Item("Volume"))
            mPiastra.Fixed_Weight = ModUtility.Vals("0" & myReader.Item("Fixed_Weight"))

            mPiastra.Volume_Fluido = ModUtility.Vals("0" & myReader.Item("Volume_Fluido"))
            mPiastra.DiametroInternoCollettore.ValD("mm") = myReader.Item("InterlDiameter")

            mPiastra.GUID = myReader.Item("PlateGeometryGUID")
            ' The enabled flags map column to type as Abilitata_FF to Fixed, Abilitata_ES to Expl,
            ' Abilitata_CN to Clean and Abilitata_VP to VapoPure. The same mapping appears in
            ' CaricaListaGeometrie and SalvaGeometria.
            mPiastra.Abilitata(Tipi.pTipoPiastre.Fixed) = myReader.Item("Abilitata_FF")
            mPiastra.Abilitata(Tipi.pTipoPiastre.Expl) = myReader.Item("Abilitata_ES")
            mPiastra.Abilitata(Tipi.pTipoPiastre.Clean) = myReader.Item("Abilitata_CN")
            mPiastra.Abilitata(Tipi.pTipoPiastre.VapoPure) = myReader.Item("Abilitata_VP")
            mPiastra.Saldobrasata = myReader.Item("Saldobrasata")
            mPiastra.VelocitaLiquidiMin.ValD("m/s") = myReader.Item("VelMinL")
            mPiastra.VelocitaLiquidiMax.ValD("m/s") = myReader.Item("VelMaxL")
            mPiastra.VelocitaGasMin.ValD("m/s") = myReader.Item("VelMinG")
            mPiastra.VelocitaGasMax.ValD("m/s") = myReader.Item("VelMaxG")
            mPiastra.OrderID = myReader.Item("OrderID")

            ' This ControllaEsistenzaCampo overload takes the reader. AbilitataSelezione defaults
            ' to True when the column is absent, while CodiceWR, Coeff_C and
            ' LivelloAttivazioneMinSelezione keep the values the new CGeometriaPiastra starts
            ' with.
            If UtilityDB.ControllaEsistenzaCampo(myReader, "AbilitataSelezione") Then
                mPiastra.AbilitataSelezione = myReader.Item("AbilitataSelezione")
            Else
                mPiastra.AbilitataSelezione = True
            End If

            If UtilityDB.ControllaEsistenzaCampo(myReader, "CodiceWR") Then
                mPiastra.CodiceWR = "" & myReader.Item("CodiceWR")
            End If

            If UtilityDB.ControllaEsistenzaCampo(myReader, "Coeff_C") Then
                mPiastra.Coeff_C = "" & myReader.Item("Coeff_C")
            End If

            If UtilityDB.ControllaEsistenzaCampo(myReader, "LivelloAttivazioneMinSel") Then
                mPiastra.LivelloAttivazioneMinSelezione = myReader.Item("LivelloAttivazioneMinSel")
            End If
        End If


        ' The main reader is closed before the factor and connection queries open their own
        ' readers on the same connection. With no row found, the method returns Nothing before
        ' those queries run.
        myReader.Close() : myReader = Nothing
        If mPiastra Is Nothing Then Return Nothing

        'FATTORI

        Dim myReaderFattore As OleDb.OleDbDataReader

        ' Each Tbl_Fattori row holds four factors for one project type (IndiceEnumerato) and one
        ' side (Lato). SalvaGeometria writes eight such rows: four types times two sides.
        myReaderFattore = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Fattori WHERE GUIDGeometriaPiastra = '" & SqlText(mPiastra.GUID) & "'")

        If Not myReaderFattore Is Nothing Then

            Dim Modo As Common.Tipi.pTipoPiastre
            Dim Circ As Common.Tipi.iCircuito

            ' Rows for the same type and side overwrite one another, so the last row read wins.
            Do While myReaderFattore.Read
                Modo = myReaderFattore.Item("IndiceEnumerato")
                Circ = myReaderFattore.Item("Lato")
                mPiastra.Fattore_Scambio_Regime_Turbolento(Modo, Circ) = myReaderFattore.Item("Scambio_Turbolento")
                mPiastra.Fattore_Scambio_Regime_Laminare(Modo, Circ) = myReaderFattore.Item("Scambio_Laminare")
                mPiastra.Fattore_Attrito_Regime_Turbolento(Modo, Circ) = myReaderFattore.Item("Attrito_Turbolento")
                mPiastra.Fattore_Attrito_Regime_Laminare(Modo, Circ) = myReaderFattore.Item("Attrito_Laminare")
            Loop

            myReaderFattore.Close()
            myReaderFattore = Nothing

        End If

        'CONNESSIONI

        Dim myReaderBis As OleDb.OleDbDataReader

        ' Connection rows are matched on the geometry's stored GUID, as held in mPiastra.GUID,
        ' rather than the GUID the caller passed in.
        myReaderBis = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connessioni_Piastre WHERE GUIDGeometriaPiastra = '" & SqlText(mPiastra.GUID) & "'")

        If Not myReaderBis Is Nothing Then

            Dim Modo As Common.Tipi.pTipoPiastre

            Do While myReaderBis.Read
                Modo = myReaderBis.Item("IndiceEnumerato")

                ' Rows marked -1 are skipped here. Each other row fills inlet and outlet on both
                ' sides from its four UID columns, and each UID is resolved with index -1 by
                ' mdriverConnessioni. Because that parameter is typed As Object, the call is
                ' resolved at run time.
                If Modo <> -1 Then
                    mPiastra.Connessione_Ingresso(Modo, Tipi.iCircuito.Primario) = mdriverConnessioni.InizializzaConnessione(-1, "" & myReaderBis.Item("ConnessioneUID_In_P"), True)
                    mPiastra.Connessione_Uscita(Modo, Tipi.iCircuito.Primario) = mdriverConnessioni.InizializzaConnessione(-1, "" & myReaderBis.Item("ConnessioneUID_Out_P"), True)

                    mPiastra.Connessione_Ingresso(Modo, Tipi.iCircuito.Secondario) = mdriverConnessioni.InizializzaConnessione(-1, "" & myReaderBis.Item("ConnessioneUID_In_S"), True)
                    mPiastra.Connessione_Uscita(Modo, Tipi.iCircuito.Secondario) = mdriverConnessioni.InizializzaConnessione(-1, "" & myReaderBis.Item("ConnessioneUID_Out_S"), True)

                End If

            Loop

            myReaderBis.Close()
            myReaderBis = Nothing

        End If

        Return mPiastra

    End Function

    ''' <summary>
    ''' Returns coefficients for an angle from Tbl_Angle_Coeff in database 0. It uses the exact row
    ''' for CInt(Angolo) when one exists; otherwise it interpolates between the two stored angles
    ''' around it, clamped to the first or last row outside the stored range. It returns the default
    ''' Coeff_NuovoSistema when there is no database, the first query gives Nothing, or the angle is
    ''' 0 with no exact row.
    ''' </summary>
    Public Function GetCoeffAngolo(ByVal Angolo As Double) As Common.CGeometriaPiastra.Coeff_NuovoSistema

        Dim retCoeff As CGeometriaPiastra.Coeff_NuovoSistema

        Dim Db As CDatabaseMDB = TrovaDB(c_CategoriaDB, 0, "")

        If Db Is Nothing Then Return retCoeff
        If Db.Connessione Is Nothing Then Return retCoeff

        Dim idxInf As Long
        Dim idxSup As Long

        ' The exact lookup rounds the angle with CInt, so 44.6 looks for row 45 and 44.4 for row
        ' 44. CInt rounds halves to even, so 44.5 looks for row 44.
        Dim dt As DataTable = CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Angle_Coeff WHERE ANGLE=" & CInt(Angolo) & ";", Db.Connessione)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                retCoeff.CHt = dt.Rows(0).Item("CHt")
                retCoeff.Yt = dt.Rows(0).Item("Yt")
                retCoeff.CHl = dt.Rows(0).Item("CHl")
                retCoeff.Yl = dt.Rows(0).Item("Yl")
                retCoeff.Re = dt.Rows(0).Item("Re")
                retCoeff.KPt = dt.Rows(0).Item("KPt")
                retCoeff.Zt = dt.Rows(0).Item("Zt")
                retCoeff.KPl = dt.Rows(0).Item("KPl")
                retCoeff.Zl = dt.Rows(0).Item("Zl")

            ElseIf Angolo <> 0 Then

                ' With no exact row, every row is loaded in ANGLE order so the bracketing pair can
                ' be found by index.
                dt = CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Angle_Coeff ORDER BY ANGLE;", Db.Connessione)

                If dt.Rows.Count > 0 Then

                    Dim MaxRow As Long
                    Dim MinAngle As Double
                    Dim MaxAngle As Double
                    Dim idx As Long

                    MaxRow = dt.Rows.Count - 1

                    MinAngle = dt.Rows(0).Item("ANGLE")
                    MaxAngle = dt.Rows(MaxRow).Item("ANGLE")

                    ' Example with rows 30, 45 and 60: an angle of 20 gives idxInf = idxSup = 0,
                    ' so row 30's values are used as they are; 70 gives both indices 2, so row
                    ' 60's values are used.
                    If Angolo - MinAngle <= 0 Then
                        idxInf = 0
                        idxSup = 0
                    ElseIf Angolo - MaxAngle < 0 Then
                        ' Example with rows 30, 45, 60 and Angolo 50: idx 1 holds 45, which is
                        ' below 50, and idx 2 holds 60, so idxInf = 1 and idxSup = 2.
                        For idx = 1 To MaxRow
                            If Angolo <= dt.Rows(idx).Item("ANGLE") Then
                                idxInf = idx - 1
                                idxSup = idx
                                Exit For
                            End If
                        Next idx
                    Else
                        idxInf = MaxRow
                        idxSup = MaxRow

                    End If

                    ' InterpolaColonna declares the angle As Integer, so the Double angle is
                    ' rounded on the way in. With rows 45 and 60 and Angolo 50, CHt = 0.3 + (50 -
                    ' 45) * (0.108 - 0.3) / 15 = 0.236.
                    retCoeff.CHt = InterpolaColonna(Angolo, dt, "CHt", idxInf, idxSup)
                    retCoeff.Yt = InterpolaColonna(Angolo, dt, "Yt", idxInf, idxSup)
                    retCoeff.CHl = InterpolaColonna(Angolo, dt, "CHl", idxInf, idxSup)
                    retCoeff.Yl = InterpolaColonna(Angolo, dt, "Yl", idxInf, idxSup)
                    retCoeff.Re = InterpolaColonna(Angolo, dt, "Re", idxInf, idxSup)
                    retCoeff.KPt = InterpolaColonna(Angolo, dt, "KPt", idxInf, idxSup)
                    retCoeff.Zt = InterpolaColonna(Angolo, dt, "Zt", idxInf, idxSup)
                    retCoeff.KPl = InterpolaColonna(Angolo, dt, "KPl", idxInf, idxSup)
                    retCoeff.Zl = InterpolaColonna(Angolo, dt, "Zl", idxInf, idxSup)
                End If

            End If

        End If

        Return retCoeff

    End Function

    ''' <summary>
    ''' Reads both endpoints and their ANGLE values from dt, so i1 and i2 must index the
    ''' ANGLE-ordered table that GetCoeffAngolo loaded. Column C must exist and hold values
    ''' convertible to Double.
    ''' </summary>
    Private Function InterpolaColonna(ByVal Angolo As Integer, ByRef dt As DataTable, ByVal C As String, ByVal i1 As Integer, ByVal i2 As Integer) As Double

        Dim Y1 As Double
        Dim Y2 As Double
        Dim X1 As Double
        Dim X2 As Double

        Y1 = dt.Rows(i1).Item(C)
        Y2 = dt.Rows(i2).Item(C)

        X1 = dt.Rows(i1).Item("ANGLE")
        X2 = dt.Rows(i2).Item("ANGLE")


        ' This is the straight line through (X1, Y1) and (X2, Y2). When i1 and i2 point at the same
        ' row, an angle outside the stored range, that row's value holds.
        If X2 = X1 Then Return Y1
        InterpolaColonna = Y1 + (Angolo - X1) * (Y2 - Y1) / (X2 - X1)

    End Function
    ''' <summary>
    ''' Upserts the geometry row matched by Piastra.GUID. An unknown or empty GUID creates a row
    ''' with a new GUID, IdGeometriaPiastra and OrderID. After the update, it renumbers OrderID,
    ''' then upserts factor and connection rows for four project types under the stored GUID.
    ''' Returns that GUID, or Nothing when the database is missing.
    ''' </summary>
    Public Function SalvaGeometria(ByVal index_db As Integer, ByVal Piastra As Common.CGeometriaPiastra) As String Implements Common.IDriverPiastre.SalvaGeometria


        Dim Db As CDatabaseMDB
        Dim retGuid As String

        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Return Nothing
        If Db.Connessione Is Nothing Then Return Nothing

        Dim objDataSet As New DataSet

        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_GeometriePiastra WHERE PlateGeometryGUID = '" & SqlText(Piastra.GUID) & "'", Db.Connessione)

        objAdapter.Fill(objDataSet, "Tbl_GeometriePiastra")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_GeometriePiastra")
        Dim mRow As DataRow


        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
            ' For an existing row, OrderID is taken from the object, so the caller sets its
            ' position. The renumbering that follows the update then rewrites all OrderID values
            ' as 1 to n in that order.
            mRow("PlateGeometryGUID") = Piastra.GUID
            mRow("OrderID") = Piastra.OrderID
        Else
            mRow = mTable.NewRow()
            mRow("PlateGeometryGUID") = UtilityDB.CreateGUID
            ' A new row takes IdGeometriaPiastra and OrderID from UtilityDB.NewId for those
            ' columns of this table.
            mRow("IdGeometriaPiastra") = UtilityDB.NewId(Db.Connessione, "Tbl_GeometriePiastra", "IdGeometriaPiastra")
            mRow("OrderID") = UtilityDB.NewId(Db.Connessione, "Tbl_GeometriePiastra", "OrderID")
            mTable.Rows.Add(mRow)
        End If

        ' Captured before the data columns are written, so the return value is the stored key,
        ' including a freshly created one.
        retGuid = mRow("PlateGeometryGUID")

        With Piastra
            mRow("Codice") = .Codice
            mRow("SERIE_GUID") = .GUID_SERIE
            mRow("Descrizione") = .Descrizione
            mRow("Riferimento") = .CodiceRiferimento
            mRow("PlateSurface") = .SuperficieDiScambio.ValD("m²")
            mRow("PlateThickness") = .Spessore.ValD("mm")
            mRow("PlateLenght") = .Lunghezza.ValD("mm")
            mRow("PlateWidth") = .Larghezza.ValD("mm")
            mRow("PlateChannel") = .ProfonditaCanale.ValD("mm")
            mRow("PlateAngle") = .AngoloSpinadiPesce

            ' Optional columns are written only when the filled table has them. Columns.Contains
            ' checks the schema that Fill loaded, so it reflects the database, not the object.
            If mTable.Columns.Contains("PlateSurfaceP2") Then
                mRow("PlateSurfaceP2") = .SuperficieDiScambioP2.ValD("m²")
            End If

            If mTable.Columns.Contains("PlateChannelWidth") Then
                mRow("PlateChannelWidth") = .PassoCanali.ValD("mm")
            End If

            If mTable.Columns.Contains("PlateChannelZoneHeight") Then
                mRow("PlateChannelZoneHeight") = .AltezzaZonaScambio.ValD("mm")
            End If

            If mTable.Columns.Contains("PlateChannelZoneWidth") Then
                mRow("PlateChannelZoneWidth") = .AmpiezzaZonaScambio.ValD("mm")
            End If

            If mTable.Columns.Contains("SurfaceCalculationType") Then
                mRow("SurfaceCalculationType") = CInt(.TipoCalcoloSuperficie)
            End If

            'MODIFICA RELATIVA AL NUOVO SISTEMA DI CALCOLO
            If mTable.Columns.Contains("Sistema_Nuovo") Then
                mRow("Sistema_Nuovo") = .Sistema_Nuovo
            End If

            If mTable.Columns.Contains("TipoPiastra") Then
                mRow("TipoPiastra") = .TipoPiastra
            End If

            If mTable.Columns.Contains("Coef_CUSTOM") Then
                mRow("Coef_CUSTOM") = .Coef_CUSTOM
            End If

            If mTable.Columns.Contains("Angolo_1") Then
                mRow("Angolo_1") = .Angolo_1
            End If

            If mTable.Columns.Contains("Angolo_2") Then
                mRow("Angolo_2") = .Angolo_2
            End If

            ' Coefficient sets are written only when Coef_CUSTOM is set. Otherwise the _1 and _2
            ' columns keep their previous values, and InizializzaGeometria ignores them and asks
            ' GetCoeffAngolo instead.
            If .Coef_CUSTOM Then
                If mTable.Columns.Contains("CHt_1") Then
                    mRow("CHt_1") = .C_A1.CHt
                End If
                If mTable.Columns.Contains("Yt_1") Then
                    mRow("Yt_1") = .C_A1.Yt
                End If
                If mTable.Columns.Contains("CHl_1") Then
                    mRow("CHl_1") = .C_A1.CHl
                End If
                If mTable.Columns.Contains("Yl_1") Then
                    mRow("Yl_1") = .C_A1.Yl
                End If
                If mTable.Columns.Contains("Re_1") Then
                    mRow("Re_1") = .C_A1.Re
                End If
                If mTable.Columns.Contains("KPt_1") Then
                    mRow("KPt_1") = .C_A1.KPt
                End If
                If mTable.Columns.Contains("Zt_1") Then
                    mRow("Zt_1") = .C_A1.Zt
                End If
                If mTable.Columns.Contains("KPl_1") Then
                    mRow("KPl_1") = .C_A1.KPl
                End If
                If mTable.Columns.Contains("Zl_1") Then
                    mRow("Zl_1") = .C_A1.Zl
                End If

                If mTable.Columns.Contains("CHt_2") Then
                    mRow("CHt_2") = .C_A2.CHt
                End If
                If mTable.Columns.Contains("Yt_2") Then
                    mRow("Yt_2") = .C_A2.Yt
                End If
                If mTable.Columns.Contains("CHl_2") Then
                    mRow("CHl_2") = .C_A2.CHl
                End If
                If mTable.Columns.Contains("Yl_2") Then
                    mRow("Yl_2") = .C_A2.Yl
                End If
                If mTable.Columns.Contains("Re_2") Then
                    mRow("Re_2") = .C_A2.Re
                End If
                If mTable.Columns.Contains("KPt_2") Then
                    mRow("KPt_2") = .C_A2.KPt
                End If
                If mTable.Columns.Contains("Zt_2") Then
                    mRow("Zt_2") = .C_A2.Zt
                End If
                If mTable.Columns.Contains("KPl_2") Then
                    mRow("KPl_2") = .C_A2.KPl
                End If
                If mTable.Columns.Contains("Zl_2") Then
                    mRow("Zl_2") = .C_A2.Zl
                End If
            End If

            ' These columns are written without a check, so ControllaDatabase must have added
            ' QuotaSerr, Fixed_QuotaSerr, Volume, Fixed_Weight, Volume_Fluido, StepListaPiastre
            ' and SERIE_GUID to this database beforehand.
            mRow("InterlDiameter") = .DiametroInternoCollettore.ValD("mm")
            mRow("QuotaSerr") = .QuotaSerraggio.ValD("mm")

            mRow("Fixed_QuotaSerr") = .QuotaSerraggio_Fixed.ValD("mm")
            mRow("Volume") = .Volume_per_Weight
            mRow("Fixed_Weight") = .Fixed_Weight


            mRow("Volume_Fluido") = .Volume_Fluido
            mRow("NPMin") = .NumeroMininoPiastre
            mRow("NPMax") = .NumeroMassimoPiastre
            mRow("StepListaPiastre") = .StepListaPiastre

            mRow("Abilitata_FF") = .Abilitata(Tipi.pTipoPiastre.Fixed)
            mRow("Abilitata_ES") = .Abilitata(Tipi.pTipoPiastre.Expl)
            mRow("Abilitata_CN") = .Abilitata(Tipi.pTipoPiastre.Clean)
            mRow("Abilitata_VP") = .Abilitata(Tipi.pTipoPiastre.VapoPure)

            mRow("Saldobrasata") = .Saldobrasata

            mRow("VelMinL") = .VelocitaLiquidiMin.ValD("m/s")
            mRow("VelMaxL") = .VelocitaLiquidiMax.ValD("m/s")
            mRow("VelMinG") = .VelocitaGasMin.ValD("m/s")
            mRow("VelMaxG") = .VelocitaGasMax.ValD("m/s")

            ' These four checks use the DataRow overload of ControllaEsistenzaCampo. A column the
            ' database lacks is skipped rather than raising an error on assignment.
            If UtilityDB.ControllaEsistenzaCampo(mRow, "AbilitataSelezione") Then
                mRow("AbilitataSelezione") = .AbilitataSelezione
            End If

            If UtilityDB.ControllaEsistenzaCampo(mRow, "CodiceWR") Then
                mRow("CodiceWR") = .CodiceWR
            End If

            If UtilityDB.ControllaEsistenzaCampo(mRow, "Coeff_C") Then
                mRow("Coeff_C") = .Coeff_C
            End If

            If UtilityDB.ControllaEsistenzaCampo(mRow, "LivelloAttivazioneMinSel") Then
                mRow("LivelloAttivazioneMinSel") = .LivelloAttivazioneMinSelezione
            End If

        End With

        ' Writing the stored GUID back matters for a new geometry. SalvaFattori and
        ' SalvaConnessioni key their rows by Piastra.GUID, so without this step they would use the
        ' old or empty GUID.
        Piastra.GUID = mRow("PlateGeometryGUID")

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_GeometriePiastra")

        ' Renumbering runs after the update so that a newly inserted row is included in the 1 to n
        ' sequence.
        Sistema_Ordine_Piastre(index_db)

        ' Factors and connections are saved for the four project types. Each SalvaFattori call
        ' writes both sides, giving eight factor rows and four connection rows per geometry.
        SalvaFattori(Db, Piastra, Tipi.pTipoPiastre.Clean)
        SalvaFattori(Db, Piastra, Tipi.pTipoPiastre.VapoPure)
        SalvaFattori(Db, Piastra, Tipi.pTipoPiastre.Fixed)
        SalvaFattori(Db, Piastra, Tipi.pTipoPiastre.Expl)

        SalvaConnessioni(Db, Piastra, Tipi.pTipoPiastre.Clean)
        SalvaConnessioni(Db, Piastra, Tipi.pTipoPiastre.VapoPure)
        SalvaConnessioni(Db, Piastra, Tipi.pTipoPiastre.Fixed)
        SalvaConnessioni(Db, Piastra, Tipi.pTipoPiastre.Expl)

        Return retGuid

    End Function

    ' * Solo Fixed, Explor, Clean, Vapor
    Private Sub SalvaFattori(ByRef myDatabase As CDatabaseMDB, ByRef Piastra As Common.CGeometriaPiastra, ByVal Modo As Tipi.pTipoPiastre)
        ' Writes the primary side first, then the secondary side, one Tbl_Fattori row each.
        SalvaFattore(myDatabase, Piastra, Modo, Tipi.iCircuito.Primario)
        SalvaFattore(myDatabase, Piastra, Modo, Tipi.iCircuito.Secondario)
    End Sub

    ''' <summary>
    ''' Upserts the Tbl_Fattori row for one geometry, type and side, with the enum values
    ''' concatenated as numbers. A new row gets an ID from NewId plus the three key columns. In
    ''' either case, the four factors are overwritten from the object.
    ''' </summary>
    Private Sub SalvaFattore(ByRef myDatabase As CDatabaseMDB, ByRef Piastra As Common.CGeometriaPiastra, ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito)

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_Fattori WHERE GUIDGeometriaPiastra = '" & SqlText(Piastra.GUID) & "' AND IndiceEnumerato=" & Modo & " AND Lato=" & Circ & ";", myDatabase.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Fattori")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Fattori")
        Dim mRow As DataRow

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("ID") = UtilityDB.NewId(myDatabase.Connessione, "Tbl_Fattori", "ID")
            mRow("GUIDGeometriaPiastra") = Piastra.GUID
            mRow("IndiceEnumerato") = Modo
            mRow("Lato") = Circ
            mTable.Rows.Add(mRow)
        End If

        mRow("Scambio_Turbolento") = Piastra.Fattore_Scambio_Regime_Turbolento(Modo, Circ)
        mRow("Scambio_Laminare") = Piastra.Fattore_Scambio_Regime_Laminare(Modo, Circ)

        mRow("Attrito_Turbolento") = Piastra.Fattore_Attrito_Regime_Turbolento(Modo, Circ)
        mRow("Attrito_Laminare") = Piastra.Fattore_Attrito_Regime_Laminare(Modo, Circ)

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Fattori")

    End Sub

    ''' <summary>
    ''' Deletes the geometry row with its Tbl_Fattori and Tbl_Connessioni_Piastre rows, then
    ''' renumbers OrderID. A missing database or connection returns the default False. Otherwise it
    ''' returns True whether or not any row matched.
    ''' </summary>
    Public Function EliminaGeometria(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements Common.IDriverPiastre.EliminaGeometria

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Function
        If db.Connessione Is Nothing Then Exit Function

        Dim Comando As String
        Comando = "DELETE FROM Tbl_GeometriePiastra WHERE PlateGeometryGUID = '" & SqlText(GUID) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Comando = "DELETE FROM Tbl_Fattori WHERE GUIDGeometriaPiastra = '" & SqlText(GUID) & "'"
        objCommand = New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Comando = "DELETE FROM Tbl_Connessioni_Piastre WHERE GUIDGeometriaPiastra = '" & SqlText(GUID) & "'"
        objCommand = New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Sistema_Ordine_Piastre(index_db)

        Return True

    End Function

    ''' <summary>
    ''' Returns True when the geometry joins at least one Tbl_PP_Piastre row (IdGeometriaPiastra =
    ''' PlateId) and at least one Tbl_PP_Telai row (the same Codice). A geometry missing either join
    ''' is reported as not complete. With -1, the database is located by the geometry's GUID first.
    ''' </summary>
    Public Function IsGeometriaCompleta(ByVal index_db As Integer, ByVal guidGeometria As String) As Boolean Implements Common.IDriverPiastre.IsGeometriaCompleta

        If index_db = -1 Then
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoGeometriaPiastra, guidGeometria)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return False
        If db.Connessione Is Nothing Then Return False

        Dim Result As Boolean = False

        Dim myReaderBis As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From (Tbl_GeometriePiastra AS G INNER JOIN Tbl_PP_Piastre AS P ON G.IdGeometriaPiastra=P.PlateId) INNER JOIN Tbl_PP_Telai AS T ON G.Codice=T.Codice WHERE PlateGeometryGUID = '" & SqlText(guidGeometria) & "'")
        If myReaderBis.Read Then
            Result = True
        End If

        myReaderBis.Close()

        Return Result
    End Function

    ''' <summary>
    ''' Upserts one Tbl_Connessioni_Piastre row per geometry and project type. The four UID columns
    ''' are filled from GetDescConnessioneIn and GetDescConnessioneOut, and InizializzaGeometria
    ''' reads those same columns back as connection UIDs for mdriverConnessioni.
    ''' </summary>
    Private Sub SalvaConnessioni(ByRef myDatabase As CDatabaseMDB, ByRef Piastra As Common.CGeometriaPiastra, ByVal Modo As Tipi.pTipoPiastre)

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_Connessioni_Piastre WHERE GUIDGeometriaPiastra = '" & SqlText(Piastra.GUID) & "' AND IndiceEnumerato=" & Modo & ";", myDatabase.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Connessioni_Piastre")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Connessioni_Piastre")
        Dim mRow As DataRow

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("ID") = UtilityDB.NewId(myDatabase.Connessione, "Tbl_Connessioni_Piastre", "ID")
            mRow("GUIDGeometriaPiastra") = Piastra.GUID
            mRow("IndiceEnumerato") = Modo
            mTable.Rows.Add(mRow)
        End If

        mRow("ConnessioneUID_In_P") = Piastra.GetDescConnessioneIn(Modo, Tipi.iCircuito.Primario, True)
        mRow("ConnessioneUID_Out_P") = Piastra.GetDescConnessioneOut(Modo, Tipi.iCircuito.Primario, True)

        mRow("ConnessioneUID_In_S") = Piastra.GetDescConnessioneIn(Modo, Tipi.iCircuito.Secondario, True)
        mRow("ConnessioneUID_Out_S") = Piastra.GetDescConnessioneOut(Modo, Tipi.iCircuito.Secondario, True)

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Connessioni_Piastre")

    End Sub

    ''' <summary>
    ''' Lists Tbl_Connessioni in OrderID order, with Descrizione as text, IdConnessione as id and
    ''' ConnectionUID as key. With -1, the lists of successive databases are merged. Assigning
    ''' Nothing to the function name and exiting returns Nothing, just as Return Nothing would.
    ''' </summary>
    Public Function CaricaListaConnessioni(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaConnessioni

        Dim mList As New Common.CUniList, i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaListaConnessioni = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaListaConnessioni = Nothing
                Exit Function
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Connessioni ORDER BY OrderID")

            Do While myReader.Read
                mList.AddItem(myReader.Item("Descrizione"), myReader.Item("IdConnessione"), myReader.Item("ConnectionUID"), Nothing)
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaListaConnessioni(i)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaListaConnessioni = mList

    End Function

    ''' <summary>
    ''' Deletes the Tbl_Connessioni row with that UID. It returns True after the command runs, or
    ''' the default False when the database is missing. Tbl_Connessioni_Piastre rows that hold the
    ''' UID are kept, and CaricaListaConnessioni_PerGeometria then finds no match for them.
    ''' </summary>
    Public Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements Common.IDriverPiastre.EliminaConnessione
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Function
        If db.Connessione Is Nothing Then Exit Function

        Dim Comando As String
        Comando = "DELETE * FROM [Tbl_Connessioni] WHERE ConnectionUID = '" & SqlText(GUID) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        EliminaConnessione = True

    End Function

    ''' <summary>
    ''' Builds a CConnessionePiastra from the Tbl_Connessioni row with that ConnectionUID, locating
    ''' the database by GUID when index_db is -1. Both paths close the reader. Nothing means there
    ''' was no database or no matching row.
    ''' </summary>
    Public Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Common.CConnessionePiastra Implements Common.IDriverPiastre.InizializzaConnessione

        If index_db = -1 Then
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoConnessione, GUID)
        End If
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim myReader As OleDb.OleDbDataReader
        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Connessioni WHERE ConnectionUID = '" & SqlText(GUID) & "'")
        If myReader.Read = True Then

            Dim mConn As New Common.CConnessionePiastra

            mConn.IdDescrizione = myReader.Item("IdDescrizione")
            ' Diameters are set in mm, the same unit SalvaConnessione uses when it writes them
            ' back.
            mConn.DiametroEsterno.ValD("mm") = myReader.Item("DiamEsterno")
            mConn.DiametroInterno.ValD("mm") = myReader.Item("DiamInterno")

            mConn.IDConnessione = myReader.Item("IdConnessione")
            mConn.OrderID = myReader.Item("OrderID")

            mConn.NomeConnessione = myReader.Item("NomeConnessione")

            myReader.Close()
            myReader = Nothing
            Return mConn

        End If

        myReader.Close()
        myReader = Nothing
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the stored ConnectionUID, or Nothing when the database is missing. Every data
    ''' column, including OrderID, is overwritten from Conn.
    ''' </summary>
    Public Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As Common.CConnessionePiastra) As String Implements Common.IDriverPiastre.SalvaConnessione

        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Return Nothing
        If Db.Connessione Is Nothing Then Return Nothing

        Dim objDataSet As New DataSet
        ' The row is keyed by IdConnessione rather than by GUID. An id that is not found creates a
        ' row with a new IdConnessione and ConnectionUID; the stored ConnectionUID is returned.
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Connessioni WHERE IdConnessione = " & Conn.IDConnessione & "", Db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Connessioni")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Connessioni")
        Dim mRow As DataRow

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("IdConnessione") = UtilityDB.NewId(Db.Connessione, "Tbl_Connessioni", "IdConnessione")
            mRow("ConnectionUID") = UtilityDB.CreateGUID
            mTable.Rows.Add(mRow)
        End If


        ' Assigning to the function name sets the return value without leaving the function, so
        ' the row edits and the update below still run.
        SalvaConnessione = mRow("ConnectionUID")
        mRow("NomeConnessione") = Conn.NomeConnessione
        mRow("IdDescrizione") = Conn.IdDescrizione
        mRow("DiamEsterno") = Conn.DiametroEsterno.ValD("mm")
        mRow("DiamInterno") = Conn.DiametroInterno.ValD("mm")

        mRow("OrderID") = Conn.OrderID

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Connessioni")

        objDataSet = Nothing


    End Function

    ''' <summary>
    ''' Lists the distinct values of column FrameConnection&lt;conn&gt; in Tbl_PP_Telai for a plate
    ''' code and a frame id, matching frames through Tbl_Telai.Modello = FrameType. Example: conn =
    ''' 2 with Conn1 "A" reads FrameConnection2 and adds FrameConnection1='A'; any other conn adds
    ''' no condition. With -1 the merge can repeat values across databases.
    ''' </summary>
    Public Function CaricaDatiConnessioni(ByVal index_db As Integer, ByVal CodicePiastra As String, ByVal idTelaio As Integer, ByVal conn As Integer, Optional ByVal Conn1 As String = "") As Common.CUniList Implements Common.IDriverPiastre.CaricaDatiConnessioni

        Dim mList As New Common.CUniList, i As Integer

        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaDatiConnessioni = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaDatiConnessioni = Nothing
                Exit Function
            End If

            ' The conn number is concatenated into the column name itself, so it must name an
            ' existing FrameConnection column. GROUP BY on that column returns each value once per
            ' database.
            Dim cmd As String = "SELECT PPT.FrameConnection" & conn & " AS Nome From Tbl_PP_Telai AS PPT INNER JOIN Tbl_Telai AS T ON PPT.FrameType=T.Modello WHERE PPT.Codice='" & SqlText(CodicePiastra) & "' AND T.IdTelaio=" & idTelaio & " " & IIf(conn = 2, "AND FrameConnection1='" & SqlText(Conn1) & "'", "") & "GROUP BY PPT.FrameConnection" & conn & ";"
            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

            Do While myReader.Read
                mList.AddItem(myReader.Item("Nome"), -1, Nothing, Nothing)
            Loop
            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaDatiConnessioni(i, CodicePiastra, idTelaio, conn, Conn1)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaDatiConnessioni = mList

    End Function

    ''' <summary>
    ''' Returns every column of the Tbl_Profiles row whose IdProfilo equals the plate type number,
    ''' one item per column: the value as text and the column name as key. Here -1 means database 0,
    ''' not a merge. Nothing means there was no database or no row.
    ''' </summary>
    Public Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_piastra As Tipi.pTipoPiastre) As Common.CUniList Implements Common.IDriverPiastre.CaricaDatiProfilo

        If index_db = -1 Then
            index_db = 0
        End If
        Dim mList As Common.CUniList
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Profiles WHERE IdProfilo = " & tipo_piastra)

        Dim i As Integer

        If myReader.Read Then
            mList = New Common.CUniList
            For i = 0 To myReader.FieldCount - 1
                ' Items follow the reader's column order, so a caller can look a value up by its
                ' column name through the item's key.
                mList.AddItem(myReader(i), -1, myReader.GetName(i), Nothing)
            Next
            myReader.Close()
            myReader = Nothing
            CaricaDatiProfilo = mList
        Else
            myReader.Close()
            myReader = Nothing
            CaricaDatiProfilo = Nothing
        End If

    End Function

    ''' <summary>
    ''' Selects the table and key column that GetIndexDB_ByGUID and GetIndexDB_ByID search.
    ''' GetIndexDB_ByID has no etoConnessione case, so that value falls to its default branch and
    ''' yields 0.
    ''' </summary>
    Private Enum eTipoOggetto
        etoConnessione = 1
        etoGeometriaPiastra = 2
        etoTelaioPiastra = 3
        etoGuarnizionePiastra = 4
        etoPressioneEsercizio = 5
    End Enum

    ''' <summary>
    ''' Scans databases 0, 1, 2... and returns the first index whose table holds the GUID in its key
    ''' column. It returns -1 once it reaches an index with no database or no connection, and -1 for
    ''' an unknown type. Example: a geometry stored only in database 1 is found on the second pass,
    ''' so 1 is returned.
    ''' </summary>
    Private Function GetIndexDB_ByGUID(ByVal tipo_oggetto As eTipoOggetto, ByVal guid_oggetto As String, Optional ByVal tipo_scambiatore As Tipi.fTipoFascio = Nothing) As Integer
        Dim nDB As Integer = 0
        Dim tabella As String
        Dim champo As String

        Select Case tipo_oggetto
            Case eTipoOggetto.etoConnessione
                tabella = "Tbl_Connessioni"
                champo = "ConnectionUID"
            Case eTipoOggetto.etoGeometriaPiastra
                tabella = "Tbl_GeometriePiastra"
                champo = "PlateGeometryGUID"
            Case eTipoOggetto.etoGuarnizionePiastra
                tabella = "Tbl_Guarnizioni"
                champo = "GUID_Guarnizione"
            Case eTipoOggetto.etoTelaioPiastra
                tabella = "Tbl_Telai"
                champo = "GUID_Telai"
            Case eTipoOggetto.etoPressioneEsercizio
                tabella = "Tbl_Pressioni"
                champo = "Press_GUID"
            Case Else
                GetIndexDB_ByGUID = -1 : Return GetIndexDB_ByGUID
        End Select

        If tabella <> "" Then
            Do While True
                Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, nDB, "")

                If db Is Nothing Then
                    Return -1
                End If
                If db.Connessione Is Nothing Then
                    Return -1
                End If

                ' Only the existence of a row matters here. The reader is closed on both branches
                ' before the next index is tried.
                Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & tabella & " WHERE " & champo & "='" & SqlText(guid_oggetto) & "';")
                If myReader.Read Then
                    myReader.Close()
                    myReader = Nothing
                    Return nDB
                End If
                myReader.Close()
                myReader = Nothing


                nDB = nDB + 1
            Loop
        Else
            Return -1

        End If


    End Function

    ''' <summary>
    ''' Public entry for the geometry case. It returns -1 when no database holds the GUID.
    ''' </summary>
    Public Function GetIndexDB_GeometriaPiastra(ByVal guid_GeometriaPiastra As String) As Integer Implements Common.IDriverPiastre.GetIndexDB_GeometriaPiastra
        Return GetIndexDB_ByGUID(eTipoOggetto.etoGeometriaPiastra, guid_GeometriaPiastra)
    End Function

    ''' <summary>
    ''' Same scan as GetIndexDB_ByGUID, but by numeric id. An unknown type returns 0, not the -1 the
    ''' GUID version returns. An id of -1 returns -1 without opening any database.
    ''' </summary>
    Private Function GetIndexDB_ByID(ByVal tipo_oggetto As eTipoOggetto, ByVal id_oggetto As Integer, Optional ByVal tipo_scambiatore As Tipi.fTipoFascio = Nothing) As Integer
        Dim nDB As Integer = 0
        Dim tabella As String
        Dim champo As String

        Select Case tipo_oggetto
            Case eTipoOggetto.etoGeometriaPiastra
                tabella = "Tbl_GeometriePiastra"
                champo = "IdGeometriaPiastra"
            Case eTipoOggetto.etoGuarnizionePiastra
                tabella = "Tbl_Guarnizioni"
                champo = "IdGuarnizione"
            Case eTipoOggetto.etoTelaioPiastra
                tabella = "Tbl_Telai"
                champo = "IdTelaio"
            Case eTipoOggetto.etoPressioneEsercizio
                tabella = "Tbl_Pressioni"
                champo = "IdPressione"
            Case Else
                GetIndexDB_ByID = 0 : Return GetIndexDB_ByID
        End Select

        If id_oggetto = -1 Then
            Return -1
        End If

        If tabella <> "" Then
            Do While True
                Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, nDB, "")

                If db Is Nothing Then
                    Return -1
                End If
                If db.Connessione Is Nothing Then
                    Return -1
                End If

                Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & tabella & " WHERE " & champo & "=" & id_oggetto & ";")
                If myReader.Read Then
                    myReader.Close()
                    myReader = Nothing
                    Return nDB
                End If
                myReader.Close()
                myReader = Nothing


                nDB = nDB + 1
            Loop
        Else
            Return -1

        End If


    End Function

    ''' <summary>
    ''' Lists every Tbl_Telai row with Modello as text, IdTelaio as id and no key. There is no ORDER
    ''' BY. With -1, the lists of successive databases are merged.
    ''' </summary>
    Public Function CaricaTelai(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaTelai

        Dim mList As New Common.CUniList, i As Integer

        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaTelai = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaTelai = Nothing
                Exit Function
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Telai")

            Do While myReader.Read
                mList.AddItem(myReader.Item("Modello"), myReader.Item("IdTelaio"), Nothing, Nothing)
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaTelai(i)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaTelai = mList

    End Function

    ''' <summary>
    ''' The same list, keeping rows whose LivelloAttivazione is at or above the given level. The
    ''' level overload of CaricaTelaiPiastra keeps levels at or below the given one instead.
    ''' </summary>
    Public Function CaricaTelai(ByVal index_db As Integer, ByVal LivelloAttivazione As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaTelai

        Dim mList As New Common.CUniList, i As Integer

        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaTelai = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaTelai = Nothing
                Exit Function
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Telai WHERE LivelloAttivazione>=" & LivelloAttivazione)

            Do While myReader.Read
                mList.AddItem(myReader.Item("Modello"), myReader.Item("IdTelaio"), Nothing, Nothing)
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaTelai(i, LivelloAttivazione)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaTelai = mList

    End Function
    ''' <summary>
    ''' Lists the Tbl_Telai rows usable with a plate code: Tbl_PP_Telai rows for that code joined to
    ''' Tbl_Telai on FrameType = Modello. The grouping returns each IdTelaio and FrameType pair once
    ''' per database.
    ''' </summary>
    Public Function CaricaTelaiPiastra(ByVal index_db As Integer, ByVal CodicePiastra As String) As Common.CUniList Implements Common.IDriverPiastre.CaricaTelaiPiastra

        Dim mList As New Common.CUniList, i As Integer

        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaTelaiPiastra = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaTelaiPiastra = Nothing
                Exit Function
            End If

            Dim cmd As String = "SELECT T.IdTelaio AS IdTel, PPT.FrameType AS Nome From Tbl_PP_Telai AS PPT INNER JOIN Tbl_Telai AS T ON PPT.FrameType=T.Modello WHERE PPT.Codice='" & SqlText(CodicePiastra) & "' GROUP BY T.IdTelaio, PPT.FrameType;"
            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

            Do While myReader.Read
                mList.AddItem(myReader.Item("Nome"), myReader.Item("IdTel"), Nothing, Nothing)
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaTelaiPiastra(i, CodicePiastra)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaTelaiPiastra = mList

    End Function

    ''' <summary>
    ''' Adds LivelloAttivazione to the grouping and filters in code, keeping rows whose level is at
    ''' or below the given one. Example: with LivelloAttivazione 1, rows at levels 0 and 1 are
    ''' listed and a row at 2 is not.
    ''' </summary>
    Public Function CaricaTelaiPiastra(ByVal index_db As Integer, ByVal CodicePiastra As String, ByVal LivelloAttivazione As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaTelaiPiastra

        Dim mList As New Common.CUniList, i As Integer

        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaTelaiPiastra = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaTelaiPiastra = Nothing
                Exit Function
            End If

            Dim cmd As String = "SELECT T.IdTelaio AS IdTel, PPT.FrameType AS Nome, T.LivelloAttivazione AS LA From Tbl_PP_Telai AS PPT INNER JOIN Tbl_Telai AS T ON PPT.FrameType=T.Modello WHERE PPT.Codice='" & SqlText(CodicePiastra) & "'GROUP BY T.IdTelaio, PPT.FrameType, T.LivelloAttivazione;"
            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

            Do While myReader.Read
                If myReader.Item("LA") <= LivelloAttivazione Then
                    mList.AddItem(myReader.Item("Nome"), myReader.Item("IdTel"), Nothing, Nothing)
                End If
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaTelaiPiastra(i, CodicePiastra, LivelloAttivazione)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaTelaiPiastra = mList

    End Function
    ''' <summary>
    ''' Builds a CTelaioPiastre from Tbl_Telai by IdTelaio, locating the database by id when
    ''' index_db is -1. It returns Nothing when there is no database, no connection or no row.
    ''' </summary>
    Public Function InizializzaTelaioById(ByVal index_db As Integer, ByVal id As Integer) As Common.CTelaioPiastre Implements Common.IDriverPiastre.InizializzaTelaioById
        If index_db = -1 Then
            index_db = GetIndexDB_ByID(eTipoOggetto.etoTelaioPiastra, id)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim mTelaio As Common.CTelaioPiastre = Nothing

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Telai WHERE IdTelaio= " & id & "")

        If myReader.Read Then

            mTelaio = New Common.CTelaioPiastre
            mTelaio.IdModello = myReader.Item("IdTelaio")
            mTelaio.Modello = "" & myReader.Item("Modello")
            mTelaio.GUID = "" & myReader.Item("GUID_Telai")


            ' A null or empty IdDescrizione becomes 0, and Modello and GUID_Telai read as empty
            ' strings when null, because of the "" prefix.
            mTelaio.IdDescrizione = IIf(("" & myReader.Item("IdDescrizione")) = "", 0, myReader.Item("IdDescrizione"))

        End If

        myReader.Close()
        myReader = Nothing

        Return mTelaio


    End Function

    ''' <summary>
    ''' Upserts a Tbl_Telai row by GUID_Telai. A new row gets a fresh GUID, which is written back
    ''' into mTelaio and returned, so the object carries its key after the first save. Only Modello
    ''' and IdDescrizione are saved from the object.
    ''' </summary>
    Public Function SalvaTelaio(ByVal index_db As Integer, ByVal mTelaio As Common.CTelaioPiastre) As String Implements Common.IDriverPiastre.SalvaTelaio

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Telai WHERE GUID_Telai = '" & SqlText(mTelaio.GUID) & "'", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Telai")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Telai")
        Dim mRow As DataRow


        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("GUID_Telai") = UtilityDB.CreateGUID
            mTable.Rows.Add(mRow)
        End If

        ' The GUID is copied to the object and the return value before the data columns are set,
        ' so both reflect the stored key.
        mTelaio.GUID = mRow("GUID_Telai")
        SalvaTelaio = mRow("GUID_Telai")
        mRow("Modello") = mTelaio.Modello

        mRow("IdDescrizione") = mTelaio.IdDescrizione

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Telai")

        objDataSet = Nothing

    End Function

    ''' <summary>
    ''' Deletes the Tbl_Telai row and its Tbl_Prezzi_Pesi_Telai rows by GUID_Telai, in that order. A
    ''' missing database makes it return without deleting anything.
    ''' </summary>
    Public Sub EliminaTelaio(ByVal index_db As Integer, ByVal mGUID As String) Implements Common.IDriverPiastre.EliminaTelaio

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim Comando As String
        Comando = "DELETE FROM Tbl_Telai WHERE GUID_Telai = '" & SqlText(mGUID) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Comando = "DELETE FROM Tbl_Prezzi_Pesi_Telai WHERE GUID_Telai = '" & SqlText(mGUID) & "'"
        objCommand = New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Lists Tbl_Guarnizioni rows with Modello as text, GUID_Guarnizione as key and -1 as id. With
    ''' -1, the lists of successive databases are merged.
    ''' </summary>
    Public Function CaricaGuarnizioni(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaGuarnizioni

        Dim mList As New Common.CUniList, i As Integer
        Dim db As CDatabaseMDB
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaGuarnizioni = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaGuarnizioni = Nothing
                Exit Function
            End If

            Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Guarnizioni")

            Do While myReader.Read
                mList.AddItem(myReader.Item("Modello"), -1, myReader.Item("GUID_Guarnizione"), Nothing)
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaGuarnizioni(i)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaGuarnizioni = mList

    End Function

    ''' <summary>
    ''' Builds a CGuarnizionePiastre from the Tbl_Guarnizioni row with that GUID, locating the
    ''' database when index_db is -1. Nothing means there was no database, no connection or no row.
    ''' </summary>
    Public Function InizializzaGuarnizioneByGUID(ByVal index_db As Integer, ByVal mGUID As String) As Common.CGuarnizionePiastre Implements Common.IDriverPiastre.InizializzaGuarnizioneByGUID

        If index_db = -1 Then
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoGuarnizionePiastra, mGUID)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim mGuarnizione As Common.CGuarnizionePiastre = Nothing

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Guarnizioni WHERE GUID_Guarnizione = '" & SqlText(mGUID) & "'")

        If myReader.Read = True Then
            mGuarnizione = New Common.CGuarnizionePiastre
            mGuarnizione.Modello = "" & myReader.Item("Modello")
            mGuarnizione.IdGuarnizione = myReader.Item("IdGuarnizione")
            mGuarnizione.IdDescrizione = myReader.Item("IdDescrizione")
            mGuarnizione.GUID = myReader.Item("GUID_Guarnizione")
        End If

        myReader.Close()
        myReader = Nothing

        Return mGuarnizione


    End Function

    ''' <summary>
    ''' Deletes the Tbl_Guarnizioni row and its Tbl_Prezzi_Pesi_Temp_Guarn rows by GUID_Guarnizione.
    ''' </summary>
    Public Sub EliminaGuarnizione(ByVal index_db As Integer, ByVal mGUID As String) Implements Common.IDriverPiastre.EliminaGuarnizione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim Comando As String
        Comando = "DELETE FROM Tbl_Guarnizioni WHERE GUID_Guarnizione = '" & SqlText(mGUID) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Comando = "DELETE FROM Tbl_Prezzi_Pesi_Temp_Guarn WHERE GUID_Guarnizione = '" & SqlText(mGUID) & "'"
        objCommand = New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Direction -1 swaps the geometry with the one whose OrderID is one lower, moving it one place
    ''' earlier in the OrderID lists.
    ''' </summary>
    Public Sub MoveUp(ByVal index_db As Integer, ByVal GUID As String) Implements Common.IDriverPiastre.MoveUp
        Move(index_db, GUID, -1)
    End Sub

    ''' <summary>
    ''' Direction +1 swaps it with the geometry one place later.
    ''' </summary>
    Public Sub MoveDown(ByVal index_db As Integer, ByVal GUID As String) Implements Common.IDriverPiastre.MoveDown
        Move(index_db, GUID, 1)
    End Sub

    ''' <summary>
    ''' Swaps the OrderID of a geometry with that of its neighbour. Example: the geometry at 3
    ''' moving down (+1) swaps with the row at 4, ending at 4 while that row takes 3. When the GUID
    ''' is not found, it exits without change.
    ''' </summary>
    Private Sub Move(ByVal index_db As Integer, ByVal GUID As String, ByVal direction As Integer)

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        ' Renumbering first makes OrderID run 1 to n, so the neighbour is always at exactly
        ' OrderID plus or minus one.
        Sistema_Ordine_Piastre(index_db)

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_GeometriePiastra WHERE PlateGeometryGUID='" & SqlText(GUID) & "'")

        Dim ID As Integer
        Dim OrderID As Integer

        If myReader.Read Then
            ID = myReader.Item("IdGeometriaPiastra")
            OrderID = myReader.Item("OrderID")
        Else
            myReader.Close()
            myReader = Nothing
            Exit Sub
        End If

        myReader.Close()
        myReader = Nothing

        Dim objDataSet As New DataSet
        ' Loads the target row, matched by id and current OrderID, and the row at OrderID +
        ' direction.
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_GeometriePiastra WHERE (IdGeometriaPiastra=" & ID & " AND OrderID =" & OrderID & ") OR OrderID =" & (OrderID + direction) & ";", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_GeometriePiastra")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_GeometriePiastra")
        Dim mRow As DataRow

        ' The two rows can arrive in either order, so each one is tested against its current
        ' OrderID rather than assumed to be the target. At either end of the list only one row
        ' comes back and nothing is swapped.
        If mTable.Rows.Count = 2 Then
            mRow = mTable.Rows(0)
            If mRow("OrderID") = OrderID Then
                mRow("OrderID") = OrderID + direction
            Else
                mRow("OrderID") = OrderID
            End If

            mRow = mTable.Rows(1)
            If mRow("OrderID") = OrderID + direction Then
                mRow("OrderID") = OrderID
            Else
                mRow("OrderID") = OrderID + direction
            End If
        End If

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_GeometriePiastra")

        objDataSet = Nothing

    End Sub


    ''' <summary>
    ''' Rewrites OrderID as 1, 2, 3... following the current OrderID order, closing gaps and
    ''' separating duplicates. Example: values 2, 5, 5, 9 become 1, 2, 3, 4, with the order between
    ''' the two 5s set by the query result.
    ''' </summary>
    Private Sub Sistema_Ordine_Piastre(ByVal index_db As Integer)

        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Exit Sub
        If Db.Connessione Is Nothing Then Exit Sub

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_GeometriePiastra ORDER BY OrderID;", Db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_GeometriePiastra")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_GeometriePiastra")
        Dim i As Long
        Dim j As Integer

        ' j starts at the Integer default of 0, so the first row gets 1.
        For i = 0 To mTable.Rows.Count - 1
            j = j + 1
            mTable.Rows(i)("OrderID") = j
        Next

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_GeometriePiastra")

        objDataSet = Nothing
        objAdapter = Nothing

    End Sub
    ''' <summary>
    ''' Lists Tbl_Pressioni_Categorie rows. With GUID_Piastra, it keeps only categories that contain
    ''' an enabled pressure associated with that plate in Tbl_Pressioni_Piastre. With
    ''' Saveindex_db_InGuid, the key becomes index-IdCategoria ("1-3" is category 3 of database 1),
    ''' so merged lists keep distinct keys. With -1, lists are merged.
    ''' </summary>
    Public Function CaricaCategoriePressioni(ByVal index_db As Integer, Optional ByVal Saveindex_db_InGuid As Boolean = False, _
                                             Optional ByVal GUID_Piastra As String = "") As Common.CUniList Implements Common.IDriverPiastre.CaricaCategoriePressioni

        Dim mList As New Common.CUniList

        Dim i As Integer
        Dim db As CDatabaseMDB

        Dim includi As Boolean
        Dim mTable As DataTable
        Dim pressioniCategoria As Common.CUniList
        Dim j As Integer
        Dim K As Integer

        Dim myReader As OleDb.OleDbDataReader

        If index_db <> -1 Then

            If GUID_Piastra <> "" Then
                mTable = Get_Pressioni_byPiastre(index_db, GUID_Piastra)
            Else
                mTable = Nothing
            End If

            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                Return Nothing
            End If
            If db.Connessione Is Nothing Then
                Return Nothing
            End If

            myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Pressioni_Categorie;")

            Do While myReader.Read
                includi = False
                If mTable Is Nothing Then
                    includi = True
                Else
                    ' CaricaPressioni is called for each category without a plate filter. It
                    ' returns only enabled pressures, and it may add the Abilitato column on first
                    ' use.
                    pressioniCategoria = CaricaPressioni(index_db, myReader.Item("IdCategoria"), "")
                    For K = 0 To mTable.Rows.Count - 1
                        For j = 0 To pressioniCategoria.Count - 1
                            ' Exit For leaves only the inner loop, but includi stays True, so the
                            ' outer loop cannot undo the match.
                            If Trim(pressioniCategoria.Item(j).GUID) = Trim(mTable.Rows(K).Item("Press_GUID")) Then
                                includi = True : Exit For
                            End If

                        Next j
                    Next K
                End If
                If includi = True Then
                    ' IIf evaluates both branches, so both keys are built even though only one is
                    ' stored.
                    mList.AddItem(myReader.Item("Descrizione"), myReader.Item("IdCategoria"), IIf(Saveindex_db_InGuid, index_db & "-" & myReader.Item("IdCategoria"), myReader.Item("IdCategoria")), Nothing)
                End If
            Loop

            myReader.Close()
            myReader = Nothing
        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaCategoriePressioni(i, Saveindex_db_InGuid, GUID_Piastra)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)
                        mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaCategoriePressioni = mList

    End Function

    ''' <summary>
    ''' Returns the Descrizione of the last Tbl_MaterialiTiranti row for the pressure category,
    ''' because each row read overwrites the one before. It returns Nothing when no row matches or
    ''' the database is missing.
    ''' </summary>
    Public Function GetMaterialeTirantiByTipoPressione(ByVal index_db As Integer, ByVal idTipoPressione As Integer) As String Implements Common.IDriverPiastre.GetMaterialeTirantiByTipoPressione

        Dim db As CDatabaseMDB
        Dim myReader As OleDb.OleDbDataReader
        Dim retMat As String

        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT Descrizione From Tbl_MaterialiTiranti WHERE IdCategoriaPressione=" & idTipoPressione)
        While myReader.Read
            retMat = myReader.Item("Descrizione")
        End While

        myReader.Close() : myReader = Nothing

        Return retMat

    End Function

    ''' <summary>
    ''' Appends a category with an id from NewId and returns that id. A missing database returns
    ''' Nothing, which converts to 0 for the Integer return.
    ''' </summary>
    Public Function AggiungiCategoriaPressione(ByVal index_db As Integer, ByVal Desc As String) As Integer Implements Common.IDriverPiastre.AggiungiCategoriaPressione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing
        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Pressioni_Categorie;", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Pressioni_Categorie")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Pressioni_Categorie")
        Dim mRow As DataRow = mTable.NewRow()
        Dim idCategoria As Integer
        ' The whole table is filled only so the adapter and builder know its schema for the
        ' INSERT. The new id is read back from the row before the update.
        mRow("IdCategoria") = UtilityDB.NewId(db.Connessione, "Tbl_Pressioni_Categorie", "IdCategoria")
        mRow("Descrizione") = Desc
        mTable.Rows.Add(mRow)
        idCategoria = mRow("IdCategoria")
        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Pressioni_Categorie")
        objDataSet = Nothing

        Return idCategoria


    End Function

    ''' <summary>
    ''' Deletes the category, then clears each reference to its pressures in Tbl_Telai and
    ''' Tbl_Guarnizioni, and finally deletes the pressures themselves.
    ''' </summary>
    Public Sub EliminaCategoriaPressione(ByVal index_db As Integer, ByVal IdCategoria As Integer) Implements Common.IDriverPiastre.EliminaCategoriaPressione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim Comando As String
        Comando = "DELETE FROM Tbl_Pressioni_Categorie WHERE IdCategoria = " & IdCategoria & ""
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

        Dim myReader As OleDb.OleDbDataReader

        ' The pressures are read before their own DELETE, since RimuoviPressione needs each
        ' Press_GUID and those rows must still exist to be found.
        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Pressioni WHERE IdCategoria =" & IdCategoria & ";")

        While myReader.Read
            RimuoviPressione(db, myReader("Press_GUID"))
        End While
        myReader.Close() : myReader = Nothing

        Comando = "DELETE FROM Tbl_Pressioni WHERE IdCategoria = " & IdCategoria & ""
        objCommand = New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Clears the references to the pressure first, then deletes its Tbl_Pressioni row. Rows in
    ''' Tbl_Pressioni_Piastre and Tbl_Pressioni_Limiti are not touched.
    ''' </summary>
    Public Sub EliminaPessione(ByVal index_db As Integer, ByVal mGuid As String) Implements Common.IDriverPiastre.EliminaPessione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        RimuoviPressione(db, mGuid)

        Dim Comando As String
        Comando = "DELETE FROM Tbl_Pressioni WHERE Press_GUID = '" & SqlText(mGuid) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Sets Pressione to an empty string wherever it holds the GUID, in both Tbl_Telai and
    ''' Tbl_Guarnizioni. The rows themselves are kept.
    ''' </summary>
    Private Sub RimuoviPressione(ByRef myDatabase As CDatabaseMDB, ByVal mGuid As String)

        Dim Comando As String
        Comando = "UPDATE Tbl_Telai SET Pressione='' WHERE Pressione = '" & SqlText(mGuid) & "'"
        Dim objCommand As New OleDb.OleDbCommand(Comando, myDatabase.Connessione)
        objCommand.ExecuteNonQuery()

        Comando = "UPDATE Tbl_Guarnizioni SET Pressione='' WHERE Pressione = '" & SqlText(mGuid) & "'"
        objCommand = New OleDb.OleDbCommand(Comando, myDatabase.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Returns each limits row for a pressure in one database, across all Guaina_GUID values. This
    ''' overload has no -1 search.
    ''' </summary>
    Public Function Get_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String) As DataTable Implements Common.IDriverPiastre.Get_Limiti_Pressioni

        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Return Nothing
        If Db.Connessione Is Nothing Then Return Nothing

        Return CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Pressioni_Limiti WHERE Press_GUID='" & SqlText(Press_GUID) & "';", Db.Connessione)

    End Function

    ''' <summary>
    ''' With -1, tries databases 0, 1, 2... and returns the first non-empty table. The loop ends
    ''' with Nothing at the first index whose recursive call returns Nothing. A specific index
    ''' returns its table even when it is empty.
    ''' </summary>
    Public Function Get_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String, ByVal Guaina_GUID As String) As DataTable Implements Common.IDriverPiastre.Get_Limiti_Pressioni

        If index_db = -1 Then

            index_db = 0
            Dim mmTable As DataTable = Get_Limiti_Pressioni(index_db, Press_GUID, Guaina_GUID)

            While Not mmTable Is Nothing

                If mmTable.Rows.Count = 0 Then
                    index_db = index_db + 1
                    mmTable = Get_Limiti_Pressioni(index_db, Press_GUID, Guaina_GUID)
                Else
                    Return mmTable
                End If

            End While

        Else

            Dim Db As CDatabaseMDB
            Db = TrovaDB(c_CategoriaDB, index_db, "")
            If Db Is Nothing Then Return Nothing
            If Db.Connessione Is Nothing Then Return Nothing

            Return CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Pressioni_Limiti WHERE Press_GUID='" & SqlText(Press_GUID) & "' AND Guaina_GUID='" & SqlText(Guaina_GUID) & "';", Db.Connessione)

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Upserts the limits for one Press_GUID and Guaina_GUID pair. A new row stores both keys as
    ''' passed.
    ''' </summary>
    Public Sub Salva_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String, ByVal Guaina_GUID As String, ByVal MaxT As String, ByVal MinT As String, ByVal MaxWorkPressure As String, ByVal TestPressure As String, ByVal Permitted_diff_press_diff As String) Implements Common.IDriverPiastre.Salva_Limiti_Pressioni


        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_Pressioni_Limiti WHERE Press_GUID='" & SqlText(Press_GUID) & "' AND Guaina_GUID='" & SqlText(Guaina_GUID) & "';", db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Pressioni_Limiti")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Pressioni_Limiti")
        Dim mRow As DataRow

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("Press_GUID") = Press_GUID
            mRow("Guaina_GUID") = Guaina_GUID
            mTable.Rows.Add(mRow)
        End If

        ' The values arrive as strings and are assigned to FLOAT columns. A string the column
        ' cannot convert raises an exception on assignment, before anything is written.
        mRow("MaxT") = MaxT
        mRow("MinT") = MinT
        mRow("MaxWorkPressure") = MaxWorkPressure
        mRow("TestPressure") = TestPressure
        mRow("Permitted_diff_press_diff") = Permitted_diff_press_diff

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Pressioni_Limiti")

    End Sub
    ''' <summary>
    ''' Lists the enabled pressures of one category ordered by IDOrdine, optionally only those
    ''' associated with GUID_Piastra. It works on one database only. When the Abilitato column is
    ''' missing, it adds the column and sets it to -1 on every row, so existing pressures start
    ''' enabled.
    ''' </summary>
    Public Function CaricaPressioni(ByVal index_db As Integer, ByVal IdCategoria As Integer, Optional ByVal GUID_Piastra As String = "") As Common.CUniList Implements Common.IDriverPiastre.CaricaPressioni

        Dim mList As New Common.CUniList

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If


        If Not (UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Pressioni", "Abilitato", False, False)) Then
            Dim objCommand1 As New OleDb.OleDbCommand("ALTER TABLE Tbl_Pressioni ADD Abilitato int", db.Connessione)
            objCommand1.ExecuteNonQuery()
            objCommand1 = Nothing

            Dim objCommand As New OleDb.OleDbCommand("UPDATE Tbl_Pressioni SET Abilitato = -1", db.Connessione)
            objCommand.ExecuteNonQuery()
            objCommand = Nothing

        End If

        Dim mTable As DataTable

        If GUID_Piastra <> "" Then
            mTable = Get_Pressioni_byPiastre(index_db, GUID_Piastra)
        Else
            mTable = Nothing
        End If


        Dim myReader As OleDb.OleDbDataReader

        ' Abilitato=True matches the -1 stored by SalvaPressione and by the column setup above,
        ' since Jet's True is -1.
        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Pressioni WHERE IdCategoria =" & IdCategoria & " AND Abilitato=True ORDER BY IDOrdine;")

        If Not myReader Is Nothing Then
            Dim includi As Boolean
            Dim i As Integer

            While myReader.Read

                includi = False
                If mTable Is Nothing Then
                    includi = True
                Else
                    For i = 0 To mTable.Rows.Count - 1
                        ' Both GUIDs are trimmed before comparing, so padding on either side does
                        ' not prevent a match.
                        If Trim(myReader.Item("Press_GUID")) = Trim(mTable.Rows(i)("Press_GUID")) Then
                            includi = True : Exit For
                        End If
                    Next
                End If
                If includi = True Then
                    mList.AddItem(myReader.Item("PressioneNominale"), myReader.Item("IDPressione"), myReader.Item("Press_GUID"), Nothing)
                End If
            End While

            myReader.Close()
            myReader = Nothing
        End If

        CaricaPressioni = mList


    End Function

    ''' <summary>
    ''' Returns the Tbl_Pressioni_Piastre rows for one plate GUID. CaricaPressioni and
    ''' CaricaCategoriePressioni use the result as their plate filter.
    ''' </summary>
    Public Function Get_Pressioni_byPiastre(ByVal index_db As Integer, ByVal GUID_Piastra As String) As DataTable Implements Common.IDriverPiastre.Get_Pressioni_byPiastre

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Return CUtilityDB.GetFilledTable("SELECT * From Tbl_Pressioni_Piastre WHERE Piastra_GUID='" & SqlText(GUID_Piastra) & "'", db.Connessione)


    End Function
    ''' <summary>
    ''' The reverse lookup: the association rows for one pressure GUID.
    ''' </summary>
    Public Function Get_Piastre_byPressioni(ByVal index_db As Integer, ByVal GUID_Pressione As String) As DataTable Implements Common.IDriverPiastre.Get_Piastre_byPressioni

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Return CUtilityDB.GetFilledTable("SELECT * From Tbl_Pressioni_Piastre WHERE Press_GUID='" & SqlText(GUID_Pressione) & "'", db.Connessione)

    End Function

    ''' <summary>
    ''' Deletes the association for this exact pair only. Other pairs involving either GUID stay.
    ''' </summary>
    Public Sub RimuoviAssociazioneModelloPressione(ByVal index_db As Integer, ByVal GUID_Piastra As String, ByVal GUID_Pressione As String) Implements Common.IDriverPiastre.RimuoviAssociazioneModelloPressione

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim Comando As String
        Comando = "DELETE FROM Tbl_Pressioni_Piastre WHERE Press_GUID='" & SqlText(GUID_Pressione) & "' AND Piastra_GUID='" & SqlText(GUID_Piastra) & "';"
        Dim objCommand As New OleDb.OleDbCommand(Comando, db.Connessione)
        objCommand.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Inserts the association only when the pair is not already stored, with a new IDASS. Calling
    ''' it twice for the same pair leaves one row.
    ''' </summary>
    Public Sub SalvaAssociazioneModelloPressione(ByVal index_db As Integer, ByVal GUID_Piastra As String, ByVal GUID_Pressione As String) Implements Common.IDriverPiastre.SalvaAssociazioneModelloPressione
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim objDataSet As DataSet
        Dim objAdapter As OleDb.OleDbDataAdapter
        Dim mTable As DataTable

        Dim nomeTabella As String = "Tbl_Pressioni_Piastre"

        objAdapter = New OleDb.OleDbDataAdapter("SELECT * From " & nomeTabella & " WHERE Press_GUID='" & SqlText(GUID_Pressione) & "' AND Piastra_GUID ='" & SqlText(GUID_Piastra) & "';", db.Connessione)
        objDataSet = New DataSet

        objAdapter.Fill(objDataSet, nomeTabella)
        mTable = objDataSet.Tables(nomeTabella)

        ' When the pair already exists, no builder is created and no update runs.
        If mTable.Rows.Count = 0 Then
            Dim mRow As DataRow = mTable.Rows.Add()
            mRow("IDASS") = UtilityDB.NewId(db.Connessione, nomeTabella, "IDASS")
            mRow("Press_GUID") = GUID_Pressione
            mRow("Piastra_GUID") = GUID_Piastra
            Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
            objAdapter.Update(objDataSet, nomeTabella)
        End If

        objAdapter = Nothing
        objDataSet = Nothing

    End Sub
    ''' <summary>
    ''' Upserts a pressure by Press_GUID. A new row gets a fresh GUID and IDPressione. Returns the
    ''' stored GUID, or Nothing when the database is missing.
    ''' </summary>
    Public Function SalvaPressione(ByVal index_db As Integer, ByVal IdCategoria As Integer, ByVal Guid As String, _
                                   ByVal Descr As String, ByVal PressioneNominale As String, ByVal IDOrdine As Integer) As String Implements Common.IDriverPiastre.SalvaPressione
        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Return Nothing
        If Db.Connessione Is Nothing Then Return Nothing

        Dim objDataSet As New DataSet
        Dim objAdapter As New OleDb.OleDbDataAdapter("SELECT * From Tbl_Pressioni WHERE Press_GUID ='" & SqlText(Guid) & "'", Db.Connessione)
        objAdapter.Fill(objDataSet, "Tbl_Pressioni")
        Dim mTable As DataTable = objDataSet.Tables("Tbl_Pressioni")
        Dim mRow As DataRow
        Dim mGUID As String

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            mRow = mTable.NewRow()
            mRow("Press_GUID") = UtilityDB.CreateGUID
            mRow("IDPressione") = UtilityDB.NewId(Db.Connessione, "Tbl_Pressioni", "IDPressione")
            mTable.Rows.Add(mRow)
        End If

        mGUID = mRow("Press_GUID")
        mRow("IdCategoria") = IdCategoria
        mRow("Descrizione") = Descr
        mRow("PressioneNominale") = PressioneNominale
        mRow("IDOrdine") = IDOrdine

        ' Every save sets Abilitato to -1, so saving re-enables a pressure. The column must
        ' already exist, and CaricaPressioni is what adds it.
        mRow("Abilitato") = -1

        Dim objCommandBuilder As New OleDb.OleDbCommandBuilder(objAdapter)
        objAdapter.Update(objDataSet, "Tbl_Pressioni")

        SalvaPressione = mGUID


    End Function


    ''' <summary>
    ''' Returns Descrizione for a pressure GUID: "" when no row matches, Nothing when the database
    ''' is missing.
    ''' </summary>
    Public Function getDescPressione(ByVal index_db As Integer, ByVal mGUID As String) As String Implements Common.IDriverPiastre.getDescPressione

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rDesc As String = ""
        Dim myReader As OleDb.OleDbDataReader

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Pressioni WHERE Press_GUID ='" & SqlText(mGUID) & "'")

        If myReader.Read Then
            rDesc = myReader.Item("Descrizione")
        End If

        myReader.Close()
        myReader = Nothing

        Return rDesc

    End Function

    ''' <summary>
    ''' Returns the Lettera column of a category: "" when the id is not found, Nothing when the
    ''' database is missing.
    ''' </summary>
    Public Function GetLetteraCategoriaPressione(ByVal index_db As Integer, ByVal idCategoria As Integer) As String Implements Common.IDriverPiastre.GetLetteraCategoriaPressione
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rDesc As String = ""
        Dim myReader As OleDb.OleDbDataReader

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Pressioni_Categorie WHERE IdCategoria=" & idCategoria)

        If myReader.Read Then
            rDesc = myReader.Item("Lettera")
        End If

        myReader.Close()
        myReader = Nothing

        Return rDesc
    End Function

    ''' <summary>
    ''' nomecampo names the column to read, so one query serves any column of the category row. A
    ''' name the row lacks makes the reader's Item throw.
    ''' </summary>
    Public Function GetDescrizioneCategoriaPressione(ByVal index_db As Integer, ByVal idCategoria As Integer, ByVal nomecampo As String) As String Implements Common.IDriverPiastre.GetDescrizioneCategoriaPressione
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rDesc As String = ""
        Dim myReader As OleDb.OleDbDataReader

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Pressioni_Categorie WHERE IdCategoria=" & idCategoria)

        If myReader.Read Then
            rDesc = myReader.Item(nomecampo)
        End If

        myReader.Close()
        myReader = Nothing

        Return rDesc
    End Function

    ''' <summary>
    ''' Returns the IdCategoria of a pressure GUID, locating the database when index_db is -1.
    ''' </summary>
    Public Function GetIDCategoriaPressione(ByVal index_db As Integer, ByVal mGUID As String) As Integer Implements Common.IDriverPiastre.GetIDCategoriaPressione

        If index_db = -1 Then
            index_db = GetIndexDB_ByGUID(eTipoOggetto.etoPressioneEsercizio, mGUID)
        End If

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If


        Dim myReader As OleDb.OleDbDataReader

        myReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT IdCategoria From Tbl_Pressioni WHERE Press_GUID = '" & SqlText(mGUID) & "'")
        ' -1 marks a GUID not found. A missing database returns Nothing, which converts to 0, so
        ' the two failures give different values.
        Dim mId As Integer = -1

        If myReader.Read Then
            mId = myReader.Item("IdCategoria")
        End If

        myReader.Close()
        myReader = Nothing
        Return mId

    End Function
    'Caricamento pressioni

    Public Function GetValorePressione(ByVal index_db As Integer, ByVal categoria As Integer, ByVal idPressione As Integer) As String Implements Common.IDriverPiastre.GetValorePressione

        ' Matches on both category and IdPressione and returns PressioneNominale: "" when no row
        ' matches, Nothing when the database is missing.
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rDesc As String = ""
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Pressioni WHERE IdCategoria=" & categoria & " AND IdPressione=" & idPressione)


        If myReader.Read Then
            rDesc = myReader.Item("PressioneNominale")
        End If

        myReader.Close()
        myReader = Nothing

        Return rDesc
    End Function

    ''' <summary>
    ''' Same lookup as GetValorePressione, returning the Codice column.
    ''' </summary>
    Public Function GetCodicePressione(ByVal index_db As Integer, ByVal categoria As Integer, ByVal idPressione As Integer) As String Implements Common.IDriverPiastre.GetCodicePressione

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rDesc As String = ""
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Pressioni WHERE IdCategoria=" & categoria & " AND IdPressione=" & idPressione)


        If myReader.Read Then
            rDesc = myReader.Item("Codice")
        End If

        myReader.Close()
        myReader = Nothing

        Return rDesc
    End Function

    ''' <summary>
    ''' Lists the categories of the pressures used by a plate id: Tbl_PP_Piastre.Pressure joins
    ''' Tbl_Pressioni on IDPressione, then the category. Grouping returns each category once, with
    ''' IdTraduzione passed as the fourth AddItem argument. Abilitato is not checked here.
    ''' </summary>
    Public Function CaricaListaCategoriePressioniByPiastraSelezionata(ByVal index_Db As Integer, ByVal IdPiastra As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaListaCategoriePressioniByPiastraSelezionata

        Dim mList As New Common.CUniList

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_Db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim cmd As String = "SELECT PC.IdCategoria AS IdCat, PC.Descrizione AS Descr, IdTraduzione From (Tbl_PP_Piastre AS PP INNER JOIN Tbl_Pressioni AS PR ON PP.Pressure=PR.IDPressione) INNER JOIN Tbl_Pressioni_Categorie AS PC ON PR.IdCategoria=PC.IdCategoria WHERE PP.PlateId=" & IdPiastra & " GROUP BY PC.IdCategoria, PC.Descrizione, IdTraduzione;"
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

        While myReader.Read
            mList.AddItem(myReader.Item("Descr"), myReader.Item("IdCat"), Nothing, myReader.Item("IdTraduzione"))
        End While


        myReader.Close()
        myReader = Nothing


        CaricaListaCategoriePressioniByPiastraSelezionata = mList

    End Function

    ''' <summary>
    ''' Lists the enabled pressures of one category referenced by Tbl_PP_Piastre rows for the plate
    ''' id. Grouping gives one item per IDPressione.
    ''' </summary>
    Public Function CaricaPressioniCondizionate(ByVal index_Db As Integer, ByVal idPiastra As Integer, ByVal idTipoCategoriaPressione As Integer) As Common.CUniList Implements Common.IDriverPiastre.CaricaPressioniCondizionate


        Dim mList As New Common.CUniList

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_Db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If


        Dim cmd As String = "SELECT PR.IDPressione AS IdPres, PR.PressioneNominale AS Nome From Tbl_PP_Piastre AS PP INNER JOIN Tbl_Pressioni AS PR ON PP.Pressure=PR.IDPressione WHERE PP.PlateId=" & idPiastra & " AND PR.IdCategoria=" & idTipoCategoriaPressione & " AND Abilitato=True GROUP BY PR.IDPressione, PR.PressioneNominale"
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

        While myReader.Read
            mList.AddItem(myReader.Item("Nome"), myReader.Item("IdPres"), Nothing, Nothing)
        End While
        myReader.Close()
        myReader = Nothing


        CaricaPressioniCondizionate = mList
    End Function

    ''' <summary>
    ''' nomeCampo is both the selected and the grouped column, so the list holds each distinct value
    ''' of that Tbl_PP_Piastre column for the plate, used as both text and id. The name is
    ''' concatenated into the SQL as it stands.
    ''' </summary>
    Public Function CaricaMaterialiPiastra(ByVal index_Db As Integer, ByVal IdPiastra As Integer, ByVal nomeCampo As String) As Common.CUniList Implements Common.IDriverPiastre.CaricaMaterialiPiastra

        Dim mList As New Common.CUniList

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_Db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim cmd As String = "SELECT " & nomeCampo & " From Tbl_PP_Piastre WHERE PlateId=" & IdPiastra & " GROUP BY " & nomeCampo
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

        While myReader.Read
            mList.AddItem(myReader.Item(nomeCampo), myReader.Item(nomeCampo), Nothing, Nothing)
        End While

        myReader.Close()
        myReader = Nothing

        CaricaMaterialiPiastra = mList

    End Function

    ''' <summary>
    ''' Returns PlateThickness from the first Tbl_PP_Piastre row matching the plate, PlateMaterial
    ''' and PlateGasket ids. It returns 0 when nothing matches or the database is missing.
    ''' </summary>
    Public Function GetSpessorePiastra(ByVal index_db As Integer, ByVal idPiastra As Integer, ByVal idMaterialePiastra As Integer, ByVal idMaterialeGuarnizione As Integer) As Double Implements Common.IDriverPiastre.GetSpessorePiastra

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return 0
        End If
        If db.Connessione Is Nothing Then
            Return 0
        End If

        Dim res As Double

        Dim cmd As String = "SELECT * From Tbl_PP_Piastre WHERE PlateId=" & idPiastra & " AND PlateMaterial=" & idMaterialePiastra & " AND PlateGasket=" & idMaterialeGuarnizione
        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, cmd)

        If myReader.Read Then
            res = myReader.Item("PlateThickness")
        Else
            res = 0
        End If

        myReader.Close()
        myReader = Nothing
        Return res

    End Function

    ''' <summary>
    ''' Returns Codice from the last matching row, since each row read overwrites the one before. It
    ''' returns Nothing when the id is not found.
    ''' </summary>
    Public Function GetCodicePiastraByID(ByVal index_db As Integer, ByVal id As Integer) As String Implements Common.IDriverPiastre.GetCodicePiastraByID

        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then
            Return Nothing
        End If
        If Db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim mCodice As String

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(Db.Connessione, "SELECT Codice From Tbl_GeometriePiastra WHERE IdGeometriaPiastra=" & id)

        While myReader.Read
            mCodice = myReader.Item("Codice")
        End While

        myReader.Close() : myReader = Nothing

        Return mCodice

    End Function

    ''' <summary>
    ''' Returns the Codice associated with a material id from the last matching row, or Nothing when
    ''' there is none.
    ''' </summary>
    Public Function GetCodiceMateriale(ByVal index_db As Integer, ByVal id As Integer) As String Implements Common.IDriverPiastre.GetCodiceMateriale

        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then
            Return Nothing
        End If
        If db.Connessione Is Nothing Then
            Return Nothing
        End If

        Dim mMaterial As String

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(db.Connessione, "SELECT Codice From Tbl_AssociazioneCodice_IdMateriale WHERE IdMateriale=" & id)

        While myReader.Read
            mMaterial = myReader.Item("Codice")
        End While

        myReader.Close() : myReader = Nothing

        Return mMaterial

    End Function

    ''' <summary>
    ''' Returns Temp from the last matching Tbl_TempMaxGuarnizioni row, or 0 when no row matches or
    ''' the database is missing.
    ''' </summary>
    Public Function GetTemperaturaLavoroGuarnizione(ByVal index_db As Integer, ByVal idMatGuarnizione As Integer) As Double Implements Common.IDriverPiastre.GetTemperaturaLavoroGuarnizione

        Dim Db As CDatabaseMDB
        Db = TrovaDB(c_CategoriaDB, index_db, "")
        If Db Is Nothing Then Return 0
        If Db.Connessione Is Nothing Then Return 0

        Dim myReader As OleDb.OleDbDataReader = UtilityDB.OpenDataReader(Db.Connessione, "SELECT Temp From Tbl_TempMaxGuarnizioni WHERE IdMateriale=" & idMatGuarnizione)
        Dim mTemp As Double

        While myReader.Read
            mTemp = myReader.Item("Temp")
        End While

        myReader.Close()
        myReader = Nothing

        Return mTemp

    End Function

    ''' <summary>
    ''' When the option FILTER_PLATENUMBER_INVERIFY is "SI" (default "NO"), snaps the requested
    ''' plate count to the nearest entry of the geometry's semicolon-separated StepListaPiastre.
    ''' Otherwise, or when the list is empty or has no semicolon, the request comes back unchanged.
    ''' Each entry must convert with CDbl, so an empty entry from a trailing semicolon throws.
    ''' </summary>
    Public Function FiltraNumeroPiastre(ByVal npiastrereq As Integer, ByRef scamb As Common.CScambiatorePiastre) As Integer Implements Common.IDriverPiastre.FiltraNumeroPiastre

        Dim tmppiastre() As String

        If GetOpzione("FILTER_PLATENUMBER_INVERIFY", "NO") = "SI" Then

            Dim nfil As Integer
            Dim dmin As Integer
            Dim d As Double
            Dim isvalid As Boolean
            Dim i As Integer

            isvalid = False
            If Trim(scamb.Geometria.StepListaPiastre) <> "" Then
                If InStr(scamb.Geometria.StepListaPiastre, ";") > 0 Then
                    tmppiastre = Split(Trim(scamb.Geometria.StepListaPiastre), ";")
                    isvalid = True
                ElseIf IsNumeric(scamb.Geometria.StepListaPiastre) Then
                    nfil = CInt(scamb.Geometria.StepListaPiastre)
                End If
            End If

            ' Ties keep the earlier entry, because only a strictly smaller distance replaces the
            ' choice. Example: list "10;20;30" with request 24 gives distances 14, 4, 6, so 20
            ' wins; request 25 gives 15, 5, 5 and also returns 20.
            dmin = 9999
            If isvalid Then
                For i = 0 To tmppiastre.Length - 1
                    d = Math.Abs(npiastrereq - CDbl(tmppiastre(i)))
                    If d < dmin Then
                        nfil = i
                        dmin = Math.Abs(npiastrereq - CDbl(tmppiastre(i)))
                    End If
                Next i
                ' nfil holds the index of the closest entry, and that entry's value, not the
                ' index, is returned.
                Return CInt(tmppiastre(nfil))
            End If
            Return npiastrereq

        Else
            Return npiastrereq
        End If

    End Function

    ''' <summary>
    ''' Returns the database's connection as Object. That result is Nothing when the database is
    ''' missing or has no connection.
    ''' </summary>
    Public Function GetConnection(ByVal index_db As Integer) As Object Implements IDriverPiastre.GetConnection
        Dim db As CDatabaseMDB
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        Return db.Connessione
    End Function

    ''' <summary>
    ''' Returns Peso or Prezzo from the first Tbl_Prezzi_Pesi_Piastre row for the geometry and
    ''' material whose Spessore equals the given thickness exactly. When nothing matches, Nothing
    ''' converts to 0 for the Double return.
    ''' </summary>
    Public Function GetPrezzoPesoPiastra(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal Spessore As Double, ByVal bPeso As Boolean) As Double Implements Common.IDriverPiastre.GetPrezzoPesoPiastra

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return 0
        If db.Connessione Is Nothing Then Return 0

        Dim mTable As DataTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_Prezzi_Pesi_Piastre WHERE PlateGeometryGUID='" & SqlText(Geom_GUID) & "' AND GUID_Materiale='" & SqlText(Mat_GUID) & "'", db.Connessione)

        If Not mTable Is Nothing Then

            For i = 0 To mTable.Rows.Count - 1
                If mTable.Rows(i)("Spessore") = Spessore Then
                    If bPeso Then
                        Return mTable.Rows(i)("Peso")
                    Else
                        Return mTable.Rows(i)("Prezzo")
                    End If
                End If
            Next i

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns Peso or Prezzo from the first row for geometry, material and PN_GUID whose range
    ''' holds NP, with both ends inclusive. Example: ranges 1–50 and 51–100 with NP 50 select the
    ''' first row. It returns 0 when no range matches.
    ''' </summary>
    Public Function GetPrezzoPesoTelaio(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal PRess_GUID As String, ByVal NP As Integer, ByVal bPeso As Boolean) As Double Implements Common.IDriverPiastre.GetPrezzoPesoTelaio

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return 0
        If db.Connessione Is Nothing Then Return 0

        Dim mTable As DataTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_Prezzi_Pesi_TelaioByPiastra WHERE PlateGeometryGUID='" & SqlText(Geom_GUID) & "' AND GUID_Materiale='" & SqlText(Mat_GUID) & "' AND PN_GUID='" & SqlText(PRess_GUID) & "'", db.Connessione)

        If Not mTable Is Nothing Then

            For i = 0 To mTable.Rows.Count - 1
                ' And is not short-circuiting, so both comparisons are evaluated on every row.
                If mTable.Rows(i)("NP_Min") <= NP And NP <= mTable.Rows(i)("NP_Max") Then
                    If bPeso Then
                        Return mTable.Rows(i)("Peso")
                    Else
                        Return mTable.Rows(i)("Prezzo")
                    End If

                End If

            Next i

        End If

        Return Nothing


    End Function

    ''' <summary>
    ''' Returns Peso or Prezzo from the first row for the geometry and material, with no thickness
    ''' or count condition. It returns 0 when no row exists.
    ''' </summary>
    Public Function GetPrezzoPesoGuaina(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal bPeso As Boolean) As Double Implements Common.IDriverPiastre.GetPrezzoPesoGuaina

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return 0
        If db.Connessione Is Nothing Then Return 0

        Dim mTable As DataTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_Prezzi_Pesi_GuarnByPiastra WHERE PlateGeometryGUID='" & SqlText(Geom_GUID) & "' AND GUID_Materiale='" & SqlText(Mat_GUID) & "'", db.Connessione)

        If Not mTable Is Nothing Then
            If mTable.Rows.Count > 0 Then
                If bPeso Then
                    Return mTable.Rows(0)("Peso")
                Else
                    Return mTable.Rows(0)("Prezzo")
                End If

            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Lists thicknesses for a plate code in Spessore_mm order, with Spessore_Descr as text, mm ×
    ''' 100 as id and the mm value as key. With -1, items whose key is already present are skipped,
    ''' so a thickness shared by several databases appears once.
    ''' </summary>
    Public Function CaricaSpessori(ByVal index_db As Integer, ByVal CodiceGeometriaPiastra As String) As Common.CUniList Implements Common.IDriverPiastre.CaricaSpessori

        Dim mList As New Common.CUniList, i As Integer, db As CDatabaseMDB


        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then
                CaricaSpessori = Nothing
                Exit Function
            End If
            If db.Connessione Is Nothing Then
                CaricaSpessori = Nothing
                Exit Function
            End If

            Dim mtable As DataTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_SpessoriGeometria WHERE CodicePiastra='" & SqlText(CodiceGeometriaPiastra) & "' ORDER BY Spessore_mm", db.Connessione)
            Dim j As Integer

            If Not mtable Is Nothing Then
                For j = 0 To mtable.Rows.Count - 1
                    ' Example: a 0.5 mm row gets id 50 and key 0.5, so the id is an integer form
                    ' of the thickness.
                    mList.AddItem(mtable.Rows(j)("Spessore_Descr"), mtable.Rows(j)("Spessore_mm") * 100, mtable.Rows(j)("Spessore_mm"), Nothing)
                Next
            End If

        Else
            i = 0
            Do
                Dim mmlist As Common.CUniList = CaricaSpessori(i, CodiceGeometriaPiastra)
                If mmlist Is Nothing Then
                    Exit Do
                Else
                    Dim j As Integer
                    For j = 0 To mmlist.Count - 1
                        Dim item As Common.CUniListItem = mmlist.Item(j)

                        If Not mList.Contiene(item.GUID) Then
                            mList.AddItem(item.Text, item.ID, item.GUID, Nothing)
                        End If

                    Next
                End If
                i = i + 1
            Loop
        End If

        CaricaSpessori = mList

    End Function

End Class
