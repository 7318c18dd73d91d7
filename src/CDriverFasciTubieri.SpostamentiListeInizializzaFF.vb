' Keeps the display order of exchanger series, exchangers and tube plates in the heat-exchanger
' databases found by TrovaDB, loads lists from those tables into CUniList objects, and builds a
' fluid-fluid tube bundle from its stored row. Each move routine first runs a renumbering step,
' then reads the item's group and OrderID. It swaps that OrderID with the row at OrderID +
' direction in the same group and writes the change back through an OleDbCommandBuilder. The list
' loaders and GetIndexDB_ByGUID treat database indexes as a sequence from 0. They stop at the
' first index where TrovaDB returns nothing or the database has no connection.
' InizializzaScambiatore_FF passes the tube, connection and plate data to their own initialisers
' and copies the remaining columns straight onto a new CFascioTubiero.
Imports Common
Imports Common.Tipi

Partial Public Class CDriverFasciTubieri
    Implements IDriverFasciTubieri

    ' gestione piastre tubiere
    Private Sub Sistema_Ordine_Scambiatori(ByVal index_db As Integer, ByVal Tipologia As fTipoFascio)
        ' Without an exchanger database at this index, or without an open connection, nothing
        ' is renumbered.
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing OrElse db.Connessione Is Nothing Then Return

        Dim myDataset As DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DR As DataRow

        Dim i As Long
        Dim j As Integer
        Dim ID_Corrente As Integer
        Dim tabella As String

        myDataset = New DataSet()

        ' TabellaScambiatori picks the table for this exchanger kind. An empty name means the kind
        ' has no table, and the routine stops before any query.
        tabella = TabellaScambiatori(Tipologia)
        If tabella = "" Then Return

        ' Sorting by IdSerie and then OrderID keeps each series' rows together and in their
        ' current relative order, so the renumbering below keeps that sequence and only closes
        ' gaps and splits duplicates.
        DA = New OleDb.OleDbDataAdapter("SELECT * From  " + tabella + " ORDER BY IdSerie, OrderID;", db.Connessione)
        DA.Fill(myDataset, tabella)
        DT = myDataset.Tables(tabella)

        ID_Corrente = 0
        ' Each series is numbered from 1 in steps of 1. For example, a series holding OrderIDs 2,
        ' 5, 5 becomes 1, 2, 3, and the next IdSerie starts again at 1. If the first row has
        ' IdSerie 0, the Else branch still gives it 1, because j starts at 0.
        For i = 0 To DT.Rows.Count - 1
            DR = DT.Rows(i)

            If ID_Corrente <> DR("IdSerie") Then

                j = 1
                ID_Corrente = DR("IdSerie")
            Else
                j += 1
            End If
            DR("OrderID") = j
        Next

        ' Building the command builder on the adapter lets it generate the UPDATE command that
        ' DA.Update needs. It must exist before Update is called, even though cb is not used after
        ' this.
        Dim cb As New OleDb.OleDbCommandBuilder(DA)

        DA.Update(myDataset, tabella)

        myDataset = Nothing
        DA = Nothing

    End Sub

    ''' <summary>
    ''' Moves a series one or more places within its exchanger type (IdTipoScambiatore) by swapping
    ''' OrderID with the series at OrderID + direction. For example, direction -1 moves it up and +1
    ''' moves it down.
    ''' </summary>
    Public Sub MoveSerie(ByVal index_db As Integer, ByVal IdSerie As Integer, ByVal direction As Integer) Implements IDriverFasciTubieri.MoveSerie
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing OrElse db.Connessione Is Nothing Then Return

        Dim myDataset As DataSet
        Dim reader As OleDb.OleDbDataReader
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DR As DataRow

        Dim IdEseguito As Integer
        Dim OrderID_Eseguito As Integer

        ' The normalising step runs first, so the OrderID read below is the value after that step.
        Sistema_Ordine_SerieScambiatori(index_db)

        ' If no series has this IdSerie, the routine returns and changes nothing.
        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Series WHERE IdSerie=" & IdSerie & ";")
        If reader.Read Then
            IdEseguito = reader("IdTipoScambiatore")
            OrderID_Eseguito = reader("OrderID")
        Else
            reader.Close()
            reader = Nothing
            Return
        End If
        reader.Close()
        reader = Nothing

        myDataset = New DataSet()
        ' Fetches at most the moved series and its neighbour in the target position. For example,
        ' OrderID 3 with direction -1 selects the rows with OrderID 3 and 2.
        DA = New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & IdEseguito & " AND (OrderID =" & OrderID_Eseguito & " OR OrderID =" & OrderID_Eseguito + direction & ");", db.Connessione)
        DA.Fill(myDataset, "Tbl_Series")
        DT = myDataset.Tables("Tbl_Series")
        ' If the target position is empty, as when the first series is moved up, only one row
        ' comes back and nothing is swapped.
        If DT.Rows.Count = 2 Then
            'prendo il primo record
            DR = DT.Rows(0)

            ' The two rows can come back in either order, so each row is checked. The row at the
            ' original position takes the target value and the other row takes the original one.
            ' In the 3/2 example, the moved series gets 2 and its neighbour gets 3.
            If DR("OrderID") = OrderID_Eseguito Then
                DR("OrderID") = OrderID_Eseguito + direction
            Else
                DR("OrderID") = OrderID_Eseguito
            End If

            'prendo il secondo record
            DR = DT.Rows(1)
            If DR("OrderID") = OrderID_Eseguito + direction Then
                DR("OrderID") = OrderID_Eseguito
            Else
                DR("OrderID") = OrderID_Eseguito + direction
            End If
        End If


        Dim cb As New OleDb.OleDbCommandBuilder(DA)

        DA.Update(myDataset, "Tbl_Series")

        myDataset = Nothing

    End Sub

    ''' <summary>
    ''' Applies the same swap to exchangers inside one series. Rows are grouped by IdSerie in the
    ''' table for Tipologia, and the exchanger is found by ExchangerUID.
    ''' </summary>
    Private Sub MoveScambiatore(ByVal index_db As Integer, ByVal Tipologia As fTipoFascio, ByVal GUID As String, ByVal direction As Integer)
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing OrElse db.Connessione Is Nothing Then Return

        Dim myDataset As DataSet
        Dim reader As OleDb.OleDbDataReader
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DR As DataRow
        Dim IdEseguito As Integer
        Dim OrderID_Eseguito As Integer
        Dim tabella As String

        ' After this renumbering, positions in each series run 1, 2, 3 and so on, so OrderID + 1
        ' or OrderID - 1 reaches the adjacent exchanger whenever one exists.
        Sistema_Ordine_Scambiatori(index_db, Tipologia)

        tabella = TabellaScambiatori(Tipologia)
        If tabella = "" Then Return

        ' Single quotes in the GUID are doubled so the value stays inside the SQL string literal.
        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & tabella & " WHERE ExchangerUID='" & Replace(GUID, "'", "''") & "'")
        If reader.Read Then
            IdEseguito = reader("IdSerie")
            OrderID_Eseguito = reader("OrderID")
        Else
            reader.Close()
            reader = Nothing
            Return
        End If
        reader.Close()
        reader = Nothing

        myDataset = New DataSet()
        DA = New OleDb.OleDbDataAdapter("SELECT * From  " & tabella & " WHERE IdSerie=" & IdEseguito & " AND (OrderID =" & OrderID_Eseguito & " OR OrderID =" & OrderID_Eseguito + direction & ");", db.Connessione)
        DA.Fill(myDataset, tabella)
        DT = myDataset.Tables(tabella)
        If DT.Rows.Count = 2 Then
            'prendo il primo record
            DR = DT.Rows(0)

            If DR("OrderID") = OrderID_Eseguito Then
                DR("OrderID") = OrderID_Eseguito + direction
            Else
                DR("OrderID") = OrderID_Eseguito
            End If

            'prendo il secondo record
            DR = DT.Rows(1)
            If DR("OrderID") = OrderID_Eseguito + direction Then
                DR("OrderID") = OrderID_Eseguito
            Else
                DR("OrderID") = OrderID_Eseguito + direction
            End If
        End If


        Dim cb As New OleDb.OleDbCommandBuilder(DA)

        DA.Update(myDataset, tabella)

        myDataset = Nothing
    End Sub

    ''' <summary>
    ''' Applies the same swap to tube plates in Tbl_Plates. Rows are grouped by IdTipoPiastra, and
    ''' the plate is found by PlateGUID.
    ''' </summary>
    Private Sub Move(ByVal index_db As Integer, ByVal GUID As String, ByVal direction As Integer)
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing OrElse db.Connessione Is Nothing Then Return

        Dim myDataset As DataSet
        Dim reader As OleDb.OleDbDataReader
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DR As DataRow
        Dim IdEseguito As Integer
        Dim OrderID_Eseguito As Integer

        Sistema_Ordine_Piastre(index_db)

        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Plates WHERE PlateGUID='" & Replace(GUID, "'", "''") & "'")
        If reader.Read Then
            IdEseguito = reader("IdTipoPiastra")
            OrderID_Eseguito = reader("OrderID")
        Else
            reader.Close()
            reader = Nothing
            Return
        End If
        reader.Close()
        reader = Nothing

        myDataset = New DataSet()
        DA = New OleDb.OleDbDataAdapter("SELECT * From  Tbl_Plates WHERE IdTipoPiastra=" & IdEseguito & " AND (OrderID =" & OrderID_Eseguito & " OR OrderID =" & OrderID_Eseguito + direction & ");", db.Connessione)
        DA.Fill(myDataset, "Tbl_Plates")
        DT = myDataset.Tables("Tbl_Plates")
        If DT.Rows.Count = 2 Then
            'prendo il primo record
            DR = DT.Rows(0)

            If DR("OrderID") = OrderID_Eseguito Then
                DR("OrderID") = OrderID_Eseguito + direction
            Else
                DR("OrderID") = OrderID_Eseguito
            End If

            'prendo il secondo record
            DR = DT.Rows(1)
            If DR("OrderID") = OrderID_Eseguito + direction Then
                DR("OrderID") = OrderID_Eseguito
            Else
                DR("OrderID") = OrderID_Eseguito + direction
            End If
        End If


        Dim cb As New OleDb.OleDbCommandBuilder(DA)

        DA.Update(myDataset, "Tbl_Plates")

        myDataset = Nothing
    End Sub

    ''' <summary>
    ''' Returns plate descriptions as text, with PlateGUID as the item key. An npassaggi of -1
    ''' returns every pass count; any other value keeps only plates with that NPassaggiTubi.
    ''' </summary>
    Public Function CaricaListaPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer, Optional ByVal npassaggi As Integer = -1) As CUniList Implements IDriverFasciTubieri.CaricaListaPiastre
        Dim myUniList As New CUniList
        Dim db As CDatabaseMDB
        Dim reader As OleDb.OleDbDataReader

        ' An index_db of -1 means "all databases". The Else branch gathers the lists of index 0,
        ' 1, 2 and so on into one list.
        If index_db <> -1 Then
            db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
            ' Returning Nothing here also tells the aggregation loop below to stop.
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            If npassaggi = -1 Then
                reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Plates WHERE IdTipoPiastra=" & id_tipo_piastra & " ORDER BY OrderID")
            Else
                reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From Tbl_Plates WHERE IdTipoPiastra=" & id_tipo_piastra & " AND NPassaggiTubi = " & npassaggi & " ORDER BY OrderID")
            End If

            While reader.Read
                ' Items have no numeric ID (-1), so they are identified by PlateGUID alone.
                myUniList.AddItem(reader("Descrizione"), -1, reader("PlateGUID"), Nothing)
            End While
            reader.Close()
            reader = Nothing
        Else
            Dim i As Integer = 0
            Dim tmp As CUniList
            Dim tmp_itm As CUniListItem
            Dim j As Integer

            ' For example, if databases 0 and 1 exist, their plates are appended in that order and
            ' the call for index 2 returns Nothing, which ends the loop. Plates are not
            ' de-duplicated across databases.
            tmp = CaricaListaPiastre(i, id_tipo_piastra, npassaggi)
            While Not tmp Is Nothing
                For j = 0 To tmp.Count - 1
                    tmp_itm = tmp.Item(j)

                    myUniList.AddItem(tmp_itm.Text, tmp_itm.ID, tmp_itm.GUID, Nothing)
                Next
                i += 1
                tmp = CaricaListaPiastre(i, id_tipo_piastra, npassaggi)
            End While
        End If

        Return myUniList
    End Function

    ''' <summary>
    ''' Lists plate types, using Descrizione as text, IdTraduzione as ID and IndiceEnumerato as key.
    ''' </summary>
    Public Function CaricaListaTipiPiastre(ByVal index_db As Integer, Optional ByVal b_specifictype As fTipoFascio = Nothing) As CUniList Implements IDriverFasciTubieri.CaricaListaTipiPiastre
        Dim db As CDatabaseMDB

        db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim reader As OleDb.OleDbDataReader

        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_PlateTypes ORDER BY OrderID")

        Dim myUniList As New CUniList

        While reader.Read
            ' For an enum, Nothing is its zero value. A filter equal to zero therefore lists every
            ' type instead of filtering.
            If b_specifictype = Nothing Then
                myUniList.AddItem(reader("Descrizione"), reader("IdTraduzione"), reader("IndiceEnumerato"), Nothing)
            Else
                If reader("IndiceEnumerato") = b_specifictype Then
                    myUniList.AddItem(reader("Descrizione"), reader("IdTraduzione"), reader("IndiceEnumerato"), Nothing)
                End If
            End If
        End While
        reader.Close()
        reader = Nothing

        Return myUniList
    End Function

    ''' <summary>
    ''' Lists the distinct tube-pass counts for a plate type, using the count as both text and key.
    ''' </summary>
    Public Function CaricaListaPassaggiPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer) As CUniList Implements IDriverFasciTubieri.CaricaListaPassaggiPiastre
        Dim myUniList As New CUniList
        Dim db As CDatabaseMDB
        Dim reader As OleDb.OleDbDataReader

        If index_db <> -1 Then
            db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT DISTINCT NPassaggiTubi From Tbl_Plates WHERE IdTipoPiastra=" & id_tipo_piastra & " ORDER BY NPassaggiTubi")

            While reader.Read
                myUniList.AddItem(reader("NPassaggiTubi"), -1, reader("NPassaggiTubi"), Nothing)
            End While
            reader.Close()
            reader = Nothing
        Else
            Dim i As Integer = 0
            Dim tmp As CUniList
            Dim tmp_itm As CUniListItem
            Dim j As Integer

            ' DISTINCT applies to each database on its own. The combined list can therefore repeat
            ' a count, with each database's values sorted ascending and the blocks appended one
            ' after another.
            tmp = CaricaListaPassaggiPiastre(i, id_tipo_piastra)
            While Not tmp Is Nothing
                For j = 0 To tmp.Count - 1
                    tmp_itm = tmp.Item(j)

                    myUniList.AddItem(tmp_itm.Text, tmp_itm.ID, tmp_itm.GUID, Nothing)
                Next

                i += 1
                tmp = CaricaListaPassaggiPiastre(i, id_tipo_piastra)
            End While
        End If

        Return myUniList
    End Function

    ''' <summary>
    ''' Reads exchanger types from a single database, with the same Text/ID/key columns as the
    ''' plate-type list. There is no -1 branch here that gathers results from all databases.
    ''' </summary>
    Public Function CaricaListaTipiScambiatori(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieri.CaricaListaTipiScambiatori
        Dim db As CDatabaseMDB

        db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim reader As OleDb.OleDbDataReader

        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_TipologieScambiatori ORDER BY OrderID")

        Dim myUniList As New CUniList

        While reader.Read
            myUniList.AddItem(reader("Descrizione"), reader("IdTraduzione"), reader("IndiceEnumerato"), Nothing)
        End While
        reader.Close()
        reader = Nothing

        Return myUniList
    End Function

    ''' <summary>
    ''' Returns the index of the first exchanger database whose table holds the GUID. Returns
    ''' -1 when no database holds it or when the exchanger kind has no table. Other object types
    ''' return 0 without any query.
    ''' </summary>
    Public Function GetIndexDB_ByGUID(ByVal tipo_oggetto As eTipoOggetto, ByVal guid_oggetto As String, Optional ByVal tipo_scambiatore As fTipoFascio = Nothing) As Integer Implements IDriverFasciTubieri.GetIndexDB_ByGUID
        'controllo se la GUID della piastra è già stato utilizzata
        Dim db As CDatabaseMDB
        Dim db_index As Integer

        ' The search starts at database 0 and ends at the first database that contains the GUID.
        db_index = 0

        Dim reader As OleDb.OleDbDataReader
        Dim table_to_check As String
        Dim field_to_check As String

        Select Case tipo_oggetto
            Case eTipoOggetto.etoPiastra
                table_to_check = "Tbl_Plates"
                field_to_check = "PlateGUID"
            Case eTipoOggetto.etoScambiatore
                ' This table name can be empty when the exchanger kind has no table, which leads
                ' to the -1 return below.
                table_to_check = TabellaScambiatori(tipo_scambiatore)

                field_to_check = "ExchangerUID"
            Case eTipoOggetto.etoSerie
                table_to_check = "Tbl_Series"
                field_to_check = "SerieGUID"
            Case Else
                Return 0
        End Select

        If table_to_check = "" Then Return -1

        ' The loop has no fixed bound. It ends only when the GUID is found or when an index has no
        ' database or no connection, so a gap in the indexes also ends the search.
        Do
            db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, db_index, "")
            If db Is Nothing Then Return -1
            If db.Connessione Is Nothing Then Return -1

            reader = Nothing
            ' Only these three kinds reach this point, because the others returned 0 earlier, so
            ' the reader is always opened.
            Select Case tipo_oggetto
                Case eTipoOggetto.etoPiastra, eTipoOggetto.etoScambiatore, eTipoOggetto.etoSerie
                    reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  " & table_to_check & " WHERE " & field_to_check & "='" & Replace(guid_oggetto, "'", "''") & "';")
            End Select

            If reader.Read Then
                reader.Close()
                reader = Nothing
                Return db_index
            Else
                reader.Close()
                reader = Nothing
            End If

            db_index += 1
        Loop
    End Function

    ''' <summary>
    ''' Loads one fluid-fluid exchanger from Tbl_Exch_FluidFluid by ExchangerUID. Lengths are read
    ''' in millimetres. Returns Nothing when there is no database, no connection or no matching row.
    ''' </summary>
    Private Function InizializzaScambiatore_FF(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero
        Dim db As CDatabaseMDB = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing OrElse db.Connessione Is Nothing Then Return Nothing

        Dim reader As OleDb.OleDbDataReader

        reader = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Exch_FluidFluid WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

        Dim myItem As CFascioTubiero

        If reader.Read Then
            myItem = New CFascioTubiero

            With myItem
                .Descrizione = reader("Description")
                .LunghezzaTubi.ValD("mm") = reader("TubesLength")
                .DistanzaSetti.ValD("mm") = reader("BafflesDistance")
                .TaglioSetti = reader("BafflesCut")
                .NumeroSealingStrip = reader("SealingStripNo")
                .NumeroSetti = reader("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = reader("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = reader("LastBaffleDistance")
                ' Concatenating with "" turns DBNull into an empty string, so the tube is built
                ' only when both TubeUID and IdSottoTipoTubo have values.
                If (reader("TubeUID") & "") <> "" And (reader("IdSottoTipoTubo") & "") <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, reader("TubeUID"), reader("IdSottoTipoTubo"))
                End If
                .Tubo.IdTipoSpessore = reader("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & reader("TuboGUIDThickness")
                ' The inner wall thickness and the tube thickness both take the value that the
                ' thickness lookup returns for GuidSottoTipoSpessore.
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                ' Inner diameter = outer diameter - 2 × inner thickness - 2 × outer thickness. For
                ' example, 25 mm outer, 2 mm inner and 0 mm outer thickness give 21 mm.
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * .Tubo.SpessoreInterno.ValD("mm") + 2 * .Tubo.SpessoreEsterno.ValD("mm"))

                Dim MatDefaultGUID As String
                MatDefaultGUID = "" & reader("TubeMatDefaultGUID")
                ' The tube's default material comes from TubeMatDefaultGUID, with DBNull read as
                ' an empty string.
                CaricaMaterialeDefaultTubo(MatDefaultGUID, .Tubo)

                .FattoreResa = reader("FattoreGlobale")
                .FattoreSuperficie = reader("SurfaceFactor")
                .FattoreResaLatoTubi = reader("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = reader("RatioR2TubeSide")
                .FattoreResaLatoShell = reader("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = reader("RatioR2ShellSide")

                ' The four connection columns map in order to tube inlet, tube outlet, shell inlet
                ' and shell outlet.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & reader("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & reader("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & reader("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & reader("BocchUID4"), False)

                ' A tube plate is attached only when PlateGUID is not empty or DBNull.
                If reader("PlateGUID") & "" <> "" Then
                    .PiastraTubiera = InizializzaPiastra(-1, reader("PlateGUID"))
                End If

                .IdSerie = reader("IdSerie")
                .SerieGUID = reader("SerieGUID")
                .OrderID = reader("OrderID")
                ' The GUID is taken from the argument rather than from the row, which matched it
                ' exactly in the query.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & reader("FrontEnd_TEMA")
                .ShellTemaType = "" & reader("Shell_TEMA")
                .RearEndtemaType = "" & reader("RearEnd_TEMA")
                .BafflesType = "" & reader("Baffle_Type")

                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = reader("Delta_LastBaffle_Connection")

                .PosizioneAttacchi = reader("Mani_Pos")

                ' Every bundle loaded here is set to single tube-plate mode, whatever the row
                ' contains.
                .ModalitaPiastra = eModoPiastraTubiera.Singola
            End With


            reader.Close()
            reader = Nothing

            Return myItem
        Else
            reader.Close()
            reader = Nothing
        End If

        ' Reached only when no row matches the GUID, after the reader has been closed.
        Return Nothing
    End Function


End Class
