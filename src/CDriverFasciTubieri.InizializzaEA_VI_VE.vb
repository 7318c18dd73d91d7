' Three private loaders read one shell-and-tube exchanger row by its GUID, each from its own table
' in the heat-exchanger database, and turn it into a new CFascioTubiero. Each takes the same path:
' TrovaDB picks the database, a data reader runs a single-row query, and scalar columns are copied
' onto the new object. Sub-objects are then built by other loaders: drv_tubi for the tube and its
' wall thickness, CaricaMaterialeDefaultTubo for the material, m_DriverConnessioni for the four
' nozzles, and InizializzaPiastra for the tube plate. The three differ only in the table queried
' and in how ModalitaPiastra is set. A missing database, connection or row gives Nothing.
Imports Common

Partial Public Class CDriverFasciTubieri
    Implements IDriverFasciTubieri

    ''' <summary>
    ''' Loads the exchanger whose ExchangerUID equals GUID_scambiatore from Tbl_Exch_Evap_Flooded in
    ''' the database chosen by index_db, or returns Nothing when the database, its connection or the
    ''' row is missing.
    ''' </summary>
    Private Function InizializzaScambiatore_EA(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero

        Dim scambiatore As CFascioTubiero
        Dim rec As OleDb.OleDbDataReader
        Dim myDB As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        ' Both guards return before any reader is opened, so nothing needs closing on these paths.
        If myDB Is Nothing Then Return Nothing
        If myDB.Connessione Is Nothing Then Return Nothing
        ' The GUID is spliced into the SQL text with each single quote doubled, so it stays inside
        ' the literal: a value such as a'b becomes 'a''b'.
        rec = UtilityDB.OpenDataReader(myDB.Connessione, "SELECT * From  Tbl_Exch_Evap_Flooded WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        ' Only the first matching row is read; any further rows with the same ExchangerUID are
        ' ignored.
        If rec.Read Then
            scambiatore = New Common.CFascioTubiero
            With scambiatore
                .Descrizione = CStr(rec("Description"))
                ' ValD("mm") stores the column value as a length in millimetres, so the table's
                ' length columns are taken to be in mm.
                .LunghezzaTubi.ValD("mm") = rec("TubesLength")
                .DistanzaSetti.ValD("mm") = rec("BafflesDistance")
                .TaglioSetti = rec("BafflesCut")
                .NumeroSealingStrip = rec("SealingStripNo")
                .NumeroSetti = rec("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec("LastBaffleDistance")
                ' The tube is rebuilt only when both TubeUID and IdSottoTipoTubo are non-empty;
                ' concatenating with "" turns a null column into an empty string for the test.
                If (rec("TubeUID") & "") <> "" And (rec("IdSottoTipoTubo") & "") <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec("TubeUID"), rec("IdSottoTipoTubo"))
                End If
                ' The thickness type and GUID go onto the tube before the lookups below, which
                ' read GuidSottoTipoSpessore back.
                .Tubo.IdTipoSpessore = rec("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec("TuboGUIDThickness")
                ' SpessoreInterno and SpessoreTubo both receive the same GetSpessoreValore result
                ' for the thickness GUID, looked up with 0 as the first argument.
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                ' The inner diameter is derived from the outer one minus both walls on each side.
                ' For example, outer 25 mm, SpessoreInterno 1 mm and SpessoreEsterno 0.5 mm give
                ' 25 - (2 + 1) = 22 mm. SpessoreEsterno is not set here, so its current value on
                ' the tube is used. This line must follow the thickness assignment or the old
                ' thickness would be used.
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * .Tubo.SpessoreInterno.ValD("mm") + 2 * .Tubo.SpessoreEsterno.ValD("mm"))
                ' The default tube material is looked up by its GUID; a null column is passed as
                ' an empty string.
                CaricaMaterialeDefaultTubo("" & rec("TubeMatDefaultGUID"), .Tubo)
                .FattoreResa = rec("FattoreGlobale")
                .FattoreSuperficie = rec("SurfaceFactor")
                .FattoreResaLatoTubi = rec("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec("RatioR2TubeSide")
                .FattoreResaLatoShell = rec("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec("RatioR2ShellSide")
                ' BocchUID1 and BocchUID2 are the tube-side inlet and outlet, and BocchUID3 and
                ' BocchUID4 the shell-side ones, each built with -1 and False as the other
                ' arguments.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID4"), False)
                ' The tube plate is built from its own GUID by InizializzaPiastra in this class.
                .PiastraTubiera = InizializzaPiastra(-1, rec("PlateGUID"))
                .IdSerie = rec("IdSerie")
                .SerieGUID = rec("SerieGUID")
                .OrderID = rec("OrderID")
                ' The GUID is taken from the argument rather than the row; the two are equal
                ' because of the WHERE clause.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec("FrontEnd_TEMA")
                .ShellTemaType = "" & rec("Shell_TEMA")
                .RearEndtemaType = "" & rec("RearEnd_TEMA")
                .BafflesType = "" & rec("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec("Delta_LastBaffle_Connection")
                .PosizioneAttacchi = rec("Mani_Pos")
                ' Flooded evaporators always get the ModelloBP plate mode, whatever the row holds.
                .ModalitaPiastra = Tipi.eModoPiastraTubiera.ModelloBP
            End With
            ' The reader is closed on both branches so the database connection is not left with an
            ' open reader.
            rec.Close()
            rec = Nothing
            Return scambiatore
        Else
            rec.Close()
            rec = Nothing
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same loader as InizializzaScambiatore_EA, but it reads Tbl_Exch_cond_steam_int and fixes the
    ''' plate mode to Modello_I.
    ''' </summary>
    Private Function InizializzaScambiatore_VI(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero


        Dim scambiatore As CFascioTubiero
        Dim rec As OleDb.OleDbDataReader = Nothing
        Dim myDB As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If myDB Is Nothing Then Return Nothing
        If myDB.Connessione Is Nothing Then Return Nothing
        ' Same quote doubling and single-row lookup as in the EA loader, on the internal steam
        ' condenser table.
        rec = UtilityDB.OpenDataReader(myDB.Connessione, "SELECT * From  Tbl_Exch_cond_steam_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        If rec.Read Then
            scambiatore = New Common.CFascioTubiero
            With scambiatore
                .Descrizione = CStr(rec("Description"))

                .LunghezzaTubi.ValD("mm") = rec("TubesLength")
                .DistanzaSetti.ValD("mm") = rec("BafflesDistance")
                .TaglioSetti = rec("BafflesCut")
                .NumeroSealingStrip = rec("SealingStripNo")
                .NumeroSetti = rec("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec("LastBaffleDistance")
                ' The tube and thickness steps match the EA loader, including the inner-diameter
                ' formula that depends on the thickness set just above it.
                If (rec("TubeUID") & "") <> "" And (rec("IdSottoTipoTubo") & "") <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec("TubeUID"), rec("IdSottoTipoTubo"))
                End If
                .Tubo.IdTipoSpessore = rec("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec("TuboGUIDThickness")
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * .Tubo.SpessoreInterno.ValD("mm") + 2 * .Tubo.SpessoreEsterno.ValD("mm"))
                CaricaMaterialeDefaultTubo("" & rec("TubeMatDefaultGUID"), .Tubo)
                .FattoreResa = rec("FattoreGlobale")
                .FattoreSuperficie = rec("SurfaceFactor")
                .FattoreResaLatoTubi = rec("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec("RatioR2TubeSide")
                .FattoreResaLatoShell = rec("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec("RatioR2ShellSide")

                ' The nozzle order (tube inlet, tube outlet, shell inlet, shell outlet) must match
                ' the BocchUID1 to BocchUID4 columns.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID4"), False)
                .PiastraTubiera = InizializzaPiastra(-1, rec("PlateGUID"))
                .IdSerie = rec("IdSerie")
                .SerieGUID = rec("SerieGUID")
                .OrderID = rec("OrderID")
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec("FrontEnd_TEMA")
                .ShellTemaType = "" & rec("Shell_TEMA")
                .RearEndtemaType = "" & rec("RearEnd_TEMA")
                .BafflesType = "" & rec("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec("Delta_LastBaffle_Connection")
                .PosizioneAttacchi = rec("Mani_Pos")
                ' Unlike VE, this loader ignores any mode stored in the row and always sets
                ' Modello_I.
                .ModalitaPiastra = Tipi.eModoPiastraTubiera.Modello_I
            End With
            ' The reader is closed and released on both branches, as in the EA loader.
            rec.Close()
            rec = Nothing
            Return scambiatore
        Else
            rec.Close()
            rec = Nothing
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same loader as InizializzaScambiatore_EA, but it reads Tbl_Exch_Cond_Steam_est and takes the
    ''' plate mode from the row.
    ''' </summary>
    Private Function InizializzaScambiatore_VE(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero

        Dim scambiatore As CFascioTubiero
        Dim rec As OleDb.OleDbDataReader = Nothing
        Dim myDB As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If myDB Is Nothing Then Return Nothing
        If myDB.Connessione Is Nothing Then Return Nothing
        ' Only the table name differs from the other two queries; the GUID is escaped the same
        ' way.
        rec = UtilityDB.OpenDataReader(myDB.Connessione, "SELECT * From  Tbl_Exch_Cond_Steam_est WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        If rec.Read Then
            scambiatore = New Common.CFascioTubiero
            With scambiatore
                .Descrizione = CStr(rec("Description"))

                .LunghezzaTubi.ValD("mm") = rec("TubesLength")
                .DistanzaSetti.ValD("mm") = rec("BafflesDistance")
                .TaglioSetti = rec("BafflesCut")
                .NumeroSealingStrip = rec("SealingStripNo")
                .NumeroSetti = rec("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec("LastBaffleDistance")

                ' The tube is rebuilt only when both tube identifiers are present; the thickness
                ' and diameter steps below then run on .Tubo in either case.
                If (rec("TubeUID") & "") <> "" And (rec("IdSottoTipoTubo") & "") <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec("TubeUID"), rec("IdSottoTipoTubo"))
                End If
                .Tubo.IdTipoSpessore = rec("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec("TuboGUIDThickness")
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * .Tubo.SpessoreInterno.ValD("mm") + 2 * .Tubo.SpessoreEsterno.ValD("mm"))
                CaricaMaterialeDefaultTubo("" & rec("TubeMatDefaultGUID"), .Tubo)

                ' Global, surface and per-side efficiency and pressure-drop factors are copied
                ' unchanged from the row.
                .FattoreResa = rec("FattoreGlobale")
                .FattoreSuperficie = rec("SurfaceFactor")
                .FattoreResaLatoTubi = rec("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec("RatioR2TubeSide")
                .FattoreResaLatoShell = rec("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec("RatioR2ShellSide")

                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec("BocchUID4"), False)
                .PiastraTubiera = InizializzaPiastra(-1, rec("PlateGUID"))
                .IdSerie = rec("IdSerie")
                .SerieGUID = rec("SerieGUID")
                .OrderID = rec("OrderID")
                ' The GUID comes from the argument, as in the other loaders.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec("FrontEnd_TEMA")
                .ShellTemaType = "" & rec("Shell_TEMA")
                .RearEndtemaType = "" & rec("RearEnd_TEMA")
                .BafflesType = "" & rec("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec("Delta_LastBaffle_Connection")
                .PosizioneAttacchi = rec("Mani_Pos")
                ' This is the one loader that reads the plate mode from the IdModoPiastra column
                ' instead of fixing it, so the stored value must be a valid eModoPiastraTubiera
                ' value.
                .ModalitaPiastra = rec("IdModoPiastra")
            End With
            ' The reader is closed before the object is returned, matching the not-found branch
            ' below.
            rec.Close()
            rec = Nothing
            Return scambiatore
        Else
            rec.Close()
            rec = Nothing
            Return Nothing
        End If

    End Function

End Class
