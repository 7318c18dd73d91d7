Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Two plate databases (ids 0 and 1: angles in 0, options in 1) and a connections database,
''' registered, connected and checked as the host does.
''' </summary>
Friend Module PiastreTest

    ''' <summary>
    ''' ByRef hands the paths back: indexes 0 and 1 are plate files, 2 the connections file.
    ''' </summary>
    Function Prepara(ByRef file() As String) As CDriverPiastre
        Dim g = Gestore()
        file = {Path.Combine(g.CartellaProgramma, "Piastre.mdb"), Path.Combine(g.CartellaProgramma, "Piastre_1.mdb"), Path.Combine(g.CartellaProgramma, "Connessioni.mdb")}
        CreaDatabase("Piastre", file(0))
        CreaDatabase("Piastre", file(1))
        CreaDatabase("Connessioni", file(2))
        Registra(Tipi.CategorieDiDatabase.Piastre, "Piastre.mdb")
        Registra(Tipi.CategorieDiDatabase.Piastre, "Piastre_1.mdb")
        Registra(Tipi.CategorieDiDatabase.Connessioni, "Connessioni.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverPiastre
        ' Both plate databases and the connections database are checked before the driver is
        ' returned; tests read connections through CDriverConnessioni.
        Assert.True(driver.ControllaDatabase(0))
        Assert.True(driver.ControllaDatabase(1))
        Assert.True(New CDriverConnessioni().ControllaDatabase(0))
        Return driver
    End Function


End Module

Public Class CDriverPiastreTests

    <Fact>
    Public Sub ControllaDatabaseCreaTabelleEColonneEGestisceLeOpzioni()
        Dim g = Gestore()
        Dim file0 = CreaDatabase("Piastre", Path.Combine(g.CartellaProgramma, "Piastre.mdb"))
        Dim file1 = CreaDatabase("Piastre", Path.Combine(g.CartellaProgramma, "Piastre_1.mdb"))
        Esegui(file0, "INSERT INTO Tbl_GeometriePiastra (IdGeometriaPiastra, Codice) VALUES (1, 'P1'), (2, 'P2')")
        Registra(Tipi.CategorieDiDatabase.Piastre, "Piastre.mdb")
        Registra(Tipi.CategorieDiDatabase.Piastre, "Piastre_1.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverPiastre

        ' No Tbl_Opzioni yet: the default comes back.
        Assert.Equal("NO", driver.GetOpzione("FILTRO", "NO"))

        ' Checking database 0 a second time succeeds again; index 2 has nothing registered and
        ' fails.
        Assert.True(driver.ControllaDatabase(0))
        Assert.True(driver.ControllaDatabase(1))
        Assert.True(driver.ControllaDatabase(0))
        Assert.False(driver.ControllaDatabase(2))
        ' Both existing geometries got distinct 36-character GUIDs.
        Assert.Equal(2L, Esegui(file0, "SELECT COUNT(DISTINCT PlateGeometryGUID) FROM Tbl_GeometriePiastra WHERE length(PlateGeometryGUID) = 36"))
        ' Only database 0 gets the angle table, seeded with 30, 45 and 60.
        Assert.Equal("30|45|60", Esegui(file0, "SELECT group_concat(CAST(ANGLE AS INT), '|') FROM Tbl_Angle_Coeff"))
        Assert.Equal(0L, Esegui(file1, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Tbl_Angle_Coeff'"))
        ' The check does not create Tbl_Opzioni; it appears in database 1 once setOpzione writes.
        Assert.Equal(0L, Esegui(file0, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Tbl_Opzioni'"))
        For Each f In {file0, file1}
            Assert.Equal(3L, Esegui(f, "SELECT COUNT(*) FROM sqlite_master WHERE name IN ('Tbl_Pressioni_Limiti', 'Tbl_Pressioni_Piastre', 'Tbl_GeometriePiastra_Serie')"))
            ' cid counts from 0, so 35 columns at cid 28 or above means 63 columns in all.
            Assert.Equal(35L, Esegui(f, "SELECT COUNT(*) FROM pragma_table_info('Tbl_GeometriePiastra') WHERE cid >= 28"))
        Next
        ' In SQLite || with NULL gives NULL, so the leading | shows SERIE_GUID was set to an empty
        ' string on old rows, with Sistema_Nuovo 0 and both new measures 0.0.
        Assert.Equal("|0|0.0|0.0", Esegui(file0, "SELECT SERIE_GUID || '|' || Sistema_Nuovo || '|' || Zl_2 || '|' || Volume_Fluido FROM Tbl_GeometriePiastra WHERE IdGeometriaPiastra = 1"))

        ' Keys and values are trimmed and keys compared without case: filtro overwrites FILTRO, so
        ' 2 rows are stored, and NO with a trailing space reads back as NO.
        driver.setOpzione("FILTRO", "SI")
        driver.setOpzione(" Lingua ", " IT ")
        driver.setOpzione("filtro", "NO ")
        Assert.Equal("NO", driver.GetOpzione("FILTRO", "SI"))
        Assert.Equal("IT", driver.GetOpzione("LINGUA", ""))
        ' A missing key returns the given default.
        Assert.Equal("?", driver.GetOpzione("MANCA", "?"))
        Assert.Equal(2L, Esegui(file1, "SELECT COUNT(*) FROM Tbl_Opzioni"))
    End Sub

    <Fact>
    Public Sub CoefficientiDellAngoloStandardEsattiInterpolatiEAiBordi()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' With 30, 45 and 60 seeded, adding 50 makes 4 rows; saving 60 again replaces its values
        ' instead of adding a row.
        driver.Salva_Dati_Angolo_STD(50, 1, 2, 3, 4, 5, 6, 7, 8, 100)
        driver.Salva_Dati_Angolo_STD(60, 0.2, 0.7, 0.3, 0.5, 0.8, 0.2, 3, 0.5, 200)
        Assert.Equal(4L, Esegui(file(0), "SELECT COUNT(*) FROM Tbl_Angle_Coeff"))

        ' 44.6 falls between seeded rows, and the array comparison is exact, with no tolerance.
        Dim c = driver.GetCoeffAngolo(44.6)
        Assert.Equal({0.3, 0.663, 0.4, 0.598, 1.441, 0.206, 18.29, 0.652, 100}, {c.CHt, c.Yt, c.CHl, c.Yl, c.KPt, c.Zt, c.KPl, c.Zl, c.Re})
        ' Between 50 and 60 each coefficient lies on the line through the two rows.
        c = driver.GetCoeffAngolo(55)
        ' At 55, halfway between 50 and 60: CHt (1 + 0.2) / 2 = 0.6, Yl (4 + 0.5) / 2 = 2.25, Re
        ' (100 + 200) / 2 = 150.
        Assert.Equal(0.6, c.CHt, 9)
        Assert.Equal(2.25, c.Yl, 9)
        Assert.Equal(150, c.Re, 9)
        ' Outside the stored range the nearest row's values hold.
        c = driver.GetCoeffAngolo(20)
        ' 20 is below the lowest angle, 30, so the seeded 30 row's values return; 75 returns
        ' exactly what was saved for 60 above.
        Assert.Equal({0.348, 19.4}, {c.CHt, c.KPl})
        c = driver.GetCoeffAngolo(75)
        Assert.Equal({0.2, 200}, {c.CHt, c.Re})
    End Sub

    <Fact>
    Public Sub ListeFisseDiTipologieSerieAngoliEGeometrie()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' OrderID, not IndiceEnumerato, sets the order: Fixed before Clean.
        Esegui(file(0), "INSERT INTO Tbl_Tipologie (IndiceEnumerato, Descrizione, OrderID) VALUES (3, 'Clean', 2), (1, 'Fixed', 1)")
        ' The trailing spaces in S1 are trimmed when the series list is read.
        Esegui(file(0), "INSERT INTO Tbl_GeometriePiastra_Serie (SERIE_GUID, SERIE) VALUES ('S1  ', 'Serie A')")
        Esegui(file(1), "INSERT INTO Tbl_GeometriePiastra_Serie (SERIE_GUID, SERIE) VALUES ('S2', 'Serie B')")
        ' Angles are ordered by OrderID within each database, database 0 first: 30°, 60°, then
        ' 45°.
        Esegui(file(0), "INSERT INTO Tbl_AngoliSpina (Id_Angolo, Tipo_Angolo, OrderID) VALUES (7, '60°', 2), (8, '30°', 1)")
        Esegui(file(1), "INSERT INTO Tbl_AngoliSpina (Id_Angolo, Tipo_Angolo, OrderID) VALUES (9, '45°', 1)")
        Const Geometrie As String = "INSERT INTO Tbl_GeometriePiastra (IdGeometriaPiastra, PlateGeometryGUID, Codice, Descrizione, OrderID, Abilitata_FF, Abilitata_CN, SERIE_GUID, LivelloAttivazioneMinSel) VALUES "
        ' G1 is enabled for FF only, G2 for both, G3 for CN only; activation levels are 0, 5 and
        ' 2, and G2 has no series.
        Esegui(file(0), Geometrie & "(1, 'G1', 'P1', 'Piastra 1', 2, -1, 0, 'S1', 0), (2, 'G2', 'P2', 'Piastra 2', 1, -1, -1, '', 5), (3, 'G3', 'P3', 'Piastra 3', 3, 0, -1, 'S1', 2)")
        Esegui(file(1), Geometrie & "(1, 'G4', 'P4', 'Piastra 4', 1, -1, 0, 'S2', 1)")

        ' This list takes no index and its entries were inserted nowhere, so it does not come from
        ' the tables filled here.
        Assert.Equal("Single=2/2|Mixed=1/1", Voci(driver.CaricaListaTipologieGeo()))
        Assert.Equal("Fixed=1/1|Clean=3/3", Voci(driver.CaricaListaTipiGeometrie(0)))
        Assert.Equal("Serie A=-1/S1|Serie B=-1/S2", Voci(driver.CaricaListaSERIE()))
        Assert.Equal("30°=8/8|60°=7/7|45°=9/9", Voci(driver.CaricaListaAngoli(-1)))
        Assert.Equal("60°", driver.GetValoreAngolo(0, 7))
        ' Angle 9 is only in database 1, so database 0 gives an empty string.
        Assert.Equal("", driver.GetValoreAngolo(0, 9))

        ' Database 0 by OrderID (P2 1, P1 2, P3 3), then database 1.
        Assert.Equal("Piastra 2=2/G2|Piastra 1=1/G1|Piastra 3=3/G3|Piastra 4=1/G4", Voci(driver.CaricaListaGeometrie(-1)))
        ' Fixed follows Abilitata_FF and drops P3; Clean follows Abilitata_CN, so with series S1
        ' only P3 remains.
        Assert.Equal("Piastra 2=2/G2|Piastra 1=1/G1|Piastra 4=1/G4", Voci(driver.CaricaListaGeometrie(-1, Tipi.pTipoPiastre.Fixed)))
        Assert.Equal("Piastra 3=3/G3", Voci(driver.CaricaListaGeometrie(0, Tipi.pTipoPiastre.Clean, "S1")))
        ' Type 0 filters nothing, and s1 matches S1 regardless of case, dropping P2, which has no
        ' series.
        Assert.Equal("Piastra 1=1/G1|Piastra 3=3/G3", Voci(driver.CaricaListaGeometrie(0, 0, "s1")))
        ' Level 2 keeps geometries whose LivelloAttivazioneMinSel is at most 2: P1 (0), P3 (2) and
        ' P4 (1), not P2 (5).
        Assert.Equal("Piastra 1=1/G1|Piastra 3=3/G3|Piastra 4=1/G4", Voci(driver.CaricaListaGeometrie_ByProfilo(-1, 2)))
        ' GUID lookup ignores case and returns the database index.
        Assert.Equal(1, driver.GetIndexDB_GeometriaPiastra("g4"))
        Assert.Equal("P3", driver.GetCodicePiastraByID(0, 3))

        ' An unknown GUID or id, and a database that is not registered.
        Assert.Equal(-1, driver.GetIndexDB_GeometriaPiastra("G9"))
        Assert.Null(driver.GetCodicePiastraByID(0, 9))
        Assert.Null(driver.CaricaListaGeometrie(2))
        Assert.Null(driver.CaricaListaSERIE(2))
        Assert.Null(driver.CaricaListaAngoli(2))
        Assert.Null(driver.CaricaListaTipiGeometrie(2))
        Assert.Null(driver.GetValoreAngolo(2, 7))
    End Sub

    <Fact>
    Public Sub SalvaCaricaOrdinaEdEliminaLeGeometrie()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Esegui(file(2), "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, ConnectionUID, DiamEsterno, DiamInterno, OrderID) VALUES (1, 'DN 50', 'C-50', 60.3, 54.5, 1), (2, 'DN 65', 'C-65', 76.1, 70.3, 2)")
        Dim connessioni As New CDriverConnessioni
        ' The preset GUID matches no row, so saving inserts and replaces it with a fresh
        ' 36-character GUID.
        Dim p As New CGeometriaPiastra With {.GUID = "NON-SALVATA", .Codice = "P1", .Descrizione = "Piastra 1", .GUID_SERIE = "S1", .StepListaPiastre = "10;20",
            .NumeroMininoPiastre = 5, .NumeroMassimoPiastre = 99, .Sistema_Nuovo = True, .Angolo_1 = 30, .Angolo_2 = 55, .Saldobrasata = True, .CodiceWR = "WR1", .LivelloAttivazioneMinSelezione = 1}
        p.SuperficieDiScambio.ValD("m²") = 0.12
        p.QuotaSerraggio.ValD("mm") = 3.5
        p.Abilitata(Tipi.pTipoPiastre.Clean) = True
        p.Fattore_Scambio_Regime_Turbolento(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Secondario) = 1.5
        p.Fattore_Attrito_Regime_Laminare(Tipi.pTipoPiastre.Clean, Tipi.iCircuito.Primario) = 0.8
        p.Connessione_Ingresso(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Primario) = connessioni.InizializzaConnessione(0, "C-50")
        p.Connessione_Uscita(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Secondario) = connessioni.InizializzaConnessione(0, "C-65")
        Dim guid As String = driver.SalvaGeometria(0, p)
        Dim q As New CGeometriaPiastra With {.Codice = "P2", .Descrizione = "Piastra 2"}
        driver.SalvaGeometria(0, q)
        Assert.Equal(36, guid.Length)
        Assert.Equal(guid, p.GUID)
        ' Each geometry saved writes 8 factor rows and 4 connection rows, even q with nothing set:
        ' 2 × 8 = 16 and 2 × 4 = 8.
        Assert.Equal("16|8", Esegui(file(0), "SELECT (SELECT COUNT(*) FROM Tbl_Fattori) || '|' || (SELECT COUNT(*) FROM Tbl_Connessioni_Piastre)"))

        ' A lower-case GUID is found searching all databases.
        Dim l = driver.InizializzaGeometria(-1, guid.ToLower(), connessioni)
        ' The first geometry saved gets id 1 and OrderID 1.
        Assert.Equal("P1|Piastra 1|S1|10;20|1|1|5|99|WR1|1", String.Join("|", l.Codice, l.Descrizione, l.GUID_SERIE, l.StepListaPiastre, l.IdGeometria, l.OrderID, l.NumeroMininoPiastre, l.NumeroMassimoPiastre, l.CodiceWR, l.LivelloAttivazioneMinSelezione))
        ' SuperficieDiScambioP2 reads 0.12 although only SuperficieDiScambio was set.
        Assert.Equal({0.12, 0.12, 3.5}, {l.SuperficieDiScambio.ValD("m²"), l.SuperficieDiScambioP2.ValD("m²"), l.QuotaSerraggio.ValD("mm")})
        Assert.Equal({True, False, True}, {l.Abilitata(Tipi.pTipoPiastre.Clean), l.Abilitata(Tipi.pTipoPiastre.Fixed), l.Saldobrasata})
        ' A factor never set reads 0.
        Assert.Equal({1.5, 0.8, 0}, {l.Fattore_Scambio_Regime_Turbolento(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Secondario), l.Fattore_Attrito_Regime_Laminare(Tipi.pTipoPiastre.Clean, Tipi.iCircuito.Primario), l.Fattore_Scambio_Regime_Laminare(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Secondario)})
        ' With True the inlet description is the connection GUID; a type with no connection gives
        ' an empty string.
        Assert.Equal("C-50|C-65|", l.GetDescConnessioneIn(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Primario, True) & "|" & l.Connessione_Uscita(Tipi.pTipoPiastre.Fixed, Tipi.iCircuito.Secondario).GUID & "|" & l.GetDescConnessioneIn(Tipi.pTipoPiastre.Expl, Tipi.iCircuito.Primario, True))
        ' Without custom coefficients both angles take the standard table's: 30 as stored, 55 interpolated.
        Assert.Equal(0.348, l.C_A1.CHt)
        ' Compared to 9 decimals because the value comes from interpolation.
        Assert.Equal(0.172, l.C_A2.CHt, 9)

        ' Saved again with custom coefficients: the same row, with the coefficients stored.
        l.Descrizione = "Piastra 1 bis"
        l.Coef_CUSTOM = True
        l.C_A1.CHt = 9
        ' Saving the loaded geometry updates its own row and keeps the GUID.
        Assert.Equal(guid, driver.SalvaGeometria(0, l))
        l = driver.InizializzaGeometria(0, guid, connessioni)
        ' The custom CHt 9 is read back, and C_A2 keeps the interpolated value, printed with a
        ' decimal comma.
        Assert.Equal("Piastra 1 bis|9|0,172", l.Descrizione & "|" & l.C_A1.CHt & "|" & Math.Round(l.C_A2.CHt, 9))
        ' Still 2 geometries, 16 factors and 8 connections: resaving replaces rows rather than
        ' appending.
        Assert.Equal("2|16|8", Esegui(file(0), "SELECT (SELECT COUNT(*) FROM Tbl_GeometriePiastra) || '|' || (SELECT COUNT(*) FROM Tbl_Fattori) || '|' || (SELECT COUNT(*) FROM Tbl_Connessioni_Piastre)"))

        ' MoveDown swaps the geometry with the next one in OrderID.
        driver.MoveDown(0, guid)
        Assert.Equal("P2|P1", Esegui(file(0), "SELECT group_concat(Codice, '|') FROM (SELECT Codice FROM Tbl_GeometriePiastra ORDER BY OrderID)"))
        ' A second MoveDown on the last row, then MoveUp, ends in the original order.
        driver.MoveDown(0, guid)
        driver.MoveUp(0, guid)
        Assert.Equal("P1|P2", Esegui(file(0), "SELECT group_concat(Codice, '|') FROM (SELECT Codice FROM Tbl_GeometriePiastra ORDER BY OrderID)"))

        ' q, saved second, has id 2 and code P2; it is not complete with neither row and becomes
        ' complete once both rows below are added.
        Assert.False(driver.IsGeometriaCompleta(-1, q.GUID))
        Esegui(file(0), "INSERT INTO Tbl_PP_Piastre (PlateId) VALUES (2)")
        Esegui(file(0), "INSERT INTO Tbl_PP_Telai (Codice) VALUES ('P2')")
        Assert.True(driver.IsGeometriaCompleta(-1, q.GUID))

        Assert.True(driver.EliminaGeometria(0, guid))
        ' Deleting drops the geometry's 8 factor and 4 connection rows and renumbers P2's OrderID
        ' to 1.
        Assert.Equal("P2 1|8|4", Esegui(file(0), "SELECT (SELECT Codice || ' ' || OrderID FROM Tbl_GeometriePiastra) || '|' || (SELECT COUNT(*) FROM Tbl_Fattori) || '|' || (SELECT COUNT(*) FROM Tbl_Connessioni_Piastre)"))

        ' An unknown GUID, in a given database or searched for, and a database that is not registered.
        Assert.Null(driver.InizializzaGeometria(0, guid, connessioni))
        Assert.Null(driver.InizializzaGeometria(-1, guid, connessioni))
        Assert.False(driver.IsGeometriaCompleta(-1, guid))
        ' An unregistered index gives Nothing from SalvaGeometria and False from EliminaGeometria.
        Assert.Null(driver.SalvaGeometria(2, p))
        Assert.False(driver.EliminaGeometria(2, q.GUID))
    End Sub

End Class
