Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverFasciTubieriTTTests

    ''' <summary>
    ''' The shortcut for the tube category that every database here is registered under.
    ''' </summary>
    Private Const Tubi As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Tubi

    ''' <summary>
    ''' n tube databases, connected and checked by the driver as the host does.
    ''' </summary>
    Private Function Database(ByVal n As Integer) As String()
        Dim g = Gestore()
        ' Like every VB array declaration, files(n - 1) holds n elements; file i is registered
        ' i-th and is therefore addressed as index i.
        Dim files(n - 1) As String
        For i As Integer = 0 To n - 1
            files(i) = CreaDatabase("Tubi", Path.Combine(g.CartellaProgramma, "Tubi" & i & ".mdb"))
            Registra(Tubi, "Tubi" & i & ".mdb")
        Next
        g.ConnettiDatabaseTutti()
        For i As Integer = 0 To n - 1
            Assert.True(New CDriverFasciTubieriTT().ControllaDatabase(i))
        Next
        Return files
    End Function



    <Fact>
    Public Sub R1_Serie()
        Dim files = Database(2)
        Dim d As IDriverFasciTubieriTT = New CDriverFasciTubieriTT
        ' A and B go to database 0 as FF, C to database 0 as EV and D to database 1.
        Dim a = d.AggiungiSerie(0, fTipoFascio.FF, "A")
        Dim b = d.AggiungiSerie(0, fTipoFascio.FF, "B")
        d.AggiungiSerie(0, fTipoFascio.EV, "C")
        d.AggiungiSerie(1, fTipoFascio.FF, "D")
        d.MoveSerie(0, b, -1)
        ' The first move puts B above A; the second finds B already at the top and changes
        ' nothing, so the order stays B|A.
        d.MoveSerie(0, b, -1)
        ' Index -1 joins every database, database 0's series in their order and then database 1's,
        ' giving B|A|D.
        Dim lista = d.CaricaSerieScambiatori(-1, fTipoFascio.FF)
        Assert.Equal("B|A|D", Testi(lista))
        ' Each item's ID is the IdSerie and its GUID is the one GetSerieGUID returns.
        Assert.Equal({b, d.GetSerieGUID(0, fTipoFascio.FF, b)}, {lista.Item(0).ID, lista.Item(0).GUID})
        Assert.Equal("C", Testi(d.CaricaSerieScambiatori(0, fTipoFascio.EV)))
        Assert.Equal(36, d.GetSerieGUID(0, fTipoFascio.FF, b).Length)
        ' The lookup also checks the kind, so B asked for as EV gives "".
        Assert.Equal("", d.GetSerieGUID(0, fTipoFascio.EV, b))

        d.RimuoviSerie(0, b)
        Assert.Equal("A", Testi(d.CaricaSerieScambiatori(0, fTipoFascio.FF)))
        ' Removing B renumbers the remaining FF series, bringing A back to OrderID 1.
        Assert.Equal(1L, Esegui(files(0), "SELECT OrderID FROM Tbl_Series WHERE IdSerie = " & a))

        ' A database that is not registered.
        Assert.Null(d.CaricaSerieScambiatori(2, fTipoFascio.FF))
        ' An unregistered index gives 0 as the new series ID, while the list and GUID lookups give
        ' Nothing.
        Assert.Equal(0, d.AggiungiSerie(2, fTipoFascio.FF, "X"))
        Assert.Null(d.GetSerieGUID(2, fTipoFascio.FF, 1))
    End Sub

    <Fact>
    Public Sub R2_Scambiatori()
        Dim files = Database(2)
        ' Database 0: a smooth tube of subtype 3 (type 1) and a series; database 1: the nozzles and the plate.
        Esegui(files(0), "INSERT INTO Tbl_SottoTipologie (IDSottotipologia, IdTipologia, Descrizione, Tabella, IndiceEnumerato) VALUES (3, 1, 'Liscio', 'Tbl_TubiLisci', 1)")
        ' The tube row belongs to subtype 3; that subtype is passed again when InizializzaTubo
        ' loads it.
        Esegui(files(0), "INSERT INTO Tbl_TubiLisci (IdTuboLiscio, Descrizione, RapR1, RapR2, DiametroEst, SpessoreMat1, SpessoreMat2) VALUES (1, 'Liscio 16', 1, 1, 16, 0.5, 0)")
        Assert.True(New CDriverTubi().ControllaDatabase(0))
        ' The fixed UID 'T1' is set after the tube driver's check, so the exchanger can load the
        ' tube by that UID.
        Esegui(files(0), "UPDATE Tbl_TubiLisci SET TubeUID = 'T1'")
        Esegui(files(1), "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, DiamEsterno, DiamInterno, OrderID, ConnectionUID) VALUES (1, 'DN25', 33.7, 27.3, 1, 'B1'), (2, 'DN32', 42.4, 36, 2, 'B2'), (3, 'DN40', 48.3, 41.9, 3, 'B3'), (4, 'DN50', 60.3, 53, 4, 'B4')")
        Dim d As IDriverFasciTubieriTT = New CDriverFasciTubieriTT
        Dim guidPiastra = d.SalvaPiastra(1, New CPiastraTubiera With {.Descrizione = "Piastra", .TipoPiastra = 1})
        Dim idSerie = d.AggiungiSerie(0, fTipoFascio.FF, "Serie")
        Dim guidSerie = d.GetSerieGUID(0, fTipoFascio.FF, idSerie)

        Dim s As New CFascioTubieroTT With {.Descrizione = "TT 1", .IdSerie = idSerie, .SerieGUID = guidSerie, .OrderID = 1, .NumeroSetti = 4}
        s.LunghezzaTubi.ValD("mm") = 2000
        s.Tubo = New CDriverTubi().InizializzaTubo(0, -1, "T1", 3)
        ' The nozzles and the plate live in database 1 while the exchanger is saved in 0; index -1
        ' finds them wherever they are.
        s.ConnessioneIngressoLatoTubi = d.InizializzaConnessione(-1, "B1")
        s.ConnessioneUscitaLatoTubi = d.InizializzaConnessione(-1, "B2")
        s.ConnessioneIngressoLatoShell = d.InizializzaConnessione(-1, "B3")
        s.ConnessioneUscitaLatoShell = d.InizializzaConnessione(-1, "B4")
        s.PiastraTubiera = d.InizializzaPiastra(-1, guidPiastra)

        ' Each kind saves into its own table and reloads the same exchanger, with its tube, nozzles and plate.
        For Each tipo In {fTipoFascio.FF, fTipoFascio.EV, fTipoFascio.CI, fTipoFascio.CE, fTipoFascio.EA, fTipoFascio.VI, fTipoFascio.VE}
            ' The same object is saved under each kind; reading it back gives that kind in
            ' TipoFascio and the same tube, nozzles and plate.
            Dim guid = d.SalvaScambiatore(0, tipo, s)
            Dim r = d.InizializzaScambiatore(-1, tipo, guid)
            Assert.Equal({"TT 1", "T1", "B1", "B4", guidPiastra, guid}, {r.Descrizione, r.Tubo.GUID, r.ConnessioneIngressoLatoTubi.GUID, r.ConnessioneUscitaLatoShell.GUID, r.PiastraTubiera.GUID, r.GUID})
            Assert.Equal({2000, 4, 3, tipo}, {r.LunghezzaTubi.ValD("mm"), r.NumeroSetti, r.Tubo.IdSottoTipologia, r.TipoFascio})
            Assert.Equal("TT 1", Testi(d.CaricaListaScambiatori(-1, tipo, guidSerie)))
        Next

        ' A second exchanger, then the first reloaded, changed and saved again under its GUID.
        s.Descrizione = "TT 2"
        ' No GUID is reset before this save, so the object goes in as a second FF exchanger of the
        ' series.
        s.OrderID = 2
        Dim g2 = d.SalvaScambiatore(0, fTipoFascio.FF, s)
        ' Item 0 is the first exchanger in the series order.
        Dim g1 = d.CaricaListaScambiatori(0, fTipoFascio.FF, guidSerie).Item(0).GUID
        Dim s1 = d.InizializzaScambiatore(0, fTipoFascio.FF, g1)
        s1.Descrizione = "TT 1b"
        ' Saving under an existing GUID returns that GUID and updates the row in place.
        Assert.Equal(g1, d.SalvaScambiatore(0, fTipoFascio.FF, s1))
        Assert.Equal("TT 1b|TT 2", Testi(d.CaricaListaScambiatori(0, fTipoFascio.FF, guidSerie)))
        d.MoveDown_Scambiatore(0, fTipoFascio.FF, g1)
        ' The second move finds the exchanger already last and changes nothing.
        d.MoveDown_Scambiatore(0, fTipoFascio.FF, g1)
        Assert.Equal("TT 2|TT 1b", Testi(d.CaricaListaScambiatori(0, fTipoFascio.FF, guidSerie)))
        d.MoveUp_Scambiatore(0, fTipoFascio.FF, g1)
        Assert.Equal("TT 1b|TT 2", Testi(d.CaricaListaScambiatori(0, fTipoFascio.FF, guidSerie)))
        ' The row is found by its GUID even with the kind given as nessuno.
        Assert.True(d.EliminaScambiatore(0, fTipoFascio.nessuno, g2))
        Assert.Equal("TT 1b", Testi(d.CaricaListaScambiatori(0, fTipoFascio.FF, guidSerie)))

        ' Unknown GUIDs and kinds without a table.
        Assert.Null(d.InizializzaScambiatore(0, fTipoFascio.FF, "X"))
        ' etfAltro has no table, so loading and saving give Nothing; so do unknown GUIDs.
        Assert.Null(d.InizializzaScambiatore(-1, fTipoFascio.FF, "X"))
        Assert.Null(d.InizializzaScambiatore(0, fTipoFascio.etfAltro, g1))
        Assert.Null(d.SalvaScambiatore(0, fTipoFascio.etfAltro, s1))
        Assert.Null(d.CaricaListaScambiatori(-1, fTipoFascio.FF, "X"))
    End Sub

    <Fact>
    Public Sub R3_Connessioni()
        Dim files = Database(2)
        Dim d As IDriverFasciTubieriTT = New CDriverFasciTubieriTT
        For Each c In {New CConnessione With {.Descrizione = "DN25", .GUID = "C1", .OrderID = 1, .PressioneID = 2},
                       New CConnessione With {.Descrizione = "DN40", .GUID = "C2", .OrderID = 2}}
            c.DiametroEsterno.ValD("mm") = 33.7
            ' The given GUID is kept and returned.
            Assert.Equal(c.GUID, d.SalvaConnessione(0, c))
        Next
        Dim c3 As New CConnessione With {.Descrizione = "DN50", .GUID = "C3", .OrderID = 1, .PressioneID = 3}
        c3.DiametroInterno.ValD("mm") = 53
        d.SalvaConnessione(1, c3)
        c3.Descrizione = "DN50 PN16"
        ' A second save of the same GUID updates the row: the list shows "DN50 PN16" once.
        Assert.Equal("C3", d.SalvaConnessione(1, c3))
        ' Index -1 lists database 0 first and then database 1.
        Assert.Equal("DN25=1/C1|DN40=2/C2|DN50 PN16=1/C3", Voci(d.CaricaListaConnessioni(-1)))

        Dim r = d.InizializzaConnessione(-1, "C3")
        ' C3 is the first connection in database 1, so its IDConnessione is 1.
        Assert.Equal({53, 3, 1}, {r.DiametroInterno.ValD("mm"), r.PressioneID, r.IDConnessione})
        Esegui(files(0), "UPDATE Tbl_Connections SET PressureID = NULL WHERE ConnectionUID = 'C1'")
        ' A NULL PressureID reads back as 0.
        Assert.Equal({33.7, 0}, {d.InizializzaConnessione(0, "C1").DiametroEsterno.ValD("mm"), d.InizializzaConnessione(0, "C1").PressioneID})

        Assert.True(d.EliminaConnessione(0, "C2"))
        Assert.Null(d.InizializzaConnessione(-1, "C2"))
        ' C3 lives only in database 1, so looking it up in database 0 alone gives Nothing.
        Assert.Null(d.InizializzaConnessione(0, "C3"))
        Assert.Null(d.CaricaListaConnessioni(2))
    End Sub

    <Fact>
    Public Sub R4_Piastre()
        Dim files = Database(1)
        Dim d As IDriverFasciTubieriTT = New CDriverFasciTubieriTT
        Dim g As New List(Of String)
        For Each p In {New CPiastraTubiera With {.Descrizione = "A", .TipoPiastra = 1, .NumeroTotaleTubi = 19, .Tracciatura = "T"},
                       New CPiastraTubiera With {.Descrizione = "B", .TipoPiastra = 1},
                       New CPiastraTubiera With {.Descrizione = "C", .TipoPiastra = 2}}
            p.DiametroCircPiuEsterna.ValD("mm") = 120.5
            g.Add(d.SalvaPiastra(0, p))
        Next
        ' Only type 1 plates are listed, in save order.
        Assert.Equal("A=-1/" & g(0) & "|B=-1/" & g(1), Voci(d.CaricaListaPiastre(0, 1)))
        d.MoveUp(0, g(1))
        ' The second move finds B already at the top and changes nothing.
        d.MoveUp(0, g(1))
        Assert.Equal("B|A", Testi(d.CaricaListaPiastre(-1, 1)))
        d.MoveDown(0, g(1))
        Assert.Equal("A|B", Testi(d.CaricaListaPiastre(0, 1)))

        Dim r = d.InizializzaPiastra(-1, g(0))
        Assert.Equal({"A", "T", g(0)}, {r.Descrizione, r.Tracciatura, r.GUID})
        Assert.Equal({120.5, 19, 1, 1}, {r.DiametroCircPiuEsterna.ValD("mm"), r.NumeroTotaleTubi, r.TipoPiastra, r.OrderID})
        ' Saved again with another type, the plate moves to the end of that type.
        r.TipoPiastra = 2
        ' The OrderID of 9 is not kept; the plate is placed after C at the end of type 2.
        r.OrderID = 9
        Assert.Equal(g(0), d.SalvaPiastra(0, r))
        Assert.Equal("C|A", Testi(d.CaricaListaPiastre(0, 2)))
        ' B, left alone in type 1, is renumbered to OrderID 1.
        Assert.Equal(1L, Esegui(files(0), "SELECT OrderID FROM Tbl_Plates WHERE PlateGUID = '" & g(1) & "'"))

        Assert.True(d.EliminaPiastra(0, g(2)))
        Assert.Equal("A", Testi(d.CaricaListaPiastre(0, 2)))
        ' Deleting C renumbers A to OrderID 1 within type 2.
        Assert.Equal(1L, Esegui(files(0), "SELECT OrderID FROM Tbl_Plates WHERE PlateGUID = '" & g(0) & "'"))
        Assert.Null(d.InizializzaPiastra(-1, g(2)))
        Assert.Null(d.CaricaListaPiastre(1, 1))
    End Sub

    <Fact>
    Public Sub R5_PressioniECataloghi()
        Dim files = Database(1)
        ' The catalogue rows are inserted out of order; each list comes back sorted on its own
        ' column.
        For Each istruzione As String In {
            "INSERT INTO Tbl_ConnectionsPressure VALUES (1, 'PN10', 500, 2), (2, 'PN16', 501, 1)",
            "INSERT INTO Tbl_PlateTypes VALUES ('Fissa', 600, 1, 2), ('Flottante', 601, 2, 1)",
            "INSERT INTO Tbl_TipologieScambiatori VALUES ('Fluido-fluido', 700, 1, 1), ('Evaporatore', 701, 2, 2)",
            "INSERT INTO Tbl_PlateConfig VALUES ('Normale', 800, 1, 2), ('Doppia', 801, 2, 1)",
            "INSERT INTO Tbl_PlateModes VALUES ('Singola', 0, 1), ('Classica', 1, 2)",
            "INSERT INTO Tbl_Tubi_Modalita VALUES ('Liscio', 900, 1, -1, 0, -1, 0, 0, 0), ('Corrugato', 901, 2, 0, -1, -1, 0, 0, -1)",
            "ALTER TABLE Tbl_Profiles ADD COLUMN TubesLength DOUBLE",
            "INSERT INTO Tbl_Profiles VALUES (1, 3000), (2, 2500.5)",
            "INSERT INTO Tbl_Plates (IdPiastra, IdTipoPiastra, OrderID) VALUES (1, 1, 1)"}
            Esegui(files(0), istruzione)
        Next
        Dim d As IDriverFasciTubieriTT = New CDriverFasciTubieriTT
        Assert.Equal("PN16=501/2|PN10=500/1", Voci(d.CaricaListaPressioni(0)))
        ' An unknown name gives -1, while an unregistered database gives 0.
        Assert.Equal({1, -1, 0}, {d.GetIDPressione(0, "PN10"), d.GetIDPressione(0, "PN99"), d.GetIDPressione(1, "PN10")})
        ' An unknown ID gives "" and an unregistered database gives Nothing.
        Assert.Equal({"PN16", "", Nothing}, {d.GetPressioneByID(0, 2), d.GetPressioneByID(0, 9), d.GetPressioneByID(1, 2)})

        Assert.Equal("Flottante=601/2|Fissa=600/1", Voci(d.CaricaListaTipiPiastre(0)))
        Assert.Equal("Fluido-fluido=700/1|Evaporatore=701/2", Voci(d.CaricaListaTipiScambiatori(0)))
        Assert.Equal("Doppia=801/2|Normale=800/1", Voci(d.CaricaListaConfigPiastre(0)))
        Assert.Equal("Singola=0/0|Classica=1/1", Voci(d.CaricaListaModiPiastre(0)))
        ' Each kind has a -1 or 0 flag column per tube type: FF finds only Liscio, VI both, VE
        ' only Corrugato, and nessuno gets Nothing.
        Assert.Equal("Liscio=900/1", Voci(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.FF)))
        Assert.Equal("Liscio|Corrugato", Testi(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.VI)))
        Assert.Equal("Corrugato", Testi(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.VE)))
        Assert.Null(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.nessuno))
        ' As with the other driver, each column of the matching profile row becomes one item named
        ' after its column, so the added TubesLength appears.
        Assert.Equal("2=-1/IdProfilo|2500,5=-1/TubesLength", Voci(d.CaricaDatiProfilo(0, fTipoFascio.EV)))
        Assert.Null(d.CaricaDatiProfilo(0, fTipoFascio.CI))
        Assert.Null(d.CaricaListaTipiPiastre(1))

        ' A plate row without a GUID gets one; a database that is not registered is not checked.
        Assert.True(d.ControllaDatabase(0))
        ' The plate row inserted without a GUID now has a 36-character one.
        Assert.Equal(36L, Esegui(files(0), "SELECT LENGTH(PlateGUID) FROM Tbl_Plates"))
        ' No exchanger rows exist, so no series GUID has been filled in.
        Assert.Equal(0L, Esegui(files(0), "SELECT COUNT(SerieGUID) FROM Tbl_Exch_cond_steam_est"))
        Assert.False(d.ControllaDatabase(1))
    End Sub

End Class
