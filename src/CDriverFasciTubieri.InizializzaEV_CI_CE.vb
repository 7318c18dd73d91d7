' Three private loaders each read one shell-and-tube heat exchanger record, keyed by its GUID,
' from one of three tables in the heat-exchanger database and build a CFascioTubiero from it. Each
' loader follows the same path. It finds the database through TrovaDB and opens a data reader on a
' single-row query. It copies the row's columns onto the new object and delegates the linked
' parts: the tube goes to drv_tubi, the default tube material to CaricaMaterialeDefaultTubo, the
' four nozzles to m_DriverConnessioni, and the tube plate to InizializzaPiastra. The tube must be
' assigned before its thickness and diameters are set, because those steps read and write through
' .Tubo. Apart from the table name, the loaders differ only in the tube plate mode they set last.
Imports System.Data.OleDb
Imports Common
Imports Common.Tipi

Partial Public Class CDriverFasciTubieri
    Implements Common.IDriverFasciTubieri

    ''' <summary>
    ''' Loads an evaporator exchanger from Tbl_Exch_Evap_refr_int and returns Nothing in two cases:
    ''' the database or its connection is missing, or no row has the given ExchangerUID.
    ''' </summary>
    Private Function InizializzaScambiatore_EV(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero
        ' The empty third argument and index_db select the heat-exchanger database. Both checks
        ' below run before any query, so a missing database never opens a reader.
        Dim db As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rec As OleDbDataReader
        ' Replace doubles every single quote so the GUID stays inside the SQL literal; for
        ' example, ab'c becomes ab''c. Only the first row returned is used.
        rec = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Exch_Evap_refr_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        ' When no row matches, the Else branch closes the reader and returns Nothing.
        If rec.Read Then
            Dim scambiatore As New CFascioTubiero
            With scambiatore
                .Descrizione = rec.Item("Description")
                ' Length columns are written through ValD("mm"), so the table values are taken as
                ' millimetres.
                .LunghezzaTubi.ValD("mm") = rec.Item("TubesLength")
                .DistanzaSetti.ValD("mm") = rec.Item("BafflesDistance")
                .TaglioSetti = rec.Item("BafflesCut")
                .NumeroSealingStrip = rec.Item("SealingStripNo")
                .NumeroSetti = rec.Item("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec.Item("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec.Item("LastBaffleDistance")

                ' A tube is loaded only when both TubeUID and IdSottoTipoTubo are non-empty.
                ' Appending "" makes a null column compare as an empty string. Otherwise .Tubo
                ' keeps whatever the new CFascioTubiero already holds.
                If rec.Item("TubeUID") & "" <> "" And rec.Item("IdSottoTipoTubo") & "" <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec.Item("TubeUID"), rec.Item("IdSottoTipoTubo"))
                End If

                ' The thickness id and GUID are stored on the tube first, because the next lookups
                ' use GuidSottoTipoSpessore.
                .Tubo.IdTipoSpessore = rec.Item("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec.Item("TuboGUIDThickness")
                ' The same lookup, with 0 as first argument, fills both SpessoreInterno and
                ' SpessoreTubo, so the two values always match after loading.
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)

                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)

                ' The inner diameter is the outer diameter minus twice each wall thickness. For
                ' example, 20 mm outer, 1 mm inner and 0.5 mm outer thickness give 20 - (2 + 1) =
                ' 17 mm.
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * (.Tubo.SpessoreInterno.ValD("mm")) + 2 * (.Tubo.SpessoreEsterno.ValD("mm")))

                ' A null material column becomes an empty string before it is handed to
                ' CaricaMaterialeDefaultTubo, which sets the material on .Tubo.
                Dim matGUID As String = "" & rec.Item("TubeMatDefaultGUID")
                CaricaMaterialeDefaultTubo(matGUID, .Tubo)

                ' The global, surface and side-specific ratio factors are copied unchanged from
                ' the row.
                .FattoreResa = rec.Item("FattoreGlobale")
                .FattoreSuperficie = rec.Item("SurfaceFactor")
                .FattoreResaLatoTubi = rec.Item("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec.Item("RatioR2TubeSide")
                .FattoreResaLatoShell = rec.Item("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec.Item("RatioR2ShellSide")
                ' BocchUID1 to BocchUID4 map in order to tube inlet, tube outlet, shell inlet and
                ' shell outlet. Each call passes -1 and False, and a null GUID becomes an empty
                ' string.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID4"), False)

                ' The tube plate is resolved from PlateGUID through InizializzaPiastra, with -1 as
                ' the index argument.
                .PiastraTubiera = InizializzaPiastra(-1, rec.Item("PlateGUID"))
                .IdSerie = rec.Item("IdSerie")
                .SerieGUID = rec.Item("SerieGUID")
                .OrderID = rec.Item("OrderID")
                ' The object's GUID comes from the argument, not from the row, so it is exactly
                ' the value searched for.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec.Item("FrontEnd_TEMA")
                .ShellTemaType = "" & rec.Item("Shell_TEMA")
                .RearEndtemaType = "" & rec.Item("RearEnd_TEMA")
                .BafflesType = "" & rec.Item("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec.Item("Delta_LastBaffle_Connection")

                .PosizioneAttacchi = rec.Item("Mani_Pos")
                ' The evaporator uses P_Classica_Drv, the same mode as the internal condenser; the
                ' external condenser sets a different mode.
                .ModalitaPiastra = eModoPiastraTubiera.P_Classica_Drv
            End With
            ' The reader is closed on both branches before returning.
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
    ''' Same mapping as the evaporator, read from Tbl_Exch_Cond_refr_int in the same database.
    ''' Returns Nothing on the same conditions.
    ''' </summary>
    Private Function InizializzaScambiatore_CI(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero
        ' The database lookup and early Nothing returns are the same as in the evaporator loader.
        Dim db As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rec As OleDbDataReader
        ' The query differs from the evaporator's only in the table name; the quote escaping is
        ' the same.
        rec = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Exch_Cond_refr_int WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        If rec.Read Then
            Dim scambiatore As New CFascioTubiero
            With scambiatore
                .Descrizione = rec.Item("Description")
                .LunghezzaTubi.ValD("mm") = rec.Item("TubesLength")
                .DistanzaSetti.ValD("mm") = rec.Item("BafflesDistance")
                .TaglioSetti = rec.Item("BafflesCut")
                .NumeroSealingStrip = rec.Item("SealingStripNo")
                .NumeroSetti = rec.Item("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec.Item("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec.Item("LastBaffleDistance")
                ' The tube is loaded only if both keys are non-empty, as in the evaporator.
                If rec.Item("TubeUID") & "" <> "" And rec.Item("IdSottoTipoTubo") & "" <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec.Item("TubeUID"), rec.Item("IdSottoTipoTubo"))
                End If
                .Tubo.IdTipoSpessore = rec.Item("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec.Item("TuboGUIDThickness")
                ' Both thickness fields take the same value from GetSpessoreValore, keyed by the
                ' GUID stored just above.
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)

                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                ' Inner diameter is outer diameter minus 2 × inner thickness minus 2 × outer
                ' thickness, computed after the thicknesses are set.
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * (.Tubo.SpessoreInterno.ValD("mm")) + 2 * (.Tubo.SpessoreEsterno.ValD("mm")))

                Dim matGUID As String = "" & rec.Item("TubeMatDefaultGUID")
                CaricaMaterialeDefaultTubo(matGUID, .Tubo)

                .FattoreResa = rec.Item("FattoreGlobale")
                .FattoreSuperficie = rec.Item("SurfaceFactor")
                .FattoreResaLatoTubi = rec.Item("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec.Item("RatioR2TubeSide")
                .FattoreResaLatoShell = rec.Item("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec.Item("RatioR2ShellSide")
                ' The nozzles are in the same order as the evaporator: tube inlet, tube outlet,
                ' shell inlet, shell outlet.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID4"), False)

                .PiastraTubiera = InizializzaPiastra(-1, rec.Item("PlateGUID"))
                .IdSerie = rec.Item("IdSerie")
                .SerieGUID = rec.Item("SerieGUID")
                .OrderID = rec.Item("OrderID")
                ' The GUID is taken from the argument rather than from the row.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec.Item("FrontEnd_TEMA")
                .ShellTemaType = "" & rec.Item("Shell_TEMA")
                .RearEndtemaType = "" & rec.Item("RearEnd_TEMA")
                .BafflesType = "" & rec.Item("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec.Item("Delta_LastBaffle_Connection")

                .PosizioneAttacchi = rec.Item("Mani_Pos")
                ' This is the same plate mode as the evaporator loader.
                .ModalitaPiastra = eModoPiastraTubiera.P_Classica_Drv
            End With
            rec.Close()
            rec = Nothing
            Return scambiatore
        Else
            ' When no row is found, the reader is closed and Nothing is returned.
            rec.Close()
            rec = Nothing
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same mapping again for external condensers, read from Tbl_Exch_Cond_refr_est in the
    ''' same database. Only the tube plate mode differs.
    ''' </summary>
    Private Function InizializzaScambiatore_CE(ByVal index_db As Integer, ByVal GUID_scambiatore As String) As CFascioTubiero
        ' The database lookup and guard checks are identical to the other two loaders.
        Dim db As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim rec As OleDbDataReader
        ' This reads from Tbl_Exch_Cond_refr_est; the rest of the query and its escaping match the
        ' other loaders.
        rec = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Exch_Cond_refr_est WHERE ExchangerUID = '" & Replace(GUID_scambiatore, "'", "''") & "'")
        If rec.Read Then
            Dim scambiatore As New CFascioTubiero
            With scambiatore
                .Descrizione = rec.Item("Description")
                .LunghezzaTubi.ValD("mm") = rec.Item("TubesLength")
                .DistanzaSetti.ValD("mm") = rec.Item("BafflesDistance")
                .TaglioSetti = rec.Item("BafflesCut")
                .NumeroSealingStrip = rec.Item("SealingStripNo")
                .NumeroSetti = rec.Item("BafflesNumber")
                .DistanzaPrimoSetto.ValD("mm") = rec.Item("FirstBaffleDistance")
                .DistanzaUltimoSetto.ValD("mm") = rec.Item("LastBaffleDistance")

                ' The same two-key rule applies before the tube driver is called.
                If rec.Item("TubeUID") & "" <> "" And rec.Item("IdSottoTipoTubo") & "" <> "" Then
                    .Tubo = drv_tubi.InizializzaTubo(-1, -1, rec.Item("TubeUID"), rec.Item("IdSottoTipoTubo"))
                End If

                .Tubo.IdTipoSpessore = rec.Item("TuboIdThickness")
                .Tubo.GuidSottoTipoSpessore = "" & rec.Item("TuboGUIDThickness")
                ' As in the other loaders, the one thickness value is written to both
                ' SpessoreInterno and SpessoreTubo.
                .Tubo.SpessoreInterno.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)

                .Tubo.SpessoreTubo.ValD("mm") = drv_tubi.GetSpessoreValore(0, .Tubo.GuidSottoTipoSpessore)
                ' The inner diameter formula is unchanged, so it depends on DiametroEsterno
                ' already being set by the tube driver.
                .Tubo.DiametroInterno.ValD("mm") = .Tubo.DiametroEsterno.ValD("mm") - (2 * (.Tubo.SpessoreInterno.ValD("mm")) + 2 * (.Tubo.SpessoreEsterno.ValD("mm")))

                Dim matGUID As String = "" & rec.Item("TubeMatDefaultGUID")
                CaricaMaterialeDefaultTubo(matGUID, .Tubo)

                .FattoreResa = rec.Item("FattoreGlobale")
                .FattoreSuperficie = rec.Item("SurfaceFactor")
                .FattoreResaLatoTubi = rec.Item("RatioR1TubeSide")
                .FattorePerditeCaricoLatoTubi = rec.Item("RatioR2TubeSide")
                .FattoreResaLatoShell = rec.Item("RatioR1ShellSide")
                .FattorePerditeCaricoLatoShell = rec.Item("RatioR2ShellSide")
                ' The four nozzle GUIDs map to the same four connection properties as in the other
                ' loaders.
                .ConnessioneIngressoLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID1"), False)
                .ConnessioneUscitaLatoTubi = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID2"), False)
                .ConnessioneIngressoLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID3"), False)
                .ConnessioneUscitaLatoShell = m_DriverConnessioni.InizializzaConnessione(-1, "" & rec.Item("BocchUID4"), False)

                .PiastraTubiera = InizializzaPiastra(-1, rec.Item("PlateGUID"))
                .IdSerie = rec.Item("IdSerie")
                .SerieGUID = rec.Item("SerieGUID")
                .OrderID = rec.Item("OrderID")
                ' The object's GUID is set from the argument.
                .GUID = GUID_scambiatore
                .FrontEndTemaType = "" & rec.Item("FrontEnd_TEMA")
                .ShellTemaType = "" & rec.Item("Shell_TEMA")
                .RearEndtemaType = "" & rec.Item("RearEnd_TEMA")
                .BafflesType = "" & rec.Item("Baffle_Type")
                .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = rec.Item("Delta_LastBaffle_Connection")

                .PosizioneAttacchi = rec.Item("Mani_Pos")
                ' TubolareClassico is the only mapping step that differs from the evaporator and
                ' internal condenser loaders.
                .ModalitaPiastra = EModoPiastraTubiera.TubolareClassico
            End With
            rec.Close()
            rec = Nothing
            Return scambiatore
        Else
            ' When no row is found, the reader is closed and Nothing is returned, as in the other
            ' two loaders.
            rec.Close()
            rec = Nothing
            Return Nothing
        End If

    End Function

End Class
