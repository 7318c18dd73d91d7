' Reads and updates heat-exchanger database content: named options in Tbl_Opzioni, series rows in
' Tbl_Series, exchanger rows from a table chosen per exchanger type, and the distinct circuit
' counts of the series. Most methods first get a CDatabaseMDB from TrovaDB for c_CategoriaDB and
' an index. They stop early with Nothing, False, an empty string or a caller default when the
' database or its connection is missing. An index of -1 is either resolved from a series GUID
' through GetIndexDB_ByGUID or, in the two list loaders, means walking indexes 0, 1, 2 and so on
' and merging what each one returns. ControllaDatabase is separate from the readers and runs
' column checks over the series, plate and exchanger tables.
Imports Common.DBTypeConverter
Imports Common
Imports Common.Tipi
Imports TeltavelGDPR_DotNet.Security
Imports Utility
Imports System.Runtime.InteropServices


Partial Public Class CDriverFasciTubieri
    Implements IDriverFasciTubieri

    ''' <summary>
    ''' Created in New together with m_LoaderMateriali, so each instance has its own pair.
    ''' </summary>
    Private drv_tubi As CDriverTubi
    ''' <summary>
    ''' The connection driver passed to New, stored as given.
    ''' </summary>
    Private m_DriverConnessioni As IDriverConnessioni
    Friend m_LoaderMateriali As CDriverMateriali

    ''' <summary>
    ''' Every method here reads this database category. ControllaDatabase names ScambiatoreCalore directly,
    ''' which is the same value.
    ''' </summary>
    Private Const c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.ScambiatoreCalore

    ''' <summary>
    ''' Builds the two helper drivers up front, so no member has to create them on first use.
    ''' </summary>
    Public Sub New(ByVal DriverConnessioni As IDriverConnessioni)
        m_DriverConnessioni = DriverConnessioni
        drv_tubi = New CDriverTubi
        m_LoaderMateriali = New CDriverMateriali
    End Sub

    ''' <summary>
    ''' Inserts or updates one option row in Tbl_Opzioni, always in database index 1. It returns
    ''' silently, with nothing written, when that database or its connection is missing.
    ''' </summary>
    Public Sub setOpzione(ByVal Opzione As String, ByVal Valore As String)
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection
        Dim tbl As DataTable
        Dim SqlString As String
        Dim ds As DataSet
        Dim da As OleDb.OleDbDataAdapter
        Dim drow As DataRow

        db = TrovaDB(c_CategoriaDB, 1, "")
        If db Is Nothing Then Exit Sub
        cn2 = db.Connessione
        If cn2 Is Nothing Then Exit Sub

        ds = New DataSet
        ' Single quotes in the option name are doubled so the name stays one SQL literal, e.g.
        ' O'Neil is sent as 'O''Neil'.
        SqlString = "SELECT * From  Tbl_Opzioni WHERE NomeOpzione = '" & Replace(Opzione, "'", "''") & "'"
        da = New OleDb.OleDbDataAdapter(SqlString, cn2)
        da.Fill(ds, "Tbl_Opzioni")

        tbl = ds.Tables("Tbl_Opzioni")
        ' If the option already exists, the first matching row is edited in place. Otherwise a new
        ' row is created with the trimmed name, so the same Update call does either an UPDATE or
        ' an INSERT.
        If tbl.Rows.Count > 0 Then
            drow = tbl.Rows(0)
        Else
            drow = tbl.NewRow
            drow("NomeOpzione") = Trim(Opzione)

            tbl.Rows.Add(drow)
        End If
        ' The value is trimmed before saving, so leading and trailing spaces are never stored.
        drow("Valore") = Trim(Valore)
        'Update the Database Table
        Dim cb As New OleDb.OleDbCommandBuilder(da)
        da.Update(ds, "Tbl_Opzioni")

        ds = Nothing
    End Sub

    ''' <summary>
    ''' Returns the stored value of an option from database index 1. Valore acts as the fallback: it
    ''' comes back unchanged when the database, connection, table or row is missing. Example:
    ''' GetOpzione("X", "5") returns "5" if no row named X exists.
    ''' </summary>
    Public Function GetOpzione(ByVal Opzione As String, ByVal Valore As String) As String
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection
        Dim tbl As DataTable
        Dim sqlString As String

        db = TrovaDB(c_CategoriaDB, 1, "")
        If db Is Nothing Then Return Valore
        cn2 = db.Connessione
        If cn2 Is Nothing Then Return Valore

        sqlString = "SELECT * From  Tbl_Opzioni WHERE NomeOpzione = '" & Replace(Opzione, "'", "''") & "'"
        tbl = CUtilityDB.GetFilledTable(sqlString, cn2)
        If tbl Is Nothing Then Return Valore
        If tbl.Rows.Count = 0 Then Return Valore

        ' The stored value is trimmed on the way out as well as on the way in.
        Return Trim(tbl.Rows(0).Item("Valore"))
    End Function

    ''' <summary>
    ''' Looks up a series name by GUID and exchanger type. It returns Nothing when the database
    ''' cannot be reached and an empty string when no matching row exists, so callers can tell the
    ''' two cases apart.
    ''' </summary>
    Public Function GetNomeSerieByGuid(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal guid_serie As String) As String Implements IDriverFasciTubieri.GetNomeSerieByGuid
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection
        Dim rec As OleDb.OleDbDataReader
        Dim SqlString As String

        ' An index of -1 means the caller does not know which database holds the series, so the
        ' index is found from the series GUID first.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoSerie, guid_serie, Nothing)
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        cn2 = db.Connessione
        If cn2 Is Nothing Then Return Nothing

        ' The type is appended as its numeric enum value, so both the GUID and IdTipoScambiatore
        ' must match.
        SqlString = "SELECT * FROM Tbl_Series WHERE SerieGUID='" & Replace(guid_serie, "'", "''") & "' AND IdTipoScambiatore=" & tipo_scambiatore
        rec = UtilityDB.OpenDataReader(db.Connessione, SqlString)
        ' Only the first matching row is read, and the reader is closed on both branches before
        ' returning.
        If rec.Read Then
            Dim nome As String = rec("Serie")
            rec.Close()
            rec = Nothing
            Return nome
        Else
            rec.Close()
            rec = Nothing
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Loads the exchangers of one series, in OrderID order, into a CUniList whose items hold
    ''' Description as text, ExchangerID as ID and ExchangerUID as GUID.
    ''' </summary>
    Public Function CaricaListaScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal guid_serie As String) As CUniList Implements IDriverFasciTubieri.CaricaListaScambiatori
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection
        Dim rec As OleDb.OleDbDataReader
        Dim Lista As CUniList
        Dim nome_tabella As String
        Dim SqlString As String

        ' As in GetNomeSerieByGuid, -1 is resolved from the series GUID.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoSerie, guid_serie, Nothing)
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        cn2 = db.Connessione
        If cn2 Is Nothing Then Return Nothing

        ' The table name depends on the exchanger type, so one query shape serves every type's
        ' table. Only the GUID is quoted, because the table name comes from TabellaScambiatori and
        ' not from the caller.
        nome_tabella = TabellaScambiatori(tipo_scambiatore)
        SqlString = "SELECT * FROM " & nome_tabella & " WHERE SerieGUID='" & Replace(guid_serie, "'", "''") & "' ORDER BY OrderID"
        rec = UtilityDB.OpenDataReader(db.Connessione, SqlString)
        ' The list is created only after the connection checks, so an empty list means the series
        ' has no exchangers, while Nothing means no database.
        Lista = New CUniList
        Do While rec.Read
            Lista.AddItem(rec("Description"), rec("ExchangerID"), rec("ExchangerUID"), Nothing)
        Loop
        rec.Close()
        rec = Nothing

        Return Lista
    End Function

    ''' <summary>
    ''' Returns the distinct circuit counts found in Tbl_Series. Each value is used as text, ID and
    ''' GUID of its item.
    ''' </summary>
    Public Function CaricaCircuitiSerie(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio) As CUniList Implements IDriverFasciTubieri.CaricaCircuitiSerie
        Dim db As CDatabaseMDB
        Dim rec As OleDb.OleDbDataReader
        Dim SqlString As String
        Dim Lista As CUniList

        Lista = New CUniList
        ' A real index reads a single database. Nothing is returned when that index has no
        ' database, and the -1 branch below relies on this to end its scan.
        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            SqlString = "SELECT DISTINCT Circuits From Tbl_Series ORDER BY Circuits"
            rec = UtilityDB.OpenDataReader(db.Connessione, SqlString)
            Do While rec.Read
                Lista.AddItem(rec("Circuits"), rec("Circuits"), rec("Circuits"), Nothing)
            Loop
            rec.Close()
            rec = Nothing
        Else
            Dim Lista2 As CUniList
            Dim i As Integer
            Dim Item As CUniListItem

            ' With -1, indexes 0, 1, 2 and so on are queried through recursive calls until one
            ' returns Nothing. Values already present are skipped by GUID. Example: database 0
            ' gives 2, 4 and database 1 gives 1, 2, so the result is 2, 4, 1, in first-seen order
            ' rather than re-sorted.
            index_db = 0
            Lista2 = CaricaCircuitiSerie(index_db, tipo_scambiatore)
            Do While Not Lista2 Is Nothing
                For i = 0 To Lista2.Count - 1
                    Item = Lista2.Item(i)
                    If Not Lista.Exists(Item.GUID) Then
                        Lista.AddItem(Item.Text, Item.ID, Item.GUID, Nothing)
                    End If
                Next
                index_db = index_db + 1
                Lista2 = CaricaCircuitiSerie(index_db, tipo_scambiatore)
            Loop
        End If

        Return Lista
    End Function

    ''' <summary>
    ''' Returns the series' Refrigerants and FluidNotAvailable fields joined by a vertical bar, e.g.
    ''' "A;B" and "C" give "A;B|C". It returns an empty string when the series is not found in any
    ''' database or has no row.
    ''' </summary>
    Public Function GetFreonValidiBySerieGUID(ByVal SERIE_GUID As String) As String Implements IDriverFasciTubieri.GetFreonValidiBySerieGUID
        Dim db As CDatabaseMDB
        Dim SqlString As String
        Dim index_db As Integer

        ' The database index always comes from the GUID here, since the caller passes no index.
        index_db = GetIndexDB_ByGUID(eTipoOggetto.etoSerie, SERIE_GUID, Nothing)
        db = TrovaDB(c_CategoriaDB, index_db, "")
        If index_db < 0 Then Return ""

        'gestione refrigerants a incastro
        SqlString = "SELECT Refrigerants,FluidNotAvailable From Tbl_Series WHERE SerieGUID='" & Replace(SERIE_GUID, "'", "''") & "';"
        Dim Tbl As DataTable
        Tbl = CUtilityDB.GetFilledTable(SqlString, db.Connessione)
        If Not Tbl Is Nothing AndAlso Tbl.Rows.Count > 0 Then
            Return "" & Tbl.Rows(0).Item("Refrigerants") & "|" & Tbl.Rows(0).Item("FluidNotAvailable")
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Lists series of one exchanger type as items of Serie, IdSerie and SerieGUID, in OrderID
    ''' order. Ncir of -1 means any circuit count, while another value keeps only series with
    ''' exactly that many circuits.
    ''' </summary>
    Public Function CaricaSerieScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, Optional ByVal Ncir As Integer = -1) As CUniList Implements IDriverFasciTubieri.CaricaSerieScambiatori
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection
        Dim rec As OleDb.OleDbDataReader
        Dim Lista As CUniList = New Common.CUniList
        Dim SqlString As String

        If index_db <> -1 Then
            db = TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            cn2 = db.Connessione
            If cn2 Is Nothing Then Return Nothing

            ' The two queries differ only in the Circuits filter. Ncir is appended as a number, so
            ' it needs no quoting.
            If Ncir = -1 Then
                SqlString = "SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & tipo_scambiatore & " ORDER BY OrderID"
                rec = UtilityDB.OpenDataReader(db.Connessione, SqlString)
            Else
                SqlString = "SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & tipo_scambiatore & " AND Circuits=" & Ncir & " ORDER BY OrderID"
                rec = UtilityDB.OpenDataReader(db.Connessione, SqlString)
            End If
            Do While rec.Read
                Lista.AddItem(rec("Serie"), rec("IdSerie"), rec("SerieGUID"), Nothing)
            Loop
            rec.Close()
            rec = Nothing
        Else
            Dim Lista2 As CUniList
            Dim i As Integer
            Dim Item As CUniListItem

            ' With -1, every database from index 0 upward is read until a recursive call returns
            ' Nothing. Unlike CaricaCircuitiSerie, no duplicates are removed, so a series present
            ' in two databases appears twice.
            index_db = 0
            Lista2 = CaricaSerieScambiatori(index_db, tipo_scambiatore, Ncir)
            Do While Not Lista2 Is Nothing
                For i = 0 To Lista2.Count - 1
                    Item = Lista2.Item(i)
                    Lista.AddItem(Item.Text, Item.ID, Item.GUID, Nothing)
                Next
                index_db = index_db + 1
                Lista2 = CaricaSerieScambiatori(index_db, tipo_scambiatore, Ncir)
            Loop
        End If

        Return Lista
    End Function


    ''' <summary>
    ''' Runs the GUID and column checks on one heat-exchanger database. It returns False only when
    ''' the database or its connection is missing, and True once every check call has been made.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverFasciTubieri.ControllaDatabase
        Dim db As CDatabaseMDB
        Dim cn2 As OleDb.OleDbConnection

        db = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return False
        cn2 = db.Connessione
        If cn2 Is Nothing Then Return False

        ' GUID columns are checked on the series and plate tables first, then the plate columns
        ' with an explicit type and a final argument of 30 and 0.
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Series", "SerieGUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Plates", "PlateGUID")
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Plates", "Plate_Thickness", "INT", True, 30)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Plates", "AltezzaNeutra_Inferiore", "DOUBLE", True, 0)

        ' The same seven exchanger tables are handled in every block that follows, one table per
        ' line, so a new exchanger table must be added to each block.
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_FluidFluid", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_Evap_refr_int", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_Cond_refr_int", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_Cond_refr_est", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_Evap_Flooded", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_cond_steam_int", "ExchangerUID")
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Exch_cond_steam_est", "ExchangerUID")

        ' These calls use the five-argument form with no type name, unlike the VARCHAR and INT
        ' blocks below.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "SerieGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "SerieGUID", True, False)

        ' Each TEMA and baffle text column is requested as VARCHAR[255] with Nothing as the final
        ' argument.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "FrontEnd_TEMA", "VARCHAR[255]", True, Nothing)

        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "Shell_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "Shell_TEMA", "VARCHAR[255]", True, Nothing)

        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "RearEnd_TEMA", "VARCHAR[255]", True, Nothing)

        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "Baffle_Type", "VARCHAR[255]", True, Nothing)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "Baffle_Type", "VARCHAR[255]", True, Nothing)

        ' Delta_LastBaffle_Connection is passed 40 and Mani_Pos 0 as the final argument, per
        ' table.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "Delta_LastBaffle_Connection", "INT", True, 40)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "Delta_LastBaffle_Connection", "INT", True, 40)

        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "Mani_Pos", "INT", True, 0)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "Mani_Pos", "INT", True, 0)

        ' IdModoPiastra is checked on only the external steam condenser table and is passed
        ' eModoPiastraTubiera.CalcTarget. The TubeMatDefaultGUID calls then return to the
        ' five-argument form used for SerieGUID.
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "IdModoPiastra", "INT", True, eModoPiastraTubiera.CalcTarget)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_FluidFluid", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_refr_int", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_int", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Cond_refr_est", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_Evap_Flooded", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_int", "TubeMatDefaultGUID", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Exch_cond_steam_est", "TubeMatDefaultGUID", True, False)


        Return True
    End Function

End Class
