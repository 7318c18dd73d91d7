Imports System.IO
Imports Common
Imports Common.Tipi
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Each fact builds its own databases through Prepara. It then checks the driver's results through
''' the driver's own load methods and through SQL run directly on the exchanger files, so OrderID
''' changes are seen as they are stored.
''' </summary>
Public Class CDriverFasciTubieriTests

    ''' <summary>
    ''' Both exchanger databases are registered under this category, and the facts treat files(0)
    ''' and files(1) as databases 0 and 1. Database 2 is never registered, and the facts use it as
    ''' the unknown case.
    ''' </summary>
    Private Const Scambiatori As CategorieDiDatabase = CategorieDiDatabase.ScambiatoreCalore

    ''' <summary>
    ''' Exchanger databases 0 and 1, a tubes database (smooth tube T1 of 19,05 mm in copper,
    ''' thicknesses S1 1 mm and S2 1,2 mm), a materials database (CU, AL) and a connections database
    ''' (nozzles N1-N4), connected and checked as the host does; then the driver, built as the host
    ''' builds it, with a connections driver.
    ''' </summary>
    Friend Shared Function Prepara(ByRef driver As CDriverFasciTubieri) As String()
        ' All files go into the program folder. Rows are inserted before ConnettiDatabaseTutti,
        ' and the UID columns are filled only after the three drivers' ControllaDatabase checks,
        ' so the UPDATEs below run against databases that have already been checked.
        Dim g = Gestore()
        Dim c = g.CartellaProgramma
        Dim files = {CreaDatabase("ScambiatoreCalore", Path.Combine(c, "ScambiatoreCalore.mdb")), CreaDatabase("ScambiatoreCalore", Path.Combine(c, "ScambiatoreCalore_1.mdb"))}
        Registra(Scambiatori, "ScambiatoreCalore.mdb")
        Registra(Scambiatori, "ScambiatoreCalore_1.mdb")
        Dim tubi = CreaDatabase("Tubi", Path.Combine(c, "Tubi.mdb"))
        Esegui(tubi, "INSERT INTO Tbl_SottoTipologie VALUES (1, 1, 'Liscio', 101, -1, 1, '', '', '', 'Tbl_TubiLisci', 1, -1)")
        Esegui(tubi, "INSERT INTO Tbl_TubiLisci (IdTuboLiscio, Descrizione, RapR1, RapR2, DiametroEst, SpessoreMat1, SpessoreMat2, CorrugFactor, Material1UID, Material2UID) VALUES (1, 'Liscio 3/4', 1, 1, 19.05, 1, 0, 1, 'CU', '')")
        Esegui(tubi, "INSERT INTO Tbl_Spessori (IdSpessore, SpessoreTubo, Spessore, Descrizione, Tipo, IdTipo) VALUES (1, 1, 1, '1 mm', 'A', 1), (2, 1.2, 1.2, '1,2 mm', 'A', 1)")
        Registra(CategorieDiDatabase.Tubi, "Tubi.mdb")
        Dim mat = CreaDatabase("Materiali", Path.Combine(c, "Materiali.mdb"))
        Esegui(mat, "INSERT INTO Tbl_Materiali (MaterialID, Description, IdTraduzione, ThermalConductivity, Density, Price) VALUES (1, 'Rame', -1, 390, 8900, 9), (2, 'Alluminio', -1, 220, 2700, 3)")
        Registra(CategorieDiDatabase.Materiali, "Materiali.mdb")
        Dim conn = CreaDatabase("Connessioni", Path.Combine(c, "Connessioni.mdb"))
        Esegui(conn, "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, DiamEsterno, DiamInterno, OrderID) VALUES (1, 'DN 25', 33.7, 27.3, 1), (2, 'DN 32', 42.4, 36, 2), (3, 'DN 40', 48.3, 41.9, 3), (4, 'DN 50', 60.3, 53.1, 4)")
        Registra(CategorieDiDatabase.Connessioni, "Connessioni.mdb")
        g.ConnettiDatabaseTutti()
        ' The code uses And, not AndAlso, so all three checks run even when an earlier one returns
        ' False.
        Assert.True(New CDriverMateriali().ControllaDatabase(0) And New CDriverTubi().ControllaDatabase(0) And New CDriverConnessioni().ControllaDatabase(0))
        ' The UPDATEs set the keys the facts look things up by. CASE maps material 1 to CU and 2
        ' to AL, 'S' || IdSpessore gives S1 and S2, and 'N' || IdConnessione gives N1 to N4.
        Esegui(mat, "UPDATE Tbl_Materiali SET MaterialUID = CASE MaterialID WHEN 1 THEN 'CU' ELSE 'AL' END")
        Esegui(tubi, "UPDATE Tbl_TubiLisci SET TubeUID = 'T1'")
        Esegui(tubi, "UPDATE Tbl_Spessori SET SpessoreUID = 'S' || IdSpessore")
        Esegui(conn, "UPDATE Tbl_Connections SET ConnectionUID = 'N' || IdConnessione")

        ' The exchanger driver is built only after the shared databases are connected and keyed,
        ' and both of its exchanger databases must pass ControllaDatabase. And makes both checks
        ' run.
        driver = New CDriverFasciTubieri(New CDriverConnessioni)
        Assert.True(driver.ControllaDatabase(0) And driver.ControllaDatabase(1))
        ' The paths come back in database order, so files(0) is the file behind database 0 in the
        ' SQL checks.
        Return files
    End Function



    ''' <summary>
    ''' Every plate gets the same 120 tubes, arrangement 2, pitch ratio 1,25, 300 mm shell and 25 mm
    ''' thickness, which S3 reads back. Only the description, plate type and tube-side passes vary.
    ''' </summary>
    Friend Shared Function NuovaPiastra(ByVal descrizione As String, ByVal tipo As Integer, ByVal passaggi As Integer) As CPiastraTubiera
        Dim p As New CPiastraTubiera With {.Descrizione = descrizione, .TipoPiastra = tipo, .NumeroPassaggiLatoTubi = passaggi, .NumeroTotaleTubi = 120, .DisposizioneTubi = 2, .RapportoPassoTubi_DiamEsternoTubo = 1.25}
        p.DiametroInternoMantello.ValD("mm") = 300
        p.Spessore.ValD("mm") = 25
        Return p
    End Function

    <Fact>
    Public Sub S1_Serie()
        Dim d As CDriverFasciTubieri = Nothing
        Dim files = Prepara(d)
        ' "serie a" returns the 1 of "Serie A" instead of a new id, so AggiungiSerie2 matches
        ' names without regard to case. Ids continue across kinds (the CI series gets 3) and
        ' restart at 1 in database 1.
        Assert.Equal({1, 1, 2, 3, 1}, {d.AggiungiSerie2(0, fTipoFascio.EV, "Serie A"), d.AggiungiSerie2(0, fTipoFascio.EV, "serie a"),
                     d.AggiungiSerie(0, fTipoFascio.EV, "Serie B"), d.AggiungiSerie2(0, fTipoFascio.CI, "Serie C"), d.AggiungiSerie(1, fTipoFascio.EV, "Serie D")})
        ' The code reads circuits and refrigerants but never writes them.
        Esegui(files(0), "UPDATE Tbl_Series SET Circuits = CASE IdSerie WHEN 2 THEN 4 ELSE 2 END, Refrigerants = 'R134a', FluidNotAvailable = 'R22'")
        ' Database 1 gets no FluidNotAvailable value, which is why Serie D's string below has an
        ' empty part after the bar.
        Esegui(files(1), "UPDATE Tbl_Series SET Circuits = 2, Refrigerants = 'R410A'")
        Dim guidA = d.GetSerieGUID(0, fTipoFascio.EV, 1), guidD = d.GetSerieGUID(1, fTipoFascio.EV, 1)

        ' Only the EV series of database 0 are listed, in OrderID order, so Serie C, a CI series,
        ' is left out.
        Assert.Equal("Serie A=1/" & guidA & "|Serie B=2/" & d.GetSerieGUID(0, fTipoFascio.EV, 2), Voci(d.CaricaSerieScambiatori(0, fTipoFascio.EV)))
        ' Database -1 spans both databases, and the third argument filters by circuits. Serie B
        ' has 4 circuits by the CASE above, so with 2 only A and D remain.
        Assert.Equal("Serie A|Serie D", Testi(d.CaricaSerieScambiatori(-1, fTipoFascio.EV, 2)))
        Assert.Equal("Serie B", Testi(d.CaricaSerieScambiatori(0, fTipoFascio.EV, 4)))
        ' Each circuit count is listed once across both databases: 2 occurs in both files yet
        ' appears only once.
        Assert.Equal("2=2/2|4=4/4", Voci(d.CaricaCircuitiSerie(-1, fTipoFascio.EV)))
        ' The GUID match ignores case. A GUID of the wrong kind yields an empty string, while an
        ' unknown GUID yields Nothing.
        Assert.Equal({"Serie D", "", Nothing}, {d.GetNomeSerieByGuid(-1, fTipoFascio.EV, guidD.ToLower), d.GetNomeSerieByGuid(0, fTipoFascio.CI, guidA), d.GetNomeSerieByGuid(-1, fTipoFascio.EV, "ignota")})
        ' The result joins the Refrigerants and FluidNotAvailable columns with a bar. An unknown
        ' GUID gives an empty string, not Nothing.
        Assert.Equal({"R134a|R22", "R410A|", ""}, {d.GetFreonValidiBySerieGUID(guidA), d.GetFreonValidiBySerieGUID(guidD), d.GetFreonValidiBySerieGUID("ignota")})
        ' Series 1 exists only as EV in database 0, so asking for it as CI gives an empty string.
        Assert.Equal("", d.GetSerieGUID(0, fTipoFascio.CI, 1))

        ' Moving up the first one of a type changes nothing.
        d.MoveSerie(0, 2, -1)
        ' The first call already put Serie B ahead of Serie A, so this repeat is the no-op case.
        d.MoveSerie(0, 2, -1)
        Assert.Equal("Serie B|Serie A", Testi(d.CaricaSerieScambiatori(0, fTipoFascio.EV)))
        d.RimuoviSerie(0, 2)
        ' After Serie B is removed, OrderIDs are renumbered within each kind: Serie A drops back
        ' to 1, and Serie C, the only CI series, keeps 1.
        Assert.Equal("1|1", Esegui(files(0), "SELECT group_concat(OrderID, '|') FROM Tbl_Series"))
        Assert.Equal("Serie A=1/" & guidA, Voci(d.CaricaSerieScambiatori(0, fTipoFascio.EV)))

        ' Database 2 is not registered, so adding returns 0 and the lookups return Nothing rather
        ' than an empty list or string.
        Assert.Equal(0, d.AggiungiSerie(2, fTipoFascio.EV, "Serie E"))
        Assert.Null(d.CaricaSerieScambiatori(2, fTipoFascio.EV))
        Assert.Null(d.GetSerieGUID(2, fTipoFascio.EV, 1))
    End Sub

    ''' <summary>
    ''' A model of each of the seven kinds, with tube T1 at thickness S2 in aluminium, nozzles N1-N4 and
    ''' a plate: saved new, listed, moved, loaded, saved again and deleted.
    ''' </summary>
    <Fact>
    Public Sub S2_ScambiatoriDiOgniTipo()
        Dim d As CDriverFasciTubieri = Nothing
        Dim files = Prepara(d)
        ' The plate is saved in database 1 and loaded with -1, so an exchanger in database 0
        ' refers to a plate kept in the other database.
        Dim piastra = d.InizializzaPiastra(-1, d.SalvaPiastra(1, NuovaPiastra("P1", 1, 2)))
        Dim serie = d.GetSerieGUID(0, fTipoFascio.EV, d.AggiungiSerie(0, fTipoFascio.EV, "S"))
        Dim nozzles As New CDriverConnessioni
        ' These are the expected plate modes after loading, read as modi(tipo - 1). Every
        ' exchanger is saved with CalcTarget, yet the loaded mode depends on the kind.
        Dim modi = {eModoPiastraTubiera.Singola, eModoPiastraTubiera.P_Classica_Drv, eModoPiastraTubiera.P_Classica_Drv, eModoPiastraTubiera.TubolareClassico,
                    eModoPiastraTubiera.ModelloBP, eModoPiastraTubiera.Modello_I, eModoPiastraTubiera.CalcTarget}
        Dim s As CFascioTubiero = Nothing

        For tipo As fTipoFascio = fTipoFascio.FF To fTipoFascio.VE
            Dim guid(1) As String
            For i As Integer = 0 To 1
                ' "AB"(i) indexes the string, giving the Char A or B as the description, with
                ' OrderID 1 and 2.
                s = New CFascioTubiero With {.Descrizione = "AB"(i), .OrderID = i + 1, .IdSerie = 1, .SerieGUID = serie, .PiastraTubiera = piastra, .NumeroSetti = 8, .TaglioSetti = 25,
                    .FattoreResa = 0.9, .ShellTemaType = "E", .ModalitaPiastra = eModoPiastraTubiera.CalcTarget}
                ' The tube is loaded as T1, then switched to thickness S2 and aluminium, so the
                ' round trip checks that these overrides are stored with the exchanger.
                s.Tubo = New CDriverTubi().InizializzaTubo(-1, -1, "T1", 1)
                s.Tubo.GuidSottoTipoSpessore = "S2"
                s.Tubo.IdTipoSpessore = 1
                s.Tubo.MaterialeTubo = New CDriverMateriali().InizializzaMateriale(-1, "AL")
                s.LunghezzaTubi.ValD("m") = 2.5
                s.DeltaTraUltimoSettoeUltimoBocchello.ValD("mm") = 40
                s.ConnessioneIngressoLatoTubi = nozzles.InizializzaConnessione(-1, "N1")
                s.ConnessioneUscitaLatoTubi = nozzles.InizializzaConnessione(-1, "N2")
                s.ConnessioneIngressoLatoShell = nozzles.InizializzaConnessione(-1, "N3")
                s.ConnessioneUscitaLatoShell = nozzles.InizializzaConnessione(-1, "N4")
                guid(i) = d.SalvaScambiatore(0, tipo, s)
            Next
            ' Database -1 finds both new exchangers of the series in OrderID order.
            Assert.Equal("A=1/" & guid(0) & "|B=2/" & guid(1), Voci(d.CaricaListaScambiatori(-1, tipo, serie)))
            ' Moving A down and back up restores the saved OrderIDs, which the OrderID of 1
            ' expected below relies on.
            d.MoveDown_Scambiatore(0, tipo, guid(0))
            Assert.Equal("B|A", Testi(d.CaricaListaScambiatori(0, tipo, serie)))
            d.MoveUp_Scambiatore(0, tipo, guid(0))

            s = d.InizializzaScambiatore(-1, tipo, guid(0))
            ' Traced values: 2,5 m reads back as 2500 mm. The S2 wall of 1,2 mm gives an inner
            ' diameter of 19,05 - 2 × 1,2 = 16,65 mm. N1 to N4 load as DN 25 to DN 50. Both sides
            ' are joined the same way, so the culture's decimal separator does not matter here.
            Assert.Equal(String.Join("|", "A", 2500, 8, 0.9, "E", "Liscio 3/4", 1.2, 19.05 - 2.4, "Alluminio", "DN 25", "DN 32", "DN 40", "DN 50", "P1", 40, modi(tipo - 1), tipo, 1),
                String.Join("|", s.Descrizione, s.LunghezzaTubi.ValD("mm"), s.NumeroSetti, s.FattoreResa, s.ShellTemaType, s.Tubo.Descrizione, s.Tubo.SpessoreInterno.ValD("mm"), s.Tubo.DiametroInterno.ValD("mm"),
                    s.Tubo.MaterialeTubo.Descrizione, s.ConnessioneIngressoLatoTubi.Descrizione, s.ConnessioneUscitaLatoTubi.Descrizione, s.ConnessioneIngressoLatoShell.Descrizione,
                    s.ConnessioneUscitaLatoShell.Descrizione, s.PiastraTubiera.Descrizione, s.DeltaTraUltimoSettoeUltimoBocchello.ValD("mm"), s.ModalitaPiastra, s.TipoFascio(False), s.OrderID))
            s.Descrizione = "A2"
            ' Saving a loaded exchanger updates it and returns its existing GUID instead of a new
            ' one.
            Assert.Equal(guid(0), d.SalvaScambiatore(0, tipo, s))
            Assert.True(d.EliminaScambiatore(0, tipo, guid(1)))
            Assert.Equal("A2=1/" & guid(0), Voci(d.CaricaListaScambiatori(0, tipo, serie)))
        Next
        ' After each kind's loop only the renamed A2 is left, so this kind's table holds one row.
        Assert.Equal(1L, Esegui(files(0), "SELECT COUNT(*) FROM Tbl_Exch_Cond_Steam_est"))

        ' An unknown GUID or kind, a database that is not registered.
        Assert.Null(d.InizializzaScambiatore(0, fTipoFascio.EV, "ignoto"))
        Assert.Null(d.InizializzaScambiatore(-1, fTipoFascio.EV, "ignoto"))
        ' With kind nessuno, even a GUID that exists gives Nothing.
        Assert.Null(d.InizializzaScambiatore(0, fTipoFascio.nessuno, s.GUID))
        ' s is the last exchanger saved, but database 2 is not registered, so saving returns
        ' Nothing and deleting returns False.
        Assert.Null(d.SalvaScambiatore(2, fTipoFascio.EV, s))
        Assert.False(d.EliminaScambiatore(2, fTipoFascio.EV, s.GUID))
    End Sub

    <Fact>
    Public Sub S3_PiastreTubiere()
        Dim d As CDriverFasciTubieri = Nothing
        Dim files = Prepara(d)
        Dim p1 = NuovaPiastra("P1", 1, 2)
        ' Each default-tube field gets a distinct value so that each one can be told apart when
        ' read back below.
        p1.DefaultTube = New CTubo With {.IdTipologia = 2, .IdSottoTipologia = 3, .GUID = "T1", .IdTipoSpessore = 4, .GuidSottoTipoSpessore = "S2"}
        p1.AltezzaNeutra.ValD("mm") = 12.5
        ' P1, P2 and P3 go to database 0 and P4 to database 1. P3 is the only plate of type 2.
        Dim guid = {d.SalvaPiastra(0, p1), d.SalvaPiastra(0, NuovaPiastra("P2", 1, 4)), d.SalvaPiastra(0, NuovaPiastra("P3", 2, 2)), d.SalvaPiastra(1, NuovaPiastra("P4", 1, 2))}
        ' The second argument filters by plate type, so P3 is left out.
        Assert.Equal("P1=-1/" & guid(0) & "|P2=-1/" & guid(1), Voci(d.CaricaListaPiastre(0, 1)))
        ' The third argument filters by tube-side passes across both databases. P2 has 4 passes,
        ' so only P1 and P4 remain.
        Assert.Equal("P1|P4", Testi(d.CaricaListaPiastre(-1, 1, 2)))
        ' Pass counts are listed per database: 2 comes once from database 0 and again from
        ' database 1, unlike the circuit counts in S1, which are merged.
        Assert.Equal("2=-1/2|4=-1/4|2=-1/2", Voci(d.CaricaListaPassaggiPiastre(-1, 1)))
        ' OrderIDs count within each plate type and database. P1 and P2 get 1 and 2, P3 starts
        ' again at 1, and so does P4 in database 1.
        Assert.Equal("1|2|1|1", Esegui(files(0), "SELECT group_concat(OrderID, '|') FROM (SELECT OrderID FROM Tbl_Plates ORDER BY IdPiastra)") & "|" & Esegui(files(1), "SELECT OrderID FROM Tbl_Plates"))

        ' The GUID match ignores case.
        Dim p = d.InizializzaPiastra(-1, guid(0).ToLower)
        ' The expected text writes 1,25 and 12,5 with a comma, so this assertion needs a current
        ' culture whose decimal separator is a comma. The lower neutral height was never set and
        ' reads 0.
        Assert.Equal("P1|300|25|120|2|1,25|NormaleSuPiuDiUnaFila|2|3|T1|4|S2|12,5|0", String.Join("|", p.Descrizione, p.DiametroInternoMantello.ValD("mm"), p.Spessore.ValD("mm"), p.NumeroTotaleTubi, p.DisposizioneTubi,
            p.RapportoPassoTubi_DiamEsternoTubo, p.ConfigPiastra, p.DefaultTube.IdTipologia, p.DefaultTube.IdSottoTipologia, p.DefaultTube.GUID, p.DefaultTube.IdTipoSpessore, p.DefaultTube.GuidSottoTipoSpessore,
            p.AltezzaNeutra.ValD("mm"), p.AltezzaNeutra_Inferiore.ValD("mm")))
        ' A plate saved without a default tube loads the fixed one.
        p = d.InizializzaPiastra(0, guid(1))
        Assert.Equal("1|1|4CF6B8B6-2DAA-4971-A8D7-F9FF2EB2B85C|1|2EB04BCB-3A46-4DC8-80FE-51F3DD02C56A", String.Join("|", p.DefaultTube.IdTipologia, p.DefaultTube.IdSottoTipologia, p.DefaultTube.GUID, p.DefaultTube.IdTipoSpessore, p.DefaultTube.GuidSottoTipoSpessore))
        p.Descrizione = "P2 bis"
        ' Saving a loaded plate keeps its GUID, so it updates rather than adds.
        Assert.Equal(guid(1), d.SalvaPiastra(0, p))

        ' P1 swaps places with P2 bis and is moved back before it is deleted.
        d.MoveDown(0, guid(0))
        Assert.Equal("P2 bis|P1", Testi(d.CaricaListaPiastre(0, 1)))
        d.MoveUp(0, guid(0))
        Assert.True(d.EliminaPiastra(0, guid(0)))
        Assert.Equal("P2 bis=-1/" & guid(1), Voci(d.CaricaListaPiastre(0, 1)))
        ' Deleting P1 closes the gap: P2 bis, IdPiastra 2, moves from OrderID 2 to 1.
        Assert.Equal(1L, Esegui(files(0), "SELECT OrderID FROM Tbl_Plates WHERE IdPiastra = 2"))

        ' An unknown GUID gives Nothing whether one database or all are searched. Database 2 is
        ' not registered.
        Assert.Null(d.InizializzaPiastra(0, "ignota"))
        Assert.Null(d.InizializzaPiastra(-1, "ignota"))
        Assert.Null(d.SalvaPiastra(2, p))
        Assert.Null(d.CaricaListaPiastre(2, 1))
        Assert.False(d.EliminaPiastra(2, guid(1)))
    End Sub

End Class
