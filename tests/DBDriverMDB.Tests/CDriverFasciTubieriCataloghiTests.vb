Imports System.IO
Imports Common
Imports Common.Tipi
Imports DBDriverMDB
Imports Xunit

' The shell-and-tube driver's catalogues, TEMA designations, options and checks, on the databases of
' CDriverFasciTubieriTests.Prepara.
Public Class CDriverFasciTubieriCataloghiTests

    <Fact>
    Public Sub S4_CataloghiEProfilo()
        Dim d As CDriverFasciTubieri = Nothing
        ' Prepara fills d by reference and returns the database files; files(0) is database 0.
        Dim files = CDriverFasciTubieriTests.Prepara(d)
        ' The catalogue rows are inserted out of order; the driver sorts each list on a column of
        ' its own (the fourth for exchanger and plate types, the last for plate configurations,
        ' the third for plate modes).
        For Each istruzione As String In {
            "INSERT INTO Tbl_TipologieScambiatori VALUES ('Evaporatore', 102, 2, 2), ('Fluido-fluido', 101, 1, 1)",
            "INSERT INTO Tbl_PlateTypes VALUES ('Piastra EV', 202, 2, 1), ('Piastra FF', 201, 1, 2)",
            "INSERT INTO Tbl_PlateConfig VALUES ('Una fila', 301, 2, 1, 2, 2), ('Più file', 302, 1, 2, 8, 1)",
            "INSERT INTO Tbl_PlateModes VALUES ('Calcolo', 5, 2), ('Singola', 0, 1)",
            "INSERT INTO Tbl_Tubi_Modalita VALUES ('Lisci', 401, 1, -1, -1, -1, 0, 0, 0), ('Alettati', 402, 2, 0, -1, 0, -1, 0, 0)",
            "ALTER TABLE Tbl_Profiles ADD COLUMN VelocitaMax DOUBLE",
            "INSERT INTO Tbl_Profiles VALUES (2, 0, 2.5), (2, -1, 3), (1, -1, 1.5)"}
            Esegui(files(0), istruzione)
        Next

        Assert.Equal("Fluido-fluido=101/1|Evaporatore=102/2", Voci(d.CaricaListaTipiScambiatori(0)))
        Assert.Equal("Piastra EV=202/2|Piastra FF=201/1", Voci(d.CaricaListaTipiPiastre(0)))
        Assert.Equal("Piastra EV=202/2", Voci(d.CaricaListaTipiPiastre(0, fTipoFascio.EV)))
        ' A filter of -1 returns every configuration; 8 keeps only the row that has 8 in its fifth
        ' column.
        Assert.Equal("Più file=302/1|Una fila=301/2", Voci(d.CaricaListaConfigPiastre(0, -1)))
        Assert.Equal("Più file=302/1", Voci(d.CaricaListaConfigPiastre(0, 8)))
        ' Both halves of each entry come from the same second column (0/0, 5/5).
        Assert.Equal("Singola=0/0|Calcolo=5/5", Voci(d.CaricaListaModiPiastre(0)))
        ' Each tube type has a -1 or 0 flag column per bundle kind; EV finds both types, CD only
        ' Lisci.
        Assert.Equal("Lisci=401/1|Alettati=402/2", Voci(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.EV)))
        Assert.Equal("Lisci=401/1", Voci(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.CD)))
        ' VI gets Nothing rather than an empty list.
        Assert.Null(d.CaricaListaTipologieTubiDisponibili(0, fTipoFascio.VI))

        ' Each column of the matching profile row becomes one item named after its column, so the
        ' VelocitaMax column added above shows up; of the two rows with IdProfilo 2, the one with
        ' IdModo 0 is returned.
        Assert.Equal("2=-1/IdProfilo|0=-1/IdModo|2,5=-1/VelocitaMax", Voci(d.CaricaDatiProfilo(0, fTipoFascio.EV)))
        Assert.Equal("1=-1/IdProfilo|-1=-1/IdModo|1,5=-1/VelocitaMax", Voci(d.CaricaDatiProfilo(0, fTipoFascio.FF, 0)))
        ' No profile row matches CE, so the result is Nothing.
        Assert.Null(d.CaricaDatiProfilo(0, fTipoFascio.CE))
        ' Database 1 is registered but its table is empty, so the list is empty rather than
        ' Nothing; database 2 below is not registered and gives Nothing.
        Assert.Equal(0, d.CaricaListaTipiScambiatori(1).Count)

        Assert.Null(d.CaricaListaTipiScambiatori(2))
        Assert.Null(d.CaricaListaModiPiastre(2))
        Assert.Null(d.CaricaDatiProfilo(2, fTipoFascio.EV))
    End Sub

    <Fact>
    Public Sub S5_DesignazioniTEMA()
        Dim d As CDriverFasciTubieri = Nothing
        Dim files = CDriverFasciTubieriTests.Prepara(d)
        ' The C row is written to database 1 only.
        Esegui(files(0), "INSERT INTO Tbl_TEMA_Designation VALUES (1, 'B', 'Bonnet', 501, 'b.dwg', 2), (1, 'A', 'Channel', 502, 'a.dwg', 1), (2, 'E', 'One pass shell', 503, 'e.dwg', 1)")
        Esegui(files(1), "INSERT INTO Tbl_TEMA_Designation VALUES (1, 'C', 'Altro', 504, 'c.dwg', 1)")

        ' Only group 1 is listed, sorted on the last column, so A comes before B.
        Assert.Equal("Channel=502/A|Bonnet=501/B", Voci(d.CaricaListaElementiTEMA(1)))
        Assert.Equal(0, d.CaricaListaElementiTEMA(3).Count)
        ' The letter is matched without regard to case ("b" finds b.dwg). C, present only in
        ' database 1, gives "", and so does E looked up under group 1.
        Assert.Equal({"b.dwg", "e.dwg", "", ""}, {d.GetTEMAElement_Filename(1, "b"), d.GetTEMAElement_Filename(2, "E"), d.GetTEMAElement_Filename(1, "C"), d.GetTEMAElement_Filename(1, "E")})
    End Sub

    <Fact>
    Public Sub S6_OpzioniERicercaDelDatabase()
        Dim d As CDriverFasciTubieri = Nothing
        Dim files = CDriverFasciTubieriTests.Prepara(d)
        d.setOpzione("Lingua", "IT")
        ' This overwrites the "Lingua" option instead of adding a row, since names match without
        ' regard to case; the value is stored trimmed, so " EN " reads back as "EN".
        d.setOpzione("lingua", " EN ")
        d.setOpzione("Unita'", "SI")
        Assert.Equal({"EN", "SI", "nessuna"}, {d.GetOpzione("LINGUA", "x"), d.GetOpzione("Unita'", "x"), d.GetOpzione("Ignota", "nessuna")})
        ' Options are written to database 1 only: two rows there and none in database 0.
        Assert.Equal({2L, 0L}, {Esegui(files(1), "SELECT COUNT(*) FROM Tbl_Opzioni"), Esegui(files(0), "SELECT COUNT(*) FROM Tbl_Opzioni")})

        Dim serie = d.GetSerieGUID(1, fTipoFascio.VE, d.AggiungiSerie(1, fTipoFascio.VE, "S"))
        Dim piastra = d.SalvaPiastra(1, CDriverFasciTubieriTests.NuovaPiastra("P", 1, 2))
        Dim scambiatore = d.SalvaScambiatore(0, fTipoFascio.CE, New CFascioTubiero With {.Descrizione = "CE", .PiastraTubiera = New CPiastraTubiera, .Tubo = Nothing})
        ' The result is the index of the database holding the GUID. For an exchanger the kind
        ' takes part in the search: CE finds it in 0, while EV or no kind gives -1, as does an
        ' unknown GUID.
        Assert.Equal({1, 1, 0, -1, -1, -1}, {d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoSerie, serie),
            d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoPiastra, piastra), d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoScambiatore, scambiatore, fTipoFascio.CE),
            d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoScambiatore, scambiatore, fTipoFascio.EV), d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoScambiatore, scambiatore),
            d.GetIndexDB_ByGUID(CDriverFasciTubieri.eTipoOggetto.etoPiastra, "ignota")})
        ' Index 2 is not registered, so the check fails.
        Assert.False(d.ControllaDatabase(2))
    End Sub

    ''' <summary>
    ''' An older database: ControllaDatabase gives its rows GUIDs and adds the newer columns with their
    ''' defaults. Without database 1 the options give their defaults.
    ''' </summary>
    <Fact>
    Public Sub S6_ControllaDatabaseCompletaUnDatabaseVecchio()
        Dim g = Gestore()
        Dim file = CreaDatabase("ScambiatoreCalore", Path.Combine(g.CartellaProgramma, "ScambiatoreCalore.mdb"))
        ' The rows are inserted without GUIDs and without the newer columns' values.
        Esegui(file, "INSERT INTO Tbl_Series (IdSerie, IdTipoScambiatore, Serie, OrderID) VALUES (1, 7, 'A', 1), (2, 7, 'B', 2)")
        Esegui(file, "INSERT INTO Tbl_Plates (IdPiastra, IdTipoPiastra, Descrizione, OrderID) VALUES (1, 1, 'P', 1)")
        Esegui(file, "INSERT INTO Tbl_Exch_Cond_Steam_est (ExchangerID, Description, IdSerie, OrderID) VALUES (1, 'VE', 1, 1)")
        Registra(CategorieDiDatabase.ScambiatoreCalore, "ScambiatoreCalore.mdb")
        g.ConnettiDatabaseTutti()
        Dim d As New CDriverFasciTubieri(New CDriverConnessioni)

        Assert.True(d.ControllaDatabase(0))
        ' A second check on the same database succeeds too.
        Assert.True(d.ControllaDatabase(0))
        ' Both series get distinct 36-character GUIDs, and the single plate and exchanger get one
        ' each.
        Assert.Equal("2|1|1", String.Join("|", Esegui(file, "SELECT COUNT(DISTINCT SerieGUID) FROM Tbl_Series WHERE length(SerieGUID) = 36"),
            Esegui(file, "SELECT COUNT(*) FROM Tbl_Plates WHERE length(PlateGUID) = 36"), Esegui(file, "SELECT COUNT(*) FROM Tbl_Exch_Cond_Steam_est WHERE length(ExchangerUID) = 36")))
        ' The expected defaults, in column order, are 30, 0.0, 40, 0 and 5, with both nullable
        ' columns left NULL.
        Assert.Equal("30|0.0|40|0|5||", Esegui(file, "SELECT p.Plate_Thickness || '|' || p.AltezzaNeutra_Inferiore || '|' || e.Delta_LastBaffle_Connection || '|' || e.Mani_Pos || '|' || e.IdModoPiastra || '|' || " &
            "ifnull(e.FrontEnd_TEMA, '') || '|' || ifnull(e.TubeMatDefaultGUID, '') FROM Tbl_Plates p, Tbl_Exch_Cond_Steam_est e"))
        ' An index of -1 searches every database; the GUID of series 2 leads back to the name "B".
        Assert.Equal("B", d.GetNomeSerieByGuid(-1, fTipoFascio.VE, d.GetSerieGUID(0, fTipoFascio.VE, 2)))
        Assert.Equal("x", d.GetOpzione("Lingua", "x"))
        d.setOpzione("Lingua", "IT")
        ' With no database 1, setOpzione writes nothing, not even to database 0.
        Assert.Equal(0L, Esegui(file, "SELECT COUNT(*) FROM Tbl_Opzioni"))
    End Sub

End Class
