' Stores and loads tube plates, exchanger series and exchanger records in the heat-exchanger
' database, which is picked by index. Each public method first looks up that database with TrovaDB
' and returns an empty result when the database or its connection is missing. Plate and series
' writes end by calling the renumbering routines at the bottom, which reload the table and rewrite
' OrderID as 1, 2, 3 within each plate type or exchanger type. Exchanger loading and saving
' dispatch on the bundle type to type-specific routines, and TabellaScambiatori maps each type to
' its table name.
Imports System.Data
Imports System.Data.OleDb
Imports Common
Imports Common.Tipi
Imports Utility


Partial Public Class CDriverFasciTubieri
	Implements IDriverFasciTubieri

    ''' <summary>
    ''' Deletes the plate whose PlateGUID matches, with single quotes doubled so the GUID stays one
    ''' literal, then renumbers the remaining plates. Returns True whenever the database was
    ''' reachable, even if no row matched, and False only when the database or its connection is
    ''' missing.
    ''' </summary>
    Function EliminaPiastra(ByVal index_db As Integer, ByVal GUID As String) As Boolean Implements IDriverFasciTubieri.EliminaPiastra
        Dim res As Boolean

        'apre il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db IsNot Nothing AndAlso db.Connessione IsNot Nothing Then

            'crea le stringhe di sql
            Dim stringa_sql As String

            'cancella la piastra
            stringa_sql = "DELETE FROM Tbl_Plates WHERE PlateGUID = '" & Replace(GUID, "'", "''") & "'"
            Dim cmd As New OleDbCommand(stringa_sql, db.Connessione)
            cmd.ExecuteNonQuery()

            'ora il riordino
            Sistema_Ordine_Piastre(index_db)

            res = True
        End If

        'esco
        Return res
    End Function

    ''' <summary>
    ''' Removes a series by its numeric IdSerie and closes the gap it leaves in OrderID. Nothing
    ''' happens when the database cannot be opened; an id that does not exist deletes nothing but
    ''' still triggers the renumbering.
    ''' </summary>
    Sub RimuoviSerie(ByVal index_db As Integer, ByVal IdSerie As Long) Implements IDriverFasciTubieri.RimuoviSerie

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")


        'esce se c'è un errore
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        'stringa di comando
        Dim cmd_text As String = "DELETE FROM Tbl_Series WHERE IdSerie = " & CStr(IdSerie) & ";"

        'crea il comando
        Dim comando As New System.Data.OleDb.OleDbCommand(cmd_text, db.Connessione)

        'esegue il comando
        comando.ExecuteNonQuery()


        'ora il riordino
        Sistema_Ordine_SerieScambiatori(index_db)


    End Sub


    ''' <summary>
    ''' Tries every exchanger table from FF to VE and deletes the row with this ExchangerUID, so the
    ''' exchanger is removed whichever table holds it. Returns True once the loop finishes, whether
    ''' or not any table held the row.
    ''' </summary>
    Function EliminaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal GUID_scambiatore As String) As Boolean Implements IDriverFasciTubieri.EliminaScambiatore
        Dim res As Boolean

        'apre il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db IsNot Nothing AndAlso db.Connessione IsNot Nothing Then

            'crea le stringhe di sql
            Dim stringa_sql As String

            'scorre tutte le tabelle finchè non lo trova
            Dim tabella As String
            ' The loop walks the enum values from FF to VE; a value in that range with no table
            ' comes back from TabellaScambiatori as an empty string and is skipped by the test
            ' below.
            For n As Integer = fTipoFascio.FF To fTipoFascio.VE
                tabella = Nothing
                tabella = TabellaScambiatori(n)
                ' VB compares a string with Nothing as if Nothing were the empty string, so this
                ' test excludes the "" returned for unmapped types.
                If tabella <> Nothing Then


                    'eseguo la query
                    stringa_sql = "DELETE FROM " & tabella & " WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'"
                    Dim cmd As New OleDbCommand(stringa_sql, db.Connessione)
                    cmd.ExecuteNonQuery()


                End If
            Next

            res = True
        End If

        'esco
        Return res
    End Function

    ''' <summary>
    ''' Loads one plate by GUID into a new CPiastraTubiera. Returns Nothing when the database is
    ''' unavailable or no row matches.
    ''' </summary>
    Public Function InizializzaPiastra(ByVal index_db As Integer, ByVal GUID As String) As CPiastraTubiera Implements IDriverFasciTubieri.InizializzaPiastra

        ' An index of -1 means the caller does not know which database holds the plate, so
        ' GetIndexDB_ByGUID resolves it from the GUID before the database is opened.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoPiastra, GUID, fTipoFascio.nessuno)

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        '****** INIZIALIZZA_PIASTRA *************
        Dim piastra As CPiastraTubiera
		Dim reader As OleDbDataReader

		' Only the first matching row is used.
		reader = DBDriverMDB.UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Plates WHERE PlateGUID = '" & Replace(GUID, "'", "''") & "'")
		If reader.Read Then
			piastra = New CPiastraTubiera
			piastra.Descrizione = reader.Item("Descrizione")
			piastra.GUID = reader.Item("PlateGUID")
			piastra.OrderID = reader.Item("OrderID")
			' Lengths are stored as plain numbers and assigned through ValD("mm"); SalvaPiastra
			' writes them back in the same unit, so both methods must change together if a
			' column's unit changes.
			piastra.DiametroCircPiuEsterna.ValD("mm") = reader.Item("DiamCircPiùEst")
			piastra.DiametroForoSetto.ValD("mm") = reader.Item("DiamForoSetto")
			piastra.DiametroInternoMantello.ValD("mm") = reader.Item("DiamIntMantello")
			piastra.DiametroSetto.ValD("mm") = reader.Item("DiamSetti")
			piastra.DisposizioneTubi = reader.Item("DispoTubi")
			piastra.FileNellaFinestra = reader.Item("FileFinestra")
			piastra.NumeroPassaggiLatoShell = reader.Item("NPassaggiMantello")
			piastra.NumeroPassaggiLatoTubi = reader.Item("NPassaggiTubi")
			piastra.NumeroTotaleTubi = reader.Item("NTubi")
			piastra.RapportoPassoTubi_DiamEsternoTubo = reader.Item("RapPassoDiamEst")
			piastra.TipoPiastra = reader.Item("IdTipoPiastra")
			piastra.TubeLanePartition = reader.Item("TubeLanePartition")
			piastra.TubiNellaFinestra = reader.Item("TubiFinestra")
			' Prefixing "" turns a null Tracciatura into an empty string so the assignment does
			' not fail.
			piastra.Tracciatura = "" & reader.Item("Tracciatura")
            piastra.ConfigPiastra = reader.Item("ConfigurazionePiastra")
            ' A stored configuration of 0 is treated as unset and replaced with
            ' NormaleSuPiuDiUnaFila, so a row saved without this value still loads with a usable
            ' layout.
            If piastra.ConfigPiastra = 0 Then piastra.ConfigPiastra = eConfigPiastra.NormaleSuPiuDiUnaFila
            piastra.VerPass.ValD("mm") = reader.Item("VerPass")
            piastra.HorPass.ValD("mm") = reader.Item("HorPass")
            piastra.Tolleranza.ValD("mm") = reader.Item("Tolleranza")
            piastra.PosizioneIniziale = reader.Item("PosizioneIniziale")
            piastra.Spessore.ValD("mm") = reader.Item("Plate_Thickness")


            ' Each default-tube field falls back to a fixed value when its column is null or
            ' empty: 1 for the type, subtype and thickness ids, and fixed GUIDs for the tube and
            ' the thickness subtype. A plate saved while its DefaultTube was Nothing therefore
            ' reads back with these defaults.
            piastra.DefaultTube = New CTubo
            If "" & reader.Item("DefaultTubeType") <> "" Then
                piastra.DefaultTube.IdTipologia = reader.Item("DefaultTubeType")
            Else
                piastra.DefaultTube.IdTipologia = 1
            End If
            If "" & reader.Item("DefaultTubeSubType") <> "" Then
                piastra.DefaultTube.IdSottoTipologia = reader.Item("DefaultTubeSubType")
            Else
                piastra.DefaultTube.IdSottoTipologia = 1
            End If
            If "" & reader.Item("DefaultTubeGUID") <> "" Then
                piastra.DefaultTube.GUID = reader.Item("DefaultTubeGUID")
            Else
                piastra.DefaultTube.GUID = "4CF6B8B6-2DAA-4971-A8D7-F9FF2EB2B85C"
            End If
            If "" & reader.Item("DefaultTubeIdThickness") <> "" Then
                piastra.DefaultTube.IdTipoSpessore = reader.Item("DefaultTubeIdThickness")
            Else
                piastra.DefaultTube.IdTipoSpessore = 1
            End If
            If "" & reader.Item("DefaultTubeGUIDThickness") <> "" Then
                piastra.DefaultTube.GuidSottoTipoSpessore = reader.Item("DefaultTubeGUIDThickness")
            Else
                piastra.DefaultTube.GuidSottoTipoSpessore = "2EB04BCB-3A46-4DC8-80FE-51F3DD02C56A"
            End If

            ' Prefixing "0" makes a null height read as "0", while a stored 12.5 becomes "012.5",
            ' which still converts to 12.5.
            piastra.AltezzaNeutra.ValD("mm") = "0" & reader.Item("AltezzaNeutra")
            piastra.AltezzaNeutra_Inferiore.ValD("mm") = "0" & reader.Item("AltezzaNeutra_Inferiore")

            reader.Close()
			reader = Nothing

		Else
			' With no match the reader is closed and the function exits with piastra never
			' assigned, so the caller receives Nothing.
			reader.Close()
			reader = Nothing
			Exit Function
		End If


        '****** PIASTRA *************

        Return piastra

    End Function

    ''' <summary>
    ''' Loads an exchanger by dispatching on its bundle type to the matching type-specific loader.
    ''' Returns Nothing for an unreachable database, for nessuno and for any type not listed.
    ''' </summary>
    Public Function InizializzaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal GUID_scambiatore As String) As CFascioTubiero Implements IDriverFasciTubieri.InizializzaScambiatore
        Dim res As CFascioTubiero


        ' Same -1 convention as InizializzaPiastra; here the bundle type is passed along with the
        ' GUID for the lookup.
        If index_db = -1 Then index_db = GetIndexDB_ByGUID(eTipoOggetto.etoScambiatore, GUID_scambiatore, tipo_scambiatore)

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")


        'esce se c'è un errore
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        res = New CFascioTubiero


        Select Case tipo_scambiatore
            Case fTipoFascio.nessuno
                Return Nothing
            Case fTipoFascio.FF
                res = InizializzaScambiatore_FF(index_db, GUID_scambiatore)
            Case fTipoFascio.EV
                res = InizializzaScambiatore_EV(index_db, GUID_scambiatore)
            Case fTipoFascio.CI
                res = InizializzaScambiatore_CI(index_db, GUID_scambiatore)
            Case fTipoFascio.CE
                res = InizializzaScambiatore_CE(index_db, GUID_scambiatore)
            Case fTipoFascio.EA
                res = InizializzaScambiatore_EA(index_db, GUID_scambiatore)
            Case fTipoFascio.VI
                res = InizializzaScambiatore_VI(index_db, GUID_scambiatore)
            Case fTipoFascio.VE
                res = InizializzaScambiatore_VE(index_db, GUID_scambiatore)
            Case Else
                Return Nothing
        End Select


        ' The object returned by the type-specific loader is stamped with the requested type. An
        ' unknown GUID leaves it Nothing.
        If res IsNot Nothing Then res.TipoFascio(False) = tipo_scambiatore

        Return res
    End Function

    ''' <summary>
    ''' Returns the IdSerie of the series with this name and exchanger type, inserting the series
    ''' first if it is not there yet, so repeated calls with the same name return the same id.
    ''' Returns 0 when the database cannot be opened.
    ''' </summary>
    Function AggiungiSerie2(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal NomeSerie As String) As Integer
        Dim IDSerie As Integer

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Exit Function
        If db.Connessione Is Nothing Then Exit Function

        Dim DSet As New DataSet
        ' The name is matched exactly after its quotes are doubled, and Tipologia is concatenated
        ' as its numeric enum value.
        Dim DAdapter As New OleDbDataAdapter("SELECT * From  Tbl_Series" & _
                            " WHERE Serie='" & Replace(NomeSerie, "'", "''") & "' AND IdTipoScambiatore=" & Tipologia & ";", _
                            db.Connessione)


        DAdapter.Fill(DSet, "Tbl_Series")
        With DSet.Tables("Tbl_Series")

            ' If several rows match, the id of the first row returned is used.
            If .Rows.Count > 0 Then
                Dim rowAggiornata As DataRow = .Rows(0)
                IDSerie = rowAggiornata.Item("IdSerie")
            Else
                Dim newRow As DataRow = .NewRow

                ' The new id comes from NewId on the live table, and OrderID starts equal to it;
                ' the renumbering after the insert replaces it with the row's position within its
                ' type.
                newRow.Item("IdSerie") = DBDriverMDB.UtilityDB.NewId(db.Connessione, "Tbl_Series", "IdSerie")
                newRow.Item("IdTipoScambiatore") = Tipologia
                newRow.Item("Serie") = NomeSerie
                newRow.Item("OrderID") = newRow.Item("IdSerie")
                newRow.Item("SerieGUID") = DBDriverMDB.UtilityDB.CreateGUID

                'restituisce l'ID
                IDSerie = newRow.Item("IdSerie")

                .Rows.Add(newRow)

                ' The command builder attaches itself to the adapter so that Update can generate
                ' the INSERT for the added row; it has to exist before Update is called.
                Dim sCommand As New OleDbCommandBuilder(DAdapter)

                ' Renumbering runs only after the insert is written, because
                ' Sistema_Ordine_SerieScambiatori reloads the table from the database.
                DAdapter.Update(DSet, "Tbl_Series")

                'ora il riordino
                Sistema_Ordine_SerieScambiatori(index_db)

            End If



        End With

        DSet = Nothing
        DAdapter = Nothing


        Return IDSerie
    End Function

    ''' <summary>
    ''' Inserts a new series unconditionally, even if one with the same name and type already
    ''' exists; AggiungiSerie2 is the variant that reuses an existing row. Returns the new IdSerie,
    ''' or 0 when the database cannot be opened.
    ''' </summary>
    Function AggiungiSerie(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal NomeSerie As String) As Integer
        Dim IDSerie As Integer

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Exit Function
        If db.Connessione Is Nothing Then Exit Function

        Dim DSet As New DataSet
        ' The whole table is loaded so that the new row and the command builder get the table's
        ' schema.
        Dim DAdapter As New OleDbDataAdapter("SELECT * From  Tbl_Series", _
                            db.Connessione)


        DAdapter.Fill(DSet, "Tbl_Series")
        With DSet.Tables("Tbl_Series")

            Dim newRow As DataRow = .NewRow

            newRow.Item("IdSerie") = DBDriverMDB.UtilityDB.NewId(db.Connessione, "Tbl_Series", "IdSerie")
            newRow.Item("IdTipoScambiatore") = Tipologia
            newRow.Item("Serie") = NomeSerie
            newRow.Item("OrderID") = newRow.Item("IdSerie")
            newRow.Item("SerieGUID") = DBDriverMDB.UtilityDB.CreateGUID

            'restituisce l'ID
            IDSerie = newRow.Item("IdSerie")

            .Rows.Add(newRow)

            Dim sCommand As New OleDbCommandBuilder(DAdapter)

            DAdapter.Update(DSet, "Tbl_Series")

            'ora il riordino
            Sistema_Ordine_SerieScambiatori(index_db)


        End With

        DSet = Nothing


        Return IDSerie
    End Function

    ''' <summary>
    ''' Inserts or updates the plate row keyed by Piastra.GUID and returns the GUID under which the
    ''' row was stored. For a new plate this is a freshly created GUID, not Piastra.GUID, so callers
    ''' must keep the returned value. Returns Nothing when the database is unavailable.
    ''' </summary>
    Function SalvaPiastra(ByVal index_db As Integer, ByVal Piastra As CPiastraTubiera) As String Implements IDriverFasciTubieri.SalvaPiastra
        Dim GUID As String

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        Dim DSet As New DataSet
        Dim DAdapter As New OleDbDataAdapter("SELECT * From  Tbl_Plates WHERE PlateGUID = '" & Replace(Piastra.GUID, "'", "''") & "'", _
                            db.Connessione)

        DAdapter.Fill(DSet, "Tbl_Plates")
        With DSet.Tables("Tbl_Plates")

            Dim rowAggiornata As DataRow
            ' An existing row keeps its GUID and takes the plate's own OrderID, which the
            ' renumbering below may still change.
            If .Rows.Count > 0 Then
                rowAggiornata = .Rows(0)

                rowAggiornata.Item("PlateGUID") = Piastra.GUID
                rowAggiornata.Item("OrderID") = Piastra.OrderID
            Else
                ' A new row gets a new GUID and fresh IdPiastra and OrderID values from NewId
                ' before it is added; the columns below are filled the same way for a new or an
                ' existing row.
                rowAggiornata = .NewRow

                rowAggiornata.Item("PlateGUID") = DBDriverMDB.UtilityDB.CreateGUID
                rowAggiornata.Item("IdPiastra") = DBDriverMDB.UtilityDB.NewId(db.Connessione, "Tbl_Plates", "IdPiastra")
                rowAggiornata.Item("OrderID") = DBDriverMDB.UtilityDB.NewId(db.Connessione, "Tbl_Plates", "OrderID")

                .Rows.Add(rowAggiornata)
            End If

            'restituisce il GUID
            GUID = rowAggiornata.Item("PlateGUID")

            rowAggiornata.Item("IdTipoPiastra") = Piastra.TipoPiastra
            rowAggiornata.Item("Descrizione") = Piastra.Descrizione
            rowAggiornata.Item("DiamCircPiùEst") = Piastra.DiametroCircPiuEsterna.ValD("mm")
            rowAggiornata.Item("DiamForoSetto") = Piastra.DiametroForoSetto.ValD("mm")
            rowAggiornata.Item("DiamIntMantello") = Piastra.DiametroInternoMantello.ValD("mm")
            rowAggiornata.Item("DiamSetti") = Piastra.DiametroSetto.ValD("mm")
            rowAggiornata.Item("DispoTubi") = Piastra.DisposizioneTubi
            rowAggiornata.Item("FileFinestra") = Piastra.FileNellaFinestra
            rowAggiornata.Item("NPassaggiMantello") = Piastra.NumeroPassaggiLatoShell
            rowAggiornata.Item("NPassaggiTubi") = Piastra.NumeroPassaggiLatoTubi
            rowAggiornata.Item("NTubi") = Piastra.NumeroTotaleTubi
            rowAggiornata.Item("RapPassoDiamEst") = Piastra.RapportoPassoTubi_DiamEsternoTubo
            rowAggiornata.Item("IdTipoPiastra") = Piastra.TipoPiastra
            rowAggiornata.Item("TubeLanePartition") = Piastra.TubeLanePartition
            rowAggiornata.Item("TubiFinestra") = Piastra.TubiNellaFinestra
            rowAggiornata.Item("Tracciatura") = Piastra.Tracciatura
            rowAggiornata.Item("ConfigurazionePiastra") = Piastra.ConfigPiastra
            rowAggiornata.Item("VerPass") = Piastra.VerPass.ValD("mm")
            rowAggiornata.Item("HorPass") = Piastra.HorPass.ValD("mm")
            rowAggiornata.Item("Tolleranza") = Piastra.Tolleranza.ValD("mm")
            rowAggiornata.Item("PosizioneIniziale") = Piastra.PosizioneIniziale
            rowAggiornata.Item("Plate_Thickness") = Piastra.Spessore.ValD("mm")


            ' Without a DefaultTube the tube columns are left untouched: an existing row keeps its
            ' old values and a new row keeps nulls, which InizializzaPiastra turns into its
            ' fallback values.
            If Piastra.DefaultTube IsNot Nothing Then
                rowAggiornata.Item("DefaultTubeType") = Piastra.DefaultTube.IdTipologia
                rowAggiornata.Item("DefaultTubeSubType") = Piastra.DefaultTube.IdSottoTipologia
                rowAggiornata.Item("DefaultTubeGUID") = Piastra.DefaultTube.GUID
                rowAggiornata.Item("DefaultTubeIdThickness") = Piastra.DefaultTube.IdTipoSpessore
                rowAggiornata.Item("DefaultTubeGUIDThickness") = Piastra.DefaultTube.GuidSottoTipoSpessore
            End If

            rowAggiornata.Item("AltezzaNeutra") = Piastra.AltezzaNeutra.ValD("mm")
            rowAggiornata.Item("AltezzaNeutra_Inferiore") = Piastra.AltezzaNeutra_Inferiore.ValD("mm")

            ' As in AggiungiSerie2, the builder must be attached before Update so the adapter can
            ' generate the INSERT or UPDATE for this row.
            Dim sCommand As New OleDbCommandBuilder(DAdapter)

            ' Sistema_Ordine_Piastre reloads Tbl_Plates, so it has to run after this Update has
            ' written the row.
            DAdapter.Update(DSet, "Tbl_Plates")

            'ora il riordino
            Sistema_Ordine_Piastre(index_db)

        End With


        DSet = Nothing


        Return GUID
    End Function

    ''' <summary>
    ''' Saves an exchanger through the type-specific writer for tipo_scambiatore and returns that
    ''' writer's result. An unreachable database, nessuno or a type not listed gives Nothing.
    ''' </summary>
    Function SalvaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal Scambiatore As CFascioTubiero) As String Implements IDriverFasciTubieri.SalvaScambiatore

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        Select Case tipo_scambiatore
            Case fTipoFascio.FF
                Return SalvaScambiatore_FF(index_db, Scambiatore)
            Case fTipoFascio.EV
                Return SalvaScambiatore_EV(index_db, Scambiatore)
            Case fTipoFascio.CI
                Return SalvaScambiatore_CI(index_db, Scambiatore)
            Case fTipoFascio.CE
                Return SalvaScambiatore_CE(index_db, Scambiatore)
            Case fTipoFascio.EA
                Return SalvaScambiatore_EA(index_db, Scambiatore)
            Case fTipoFascio.VI
                Return SalvaScambiatore_VI(index_db, Scambiatore)
            Case fTipoFascio.VE
                Return SalvaScambiatore_VE(index_db, Scambiatore)
            Case fTipoFascio.nessuno
                Return Nothing
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Maps a bundle type to the table that holds exchangers of that type; any other value gives an
    ''' empty string, which EliminaScambiatore skips.
    ''' </summary>
    Private Function TabellaScambiatori(ByVal modalita As Tipi.fTipoFascio) As String
        Dim s As String

        Select Case modalita
            Case fTipoFascio.FF
                s = "Tbl_Exch_FluidFluid"
            Case fTipoFascio.EV
                s = "Tbl_Exch_Evap_refr_int"
            Case fTipoFascio.CI
                s = "Tbl_Exch_Cond_refr_int"
            Case fTipoFascio.CE
                s = "Tbl_Exch_Cond_refr_est"
            Case fTipoFascio.EA
                s = "Tbl_Exch_Evap_Flooded"
            Case fTipoFascio.VI
                s = "Tbl_Exch_cond_steam_int"
            Case fTipoFascio.VE
                s = "Tbl_Exch_Cond_Steam_est"
            Case Else
                s = ""
        End Select

        Return s
    End Function


    ''' <summary>
    ''' Reads the profile row for an exchanger type and design mode and copies every column into a
    ''' CUniList, naming each item after its column. If no row exists for that mode, the row with
    ''' IdModo = -1 serves as the type's default; Nothing comes back only when neither row exists or
    ''' the database is unavailable.
    ''' </summary>
    Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, Optional ByVal modo_progetto As eModoProgettoFascioTubiero = 0) As CUniList Implements IDriverFasciTubieri.CaricaDatiProfilo

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")


        '****** INIZIALIZZA_SCAMBIATORE *************


        'esce se c'è un errore
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim reader As OleDbDataReader
        reader = DBDriverMDB.UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Profiles WHERE IdProfilo = " & tipo_scambiatore & " AND IdModo=" & modo_progetto)
        ' For example, type FF with modo_progetto 2 and no row for mode 2 falls to the second
        ' query, which reads FF's row with IdModo -1.
        If reader.Read Then
            Dim scambiatore As CUniList
            scambiatore = New CUniList
            ' Columns are added in reader order, so the list follows the table layout, including
            ' the IdProfilo and IdModo key columns.
            For n As Integer = 0 To reader.FieldCount - 1
                scambiatore.AddItem(reader.Item(n), -1, reader.GetName(n), Nothing)
            Next
            reader.Close()
            reader = Nothing
            Return scambiatore
        Else
            reader.Close()
            reader = DBDriverMDB.UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Profiles WHERE IdProfilo = " & tipo_scambiatore & " AND IdModo=-1")
            If reader.Read Then
                Dim scambiatore As CUniList
                scambiatore = New CUniList
                For n As Integer = 0 To reader.FieldCount - 1
                    scambiatore.AddItem(reader.Item(n), -1, reader.GetName(n), Nothing)
                Next
                reader.Close()
                reader = Nothing
                Return scambiatore
            Else
                reader.Close()
                reader = Nothing
                Return Nothing
            End If

        End If


    End Function

    ''' <summary>
    ''' MoveUp and MoveDown pass -1 and +1 as the step to Move; the exchanger variants below do the
    ''' same through MoveScambiatore, adding the bundle type.
    ''' </summary>
    Sub MoveUp(ByVal index_db As Integer, ByVal GUID As String)
        Move(index_db, GUID, -1)
    End Sub

    Sub MoveDown(ByVal index_db As Integer, ByVal GUID As String)
        Move(index_db, GUID, +1)
    End Sub

    Sub MoveUp_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As fTipoFascio, ByVal GUID As String) Implements IDriverFasciTubieri.MoveUp_Scambiatore
        MoveScambiatore(index_db, Tipologia, GUID, -1)
    End Sub

    Sub MoveDown_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As fTipoFascio, ByVal GUID As String) Implements IDriverFasciTubieri.MoveDown_Scambiatore
        MoveScambiatore(index_db, Tipologia, GUID, +1)
    End Sub

    ''' <summary>
    ''' Rewrites OrderID in Tbl_Series so that each exchanger type has a gap-free sequence starting
    ''' at 1, keeping the existing relative order. For example, type 1 with OrderIDs 3, 7, 9 and
    ''' type 2 with 4, 5 become 1, 2, 3 and 1, 2.
    ''' </summary>
    Private Sub Sistema_Ordine_SerieScambiatori(ByVal index_db As Integer)

        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        'corregge l'ordine

        Dim DSet As New DataSet
        ' Sorting by type first keeps each type's rows together, which the reset test below
        ' depends on; sorting by OrderID second keeps the current order inside each group.
        Dim DAdapter As New OleDbDataAdapter("SELECT * From  Tbl_Series" & _
                            " ORDER BY IdTipoScambiatore, OrderID;", _
                            db.Connessione)

        ' Starting at 0 makes the first row reset the counter; if that row's type is 0 the else
        ' branch runs instead, and OrderID, still 0, becomes 1 all the same.
        Dim CurrentTipologiaMode As Integer = 0

        DAdapter.Fill(DSet, "Tbl_Series")
        With DSet.Tables("Tbl_Series")

            Dim OrderID As Integer
            For n As Long = 0 To .Rows.Count - 1

                Dim r As DataRow = .Rows(n)

                If CurrentTipologiaMode <> r.Item("IdTipoScambiatore") Then
                    OrderID = 1
                    CurrentTipologiaMode = r.Item("IdTipoScambiatore")
                Else
                    OrderID = OrderID + 1
                End If

                r.Item("OrderID") = OrderID

            Next


            ' The command builder supplies the UPDATE statements that the adapter needs to write
            ' the new numbers back.
            Dim sCommand As New OleDbCommandBuilder(DAdapter)
            DAdapter.Update(DSet, "Tbl_Series")
        End With

        DSet = Nothing
        DAdapter = Nothing

    End Sub

    ''' <summary>
    ''' Applies the same renumbering as Sistema_Ordine_SerieScambiatori to Tbl_Plates, grouped by
    ''' IdTipoPiastra, so the plates of each type end up numbered 1, 2, 3 in their current order.
    ''' </summary>
    Private Sub Sistema_Ordine_Piastre(ByVal index_db As Integer)


        'apro il database
        Dim db As CDatabaseMDB = DBDriverMDB.TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")

        'esce se c'è un errore
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        'corregge l'ordine

        Dim DSet As New DataSet
        Dim DAdapter As New OleDbDataAdapter("SELECT * From  Tbl_Plates" & _
                            " ORDER BY IdTipoPiastra, OrderID;", _
                            db.Connessione)

        ' As in the series version, a first group with type 0 still starts at 1, because OrderID
        ' begins at 0 and the else branch adds one.
        Dim CurrentTipologiaMode As Integer = 0

        DAdapter.Fill(DSet, "Tbl_Plates")
        With DSet.Tables("Tbl_Plates")

            Dim OrderID As Integer
            For n As Long = 0 To .Rows.Count - 1

                Dim r As DataRow = .Rows(n)

                If CurrentTipologiaMode <> r.Item("IdTipoPiastra") Then
                    OrderID = 1
                    CurrentTipologiaMode = r.Item("IdTipoPiastra")
                Else
                    OrderID = OrderID + 1
                End If

                r.Item("OrderID") = OrderID

            Next


            Dim sCommand As New OleDbCommandBuilder(DAdapter)
            DAdapter.Update(DSet, "Tbl_Plates")
        End With

        DSet = Nothing
        DAdapter = Nothing

    End Sub

End Class
