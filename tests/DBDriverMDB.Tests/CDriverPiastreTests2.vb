Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverPiastreTests2

    <Fact>
    Public Sub ConnessioniDellaGeometriaECatalogoDelleConnessioni()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' C-80 has PHE 0, so it is left out of the per-geometry lists below.
        Esegui(file(2), "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, ConnectionUID, OrderID, PHE) VALUES (1, 'DN 50', 'C-50', 1, -1), (2, 'DN 65', 'C-65', 2, -1), (3, 'DN 80', 'C-80', 3, 0)")
        Esegui(file(1), "INSERT INTO Tbl_GeometriePiastra (IdGeometriaPiastra, PlateGeometryGUID) VALUES (1, 'G1')")
        ' Rows 1 and 2 are generic (-1) and row 3 is for type 1; row 1 has no secondary inlet and
        ' row 2 uses only C-80.
        Esegui(file(1), "INSERT INTO Tbl_Connessioni_Piastre (ID, GUIDGeometriaPiastra, IndiceEnumerato, ConnessioneUID_In_P, ConnessioneUID_Out_P, ConnessioneUID_In_S, ConnessioneUID_Out_S) VALUES " &
               "(1, 'G1', -1, 'C-50', 'C-65', NULL, 'C-65'), (2, 'G1', -1, 'C-80', 'C-80', 'C-80', 'C-80'), (3, 'G1', 1, 'C-65', 'C-65', 'C-65', 'C-65')")
        Dim connessioni As New CDriverConnessioni
        ' Joins each row as Text=Tag, separated by |.
        Dim Righe = Function(dt As DataTable) String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r("Text") & "=" & r("Tag")))

        ' Only the generic rows (-1) of PHE connections; an empty inlet falls back to the primary one.
        Assert.Equal("DN 65=C-65", Righe(driver.CaricaListaConnessioni_PerGeometria(-1, connessioni, "G1", Tipi.iCircuito.Primario, True)))
        ' False gives the inlet: row 1's secondary inlet is NULL, so the primary inlet C-50 is
        ' used.
        Assert.Equal("DN 50=C-50", Righe(driver.CaricaListaConnessioni_PerGeometria(1, connessioni, "G1", Tipi.iCircuito.Secondario, False)))
        ' An unknown geometry, or an index with nothing registered, gives an empty table rather
        ' than Nothing.
        Assert.Equal("", Righe(driver.CaricaListaConnessioni_PerGeometria(-1, connessioni, "G9", Tipi.iCircuito.Primario, False)))
        Assert.Equal("", Righe(driver.CaricaListaConnessioni_PerGeometria(2, connessioni, "G1", Tipi.iCircuito.Primario, False)))

        ' An existing plate connection with OrderID 2.
        Esegui(file(0), "INSERT INTO Tbl_Connessioni (IdConnessione, ConnectionUID, Descrizione, NomeConnessione, IdDescrizione, DiamEsterno, DiamInterno, OrderID) VALUES (1, 'PC-1', 'Attacco 1', 'A1', 3, 60.3, 54.5, 2)")
        Dim a As New CConnessionePiastra With {.IdDescrizione = 10, .OrderID = 1, .NomeConnessione = "G 2"}
        a.DiametroEsterno.ValD("mm") = 48.3
        a.DiametroInterno.ValD("mm") = 42.5
        ' New connections take the next IdConnessione in their database: 2 in database 0, 1 in
        ' database 1.
        Dim guidA As String = driver.SalvaConnessione(0, a)
        Dim guidB As String = driver.SalvaConnessione(1, New CConnessionePiastra With {.NomeConnessione = "G 3"})
        ' Listed by OrderID within each database, database 0 first; the new ones have no
        ' Descrizione, hence the empty text.
        Assert.Equal("=2/" & guidA & "|Attacco 1=1/PC-1|=1/" & guidB, Voci(driver.CaricaListaConnessioni(-1)))

        Dim c = driver.InizializzaConnessione(-1, guidA)
        ' The diameters print with a decimal comma under the current culture.
        Assert.Equal("2|10|1|G 2|48,3|42,5", String.Join("|", c.IDConnessione, c.IdDescrizione, c.OrderID, c.NomeConnessione, c.DiametroEsterno.ValD("mm"), c.DiametroInterno.ValD("mm")))
        c.OrderID = 3
        ' Resaving keeps the GUID and stores the new OrderID.
        Assert.Equal(guidA, driver.SalvaConnessione(0, c))
        Assert.Equal(3, driver.InizializzaConnessione(0, guidA).OrderID)
        ' Lookup of pc-1 ignores case.
        Assert.Equal("A1", driver.InizializzaConnessione(-1, "pc-1").NomeConnessione)

        ' EliminaConnessione reports True and the row is gone.
        Assert.True(driver.EliminaConnessione(0, guidA))
        Assert.Equal("Attacco 1=1/PC-1", Voci(driver.CaricaListaConnessioni(0)))

        ' An unknown GUID and a database that is not registered.
        Assert.Null(driver.InizializzaConnessione(-1, guidA))
        Assert.Null(driver.InizializzaConnessione(0, guidB))
        Assert.Null(driver.CaricaListaConnessioni(2))
        Assert.Null(driver.SalvaConnessione(2, a))
        Assert.False(driver.EliminaConnessione(2, guidB))
    End Sub

    <Fact>
    Public Sub TelaiEGuarnizioni()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Dim t10 As New CTelaioPiastre With {.Modello = "T10", .IdDescrizione = 5}
        ' SalvaTelaio returns the new GUID and writes it into t10.
        Dim g10 As String = driver.SalvaTelaio(0, t10)
        driver.SalvaTelaio(0, New CTelaioPiastre With {.Modello = "T20"})
        driver.SalvaTelaio(1, New CTelaioPiastre With {.Modello = "T30"})
        Assert.Equal(g10, t10.GUID)
        ' P1 uses T10 in three rows and T20 in one; P2 uses T20.
        Esegui(file(0), "INSERT INTO Tbl_PP_Telai (Codice, FrameType, FrameConnection1, FrameConnection2) VALUES ('P1', 'T10', 'DN50', 'DN50'), ('P1', 'T10', 'DN50', 'DN65'), ('P1', 'T10', 'DN65', 'DN65'), ('P1', 'T20', 'DN80', 'DN80'), ('P2', 'T20', 'DN50', 'DN50')")
        ' Saved frames are at level 0.
        Assert.Equal("T10=1/|T20=2/|T30=1/", Voci(driver.CaricaTelai(-1, 0)))
        ' Each frame appears once for P1 although T10 has three rows.
        Assert.Equal("T10=1/|T20=2/", Voci(driver.CaricaTelaiPiastra(-1, "P1", 0)))
        ' Levels become T10 1 and T20 2 in database 0, T30 3 in database 1.
        Esegui(file(0), "UPDATE Tbl_Telai SET LivelloAttivazione = IdTelaio")
        Esegui(file(1), "UPDATE Tbl_Telai SET LivelloAttivazione = 3")
        ' One price row belongs to T10, the other to no frame; deleting T10 removes only the
        ' first.
        Esegui(file(0), "INSERT INTO Tbl_Prezzi_Pesi_Telai (GUID_Telai) VALUES ('" & g10 & "'), ('ALTRO')")

        ' Without a level every frame is listed.
        Assert.Equal("T10=1/|T20=2/|T30=1/", Voci(driver.CaricaTelai(-1)))
        ' Level 2 drops T10 (level 1) and keeps T20 (2) and T30 (3).
        Assert.Equal("T20=2/|T30=1/", Voci(driver.CaricaTelai(-1, 2)))
        Assert.Equal("T10=1/|T20=2/", Voci(driver.CaricaTelaiPiastra(-1, "P1")))
        ' For plate P1, level 1 keeps T10 (level 1) and drops T20 (level 2).
        Assert.Equal("T10=1/", Voci(driver.CaricaTelaiPiastra(-1, "P1", 1)))
        ' Repeated connection values come back once, each with id -1.
        Assert.Equal("DN50=-1/|DN65=-1/", Voci(driver.CaricaDatiConnessioni(0, "P1", 1, 1)))
        Assert.Equal("DN65=-1/", Voci(driver.CaricaDatiConnessioni(-1, "P1", 1, 2, "DN65")))

        ' A frame read by id and saved again is the same frame.
        Dim t20 = driver.InizializzaTelaioById(0, 2)
        ' IdDescrizione was never set for T20 and reads 0.
        Assert.Equal("2|T20|0", t20.IdModello & "|" & t20.Modello & "|" & t20.IdDescrizione)
        t20.Modello = "T20 bis"
        driver.SalvaTelaio(0, t20)
        ' Resaving updated the row: still two frames, the second renamed.
        Assert.Equal("T10|T20 bis", Esegui(file(0), "SELECT group_concat(Modello, '|') FROM Tbl_Telai"))
        driver.EliminaTelaio(0, g10)
        Assert.Equal("T20 bis|ALTRO", Esegui(file(0), "SELECT (SELECT group_concat(Modello) FROM Tbl_Telai) || '|' || (SELECT group_concat(GUID_Telai) FROM Tbl_Prezzi_Pesi_Telai)"))

        Esegui(file(0), "INSERT INTO Tbl_Guarnizioni (IdGuarnizione, GUID_Guarnizione, Modello, IdDescrizione) VALUES (1, 'GU1', 'NBR', 7), (2, 'GU2', 'EPDM', 8)")
        Esegui(file(1), "INSERT INTO Tbl_Guarnizioni (IdGuarnizione, GUID_Guarnizione, Modello, IdDescrizione) VALUES (1, 'GU3', 'Viton', 9)")
        Esegui(file(0), "INSERT INTO Tbl_Prezzi_Pesi_Temp_Guarn (GUID_Guarnizione) VALUES ('GU1'), ('GU2')")
        Esegui(file(0), "INSERT INTO Tbl_TempMaxGuarnizioni (IdMateriale, Temp) VALUES (20, 140.5)")
        Assert.Equal("NBR=-1/GU1|EPDM=-1/GU2|Viton=-1/GU3", Voci(driver.CaricaGuarnizioni(-1)))
        ' GUID lookup ignores case and searches both databases.
        Dim gu = driver.InizializzaGuarnizioneByGUID(-1, "gu3")
        Assert.Equal("Viton|1|9|GU3", String.Join("|", gu.Modello, gu.IdGuarnizione, gu.IdDescrizione, gu.GUID))
        driver.EliminaGuarnizione(0, "GU1")
        ' Deleting GU1 also removes its row in Tbl_Prezzi_Pesi_Temp_Guarn.
        Assert.Equal("EPDM|GU2", Esegui(file(0), "SELECT (SELECT group_concat(Modello) FROM Tbl_Guarnizioni) || '|' || (SELECT group_concat(GUID_Guarnizione) FROM Tbl_Prezzi_Pesi_Temp_Guarn)"))
        ' The temperature is looked up by material id; a material with no row gives 0.
        Assert.Equal(140.5, driver.GetTemperaturaLavoroGuarnizione(0, 20))

        ' An unknown id, GUID or material, and a database that is not registered.
        Assert.Null(driver.InizializzaTelaioById(0, 9))
        Assert.Null(driver.InizializzaGuarnizioneByGUID(-1, "GU1"))
        Assert.Equal(0, driver.GetTemperaturaLavoroGuarnizione(0, 21))
        Assert.Null(driver.CaricaTelai(2))
        Assert.Null(driver.SalvaTelaio(2, t20))
        Assert.Null(driver.CaricaGuarnizioni(2))
    End Sub

    <Fact>
    Public Sub CategorieEPressioni()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' Each call returns the new category id: PN 1, PED 2.
        Dim pn = driver.AggiungiCategoriaPressione(0, "PN")
        Dim ped = driver.AggiungiCategoriaPressione(0, "PED")
        Esegui(file(0), "UPDATE Tbl_Pressioni_Categorie SET Lettera = 'A', IdTraduzione = 30 WHERE IdCategoria = 1")
        ' An empty GUID creates a pressure and returns its GUID; IDPressione runs 1, 2, 3 for p10,
        ' p16, p25.
        Dim p10 = driver.SalvaPressione(0, pn, "", "Pressione 10", "10", 2)
        Dim p16 = driver.SalvaPressione(0, pn, "", "Pressione 16", "16", 1)
        Dim p25 = driver.SalvaPressione(0, ped, "", "Pressione 25", "25", 1)
        ' Passing p10's GUID updates that row with new description and order 3, keeping the GUID.
        Assert.Equal(p10, driver.SalvaPressione(0, pn, p10, "Pressione 10 bar", "10", 3))
        ' PED has no letter yet and pressure 3 has no code, so both parts are empty.
        Assert.Equal("|", driver.GetLetteraCategoriaPressione(0, ped) & "|" & driver.GetCodicePressione(0, ped, 3))
        Esegui(file(0), "UPDATE Tbl_Pressioni SET Codice = 'C' || PressioneNominale")

        Assert.Equal("PN=1/1|PED=2/2", Voci(driver.CaricaCategoriePressioni(-1)))
        ' Ordered by IDOrdine: p16 (1) before p10 (3); the ids are IDPressione 2 and 1.
        Assert.Equal("16=2/" & p16 & "|10=1/" & p10, Voci(driver.CaricaPressioni(0, pn)))
        ' The category description comes from the column named by the last argument, 30 here;
        ' GetValorePressione and GetCodicePressione take IDPressione, 2 and 3.
        Assert.Equal("Pressione 10 bar|A|30|16|C25", String.Join("|", driver.getDescPressione(0, p10), driver.GetLetteraCategoriaPressione(0, pn), driver.GetDescrizioneCategoriaPressione(0, pn, "IdTraduzione"), driver.GetValorePressione(0, pn, 2), driver.GetCodicePressione(0, ped, 3)))
        Assert.Equal(2, driver.GetIDCategoriaPressione(-1, p25))

        ' A disabled pressure is left out.
        Esegui(file(0), "UPDATE Tbl_Pressioni SET Abilitato = 0 WHERE IDPressione = 1")
        Assert.Equal("16=2/" & p16, Voci(driver.CaricaPressioni(0, pn)))

        ' Deleting a pressure or a category blanks the frames and gaskets that refer to it.
        Esegui(file(0), "INSERT INTO Tbl_Telai (Modello, Pressione) VALUES ('T10', '" & p10 & "')")
        ' The frame refers to p10, the gaskets to p25 and p16.
        Esegui(file(0), "INSERT INTO Tbl_Guarnizioni (IdGuarnizione, Modello, Pressione) VALUES (1, 'NBR', '" & p25 & "'), (2, 'EPDM', '" & p16 & "')")
        driver.EliminaPessione(0, p10)
        ' Deleting PED also deletes its pressure p25.
        driver.EliminaCategoriaPressione(0, ped)
        Assert.Equal("PN=1/1", Voci(driver.CaricaCategoriePressioni(0)))
        ' Only 16 remains; the non-NULL result shows the references were set to empty strings,
        ' since || with NULL gives NULL in SQLite.
        Assert.Equal("16|,", Esegui(file(0), "SELECT (SELECT group_concat(PressioneNominale) FROM Tbl_Pressioni) || '|' || (SELECT group_concat(Pressione) FROM Tbl_Telai) || ',' || (SELECT group_concat(Pressione) FROM Tbl_Guarnizioni WHERE Pressione <> '" & p16 & "')"))

        ' An older database without Abilitato: the column is added and every pressure enabled.
        Esegui(file(1), "ALTER TABLE Tbl_Pressioni DROP COLUMN Abilitato")
        Esegui(file(1), "INSERT INTO Tbl_Pressioni (IDPressione, Press_GUID, IdCategoria, PressioneNominale, IDOrdine) VALUES (1, 'P6', 4, '6', 1)")
        ' Category 4 has no row in the categories table, yet its pressure is listed.
        Assert.Equal("6=1/P6", Voci(driver.CaricaPressioni(1, 4)))

        ' An unknown GUID and a database that is not registered.
        Assert.Equal("", driver.getDescPressione(0, p10))
        Assert.Equal(-1, driver.GetIDCategoriaPressione(0, p10))
        Assert.Null(driver.CaricaPressioni(2, pn))
        Assert.Null(driver.CaricaCategoriePressioni(2))
        ' An unregistered index gives 0 for a new category and Nothing for a pressure.
        Assert.Equal(0, driver.AggiungiCategoriaPressione(2, "PN"))
        Assert.Null(driver.SalvaPressione(2, pn, "", "Pressione 40", "40", 1))
    End Sub

    <Fact>
    Public Sub LimitiPerGuarnizioneEPressioniDellaPiastra()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Dim pn = driver.AggiungiCategoriaPressione(0, "PN")
        Dim ped = driver.AggiungiCategoriaPressione(0, "PED")
        ' Translation ids become 31 for PN and 32 for PED.
        Esegui(file(0), "UPDATE Tbl_Pressioni_Categorie SET IdTraduzione = 30 + IdCategoria")
        Dim p10 = driver.SalvaPressione(0, pn, "", "Pressione 10", "10", 1)
        Dim p16 = driver.SalvaPressione(0, pn, "", "Pressione 16", "16", 2)
        Dim p25 = driver.SalvaPressione(0, ped, "", "Pressione 25", "25", 1)
        Esegui(file(0), "INSERT INTO Tbl_MaterialiTiranti (IdCategoriaPressione, Descrizione) VALUES (1, 'Acciaio 8.8')")

        driver.SalvaAssociazioneModelloPressione(0, "G1", p16)
        ' The repeated association is stored once, so G1 has 2 pressures and p25 has 2 plates.
        driver.SalvaAssociazioneModelloPressione(0, "G1", p16)
        driver.SalvaAssociazioneModelloPressione(0, "G1", p25)
        driver.SalvaAssociazioneModelloPressione(0, "G2", p25)
        Assert.Equal(2, driver.Get_Pressioni_byPiastre(0, "G1").Rows.Count)
        Assert.Equal(2, driver.Get_Piastre_byPressioni(0, p25).Rows.Count)
        ' With a geometry only associated pressures are listed: p16, not p10.
        Assert.Equal("16=2/" & p16, Voci(driver.CaricaPressioni(0, pn, "G1")))
        ' With True the part after / reads 0-1 and 0-2, pairing 0 with each category id.
        Assert.Equal("0-1|0-2", String.Join("|", Voci(driver.CaricaCategoriePressioni(-1, True, "G1")).Split("|"c).Select(Function(t) t.Split("/"c)(1))))
        driver.RimuoviAssociazioneModelloPressione(0, "G1", p25)
        ' With p25 removed G1 keeps only PN; an unknown geometry gives an empty list.
        Assert.Equal("PN=1/1", Voci(driver.CaricaCategoriePressioni(0, False, "G1")))
        Assert.Equal("", Voci(driver.CaricaCategoriePressioni(0, False, "G9")))

        driver.Salva_Limiti_Pressioni(0, p16, "GU1", "120,5", "-10", "16", "24", "1,5")
        ' The same pressure and gasket overwrite: 130 replaces 120,5, and two rows remain.
        driver.Salva_Limiti_Pressioni(0, p16, "GU1", "130", "-10", "16", "24", "1,5")
        driver.Salva_Limiti_Pressioni(0, p16, "GU2", "90", "0", "10", "15", "1")
        Assert.Equal(2, driver.Get_Limiti_Pressioni(0, p16).Rows.Count)
        Dim limiti = driver.Get_Limiti_Pressioni(-1, p16, "gu1")
        ' The five limits follow the first two columns; gu1 matches GU1 regardless of case.
        Assert.Equal({130.0, -10, 16, 24, 1.5}, limiti.Rows(0).ItemArray.Skip(2).Select(Function(v) CDbl(v)).ToArray())

        ' The pressures the plate variants (Tbl_PP_Piastre) use, by plate id.
        Esegui(file(0), "INSERT INTO Tbl_PP_Piastre (PlateId, Pressure) VALUES (1, 2), (1, 2), (1, 3), (2, 1)")
        Dim categorie = driver.CaricaListaCategoriePressioniByPiastraSelezionata(0, 1)
        Assert.Equal("PN=1/|PED=2/", Voci(categorie))
        ' Obj carries the category's IdTraduzione, 31 for PN.
        Assert.Equal(31, categorie.Item(0).Obj)
        ' Of PN only p16 (id 2) is used by plate 1.
        Assert.Equal("16=2/", Voci(driver.CaricaPressioniCondizionate(0, 1, pn)))
        Assert.Equal("Acciaio 8.8", driver.GetMaterialeTirantiByTipoPressione(0, pn))

        ' Unknown pairs and a database that is not registered.
        Assert.Null(driver.Get_Limiti_Pressioni(-1, p16, "GU9"))
        ' Plate 3 has no rows, so the list is empty; PED has no tie-rod material and gives
        ' Nothing.
        Assert.Equal("", Voci(driver.CaricaPressioniCondizionate(0, 3, pn)))
        Assert.Null(driver.GetMaterialeTirantiByTipoPressione(0, ped))
        Assert.Null(driver.Get_Limiti_Pressioni(2, p16))
        Assert.Null(driver.Get_Pressioni_byPiastre(2, "G1"))
        Assert.Null(driver.CaricaListaCategoriePressioniByPiastraSelezionata(2, 1))
    End Sub

    <Fact>
    Public Sub VariantiPrezziPesiNumeroDiPiastreEConnessione()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' Plate 1 has three variants with materials 10 and 11; plate 2 one with material 12.
        Esegui(file(0), "INSERT INTO Tbl_PP_Piastre (PlateId, Pressure, PlateMaterial, PlateGasket, PlateThickness) VALUES (1, 1, 10, 20, 0.5), (1, 2, 10, 21, 0.6), (1, 1, 11, 20, 0.7), (2, 1, 12, 20, 0.8)")
        Esegui(file(0), "INSERT INTO Tbl_AssociazioneCodice_IdMateriale (IdMateriale, Codice) VALUES (10, 'AISI316')")
        Esegui(file(0), "ALTER TABLE Tbl_Profiles ADD COLUMN Nome TEXT")
        Esegui(file(0), "INSERT INTO Tbl_Profiles (IdProfilo, Nome) VALUES (3, 'Clean'), (1, 'Fixed')")
        Esegui(file(0), "INSERT INTO Tbl_SpessoriGeometria (CodicePiastra, Spessore_mm, Spessore_Descr) VALUES ('P1', 0.6, '0,6 mm'), ('P1', 0.5, '0,5 mm'), ('P2', 0.4, '0,4 mm')")
        Esegui(file(1), "INSERT INTO Tbl_SpessoriGeometria (CodicePiastra, Spessore_mm, Spessore_Descr) VALUES ('P1', 0.6, '0.6'), ('P1', 0.8, '0,8 mm')")
        Esegui(file(0), "INSERT INTO Tbl_Prezzi_Pesi_Piastre VALUES ('G1', 'M1', 0.5, 2.5, 10), ('G1', 'M1', 0.6, 3, 12)")
        Esegui(file(0), "INSERT INTO Tbl_Prezzi_Pesi_TelaioByPiastra VALUES ('G1', 'M1', 'PN1', 1, 50, 100, 500), ('G1', 'M1', 'PN1', 50, 100, 150, 700)")
        Esegui(file(0), "INSERT INTO Tbl_Prezzi_Pesi_GuarnByPiastra VALUES ('G1', 'M1', 1.5, 4), ('G1', 'M1', 2, 5)")

        ' Distinct values of the named column for plate 1.
        Assert.Equal("10=10/|11=11/", Voci(driver.CaricaMaterialiPiastra(0, 1, "PlateMaterial")))
        ' Plate 1, material 10, gasket 21 matches the 0.6 row.
        Assert.Equal(0.6, driver.GetSpessorePiastra(0, 1, 10, 21))
        Assert.Equal("AISI316", driver.GetCodiceMateriale(0, 10))
        ' Each column of the Clean profile row becomes an entry: its value as text and its column
        ' name as Obj.
        Assert.Equal("3=-1/IdProfilo|Clean=-1/Nome", Voci(driver.CaricaDatiProfilo(-1, Tipi.pTipoPiastre.Clean)))
        ' Both databases merge: 0.6 in each is listed once with database 0's text; sorted by
        ' value, ids are millimetres × 100 (50, 60, 80) and Obj is the value as text.
        Assert.Equal("0,5 mm=50/0,5|0,6 mm=60/0,6|0,8 mm=80/0,8", Voci(driver.CaricaSpessori(-1, "P1")))

        Dim g As String = "G1"
        ' True takes the first value after the key columns, False the second. 50 matches the first
        ' frame range and gives 100 although it is also the second range's lower bound; 51 falls
        ' only in the second, giving 700; the gasket call returns the first row's 1.5 and 4.
        Assert.Equal({3.0, 12, 100, 700, 1.5, 4}, {driver.GetPrezzoPesoPiastra(0, g, "M1", 0.6, True), driver.GetPrezzoPesoPiastra(0, g, "M1", 0.6, False),
                     driver.GetPrezzoPesoTelaio(0, g, "M1", "PN1", 50, True), driver.GetPrezzoPesoTelaio(0, g, "M1", "PN1", 51, False),
                     driver.GetPrezzoPesoGuaina(0, g, "M1", True), driver.GetPrezzoPesoGuaina(0, g, "M1", False)})

        ' Off until the option says SI; then a request snaps to the nearest step, the lower on a tie.
        Dim s As New CScambiatorePiastre
        s.Geometria.StepListaPiastre = "10;20;30"
        ' Before the option is SI, 24 passes unchanged.
        Assert.Equal(24, driver.FiltraNumeroPiastre(24, s))
        driver.setOpzione("FILTER_PLATENUMBER_INVERIFY", "SI")
        ' 24 is 4 from 20 and 6 from 30, giving 20; 25 ties and takes the lower, 20; 28 goes to
        ' 30.
        Assert.Equal({20, 20, 30}, {driver.FiltraNumeroPiastre(24, s), driver.FiltraNumeroPiastre(25, s), driver.FiltraNumeroPiastre(28, s)})
        s.Geometria.StepListaPiastre = "15"
        ' With a single step, 15, the request is left at 24.
        Assert.Equal(24, driver.FiltraNumeroPiastre(24, s))

        Assert.Same(TrovaDB(Tipi.CategorieDiDatabase.Piastre, 1).Connessione, driver.GetConnection(1))

        ' Unknown rows and a database that is not registered.
        Assert.Equal({0.0, 0, 0, 0}, {driver.GetSpessorePiastra(0, 1, 12, 20), driver.GetPrezzoPesoPiastra(0, g, "M1", 0.7, True), driver.GetPrezzoPesoTelaio(0, g, "M1", "PN1", 101, True), driver.GetPrezzoPesoGuaina(0, g, "M2", True)})
        ' Expl has no profile row.
        Assert.Null(driver.CaricaDatiProfilo(0, Tipi.pTipoPiastre.Expl))
        Assert.Null(driver.GetCodiceMateriale(0, 11))
        Assert.Null(driver.CaricaMaterialiPiastra(2, 1, "PlateMaterial"))
        Assert.Null(driver.CaricaSpessori(2, "P1"))
        ' On an unregistered index the price lookup gives 0 rather than Nothing.
        Assert.Equal(0, driver.GetPrezzoPesoPiastra(2, g, "M1", 0.6, True))
        Assert.Null(driver.GetConnection(2))
    End Sub

End Class
