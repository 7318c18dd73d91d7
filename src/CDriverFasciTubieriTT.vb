Imports System.Data
Imports Common
Imports Common.CGlobals
Imports Common.Tipi
Imports System.Data.OleDb

''' <summary>
''' Access-database driver for shell-and-tube exchangers: series, exchangers of seven kinds, tube
''' plates, connections, pressures and profiles. Index -1 generally means "search or merge across
''' all databases". OrderID is kept contiguous per group: per type for series and plates, per series
''' for exchangers.
''' </summary>
Public Class CDriverFasciTubieriTT
    Implements Common.IDriverFasciTubieriTT

	''' <summary>
	''' Selects which table and GUID column GetIndexDB_ByGUID searches.
	''' </summary>
	Private Enum eTipoOggetto
		etoConnessione = 1
		etoPiastra = 2
		etoScambiatore = 3
		etoSerie = 4
	End Enum

	''' <summary>
	''' Every database lookup in this class uses this category.
	''' </summary>
	Private Const c_CategoriaDB As Common.Tipi.CategorieDiDatabase = Common.Tipi.CategorieDiDatabase.Tubi

    ''' <summary>
    ''' Carica la lista di scambiatori di un determinato tipo (FF, EV, etc...) e di una determinata serie scambiatori
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="tipo_scambiatore">Tipo dello scambiatore (FF, EV, etc...)</param>
    ''' <param name="guid_serie">Guid della serie di interesse</param>
    ''' <returns>Lista degli scambiatori appartenenti al tipo descritto da "tipo_scambiatore" e alla Serie "guid_serie" </returns>
    ''' <remarks></remarks>
    Public Function CaricaListaScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio, ByVal guid_serie As String) As CUniList Implements IDriverFasciTubieriTT.CaricaListaScambiatori

		' With index -1, the database is chosen by finding the series GUID in Tbl_Series.
		If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoSerie, guid_serie)

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        Dim TabellaScambi As String = TabellaScambiatori(tipo_scambiatore)
		Dim CmdStr As String

		' Replace doubles single quotes so the GUID stays inside the SQL literal.
		CmdStr = "SELECT * FROM " & TabellaScambi & " WHERE SerieGUID='" & Replace(guid_serie, "'", "''") & "' ORDER BY OrderID"
        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, CmdStr)

		Dim Lst As New CUniList
		Do While Rs.Read
				' Each item holds the description as text, ExchangerID as ID and ExchangerUID in
				' the GUID slot.
				Lst.AddItem(Rs("Description"), Rs("ExchangerID"), Rs("ExchangerUID"))
		Loop
		Rs.Close()
		Rs = Nothing

		Return Lst
	End Function

	''' <summary>
	''' Torna la lista delle serie di un determinato tipo di scambiatore.
	''' </summary>
	''' <param name="index_db">Index del database MDB.</param>
	''' <param name="tipo_scambiatore">Tipo di scambiatore.</param>
	''' <returns>Torna la lista delle serie di un determinato tipo di scambiatore.</returns>
	''' <remarks>Torna la lista delle serie di un determinato tipo di scambiatore.</remarks>
	Public Function CaricaSerieScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio) As CUniList Implements IDriverFasciTubieriTT.CaricaSerieScambiatori
		Dim Lst As New CUniList

		' Index -1 merges the series of every database in index order. Duplicates across databases
		' are kept.
		If index_db <> -1 Then
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
            If DB Is Nothing Then Return Nothing
            If DB.Connessione Is Nothing Then Return Nothing

            'carica gli IdTipoScambiatore degli scambiatori da caricare ("nt")
            'apre il recordset
            Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & tipo_scambiatore & " ORDER BY OrderID")

            While Rs.Read
                Lst.AddItem(Rs("Serie"), Rs("IdSerie"), Rs("SerieGUID"))
            End While
			Rs.Close()
			Rs = Nothing
		Else
			' Walks k from 0 and stops at the first index for which the recursive call returns
			' Nothing, meaning no database or no open connection.
			Dim k As Integer = 0
			Dim tmp_lst As CUniList = CaricaSerieScambiatori(k, tipo_scambiatore)
			Do While Not tmp_lst Is Nothing
				Dim j As Integer
				For j = 0 To tmp_lst.Count - 1
					Dim it As Common.CUniListItem = tmp_lst.Item(j)
					Lst.AddItem(it.Text, it.ID, it.GUID)
				Next j
				k = k + 1
				tmp_lst = CaricaSerieScambiatori(k, tipo_scambiatore)
			Loop
		End If

		Return Lst
	End Function

	''' <summary>
	''' Controlla che tutti i Database abbiano correttamente assegnato il GUID per tutte le tabelle che lo richiedono
	''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverFasciTubieriTT.ControllaDatabase


        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return False
		If DB.Connessione Is Nothing Then Return False

		' The table list mirrors TabellaScambiatori. A new exchanger kind needs a line in both
		' groups below.
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Series", "SerieGUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Connections", "ConnectionUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Plates", "PlateGUID")

		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_FluidFluid", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_Evap_refr_int", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_Cond_refr_int", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_Cond_refr_est", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_Evap_Flooded", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_cond_steam_int", "ExchangerUID")
		UtilityDB.ControllaGUID(DB.Connessione, "Tbl_Exch_cond_steam_est", "ExchangerUID")

		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_FluidFluid", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_Evap_refr_int", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_Cond_refr_int", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_Cond_refr_est", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_Evap_Flooded", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_cond_steam_int", "SerieGUID", True, False)
		UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_Exch_cond_steam_est", "SerieGUID", True, False)

		' Returns True whenever the database is reachable. The outcome of each individual check is
		' not returned.
		Return True
	End Function

	''' <summary>
	''' Elimina una connessione
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="GUID">Guid della connessione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements IDriverFasciTubieriTT.EliminaConnessione
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function


        Dim CmdStr As String = "DELETE FROM Tbl_Connections WHERE ConnectionUID = ?"
        Dim Comm As New OleDbCommand(CmdStr, DB.Connessione)
        Comm.Parameters.AddWithValue("@GUID", "" & GUID)
        ' Connection OrderIDs are not renumbered after a delete. Exchanger rows that hold this
        ' GUID in a BocchUID column are left unchanged.
        Comm.ExecuteNonQuery()
        Return True
    End Function

	''' <summary>
	''' Elimina una piastra dal database
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID">Guid della piastra</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaPiastra(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements IDriverFasciTubieriTT.EliminaPiastra
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        Dim CmdStr As String = "DELETE FROM Tbl_Plates WHERE PlateGUID = ?"
        Dim Comm As New OleDbCommand(CmdStr, DB.Connessione)
        Comm.Parameters.AddWithValue("@GUID", "" & GUID)
        Comm.ExecuteNonQuery()

        ' Closes the gap in OrderID. For example, plates 1, 2, 3 of one type with 2 deleted become
        ' 1, 3 and then 1, 2.
        Sistema_Ordine_Piastre(index_db)
        Return True
    End Function

    ''' <summary>
    ''' Elimina una serie di scambiatori
    ''' </summary>
    ''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="IdSerie">Id della serie da eliminare</param>
    ''' <remarks>In realtà elimina solo il riferimento alla serie, mentre i singoli scambiatori non verranno eliminati dal db</remarks>
    Public Sub RimuoviSerie(ByVal index_db As Integer, ByVal IdSerie As Long) Implements IDriverFasciTubieriTT.RimuoviSerie
		Dim CmdStr As String
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		' IdSerie is numeric, so it is concatenated without quotes. Exchangers of this series keep
		' their IdSerie and SerieGUID.
		CmdStr = "DELETE FROM Tbl_Series WHERE IdSerie = " & IdSerie & ";"
		Dim Comm As New OleDbCommand(CmdStr, DB.Connessione)
		Comm.ExecuteNonQuery()

		'Não há dúvida de que os registros excluídos antes dos outros vão ficar vazios.
		'Sendo assim, devemos resolver o problema!
		Sistema_Ordine_SerieScambiatori(index_db)
	End Sub

    ''' <summary>
    ''' Elimina uno scambiatore dal database
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="tipo_scambiatore">Tipo dello scambiatore</param>
    ''' <param name="GUID_scambiatore">Guid dello scambiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As Boolean Implements IDriverFasciTubieriTT.EliminaScambiatore
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        Dim j As Integer
        ' Tries every kind from 1 to etfAltro, so the GUID is removed from whichever exchanger
        ' table holds it. Kinds without a table give "", which VB's <> treats as equal to Nothing,
        ' so they are skipped.
        For j = 1 To Common.Tipi.fTipoFascio.etfAltro
            Dim TabScamb As String = Nothing
            TabScamb = TabellaScambiatori(j)
            If TabScamb <> Nothing Then
                Dim CmdStr As String = "DELETE FROM " & TabScamb & " WHERE ExchangerUID = ?"
                Dim Comm As New OleDbCommand(CmdStr, DB.Connessione)
                Comm.Parameters.AddWithValue("@GUID", "" & GUID_scambiatore)
                Comm.ExecuteNonQuery()
            End If
        Next j

        ' Returns True even when no row matched. With no database, Exit Function returns False.
        Return True
    End Function

    ''' <summary>
    ''' Crea un oggetto CConnessione a partire dai dati sul db
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <param name="Guid">Guid della connessione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Common.CConnessione Implements IDriverFasciTubieriTT.InizializzaConnessione
        ' With index -1, the database is found by searching Tbl_Connections for the GUID.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoConnessione, GUID)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        'apre il recordset

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_Connections WHERE ConnectionUID = '" & Replace(GUID, "'", "''") & "'")

        If Rs.Read Then

            'crea l'oggetto connessione
            Dim Conn As New CConnessione

            'lo inizializza coi dati letti dal db
            Conn.Descrizione = Rs("Descrizione")
            Conn.DiametroEsterno.ValD("mm") = Rs("DiamEsterno")
            Conn.DiametroInterno.ValD("mm") = Rs("DiamInterno")
            Conn.GUID = Rs("ConnectionUID")
            Conn.IDConnessione = Rs("IdConnessione")
            Conn.OrderID = Rs("OrderID")

            'controlla che sia presente il campo PressureID e nel caso lo carica
            If UtilityDB.ControllaEsistenzaCampo(Rs, "PressureID") Then
                ' In VB, DBNull & "" gives "", so a null or empty PressureID leaves PressioneID as
                ' the new object has it.
                If (Rs("PressureID") & "") <> "" Then
                    Conn.PressioneID = Rs("PressureID")
                End If
            End If
            Rs.Close()
            Rs = Nothing

            Return Conn
        End If
        Rs.Close()
        Rs = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Crea un oggetto CPiastraTubiera a partire dai dati sul db
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <param name="GUID">Guid della Piastra Tubiera</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InizializzaPiastra(ByVal index_db As Integer, ByVal GUID As String) As Common.CPiastraTubiera Implements IDriverFasciTubieriTT.InizializzaPiastra
        ' With index -1, the database is found by searching Tbl_Plates for the GUID.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoPiastra, GUID)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        'apre il recordset
        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Plates WHERE PlateGUID = '" & Replace(GUID, "'", "''") & "'")

        If Rs.Read Then
            'crea l'oggetto piastra
            Dim Piastra As New CPiastraTubiera With {.Descrizione = Rs("Descrizione"), .GUID = Rs("PlateGUID"), .OrderID = Rs("OrderID")}

            'lo inizializza coi dati letti dal database
            Piastra.DiametroCircPiuEsterna.ValD("mm") = Rs("DiamCircPiùEst")
            Piastra.DiametroForoSetto.ValD("mm") = Rs("DiamForoSetto")
            Piastra.DiametroInternoMantello.ValD("mm") = Rs("DiamIntMantello")
            Piastra.DiametroSetto.ValD("mm") = Rs("DiamSetti")
            Piastra.DisposizioneTubi = Rs("DispoTubi")
            Piastra.FileNellaFinestra = Rs("FileFinestra")
            Piastra.NumeroPassaggiLatoShell = Rs("NPassaggiMantello")
            Piastra.NumeroPassaggiLatoTubi = Rs("NPassaggiTubi")
            Piastra.NumeroTotaleTubi = Rs("NTubi")
            Piastra.RapportoPassoTubi_DiamEsternoTubo = Rs("RapPassoDiamEst")
            Piastra.TipoPiastra = Rs("IdTipoPiastra")

            Piastra.TubeLanePartition = Rs("TubeLanePartition")
            Piastra.TubiNellaFinestra = Rs("TubiFinestra")
            ' "" & turns a null Tracciatura into an empty string before assignment.
            Piastra.Tracciatura = "" & Rs("Tracciatura")
            Piastra.ConfigPiastra = Rs("ConfigurazionePiastra")
            Rs.Close()
            Rs = Nothing
            Return Piastra
        End If
        Rs.Close()
        Rs = Nothing
        Return Nothing
    End Function


    ''' <summary>
    ''' Carica dal Database, uno scambiatore, di un determinato tipo e con determinato GUID
    ''' </summary>
    ''' <param name="tipo_scambiatore">Il tipo di scambiatore</param>
    ''' <param name="GUID_scambiatore">Il GUID dello scambiatore da caricare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Function InizializzaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT Implements IDriverFasciTubieriTT.InizializzaScambiatore
		' With index -1, the database is found by searching this kind's table for the GUID, so
		' tipo_scambiatore must name the table the exchanger was saved in.
		If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoScambiatore, GUID_scambiatore, tipo_scambiatore)

		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Function
		If DB.Connessione Is Nothing Then Exit Function


		Dim Scamb As Common.CFascioTubieroTT

		Select Case tipo_scambiatore
		Case eTipoFascio.etfFluidoFluido
			Scamb = InizializzaScambiatore_FF(index_db, GUID_scambiatore)
		Case eTipoFascio.etfEvaporatore
			Scamb = InizializzaScambiatore_EV(index_db, GUID_scambiatore)
		Case eTipoFascio.etfCondensatoreInterno
			Scamb = InizializzaScambiatore_CI(index_db, GUID_scambiatore)
		Case eTipoFascio.etfCondensatoreEsterno
			Scamb = InizializzaScambiatore_CE(index_db, GUID_scambiatore)
		Case eTipoFascio.etfEvaporatoreAllagato
			Scamb = InizializzaScambiatore_EA(index_db, GUID_scambiatore)
		Case eTipoFascio.etfSteamCondInt
			Scamb = InizializzaScambiatore_VI(index_db, GUID_scambiatore)
		Case eTipoFascio.etfSteamCondEst
			Scamb = InizializzaScambiatore_VE(index_db, GUID_scambiatore)
		' The kinds without a table have nothing to load.
		Case eTipoFascio.etfNessuno, eTipoFascio.etfAltro
			Return Nothing
		Case Else
			Return Nothing
		End Select

		' The per-kind loaders do not set TipoFascio, so it is set here from the requested kind,
		' when the GUID was found.
		If Scamb IsNot Nothing Then Scamb.TipoFascio = tipo_scambiatore
		Return Scamb
	End Function

	''' <summary>
	''' Memorizza una connessione sul database
	''' </summary>
	''' <param name="index_db">Index del database MDB</param>
	''' <param name="Conn">La connessione da memorizzare </param>
	''' <returns>Il GUID con cui verrà memorizzata la connessione</returns>
	''' <remarks></remarks>
	Public Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As Common.CConnessione) As String Implements IDriverFasciTubieriTT.SalvaConnessione
        'cerca l'oggetto CConnessione sul db e se non la trova ne crea uno nuovo

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        Dim DsConnessioni As New DataSet

        Dim DaConnessioni As New OleDbDataAdapter("SELECT * From  Tbl_Connections WHERE ConnectionUID = ?", DB.Connessione)
        DaConnessioni.SelectCommand.Parameters.AddWithValue("@GUID", "" & Conn.GUID)
        DaConnessioni.Fill(DsConnessioni, "Tbl_Connections")

        Dim Dtb As DataTable = DsConnessioni.Tables("Tbl_Connections")
        Dim RC As DataRow
        ' Unlike plates and exchangers, no GUID is generated here. A new connection row stores
        ' Conn.GUID as given, so it must be set before the call.
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
        Else
            RC = Dtb.NewRow
            RC("IdConnessione") = UtilityDB.NewId(DB.Connessione, "Tbl_Connections", "IdConnessione")
            Dtb.Rows.Add(RC)
        End If

        'setta i dati della connessione nella riga
        RC("Descrizione") = Conn.Descrizione
        RC("DiamEsterno") = Conn.DiametroEsterno.ValD("mm")
        RC("DiamInterno") = Conn.DiametroInterno.ValD("mm")
        RC("ConnectionUID") = Conn.GUID
        ' The return value is read back from the row, so it is the GUID actually written.
        SalvaConnessione = RC("ConnectionUID")
        ' OrderID is stored as the object holds it. Connections are never renumbered.
        RC("OrderID") = Conn.OrderID
		' PressureID is written only if the column exists, so databases whose Tbl_Connections
		' lacks it can still be saved to.
		If UtilityDB.ControllaEsistenzaCampo(RC, "PressureID") Then RC("PressureID") = Conn.PressioneID
		Dim Comb As New OleDbCommandBuilder(DaConnessioni)
        DaConnessioni.Update(DsConnessioni, "Tbl_Connections")
        DsConnessioni = Nothing
	End Function


	''' <summary>
	''' Aggiunge una serie al database.
	''' </summary>
	''' <param name="index_db">Index del database MDB</param>
	''' <param name="Tipologia">Tipologia dello scambiatore</param>
	''' <param name="NomeSerie">Nome della serie</param>
	''' <returns>Ritorna il valore dell'ID della serie appena aggiunta</returns>
	''' <remarks></remarks>
	Public Function AggiungiSerie(ByVal index_db As Integer, ByVal Tipologia As Common.Tipi.fTipoFascio, ByVal NomeSerie As String) As Integer Implements IDriverFasciTubieriTT.AggiungiSerie
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		' Return Nothing in an Integer function yields 0.
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim TbS As New DataSet

		' The whole table is filled only to give the new row its schema and to give the command
		' builder its SELECT.
		Dim DaSerie As New OleDbDataAdapter("SELECT * From  Tbl_Series", DB.Connessione)
		DaSerie.Fill(TbS, "Tbl_Series")

		Dim Dtb As DataTable = TbS.Tables("Tbl_Series")

		Dim RS As DataRow = Dtb.NewRow
		RS("IdSerie") = UtilityDB.NewId(DB.Connessione, "Tbl_Series", "IdSerie")
		RS("IdTipoScambiatore") = Tipologia
		RS("Serie") = NomeSerie
		' OrderID starts equal to the new IdSerie. The renumbering after Update turns it into a
		' position within the type, so where the series lands depends on how that id compares with
		' the OrderIDs already present.
		RS("OrderID") = RS("IdSerie")
		RS("SerieGUID") = UtilityDB.CreateGUID()
		' The id is captured here so it can be returned after the DataSet is released.
		Dim IdSerie As Integer = CInt(RS("IdSerie"))
		Dtb.Rows.Add(RS)
		Dim comb As New OleDbCommandBuilder(DaSerie)
		DaSerie.Update(TbS, "Tbl_Series")
		Sistema_Ordine_SerieScambiatori(index_db)
		TbS = Nothing
		Return IdSerie
	End Function

    ''' <summary>
    ''' Memorizza una piastra sul database
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="Piastra">La piastra da memorizzare </param>
    ''' <returns>Il GUID con cui verrà memorizzata la piastra</returns>
    ''' <remarks></remarks>
    Public Function SalvaPiastra(ByVal index_db As Integer, ByVal Piastra As Common.CPiastraTubiera) As String Implements IDriverFasciTubieriTT.SalvaPiastra

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        'cerca l'oggetto CPiastra sul db e se non la trova ne crea uno nuovo

        Dim DsPiastre As New DataSet

        Dim DaPiastre As New OleDbDataAdapter("SELECT * From  Tbl_Plates WHERE PlateGUID = ?", DB.Connessione)
        ' OleDb binds "?" placeholders by position, so the parameter name is only a label. The ""
        ' & turns a Nothing GUID into a String, so the parameter always carries a value.
        DaPiastre.SelectCommand.Parameters.AddWithValue("@GUID", "" & Piastra.GUID)
        DaPiastre.Fill(DsPiastre, "Tbl_Plates")

        Dim Dtb As DataTable = DsPiastre.Tables("Tbl_Plates")
        Dim RC As DataRow
        ' An existing plate keeps its GUID and takes OrderID from the object. A new plate gets a
        ' freshly generated GUID whatever Piastra.GUID holds, so the caller must use the returned
        ' value to find it again.
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
            RC("PlateGUID") = Piastra.GUID
            RC("OrderID") = Piastra.OrderID
        Else
            RC = Dtb.NewRow
            RC("PlateGUID") = UtilityDB.CreateGUID
            RC("IdPiastra") = UtilityDB.NewId(DB.Connessione, "Tbl_Plates", "IdPiastra")
            ' A new plate's OrderID comes from NewId on the OrderID column. The renumbering after
            ' Update then fits it into its plate type.
            RC("OrderID") = UtilityDB.NewId(DB.Connessione, "Tbl_Plates", "OrderID")
            Dtb.Rows.Add(RC)
        End If

        'setta i dati della piastra nella riga
        SalvaPiastra = RC("PlateGUID")
        RC("IdTipoPiastra") = Piastra.TipoPiastra
        RC("Descrizione") = Piastra.Descrizione

        RC("DiamCircPiùEst") = Piastra.DiametroCircPiuEsterna.ValD("mm")
        RC("DiamForoSetto") = Piastra.DiametroForoSetto.ValD("mm")
        RC("DiamIntMantello") = Piastra.DiametroInternoMantello.ValD("mm")
        RC("DiamSetti") = Piastra.DiametroSetto.ValD("mm")
        RC("DispoTubi") = Piastra.DisposizioneTubi
        RC("FileFinestra") = Piastra.FileNellaFinestra
        RC("NPassaggiMantello") = Piastra.NumeroPassaggiLatoShell
        RC("NPassaggiTubi") = Piastra.NumeroPassaggiLatoTubi
        RC("NTubi") = Piastra.NumeroTotaleTubi
        RC("RapPassoDiamEst") = Piastra.RapportoPassoTubi_DiamEsternoTubo
        RC("IdTipoPiastra") = Piastra.TipoPiastra
        RC("TubeLanePartition") = Piastra.TubeLanePartition
        RC("TubiFinestra") = Piastra.TubiNellaFinestra
        RC("Tracciatura") = Piastra.Tracciatura
        RC("ConfigurazionePiastra") = Piastra.ConfigPiastra
        Dim comb As New OleDbCommandBuilder(DaPiastre)
        DaPiastre.Update(DsPiastre, "Tbl_Plates")
        ' Renumbering runs after Update so it reads the saved row, including a changed
        ' IdTipoPiastra that moves the plate into another group.
        Sistema_Ordine_Piastre(index_db)
        DsPiastre = Nothing
    End Function


    ''' <summary>
    ''' Memorizza uno scambiatore sul database
    ''' </summary>
    ''' <param name="tipo_scambiatore">Il tipo dello scambiatore</param>
    ''' <param name="Scambiatore">Lo scambiatore da memorizzare</param>
    ''' <returns>Il GUID assegnato allo scambiatore salvato nel database</returns>
    ''' <remarks></remarks>
    Public Function SalvaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio, ByVal Scambiatore As Common.CFascioTubieroTT) As String Implements IDriverFasciTubieriTT.SalvaScambiatore

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Exit Function
        If DB.Connessione Is Nothing Then Exit Function

        ' The DB check above is repeated in each helper. A kind outside the seven returns Nothing
        ' and saves nothing.
        Select Case tipo_scambiatore
            Case eTipoFascio.etfFluidoFluido
                Return SalvaScambiatore_FF(index_db, Scambiatore)
            Case eTipoFascio.etfEvaporatore
                Return SalvaScambiatore_EV(index_db, Scambiatore)
            Case eTipoFascio.etfCondensatoreInterno
                Return SalvaScambiatore_CI(index_db, Scambiatore)
            Case eTipoFascio.etfCondensatoreEsterno
                Return SalvaScambiatore_CE(index_db, Scambiatore)
            Case eTipoFascio.etfEvaporatoreAllagato
                Return SalvaScambiatore_EA(index_db, Scambiatore)
            Case eTipoFascio.etfSteamCondInt
                Return SalvaScambiatore_VI(index_db, Scambiatore)
            Case eTipoFascio.etfSteamCondEst
                Return SalvaScambiatore_VE(index_db, Scambiatore)
            Case eTipoFascio.etfNessuno, eTipoFascio.etfAltro
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Restituisce il nome della tabella in cui sono memorizzati gli scambiatori di una determinata modalità
    ''' </summary>
    ''' <param name="modalita">La modalità da verificare</param>
    ''' <returns>Il nome della tabella in cui sono memorizzati gli scambiatori di una determinata modalità. Ritorna stringa vuota se la modalità non è prevista o non supportata.</returns>
    ''' <remarks></remarks>
    Private Function TabellaScambiatori(ByVal modalita As Common.Tipi.fTipoFascio) As String
        ' These names must stay in step with the list in ControllaDatabase and with the table each
        ' Inizializza and Salva helper queries.
        Select Case modalita
            Case eTipoFascio.etfFluidoFluido
                Return "Tbl_Exch_FluidFluid"
            Case eTipoFascio.etfEvaporatore
                Return "Tbl_Exch_Evap_refr_int"
            Case eTipoFascio.etfCondensatoreInterno
                Return "Tbl_Exch_Cond_refr_int"
            Case eTipoFascio.etfCondensatoreEsterno
                Return "Tbl_Exch_Cond_refr_est"
            Case eTipoFascio.etfEvaporatoreAllagato
                Return "Tbl_Exch_Evap_Flooded"
            Case eTipoFascio.etfSteamCondInt
                Return "Tbl_Exch_cond_steam_int"
            Case eTipoFascio.etfSteamCondEst
                Return "Tbl_Exch_Cond_Steam_est"
            Case Else
                ' Callers test for this empty result before building SQL with the name.
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Carica i dati del profilo di un determinato tipo di scambiatore
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <param name="tipo_scambiatore">Tipo di scambiatore</param>
    ''' <returns>Lista dei campi del profilo (valore e nome del campo)</returns>
    ''' <remarks></remarks>
    Public Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio) As CUniList Implements IDriverFasciTubieriTT.CaricaDatiProfilo
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        ' IdProfilo holds the numeric value of the exchanger kind.
        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Profiles WHERE IdProfilo = " & tipo_scambiatore)

        If Rs.Read Then
            Dim Lst As New CUniList
            Dim j As Integer
            ' Every column of the first matching row becomes an item, with the value as text, -1
            ' as ID and the column name in the GUID slot. When no profile row exists, Nothing is
            ' returned.
            For j = 0 To Rs.FieldCount - 1
                Lst.AddItem(Rs(j), -1, Rs.GetName(j))
            Next j
            Rs.Close()
            Rs = Nothing
            Return Lst
        End If
        Rs.Close()
        Rs = Nothing
        Return Nothing
    End Function


    ''' <summary>
    ''' Carica una lista delle connessioni
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <returns>Lista delle connessioni presenti sul database</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaConnessioni(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaConnessioni
		Dim Lst As New CUniList

		If index_db <> -1 Then
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
            If DB Is Nothing Then Return Nothing
            If DB.Connessione Is Nothing Then Return Nothing

            Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Connections ORDER BY OrderID")

            Do While Rs.Read
                Lst.AddItem(Rs("Descrizione"), Rs("IdConnessione"), Rs("ConnectionUID"))
            Loop
            Rs.Close()
            Rs = Nothing
        Else
            ' Index -1 merges the connections of all databases, stopping at the first index that
            ' yields no list.
            Dim k As Integer = 0
			Dim tmplst As CUniList = CaricaListaConnessioni(k)
			Do While Not tmplst Is Nothing
				Dim j As Integer
				For j = 0 To tmplst.Count - 1
					Dim it As Common.CUniListItem = tmplst.Item(j)
					Lst.AddItem(it.Text, it.ID, it.GUID)
				Next j
				k = k + 1
				tmplst = CaricaListaConnessioni(k)
			Loop
        End If

        Return Lst
    End Function

    ''' <summary>
    ''' Carica la lista delle Pressioni di Riferimento
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <returns>Lista delle Pressioni di Riferimento</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaPressioni(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaPressioni
		Dim Lst As New CUniList
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_ConnectionsPressure ORDER BY OrderID")

		Do While Rs.Read
			' Each item holds the pressure text, IdTraduzione as ID and IdPressione in the GUID
			' slot.
			Lst.AddItem(Rs("Pressione"), Rs("IdTraduzione"), Rs("IdPressione"))
		Loop
		Rs.Close()
		Rs = Nothing

        Return Lst
    End Function

    ''' <summary>
    ''' Restituisce l'id della pressione passata
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <param name="pressione">Pressione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIDPressione(ByVal index_db As Integer, ByVal pressione As String) As Integer Implements IDriverFasciTubieriTT.GetIDPressione
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		' With no database this returns 0. When the text matches no row it returns -1.
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		' The match is on the exact pressure text.
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_ConnectionsPressure WHERE Pressione='" & Replace(pressione, "'", "''") & "'")

		If Rs.Read() Then
			GetIDPressione = Rs("IdPressione")
			Rs.Close()
			Rs = Nothing
			Return GetIDPressione
		Else
			Rs.Close()
			Rs = Nothing
			Return -1
		End If
	End Function

	''' <summary>
	''' Torna la pressione di riferimento in base all'indice.
	''' </summary>
	''' <param name="index_db">Index del database MDB.</param>
	''' <param name="pressione_id">Index di pressione.</param>
	''' <returns>Torna la pressione di riferimento in base all'indice.</returns>
	''' <remarks></remarks>
	Public Function GetPressioneByID(ByVal index_db As Integer, ByVal pressione_id As Integer) As String Implements IDriverFasciTubieriTT.GetPressioneByID
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		' With no database this returns Nothing. For an unknown id it returns an empty string.
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_ConnectionsPressure WHERE IdPressione=" & pressione_id & "")

		If Rs.Read() Then
			GetPressioneByID = Rs("Pressione")
			Rs.Close()
			Rs = Nothing
			Return GetPressioneByID
		Else
			Rs.Close()
			Rs = Nothing
			Return ""
		End If
	End Function


    ''' <summary>
    ''' Sposta in alto una piastra nell'ordine
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="GUID">GUID della piastra da spostare</param>
    Public Sub MoveUp(ByVal index_db As Integer, ByVal GUID As String) Implements IDriverFasciTubieriTT.MoveUp
        ' Direction -1 moves the plate toward a lower OrderID, so it shows earlier in lists
        ' ordered by OrderID.
        Move(index_db, GUID, -1)
    End Sub


    ''' <summary>
    ''' Sposta in basso una piastra nell'ordine
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="GUID">GUID della piastra da spostare</param>
    Public Sub MoveDown(ByVal index_db As Integer, ByVal GUID As String) Implements IDriverFasciTubieriTT.MoveDown
        ' Direction +1 moves the plate toward a higher OrderID.
        Move(index_db, GUID, 1)
    End Sub


    ''' <summary>
    ''' Sposta in alto uno scambiatore nell'ordine
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
	''' <param name="Tipologia">Tipologia dello scambiatore da spostare</param>
    ''' <param name="GUID">GUID dello scambiatore da spostare</param>
	Public Sub MoveUp_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Common.Tipi.fTipoFascio, ByVal GUID As String) Implements IDriverFasciTubieriTT.MoveUp_Scambiatore
		' Direction -1 moves the exchanger earlier within its series.
		MoveScambiatore(index_db, Tipologia, GUID, -1)
	End Sub


    ''' <summary>
    ''' Sposta in basso uno scambiatore nell'ordine
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
	''' <param name="Tipologia">Tipologia dello scambiatore da spostare</param>
    ''' <param name="GUID">GUID dello scambiatore da spostare</param>
	Public Sub MoveDown_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Common.Tipi.fTipoFascio, ByVal GUID As String) Implements IDriverFasciTubieriTT.MoveDown_Scambiatore
		MoveScambiatore(index_db, Tipologia, GUID, 1)
	End Sub

	''' <summary>
	''' Ordina in sequenza progressiva gli elementi della tabella delle serie scambiatori
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <remarks></remarks>
	Private Sub Sistema_Ordine_SerieScambiatori(ByVal index_db As Integer)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		Dim DsSerie As New DataSet
		' The sort keys must match the grouping test in the loop. Sorting by OrderID alone would
		' split a type into several runs, each restarting at 1.
		Dim DaSerie As New OleDbDataAdapter("SELECT * From  Tbl_Series ORDER BY IdTipoScambiatore, OrderID;", DB.Connessione)
		DaSerie.Fill(DsSerie, "Tbl_Series")

		Dim Dtb As DataTable = DsSerie.Tables("Tbl_Series")
		Dim RP As DataRow

		Dim j As Long
		' PrevID and order_id both start at 0. A first row whose type is 0 therefore takes the
		' Else branch and still gets 1.
		Dim PrevID As Integer = 0
		Dim order_id As Integer
		' Rows arrive sorted by type and then by old OrderID, so the counter restarts at 1
		' whenever the type changes and otherwise counts up. For example, type 2 with OrderIDs 3,
		' 7, 9 becomes 1, 2, 3, and the next type starts again at 1.
		For j = 0 To Dtb.Rows.Count - 1
			RP = Dtb.Rows(j)
			If PrevID <> RP("IdTipoScambiatore") Then
				order_id = 1
				PrevID = RP("IdTipoScambiatore")
			Else
				order_id = order_id + 1
			End If
			RP("OrderID") = order_id
		Next j

		' The builder has to exist before Update so the adapter gets an UPDATE command. That
		' command is generated from the SELECT, and it needs a primary key on the table to locate
		' each row.
		Dim comb As New OleDbCommandBuilder(DaSerie)
		DaSerie.Update(DsSerie, "Tbl_Series")
		DsSerie = Nothing
		DaSerie = Nothing
	End Sub

	''' <summary>
	''' Ordina in sequenza progressiva gli elementi della tabella Piastre
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <remarks></remarks>
	Private Sub Sistema_Ordine_Piastre(ByVal index_db As Integer)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		Dim DsPiastre As New DataSet
		Dim DaPiastre As New OleDbDataAdapter("SELECT * From  Tbl_Plates ORDER BY IdTipoPiastra, OrderID;", DB.Connessione)
		DaPiastre.Fill(DsPiastre, "Tbl_Plates")

		Dim Dtb As DataTable = DsPiastre.Tables("Tbl_Plates")
		Dim RP As DataRow

		Dim j As Long
		Dim PrevID As Integer = 0
		Dim order_id As Integer
		' Same renumbering as for series, grouped by IdTipoPiastra. For example, plates of type 1
		' with OrderIDs 2, 5 and plates of type 3 with OrderID 4 become 1, 2 and 1.
		For j = 0 To Dtb.Rows.Count - 1
			RP = Dtb.Rows(j)
			If PrevID <> RP("IdTipoPiastra") Then
				order_id = 1
				PrevID = RP("IdTipoPiastra")
			Else
				order_id = order_id + 1
			End If
			RP("OrderID") = order_id
		Next j

		Dim comb As New OleDbCommandBuilder(DaPiastre)
		DaPiastre.Update(DsPiastre, "Tbl_Plates")
		DsPiastre = Nothing
		DaPiastre = Nothing
	End Sub

	''' <summary>
	''' Ordina in sequenza progressiva gli elementi della tabella Scambiatori
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="Tipologia">Tipologia dello scambiatore</param>
	''' <remarks></remarks>
	Private Sub Sistema_Ordine_Scambiatori(ByVal index_db As Integer, ByVal Tipologia As Common.Tipi.fTipoFascio)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		Dim DsScambiatori As New DataSet

		Dim NomeTabella As String = TabellaScambiatori(Tipologia)
		' An exchanger kind without a table is skipped, leaving nothing renumbered.
		If NomeTabella <> "" Then
			Dim DaScambiatori As New OleDbDataAdapter("SELECT * From  " & NomeTabella & " ORDER BY IdSerie, OrderID;", DB.Connessione)
			DaScambiatori.Fill(DsScambiatori, NomeTabella)

			Dim Dtb As DataTable = DsScambiatori.Tables(NomeTabella)
			Dim RP As DataRow

			Dim j As Long
			Dim PrevID As Integer = 0
			Dim order_id As Integer
			For j = 0 To Dtb.Rows.Count - 1
				RP = Dtb.Rows(j)
				' Grouping is by IdSerie, so OrderID counts from 1 inside each series of this
				' exchanger kind.
				If PrevID <> RP("IdSerie") Then
					order_id = 1
					PrevID = RP("IdSerie")
				Else
					order_id = order_id + 1
				End If
				RP("OrderID") = order_id
			Next j

			Dim comb As New OleDbCommandBuilder(DaScambiatori)
			DaScambiatori.Update(DsScambiatori, NomeTabella)
			DsScambiatori = Nothing
			DaScambiatori = Nothing
		End If
	End Sub

	''' <summary>
	''' Sposta l'ordine di una serie in alto o in basso
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="IdSerie">ID della serie da spostare</param>
	''' <param name="direction">Spostamento. Positivo verso la fine, negativo verso l'inizio</param>
	Public Sub MoveSerie(ByVal index_db As Integer, ByVal IdSerie As Integer, ByVal direction As Integer) Implements IDriverFasciTubieriTT.MoveSerie
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		' Renumbering first makes OrderID contiguous within each type, so the neighbour is always
		' at OrderID + direction. Without it, a gap left by a deletion would return only one row
		' and the move would do nothing.
		Sistema_Ordine_SerieScambiatori(index_db)

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Series WHERE IdSerie=" & IdSerie & ";")
		Dim IdTipoScambiatore As Integer, OrderID As Integer

		If Rs.Read() Then
			IdTipoScambiatore = Rs("IdTipoScambiatore")
			OrderID = Rs("OrderID")
		Else
			Rs.Close()
			Rs = Nothing
			Exit Sub
		End If
		Rs.Close()
		Rs = Nothing

		Dim TbS As New DataSet
		' The neighbour is looked for only among series of the same exchanger type, because
		' OrderID restarts at 1 for each type. For example, OrderID 3 with direction -1 selects
		' the rows at 3 and 2.
		Dim DaSerie As New OleDbDataAdapter("SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & IdTipoScambiatore & " AND (OrderID =" & OrderID & " OR OrderID =" & (OrderID + direction) & ");", DB.Connessione)
		DaSerie.Fill(TbS, "Tbl_Series")

		Dim Dtb As DataTable = TbS.Tables("Tbl_Series")
		' Exactly two rows means both the moved series and its neighbour exist. At the top going
		' up, or at the bottom going down, only one row comes back and nothing changes. Update
		' still runs, with no pending edits.
		If Dtb.Rows.Count = 2 Then
			Dim RP As DataRow
			RP = Dtb.Rows(0)
			' The two rows can come back in either order, so each row is tested on its own OrderID
			' and given the other value. For example, with OrderID 3 and direction -1, the row at
			' 3 becomes 2 and the row at 2 becomes 3.
			If RP("OrderID") = OrderID Then
				RP("OrderID") = OrderID + direction
			Else
				RP("OrderID") = OrderID
			End If
			RP = Dtb.Rows(1)
			If RP("OrderID") = OrderID + direction Then
				RP("OrderID") = OrderID
			Else
				RP("OrderID") = OrderID + direction
			End If
		End If
		Dim comb As New OleDbCommandBuilder(DaSerie)
		DaSerie.Update(TbS, "Tbl_Series")
		TbS = Nothing
	End Sub


	''' <summary>
	''' Sposta l'ordine di uno scambiatore di determinato tipo e GUID in alto o in basso
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="Tipologia">Tipologia dello scambiatore</param>
	''' <param name="GUID">GUID dello scambiatore da spostare</param>
	''' <param name="direction">Spostamento. Positivo verso la fine, negativo verso l'inizio</param>
	''' <remarks></remarks>
	Private Sub MoveScambiatore(ByVal index_db As Integer, ByVal Tipologia As Common.Tipi.fTipoFascio, ByVal GUID As String, ByVal direction As Integer)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		' Renumbering within each series first makes OrderID contiguous, so the neighbour is found
		' at OrderID + direction.
		Sistema_Ordine_Scambiatori(index_db, Tipologia)

		Dim NomeTabella As String = TabellaScambiatori(Tipologia)
		If NomeTabella <> "" Then

            Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  " & NomeTabella & " WHERE ExchangerUID='" & Replace(GUID, "'", "''") & "'")

			Dim IdSerie As Integer, OrderID As Integer

			If Rs.Read() Then
				IdSerie = Rs("IdSerie")
				OrderID = Rs("OrderID")
			Else
				Rs.Close()
				Rs = Nothing
				Exit Sub
			End If
			Rs.Close()
			Rs = Nothing

			Dim DsScambiatori As New DataSet
			' Exchangers are reordered only inside their own series (IdSerie), the same grouping
			' the renumbering uses.
			Dim DaScambiatori As New OleDbDataAdapter("SELECT * From  " & NomeTabella & " WHERE IdSerie=" & IdSerie & " AND (OrderID =" & OrderID & " OR OrderID =" & (OrderID + direction) & ");", DB.Connessione)
			DaScambiatori.Fill(DsScambiatori, NomeTabella)

			Dim Dtb As DataTable = DsScambiatori.Tables(NomeTabella)
			' Only a pair is swapped, as in MoveSerie. At either end of the series one row comes
			' back and the order is left as it is.
			If Dtb.Rows.Count = 2 Then
				Dim RP As DataRow
				RP = Dtb.Rows(0)
				' The row order in the table is not fixed, so each row is checked against its own
				' value before the two OrderIDs are exchanged.
				If RP("OrderID") = OrderID Then
					RP("OrderID") = OrderID + direction
				Else
					RP("OrderID") = OrderID
				End If
				RP = Dtb.Rows(1)
				If RP("OrderID") = OrderID + direction Then
					RP("OrderID") = OrderID
				Else
					RP("OrderID") = OrderID + direction
				End If
			End If
			Dim comb As New OleDbCommandBuilder(DaScambiatori)
			DaScambiatori.Update(DsScambiatori, NomeTabella)
			DsScambiatori = Nothing
		End If
	End Sub


	''' <summary>
	''' Sposta l'ordine di una piastra in alto o in basso
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID">GUID della piastra da spostare</param>
	''' <param name="direction">Spostamento. Positivo verso la fine, negativo verso l'inizio</param>
	Private Sub Move(ByVal index_db As Integer, ByVal GUID As String, ByVal direction As Integer)
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Exit Sub
		If DB.Connessione Is Nothing Then Exit Sub

		' Renumbering within each plate type first makes OrderID contiguous, so the neighbour is
		' at OrderID + direction.
		Sistema_Ordine_Piastre(index_db)

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Plates WHERE PlateGUID='" & Replace(GUID, "'", "''") & "'")

        Dim IdTipoPiastra As Integer, OrderID As Integer

        If Rs.Read() Then
            IdTipoPiastra = Rs("IdTipoPiastra")
            OrderID = Rs("OrderID")
        Else
            Rs.Close()
            Rs = Nothing
            Exit Sub
        End If
        Rs.Close()
        Rs = Nothing

        Dim DsPiastre As New DataSet
        ' The neighbour is searched only among plates of the same IdTipoPiastra, because OrderID
        ' restarts at 1 for each plate type.
        Dim DaPiastre As New OleDbDataAdapter("SELECT * From  Tbl_Plates WHERE IdTipoPiastra=" & IdTipoPiastra & " AND (OrderID =" & OrderID & " OR OrderID =" & (OrderID + direction) & ");", DB.Connessione)
        DaPiastre.Fill(DsPiastre, "Tbl_Plates")

        Dim Dtb As DataTable = DsPiastre.Tables("Tbl_Plates")
        ' A swap needs both rows. For the first plate going up, or the last going down, only one
        ' row is found and nothing changes.
        If Dtb.Rows.Count = 2 Then
            Dim RP As DataRow
            RP = Dtb.Rows(0)
            ' Either row may come first, so each is tested on its own value. For example, OrderID
            ' 5 with direction +1 gives the row at 5 the value 6, and the row at 6 the value 5.
            If RP("OrderID") = OrderID Then
                RP("OrderID") = OrderID + direction
            Else
                RP("OrderID") = OrderID
            End If
            RP = Dtb.Rows(1)
            If RP("OrderID") = OrderID + direction Then
                RP("OrderID") = OrderID
            Else
                RP("OrderID") = OrderID + direction
            End If
        End If
        Dim comb As New OleDbCommandBuilder(DaPiastre)
        DaPiastre.Update(DsPiastre, "Tbl_Plates")
        DsPiastre = Nothing
    End Sub

    ''' <summary>
    ''' Carica la lista delle piastre di un determinato tipo
    ''' </summary>
    ''' <param name="index_db">Index del database MDB.</param>
    ''' <param name="id_tipo_piastra">Id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CaricaListaPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaPiastre
		Dim Lst As New CUniList

		If index_db <> -1 Then
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
            If DB Is Nothing Then Return Nothing
            If DB.Connessione Is Nothing Then Return Nothing

            Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Plates WHERE IdTipoPiastra=" & id_tipo_piastra & " ORDER BY OrderID")

            Do While Rs.Read
                ' Plates are listed with ID -1 and identified only by GUID.
                Lst.AddItem(Rs("Descrizione"), -1, Rs("PlateGUID"))
            Loop
            Rs.Close()
            Rs = Nothing
        Else
            ' Index -1 merges the plates of all databases, stopping at the first index that yields
            ' no list.
            Dim k As Integer = 0
			Dim tmp_lst As CUniList = CaricaListaPiastre(k, id_tipo_piastra)
			Do While Not tmp_lst Is Nothing
				Dim j As Integer
				For j = 0 To tmp_lst.Count - 1
					Dim it As Common.CUniListItem = tmp_lst.Item(j)
					Lst.AddItem(it.Text, it.ID, it.GUID)
				Next j
				k = k + 1
				tmp_lst = CaricaListaPiastre(k, id_tipo_piastra)
			Loop
        End If

        Return Lst
    End Function

    ''' <summary>
    ''' Lists plate types, with IdTraduzione as ID and IndiceEnumerato in the GUID slot.
    ''' </summary>
    Public Function CaricaListaTipiPiastre(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaTipiPiastre
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_PlateTypes ORDER BY OrderID")

        Dim Lst As New CUniList
        Do While Rs.Read
            Lst.AddItem(Rs("Descrizione"), Rs("IdTraduzione"), Rs("IndiceEnumerato"))
        Loop
        Rs.Close()
        Rs = Nothing
        Return Lst
    End Function

    ''' <summary>
    ''' Lists exchanger kinds, with IdTraduzione as ID and IndiceEnumerato in the GUID slot.
    ''' </summary>
    Public Function CaricaListaTipiScambiatori(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaTipiScambiatori
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_TipologieScambiatori ORDER BY OrderID")
        Dim Lst As New CUniList
        Do While Rs.Read
            Lst.AddItem(Rs("Descrizione"), Rs("IdTraduzione"), Rs("IndiceEnumerato"))
        Loop
        Rs.Close()
        Rs = Nothing
        Return Lst
    End Function


	''' <summary>
	''' Torna l'index del database in cui è presente un determinato oggetto.
	''' </summary>
	''' <param name="tipo_oggetto">Tipo di oggetto ricercato.</param>
	''' <param name="guid_oggetto">GUID dell'oggetto ricercato.</param>
	''' <returns></returns>
	''' <remarks>Ricerca dell'index del database in cui è presente un determinato oggetto</remarks>
	Private Function GetIndexDB_ByGUID(ByVal tipo_oggetto As eTipoOggetto, ByVal guid_oggetto As String, Optional ByVal tipo_scambiatore As Common.Tipi.fTipoFascio = Common.Tipi.fTipoFascio.nessuno) As Integer
		' Returns the zero-based index of the database that holds the object, or -1 when nothing
		' matched. tipo_scambiatore only matters for etoScambiatore, where it picks which
		' exchanger table is searched.
		Dim index_db As Integer = 0
		Dim db As CDatabaseMDB, cmdstr As String, Rs As OleDbDataReader
		Dim tabella As String
		Dim nome_campo_guid As String
		Select Case tipo_oggetto
			Case eTipoOggetto.etoConnessione
				tabella = "Tbl_Connections"
				nome_campo_guid = "ConnectionUID"
			Case eTipoOggetto.etoPiastra
				tabella = "Tbl_Plates"
				nome_campo_guid = "PlateGUID"
			Case eTipoOggetto.etoScambiatore
				tabella = TabellaScambiatori(tipo_scambiatore)
				nome_campo_guid = "ExchangerUID"
			Case eTipoOggetto.etoSerie
				tabella = "Tbl_Series"
				nome_campo_guid = "SerieGUID"
			Case Else
				' Reached only for a value outside the four enum members. It returns 0, which
				' callers then use as the first database.
				Return 0
		End Select

		' An exchanger kind with no table gives an empty name here, so the search ends at once
		' with -1 instead of querying a table called "".
		If tabella = "" Then Return -1

		' Scans the databases from index 0 upward and returns the first one whose table holds the
		' GUID. The scan stops with -1 at the first index where TrovaDB gives no database or the
		' database has no open connection, so an object stored only beyond such an index is not
		' found.
		Do While True
			db = TrovaDB(c_CategoriaDB, index_db, "")
			If db Is Nothing Then Return -1
			If db.Connessione Is Nothing Then Return -1

			Select Case tipo_oggetto
				' Every member of eTipoOggetto is listed, so Rs is always assigned before Read
				' below. A new member has to be added here as well as in the first Select.
				Case eTipoOggetto.etoConnessione, eTipoOggetto.etoPiastra, eTipoOggetto.etoScambiatore, eTipoOggetto.etoSerie
					cmdstr = "SELECT * From  " & tabella & " WHERE " & nome_campo_guid & "='" & Replace(guid_oggetto, "'", "''") & "';"
					Rs = UtilityDB.OpenDataReader(db.Connessione, cmdstr)
			End Select

			' Existence is enough; the row itself is not read.
			If Rs.Read Then
				Rs.Close()
				Rs = Nothing
				Return index_db
			End If
			Rs.Close()
			Rs = Nothing

			index_db += 1
		Loop
	End Function


	''' <summary>
	''' Crea un oggetto scambiatore di tipo FF a partire dai dati sul db
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function InizializzaScambiatore_FF(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_FluidFluid WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		' Only the first row with this GUID is used.
		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

			Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
			Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
			Scamb.TaglioSetti = Rs("BafflesCut")
			Scamb.NumeroSealingStrip = Rs("SealingStripNo")
			Scamb.NumeroSetti = Rs("BafflesNumber")
			Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
			Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

			Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			' Connections and plate are looked up with index -1, so each is searched for by GUID
			' across all databases and may come from a different one than the exchanger.
			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
			Scamb.OrderID = Rs("OrderID")

			' The GUID comes from the argument. It equals the row's value because the query
			' filtered on it.
			Scamb.GUID = GUID_scambiatore

			Rs.Close()
			Rs = Nothing
			Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Crea un oggetto scambiatore di tipo EV a partire dai dati sul db
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
	''' <returns></returns>
    ''' <remarks></remarks>
	Private Function InizializzaScambiatore_EV(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_Evap_refr_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

			Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
			Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
			Scamb.TaglioSetti = Rs("BafflesCut")
			Scamb.NumeroSealingStrip = Rs("SealingStripNo")
			Scamb.NumeroSetti = Rs("BafflesNumber")
			Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
			Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

			Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			' As for FF, connections and plate are resolved by GUID across all databases.
			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
			Scamb.OrderID = Rs("OrderID")

			Scamb.GUID = GUID_scambiatore

			Rs.Close()
			Rs = Nothing
			Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Crea un oggetto scambiatore di tipo CI a partire dai dati sul db
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function InizializzaScambiatore_CI(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_Cond_refr_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

            Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
            Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
            Scamb.TaglioSetti = Rs("BafflesCut")
            Scamb.NumeroSealingStrip = Rs("SealingStripNo")
            Scamb.NumeroSetti = Rs("BafflesNumber")
            Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
            Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

            Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			' As for FF, connections and plate are resolved by GUID across all databases.
			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
            Scamb.OrderID = Rs("OrderID")

            Scamb.GUID = GUID_scambiatore

            Rs.Close()
            Rs = Nothing
            Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Crea un oggetto scambiatore di tipo CE a partire dai dati sul db
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function InizializzaScambiatore_CE(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_Cond_refr_est WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

            Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
            Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
            Scamb.TaglioSetti = Rs("BafflesCut")
            Scamb.NumeroSealingStrip = Rs("SealingStripNo")
            Scamb.NumeroSetti = Rs("BafflesNumber")
            Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
            Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

            Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
            Scamb.OrderID = Rs("OrderID")

            Scamb.GUID = GUID_scambiatore

            Rs.Close()
            Rs = Nothing
            Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

    ''' <summary>
    ''' Crea un oggetto scambiatore di tipo EA a partire dai dati sul db
    ''' </summary>
    ''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InizializzaScambiatore_EA(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_Evap_Flooded WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

            Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
            Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
            Scamb.TaglioSetti = Rs("BafflesCut")
            Scamb.NumeroSealingStrip = Rs("SealingStripNo")
            Scamb.NumeroSetti = Rs("BafflesNumber")
            Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
            Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

            Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
            Scamb.OrderID = Rs("OrderID")

            Scamb.GUID = GUID_scambiatore

            Rs.Close()
            Rs = Nothing
            Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

    ''' <summary>
    ''' Crea un oggetto scambiatore di tipo VI a partire dai dati sul db
    ''' </summary>
    ''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InizializzaScambiatore_VI(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_cond_steam_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

            Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
            Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
            Scamb.TaglioSetti = Rs("BafflesCut")
            Scamb.NumeroSealingStrip = Rs("SealingStripNo")
            Scamb.NumeroSetti = Rs("BafflesNumber")
            Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
            Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

            Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
            Scamb.OrderID = Rs("OrderID")

            Scamb.GUID = GUID_scambiatore

            Rs.Close()
            Rs = Nothing
            Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

    ''' <summary>
    ''' Crea un oggetto scambiatore di tipo VE a partire dai dati sul db
    ''' </summary>
    ''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="GUID_scambiatore">Guid dello Scambiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InizializzaScambiatore_VE(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As Common.CFascioTubieroTT
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DrvTubi As New CDriverTubi

		'apre il recordset
		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Exch_Cond_Steam_est WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")

		If Rs.Read Then

			'crea l'oggetto scambiatore
			Dim Scamb As New CFascioTubieroTT

			'lo inizializza coi dati letti dal database
			Scamb.Descrizione = Rs("Description")

            Scamb.LunghezzaTubi.ValD("mm") = Rs("TubesLength")
            Scamb.DistanzaSetti.ValD("mm") = Rs("BafflesDistance")
            Scamb.TaglioSetti = Rs("BafflesCut")
            Scamb.NumeroSealingStrip = Rs("SealingStripNo")
            Scamb.NumeroSetti = Rs("BafflesNumber")
            Scamb.DistanzaPrimoSetto.ValD("mm") = Rs("FirstBaffleDistance")
            Scamb.DistanzaUltimoSetto.ValD("mm") = Rs("LastBaffleDistance")

            Scamb.Tubo = DrvTubi.InizializzaTubo(-1, -1, Rs("TubeUID"), Rs("IdTipoTubo"))
			DrvTubi = Nothing

			Scamb.FattoreResa = Rs("FattoreGlobale")
			Scamb.FattoreSuperficie = Rs("SurfaceFactor")

			Scamb.FattoreResaLatoTubi = Rs("RatioR1TubeSide")
			Scamb.FattorePerditeCaricoLatoTubi = Rs("RatioR2TubeSide")
			Scamb.FattoreResaLatoShell = Rs("RatioR1ShellSide")
			Scamb.FattorePerditeCaricoLatoShell = Rs("RatioR2ShellSide")

			Scamb.ConnessioneIngressoLatoTubi = InizializzaConnessione(-1, Rs("BocchUID1"))
			Scamb.ConnessioneUscitaLatoTubi = InizializzaConnessione(-1, Rs("BocchUID2"))
			Scamb.ConnessioneIngressoLatoShell = InizializzaConnessione(-1, Rs("BocchUID3"))
			Scamb.ConnessioneUscitaLatoShell = InizializzaConnessione(-1, Rs("BocchUID4"))
			Scamb.PiastraTubiera = InizializzaPiastra(-1, Rs("PlateGUID"))

			Scamb.IdSerie = Rs("IdSerie")
			Scamb.SerieGUID = Rs("SerieGUID")
            Scamb.OrderID = Rs("OrderID")

            Scamb.GUID = GUID_scambiatore

            Rs.Close()
            Rs = Nothing
            Return Scamb
		Else
			Rs.Close()
			Rs = Nothing
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Salva uno scambiatore di tipo FF sul database
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="scambiatore">Lo scambiatore da salvare</param>
	''' <returns>Torna il GUID assegnato al salvataggio dello scambiatore.</returns>
	''' <remarks></remarks>
	Private Function SalvaScambiatore_FF(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
		'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DsScamb As New DataSet

		Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_FluidFluid WHERE ExchangerUID = ?", DB.Connessione)
		DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
		DaScamb.Fill(DsScamb, "Tbl_Exch_FluidFluid")

		Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_FluidFluid")
		Dim RC As DataRow
		' An existing exchanger keeps its GUID and ExchangerID. A new one gets a generated GUID
		' regardless of scambiatore.GUID, so the caller must use the returned GUID.
		If Dtb.Rows.Count > 0 Then
			RC = Dtb.Rows(0)
		Else
			RC = Dtb.NewRow
			RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_FluidFluid", "ExchangerID")
			Dtb.Rows.Add(RC)
		End If

		'setta i dati dello scambiatore nella riga
		SalvaScambiatore_FF = RC("ExchangerUID")
		With scambiatore
			RC("Description") = .Descrizione

			RC("TubesLength") = .LunghezzaTubi.ValD("mm")
			RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
			RC("BafflesCut") = .TaglioSetti
			'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
			'alcuna possibilità di caricare valori non previsti.
			RC("SealingStripNo") = .NumeroSealingStrip
			RC("BafflesNumber") = .NumeroSetti
			RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
			RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

			' Tubo, the four connections and PiastraTubiera are read without checks, so each must
			' be set before saving. Only their GUIDs and the tube subtype are stored here, not their
			' data.
			RC("IdTipoTubo") = .Tubo.IdSottoTipologia
			RC("TubeUID") = .Tubo.GUID

			RC("FattoreGlobale") = .FattoreResa
			RC("SurfaceFactor") = .FattoreSuperficie

			RC("RatioR1TubeSide") = .FattoreResaLatoTubi
			RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
			RC("RatioR1ShellSide") = .FattoreResaLatoShell
			RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

			RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
			RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
			RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
			RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
			RC("PlateGUID") = .PiastraTubiera.GUID

			RC("IdSerie") = .IdSerie
			RC("SerieGUID") = .SerieGUID
			' OrderID is stored as the object holds it. Exchanger tables are renumbered only when
			' an exchanger is moved.
			RC("OrderID") = .OrderID
		End With
		' Creating the builder gives the adapter INSERT and UPDATE commands derived from the
		' SELECT on this table.
		Dim comb As New OleDbCommandBuilder(DaScamb)
		DaScamb.Update(DsScamb, "Tbl_Exch_FluidFluid")
	End Function

    ''' <summary>
    ''' Salva uno scambiatore di tipo EV sul database
    ''' </summary>
    ''' <param name="index_db">Index del Database MDB</param>
    ''' <param name="scambiatore">Lo scambiatore da salvare</param>
    ''' <returns>Torna il GUID assegnato al salvataggio dello scambiatore.</returns>
    ''' <remarks></remarks>
    Private Function SalvaScambiatore_EV(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
		'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DsScamb As New DataSet

		Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Evap_refr_int WHERE ExchangerUID = ?", DB.Connessione)
		DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
		DaScamb.Fill(DsScamb, "Tbl_Exch_Evap_refr_int")

		Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_Evap_refr_int")
		Dim RC As DataRow
		' Same layout as SalvaScambiatore_FF. Only the table differs, and a new row again gets a
		' generated GUID.
		If Dtb.Rows.Count > 0 Then
			RC = Dtb.Rows(0)
		Else
			RC = Dtb.NewRow
			RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_Evap_refr_int", "ExchangerID")
			Dtb.Rows.Add(RC)
		End If

		'setta i dati dello scambiatore nella riga
		SalvaScambiatore_EV = RC("ExchangerUID")
		With scambiatore
			RC("Description") = .Descrizione

			RC("TubesLength") = .LunghezzaTubi.ValD("mm")
			RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
			RC("BafflesCut") = .TaglioSetti
			'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
			'alcuna possibilità di caricare valori non previsti.
			RC("SealingStripNo") = .NumeroSealingStrip
			RC("BafflesNumber") = .NumeroSetti
			RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
			RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

			RC("IdTipoTubo") = .Tubo.IdSottoTipologia
			RC("TubeUID") = .Tubo.GUID

			RC("FattoreGlobale") = .FattoreResa
			RC("SurfaceFactor") = .FattoreSuperficie

			RC("RatioR1TubeSide") = .FattoreResaLatoTubi
			RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
			RC("RatioR1ShellSide") = .FattoreResaLatoShell
			RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

			RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
			RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
			RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
			RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
			RC("PlateGUID") = .PiastraTubiera.GUID

			RC("IdSerie") = .IdSerie
			RC("SerieGUID") = .SerieGUID
			RC("OrderID") = .OrderID
		End With
		Dim comb As New OleDbCommandBuilder(DaScamb)
		DaScamb.Update(DsScamb, "Tbl_Exch_Evap_refr_int")
	End Function

	''' <summary>
	''' Salva uno scambiatore di tipo CI sul database
	''' </summary>
	''' <param name="index_db">Index del Database MDB</param>
	''' <param name="scambiatore">Lo scambiatore da salvare</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function SalvaScambiatore_CI(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
		'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DsScamb As New DataSet

        Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Cond_refr_int WHERE ExchangerUID = ?", DB.Connessione)
        DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
		DaScamb.Fill(DsScamb, "Tbl_Exch_Cond_refr_int")

        Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_Cond_refr_int")
        Dim RC As DataRow
        ' Same layout as SalvaScambiatore_FF, on the internal refrigerant condenser table.
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
        Else
            RC = Dtb.NewRow
            RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_Cond_refr_int", "ExchangerID")
			Dtb.Rows.Add(RC)
        End If

        'setta i dati dello scambiatore nella riga
        SalvaScambiatore_CI = RC("ExchangerUID")
        With scambiatore
            RC("Description") = .Descrizione

            RC("TubesLength") = .LunghezzaTubi.ValD("mm")
            RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
            RC("BafflesCut") = .TaglioSetti
            'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
            'alcuna possibilità di caricare valori non previsti.
            RC("SealingStripNo") = .NumeroSealingStrip
            RC("BafflesNumber") = .NumeroSetti
            RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            RC("IdTipoTubo") = .Tubo.IdSottoTipologia
            RC("TubeUID") = .Tubo.GUID

            RC("FattoreGlobale") = .FattoreResa
            RC("SurfaceFactor") = .FattoreSuperficie

            RC("RatioR1TubeSide") = .FattoreResaLatoTubi
            RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            RC("RatioR1ShellSide") = .FattoreResaLatoShell
            RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            RC("PlateGUID") = .PiastraTubiera.GUID

            RC("IdSerie") = .IdSerie
            RC("SerieGUID") = .SerieGUID
            RC("OrderID") = .OrderID
        End With
        Dim comb As New OleDbCommandBuilder(DaScamb)
        DaScamb.Update(DsScamb, "Tbl_Exch_Cond_refr_int")
    End Function

    ''' <summary>
    ''' Saves an exchanger of kind CE. It finds the row by GUID, or adds one with a new GUID and
    ''' ExchangerID, then writes every field and returns the stored GUID.
    ''' </summary>
    Private Function SalvaScambiatore_CE(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
        'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

        Dim DsScamb As New DataSet

        Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Cond_refr_est WHERE ExchangerUID = ?", DB.Connessione)
        DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
        DaScamb.Fill(DsScamb, "Tbl_Exch_Cond_refr_est")

        Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_Cond_refr_est")
        Dim RC As DataRow
        ' An existing row keeps its GUID. Only a new row gets a generated one.
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
        Else
            RC = Dtb.NewRow
            RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_Cond_refr_est", "ExchangerID")
			Dtb.Rows.Add(RC)
        End If

        'setta i dati dello scambiatore nella riga
        SalvaScambiatore_CE = RC("ExchangerUID")
        With scambiatore
            RC("Description") = .Descrizione

            RC("TubesLength") = .LunghezzaTubi.ValD("mm")
            RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
            RC("BafflesCut") = .TaglioSetti
            'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
            'alcuna possibilità di caricare valori non previsti.
            RC("SealingStripNo") = .NumeroSealingStrip
            RC("BafflesNumber") = .NumeroSetti
            RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            RC("IdTipoTubo") = .Tubo.IdSottoTipologia
            RC("TubeUID") = .Tubo.GUID

            RC("FattoreGlobale") = .FattoreResa
            RC("SurfaceFactor") = .FattoreSuperficie

            RC("RatioR1TubeSide") = .FattoreResaLatoTubi
            RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            RC("RatioR1ShellSide") = .FattoreResaLatoShell
            RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            RC("PlateGUID") = .PiastraTubiera.GUID

            RC("IdSerie") = .IdSerie
            RC("SerieGUID") = .SerieGUID
            RC("OrderID") = .OrderID
        End With
        Dim comb As New OleDbCommandBuilder(DaScamb)
        DaScamb.Update(DsScamb, "Tbl_Exch_Cond_refr_est")
    End Function

    ''' <summary>
    ''' Saves an exchanger of kind EA, in the same way as SalvaScambiatore_CE, and returns the
    ''' stored GUID.
    ''' </summary>
    Private Function SalvaScambiatore_EA(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
        'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

        Dim DsScamb As New DataSet

        Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Evap_Flooded WHERE ExchangerUID = ?", DB.Connessione)
        DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
        DaScamb.Fill(DsScamb, "Tbl_Exch_Evap_Flooded")

        Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_Evap_Flooded")
        Dim RC As DataRow
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
        Else
            RC = Dtb.NewRow
            RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_Evap_Flooded", "ExchangerID")
			Dtb.Rows.Add(RC)
        End If

        'setta i dati dello scambiatore nella riga
        SalvaScambiatore_EA = RC("ExchangerUID")
        With scambiatore
            RC("Description") = .Descrizione

            RC("TubesLength") = .LunghezzaTubi.ValD("mm")
            RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
            RC("BafflesCut") = .TaglioSetti
            'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
            'alcuna possibilità di caricare valori non previsti.
            RC("SealingStripNo") = .NumeroSealingStrip
            RC("BafflesNumber") = .NumeroSetti
            RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            RC("IdTipoTubo") = .Tubo.IdSottoTipologia
            RC("TubeUID") = .Tubo.GUID

            RC("FattoreGlobale") = .FattoreResa
            RC("SurfaceFactor") = .FattoreSuperficie

            RC("RatioR1TubeSide") = .FattoreResaLatoTubi
            RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            RC("RatioR1ShellSide") = .FattoreResaLatoShell
            RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            RC("PlateGUID") = .PiastraTubiera.GUID

            RC("IdSerie") = .IdSerie
            RC("SerieGUID") = .SerieGUID
            RC("OrderID") = .OrderID
        End With
        Dim comb As New OleDbCommandBuilder(DaScamb)
        DaScamb.Update(DsScamb, "Tbl_Exch_Evap_Flooded")
    End Function

    ''' <summary>
    ''' Saves an exchanger of kind VI, in the same way as SalvaScambiatore_CE, and returns the
    ''' stored GUID.
    ''' </summary>
    Private Function SalvaScambiatore_VI(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
        'cerca l'oggetto CFascioTubieroTT sul db e se non la trova ne crea uno nuovo

        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

        Dim DsScamb As New DataSet

        Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_cond_steam_int WHERE ExchangerUID = ?", DB.Connessione)
        DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
        DaScamb.Fill(DsScamb, "Tbl_Exch_cond_steam_int")

        Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_cond_steam_int")
        Dim RC As DataRow
        If Dtb.Rows.Count > 0 Then
            RC = Dtb.Rows(0)
        Else
            RC = Dtb.NewRow
            RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_cond_steam_int", "ExchangerID")
			Dtb.Rows.Add(RC)
        End If

        'setta i dati dello scambiatore nella riga
        SalvaScambiatore_VI = RC("ExchangerUID")
        With scambiatore
            RC("Description") = .Descrizione

            RC("TubesLength") = .LunghezzaTubi.ValD("mm")
            RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
            RC("BafflesCut") = .TaglioSetti
            'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
            'alcuna possibilità di caricare valori non previsti.
            RC("SealingStripNo") = .NumeroSealingStrip
            RC("BafflesNumber") = .NumeroSetti
            RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            RC("IdTipoTubo") = .Tubo.IdSottoTipologia
            RC("TubeUID") = .Tubo.GUID

            RC("FattoreGlobale") = .FattoreResa
            RC("SurfaceFactor") = .FattoreSuperficie

            RC("RatioR1TubeSide") = .FattoreResaLatoTubi
            RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            RC("RatioR1ShellSide") = .FattoreResaLatoShell
            RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            RC("PlateGUID") = .PiastraTubiera.GUID

            RC("IdSerie") = .IdSerie
            RC("SerieGUID") = .SerieGUID
            RC("OrderID") = .OrderID
        End With
        Dim comb As New OleDbCommandBuilder(DaScamb)
        DaScamb.Update(DsScamb, "Tbl_Exch_cond_steam_int")
    End Function

	''' <summary>
	''' Saves an exchanger of kind VE, in the same way as SalvaScambiatore_CE, and returns the
	''' stored GUID.
	''' </summary>
	Private Function SalvaScambiatore_VE(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubieroTT) As String
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim DsScamb As New DataSet

		Dim DaScamb As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Cond_Steam_est WHERE ExchangerUID = ?", DB.Connessione)
		DaScamb.SelectCommand.Parameters.AddWithValue("@GUID", "" & scambiatore.GUID)
		DaScamb.Fill(DsScamb, "Tbl_Exch_Cond_Steam_est")

		Dim Dtb As DataTable = DsScamb.Tables("Tbl_Exch_Cond_Steam_est")
		Dim RC As DataRow
		If Dtb.Rows.Count > 0 Then
			RC = Dtb.Rows(0)
		Else
			RC = Dtb.NewRow
			RC("ExchangerUID") = UtilityDB.CreateGUID
			RC("ExchangerID") = UtilityDB.NewId(DB.Connessione, "Tbl_Exch_Cond_Steam_est", "ExchangerID")
			Dtb.Rows.Add(RC)
		End If

		'setta i dati dello scambiatore nella riga
		SalvaScambiatore_VE = RC("ExchangerUID")
		With scambiatore
			RC("Description") = .Descrizione

			RC("TubesLength") = .LunghezzaTubi.ValD("mm")
			RC("BafflesDistance") = .DistanzaSetti.ValD("mm")
			RC("BafflesCut") = .TaglioSetti
			'In caso di piastra LPC, si andrà a memorizzare il numero di sealing strip, ma questo valore verrà scelto esclusivamente dalla lista, senza
			'alcuna possibilità di caricare valori non previsti.
			RC("SealingStripNo") = .NumeroSealingStrip
			RC("BafflesNumber") = .NumeroSetti
			RC("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
			RC("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

			RC("IdTipoTubo") = .Tubo.IdSottoTipologia
			RC("TubeUID") = .Tubo.GUID

			RC("FattoreGlobale") = .FattoreResa
			RC("SurfaceFactor") = .FattoreSuperficie

			RC("RatioR1TubeSide") = .FattoreResaLatoTubi
			RC("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
			RC("RatioR1ShellSide") = .FattoreResaLatoShell
			RC("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

			RC("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
			RC("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
			RC("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
			RC("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
			RC("PlateGUID") = .PiastraTubiera.GUID

			RC("IdSerie") = .IdSerie
			RC("SerieGUID") = .SerieGUID
			RC("OrderID") = .OrderID
		End With
		Dim comb As New OleDbCommandBuilder(DaScamb)
		DaScamb.Update(DsScamb, "Tbl_Exch_Cond_Steam_est")
	End Function

	''' <summary>
	''' Lists plate configurations, with IdTraduzione as ID and IndiceEnumerato in the GUID slot.
	''' </summary>
	Public Function CaricaListaConfigPiastre(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaConfigPiastre
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_PlateConfig ORDER BY OrderID")

		Dim Lst As New CUniList
		Do While Rs.Read
			Lst.AddItem(Rs("Descrizione"), Rs("IdTraduzione"), Rs("IndiceEnumerato"))
		Loop
		Rs.Close()
		Rs = Nothing

		Return Lst
	End Function


    ''' <summary>
    ''' Lists plate modes ordered by OrderID.
    ''' </summary>
    Public Function CaricaListaModiPiastre(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriTT.CaricaListaModiPiastre
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_PlateModes ORDER BY OrderID")

        Dim Lst As New CUniList
        Do While Rs.Read
            ' IndiceEnumerato is used for both the ID and the GUID slot.
            Lst.AddItem(Rs("Descrizione"), Rs("IndiceEnumerato"), Rs("IndiceEnumerato"))
        Loop
        Rs.Close()
        Rs = Nothing

        Return Lst
    End Function


    ''' <summary>
    ''' Carica la lista delle tipologie di tubi disponibili per un determinato scambiatore
    ''' </summary>
    ''' <param name="index_db">Index del database MDB</param>
    ''' <param name="tipo_scambiatore">Tipologia dello scambiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Function CaricaListaTipologieTubiDisponibili(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio) As CUniList Implements IDriverFasciTubieriTT.CaricaListaTipologieTubiDisponibili
		Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
		If DB Is Nothing Then Return Nothing
		If DB.Connessione Is Nothing Then Return Nothing

		Dim lst_it As New CUniList

		Dim campo_tipo_tubo As String

		' Each exchanger kind maps to a Boolean column of Tbl_Tubi_Modalita. etfSteamCondInt reads
		' the same "CI" column as etfCondensatoreInterno.
		Select Case tipo_scambiatore
			Case eTipoFascio.etfFluidoFluido
				campo_tipo_tubo = "FF"
			Case eTipoFascio.etfEvaporatore
				campo_tipo_tubo = "EV"
			Case eTipoFascio.etfCondensatoreInterno
				campo_tipo_tubo = "CI"
			Case eTipoFascio.etfCondensatoreEsterno
				campo_tipo_tubo = "CE"
			Case eTipoFascio.etfEvaporatoreAllagato
				campo_tipo_tubo = "EA"
			Case eTipoFascio.etfSteamCondInt
				campo_tipo_tubo = "CI"
			Case eTipoFascio.etfSteamCondEst
				campo_tipo_tubo = "VE"
			Case Else
				Return Nothing
		End Select

		Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_Tubi_Modalita")

		Do While Rs.Read
            ' Only tube types whose column for this kind is True are listed.
            If Rs(campo_tipo_tubo) = True Then
                lst_it.AddItem(Rs("Descrizione"), Rs("IdTraduzione"), Rs("IndiceEnumerato"))
            End If
        Loop
        Rs.Close()
        Rs = Nothing

        Return lst_it
    End Function

    ''' <summary>
    ''' Torna il GUID di una determinata serie
    ''' </summary>
    ''' <param name="index_db">l'index del database scambiatori</param>
    ''' <param name="tipo_scambiatore">Il tipo di scambiatore</param>
    ''' <param name="id_serie">L'Id della serie</param>
    ''' <returns>Il GUID della serie passata come parametro se questa è stata trovata, altrimenti una stringa vuota</returns>
    ''' <remarks></remarks>
    Public Function GetSerieGUID(ByVal index_db As Integer, ByVal tipo_scambiatore As Common.Tipi.fTipoFascio, ByVal id_serie As Integer) As String Implements IDriverFasciTubieriTT.GetSerieGUID
        Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If DB Is Nothing Then Return Nothing
        If DB.Connessione Is Nothing Then Return Nothing

        ' Both type and id must match. With no matching row this returns "", and with no database
        ' it returns Nothing.
        Dim Rs As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & tipo_scambiatore & " AND IdSerie=" & id_serie)
        If Rs.Read() Then
            GetSerieGUID = Rs("SerieGUID")
            Rs.Close()
            Rs = Nothing
            Return GetSerieGUID
        Else
            Rs.Close()
            Rs = Nothing
            Return ""
        End If
    End Function

End Class
