Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Exercises CDriverBatterie against a coil database at index 0. Collector headers also read from a
''' materials database registered under its own category.
''' </summary>
Public Class CDriverBatterieTests

    Private Const Categoria As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Batterie

    ''' <summary>
    ''' A registry holding one coil database and one materials database (index 0 each), with the
    ''' materials Rame (M-1) and Acciaio (M-2); returns the coil database's file.
    ''' </summary>
    Private Function Prepara() As String
        ' The coil file and the materials file are both registered before ConnettiDatabaseTutti,
        ' each at index 0 of its own category.
        Dim g = Gestore()
        Dim fileDB As String = CreaDatabase("Batterie", Path.Combine(g.CartellaProgramma, "Batterie.mdb"))
        Dim fileMat As String = CreaDatabase("Materiali", Path.Combine(g.CartellaProgramma, "Materiali.mdb"))
        Esegui(fileMat, "INSERT INTO Tbl_Materiali (MaterialID, Description, IdTraduzione, ThermalConductivity, Density, Price) VALUES (1, 'Rame', 1, 390, 8900, 9), (2, 'Acciaio', 2, 16, 7900, 4)")
        Registra(Categoria, "Batterie.mdb")
        Registra(Tipi.CategorieDiDatabase.Materiali, "Materiali.mdb")
        g.ConnettiDatabaseTutti()
        ' The materials check runs first, and the UPDATE after it then overwrites MaterialUID with
        ' the predictable M-1 and M-2 that the collector tests filter on.
        Assert.True(New CDriverMateriali().ControllaDatabase(0))
        Esegui(fileMat, "UPDATE Tbl_Materiali SET MaterialUID = 'M-' || MaterialID")
        Return fileDB
    End Function


    ''' <summary>
    ''' Sets every factor to a distinct value, so the round-trip check can tell the fields apart if
    ''' any two columns get swapped.
    ''' </summary>
    Private Function Geometria(ByVal descrizione As String, ByVal diametro As Double) As CGeometria
        Dim geom As New CGeometria With {.Descrizione = descrizione, .Sigla = "S" & diametro, .PSQ = CGeometria.SQ.Q, .AICS = 2, .ItipoB = 3,
            .FatCorAl = 0.9, .SlopeFatCorAl = 0.01, .FatRidAumSup = 0.8, .FatCoeflattub = 1.05, .SlopeFatCoeflattub = 0.02, .FatCorrFatAttr = 1.1,
            .SlopeFatCorrFatAttr = 0.03, .RidAreaPasstubo = 0.7, .FattAttrAria = 1.2, .SlopeFattoreAttrAria = 0.04, .FattoreAttrAriaLatente = 1.3,
            .FatSens = 0.95, .FattIdrofilica = 1.01, .FatRappSupIntTubo = 1.4, .MultiFattori = True, .SecurityFactor = 1.15,
            .FinCorrugationType = 2, .TubeCorrugationType = 1, .Certificata = True}
        geom.DiametroTubo.ValD("mm") = diametro
        geom.PassoRanghi.ValD("mm") = 21.65
        geom.PassoTubi.ValD("mm") = 25
        geom.SpessoreAletta.ValD("mm") = 0.12
        geom.SpessoreTubo.ValD("mm") = 0.35
        geom.AltezzaAletta.ValD("mm") = 10
        Return geom
    End Function

    ''' <summary>
    ''' The material is given only by GUID; the driver supplies the rest when it reads the header
    ''' back, as the "Acciaio" check in B3 shows.
    ''' </summary>
    Private Function Collettore(ByVal nome As String, ByVal diametro As Double, ByVal guidMateriale As String) As CCollettore
        Dim coll As New CCollettore With {.NomeCollettore = nome, .MaterialeCollettore = New CMateriale With {.GUID = guidMateriale}}
        coll.DiametroEsterno.ValD("mm") = diametro
        coll.SpessoreCollettore.ValD("mm") = 1.5
        Return coll
    End Function

    <Fact>
    Public Sub B1_PassiESpessoriAlettaESpessoriTubi()
        Dim fileDB = Prepara()
        ' Tube thicknesses are seeded directly by SQL; this test only reads them through the
        ' driver.
        Esegui(fileDB, "INSERT INTO Tbl_SpessoriTubi (SpessoreTuboID, SpessoreTubo, GUIDSpessoreTubo) VALUES (1, 0.5, 'T-1'), (2, 0.35, 'T-2')")
        Dim driver As New CDriverBatterie

        Dim p1 = driver.AggiungiAggiornaPassoAletta(0, 2.5)
        Dim p2 = driver.AggiungiAggiornaPassoAletta(0, 1.8)
        Dim p3 = driver.AggiungiAggiornaPassoAletta(0, 3.2, "SCONOSCIUTO")
        Dim s1 = driver.AggiungiAggiornaSpessoreAletta(0, 0.15)
        Dim s2 = driver.AggiungiAggiornaSpessoreAletta(0, 0.1)

        ' Lists run from the lowest value up (the Italian culture writes a decimal comma).
        Dim passi = driver.CaricaPassiAletta(0)
        Assert.Equal("1,8|2,5|3,2", Testi(passi))
        Assert.Equal({2, 1, 3}, {passi(0).ID, passi(1).ID, passi(2).ID})
        Assert.Equal(p2, passi(0).GUID)
        Assert.NotEqual("SCONOSCIUTO", p3)
        Assert.Equal("0,1|0,15", Testi(driver.CaricaSpessoriAletta(0)))
        Assert.Equal("0,35|0,5", Testi(driver.CaricaSpessoriTubi(0)))
        ' DataTable rows hold value text, GUID and ID text. For the thickness table the smallest
        ' value, 0.1, is s2 with ID 2.
        Assert.Equal(New Object() {"0,1", s2, "2"}, driver.CaricaSpessoriAletta_DataTable(0).Rows(0).ItemArray)
        Assert.Equal(New Object() {"1,8", p2, "2"}, driver.CaricaPassiAletta_DataTable(0).Rows(0).ItemArray)
        ' The tube row comes from the seeded data: 0.35 carries GUID T-2 and ID 2.
        Assert.Equal(New Object() {"0,35", "T-2", "2"}, driver.CaricaSpessoriTubi_DataTable(0).Rows(0).ItemArray)

        ' An update keeps the GUID and moves the value in the order.
        Assert.Equal(p1, driver.AggiungiAggiornaPassoAletta(0, 1.6, p1))
        ' The lower-case GUID still finds the row, and the returned value equals s1 in its
        ' original case, so the stored GUID is returned, not the argument.
        Assert.Equal(s1, driver.AggiungiAggiornaSpessoreAletta(0, 0.08, s1.ToLower))
        Assert.Equal("1,6|1,8|3,2", Testi(driver.CaricaPassiAletta(0)))
        Assert.Equal("0,08|0,1", Testi(driver.CaricaSpessoriAletta(0)))

        driver.RimuoviPassoAletta(0, p2)
        driver.RimuoviPassoAletta(0, "SCONOSCIUTO")
        driver.RimuoviSpessoreAletta(0, s2)
        Assert.Equal("1,6|3,2", Testi(driver.CaricaPassiAletta(0)))
        Assert.Equal("0,08", Testi(driver.CaricaSpessoriAletta(0)))

        ' A database index that is not registered gives nothing.
        Assert.Null(driver.CaricaPassiAletta(1))
        ' For an unregistered index, the tube, pitch and add methods all return Nothing.
        Assert.Null(driver.CaricaSpessoriTubi(1))
        Assert.Null(driver.AggiungiAggiornaPassoAletta(1, 5))
    End Sub

    <Fact>
    Public Sub B2_GeometrieDelleSeiModalita()
        Prepara()
        Dim driver As New CDriverBatterie
        Dim guids As New List(Of String)
        ' Each mode receives exactly two geometries. Their names carry the mode's numeric value,
        ' because & concatenates the enum as a number.
        For Each modalita As Tipi.EModalita In [Enum].GetValues(GetType(Tipi.EModalita))
            Dim g1 = Geometria("Geo A " & modalita, 9.52)
            guids.Add(driver.SalvaGeometria(0, g1, modalita))
            ' SalvaGeometria also writes the new GUID back into the object it was given.
            Assert.Equal(guids.Last, g1.GUID)
            driver.SalvaGeometria(0, Geometria("Geo B " & modalita, 12.7), modalita)
            Assert.Equal("Geo A " & modalita & "|Geo B " & modalita, Testi(driver.CaricaGeometrie(0, modalita)))
            Assert.Equal(2, driver.ContaGeometrie(0, modalita))
        Next
        Dim vapore = Tipi.EModalita.Vapore
        ' The GUID list is indexed by mode value. Vapore is 4, as "Geo A 4" shows, and the loop
        ' filled the list in the order GetValues returns, so guids(4) is Vapore's first geometry.
        Dim guidV = guids(vapore)
        Dim lista = driver.CaricaGeometrie(0, vapore)
        Assert.Equal({1, 2}, {lista(0).ID, lista(1).ID})
        Assert.Equal(guidV, lista(0).GUID)
        ' Name lookup ignores case; an unknown GUID gives an empty string rather than Nothing.
        Assert.Equal("Geo A 4", driver.GetNomeGeometria(0, vapore, guidV.ToLower))
        Assert.Equal("", driver.GetNomeGeometria(0, vapore, "SCONOSCIUTO"))
        Assert.Equal("Geo B 4", driver.CaricaGeometrie_DataTable(0, vapore).Rows(1)("Text"))

        Dim letta = driver.InizializzaGeometria(0, guidV, vapore)
        ' The same row is read in two ways, directly and through GetDatatableGeometria plus
        ' InizializzaGeometria_by_DT, and the loop below checks both give identical objects.
        Dim dt = driver.GetDatatableGeometria(0, guidV, vapore)
        Dim dallaTabella = driver.InizializzaGeometria_by_DT(dt)
        For Each g In {letta, dallaTabella}
            Assert.Equal(guidV, g.GUID)
            ' Sigla "S9,52" shows that the current culture writes a decimal comma.
            Assert.Equal({"Geo A 4", "S9,52"}, {g.Descrizione, g.Sigla})
            Assert.Equal({9.52, 21.65, 25, 0.12, 0.35, 10}, {g.DiametroTubo.ValD("mm"), g.PassoRanghi.ValD("mm"), g.PassoTubi.ValD("mm"), g.SpessoreAletta.ValD("mm"), g.SpessoreTubo.ValD("mm"), g.AltezzaAletta.ValD("mm")})
            Assert.Equal({0.9, 0.01, 0.8, 1.05, 0.02, 1.1, 0.03, 0.7, 1.2, 0.04, 1.3, 0.95, 1.01, 1.4, 1.15},
                         {g.FatCorAl, g.SlopeFatCorAl, g.FatRidAumSup, g.FatCoeflattub, g.SlopeFatCoeflattub, g.FatCorrFatAttr, g.SlopeFatCorrFatAttr, g.RidAreaPasstubo,
                          g.FattAttrAria, g.SlopeFattoreAttrAria, g.FattoreAttrAriaLatente, g.FatSens, g.FattIdrofilica, g.FatRappSupIntTubo, g.SecurityFactor})
            Assert.Equal(CGeometria.SQ.Q, g.PSQ)
            ' The corrugation types are enums, compared through CInt with the integers 2 and 1
            ' given in Geometria.
            Assert.Equal({2, 2, 1}, {g.AICS, CInt(g.FinCorrugationType), CInt(g.TubeCorrugationType)})
            Assert.True(g.MultiFattori AndAlso g.Certificata)
        Next
        ' CaricaGeometrie_ByDT builds the list from a table the caller has already filled, here
        ' the raw Vapore table.
        Dim tabella = Utility.CUtilityDB.GetFilledTable("SELECT * FROM Tbl_GeometrieVapore", TrovaDB(Categoria, 0).Connessione)
        Assert.Equal("Geo B 4", driver.CaricaGeometrie_ByDT(tabella)(1).Text)

        ' Saving under a known GUID changes that row and gives the GUID back.
        letta.Descrizione = "Geo A bis"
        letta.PSQ = CGeometria.SQ.SS
        letta.Certificata = False
        Assert.Equal(guidV, driver.SalvaGeometria(0, letta, vapore))
        Dim riletta = driver.InizializzaGeometria(0, guidV, vapore)
        Assert.Equal({"Geo A bis", "SS", "False"}, {riletta.Descrizione, riletta.PSQ.ToString, riletta.Certificata.ToString})
        ' The count stays 2, so the save updated the row rather than adding one.
        Assert.Equal(2, driver.ContaGeometrie(0, vapore))

        driver.EliminaGeometria(0, guidV, vapore)
        driver.EliminaGeometria(0, "SCONOSCIUTO", vapore)
        ' Deletes Raffrescamento's first geometry (guids(0)). Deletes are limited to their mode,
        ' as the Riscaldamento count staying at 2 confirms.
        driver.EliminaGeometria(0, guids(0), Tipi.EModalita.Raffrescamento)
        Assert.Equal("Geo B 4", Testi(driver.CaricaGeometrie(0, vapore)))
        Assert.Equal(2, driver.ContaGeometrie(0, Tipi.EModalita.Riscaldamento))
        Assert.Null(driver.InizializzaGeometria(0, guidV, vapore))
        ' Built from an empty table, InizializzaGeometria_by_DT returns Nothing.
        Assert.Null(driver.InizializzaGeometria_by_DT(driver.GetDatatableGeometria(0, guidV, vapore)))

        ' A mode without a table gives an empty list; a database that is not registered, nothing.
        Assert.Equal(0, driver.CaricaGeometrie(0, CType(9, Tipi.EModalita)).Count)
        Assert.Equal("", driver.GetNomeGeometria(0, CType(9, Tipi.EModalita), guids(1)))
        Assert.Null(driver.CaricaGeometrie(1, vapore))
        Assert.Null(driver.SalvaGeometria(1, letta, vapore))
        ' For an unregistered database, ContaGeometrie returns 0 while the other methods return
        ' Nothing.
        Assert.Equal(0, driver.ContaGeometrie(1, vapore))
    End Sub

    <Fact>
    Public Sub B2_UnaTabellaSenzaLeColonneDiCorrugazioneSalvaLeGeometrie()
        Dim fileDB = Prepara()
        Esegui(fileDB, "ALTER TABLE Tbl_GeometrieCondensazione DROP COLUMN TipoCorrugazioneAletta")
        Esegui(fileDB, "ALTER TABLE Tbl_GeometrieCondensazione DROP COLUMN TipoCorrugazioneTubo")
        Dim driver As New CDriverBatterie
        Dim modalita = Tipi.EModalita.Condensazione

        Dim guid = driver.SalvaGeometria(0, Geometria("Vecchia", 15.88), modalita)
        Dim letta = driver.InizializzaGeometria(0, guid, modalita)
        Assert.Equal("Vecchia", letta.Descrizione)
        Assert.Equal(CGeometria.eFinCorrugationType.None, letta.FinCorrugationType)
        Assert.Equal(CGeometria.eTubeCorrugationType.None, letta.TubeCorrugationType)
    End Sub

    ''' <summary>
    ''' Headers are stored for each mode. The GUID identifies the header, and the mode picks the
    ''' row.
    ''' </summary>
    <Fact>
    Public Sub B3_Collettori()
        Dim fileDB = Prepara()
        Dim driver As New CDriverBatterie
        Dim risc = Tipi.EModalita.Riscaldamento

        Dim c1 = Collettore("Rame 35", 35, "M-1")
        ' The header object receives the new GUID, and that GUID is returned.
        Dim g1 = driver.SalvaCollettore(0, Nothing, c1, risc)
        Assert.Equal(c1.GUID, g1)
        Dim g2 = driver.SalvaCollettore(0, Nothing, Collettore("Rame 28", 28, "M-1"), risc)
        Dim g3 = driver.SalvaCollettore(0, Nothing, Collettore("Acciaio 42", 42, "M-2"), Tipi.EModalita.Vapore)
        Assert.NotNull(g2)

        ' The same header saved under another mode is a second row with the same GUID.
        Assert.Equal(g1, driver.SalvaCollettore(0, Nothing, c1, Tipi.EModalita.Condensazione))
        c1.NomeCollettore = "Rame 35 bis"
        ' Saving again under Riscaldamento renames only that mode's row. The Condensazione copy,
        ' ID 4, keeps "Rame 35", as the list below shows.
        Assert.Equal(g1, driver.SalvaCollettore(0, Nothing, c1, risc))

        Dim tutti = driver.CaricaCollettori(0)
        Assert.Equal("Rame 35 bis|Rame 28|Acciaio 42|Rame 35", Testi(tutti))
        Assert.Equal({4, g1}, {tutti(3).ID, tutti(3).GUID})
        ' The material filter ignores case, so "m-2" matches M-2.
        Assert.Equal("Acciaio 42", Testi(driver.CaricaCollettori(0, "m-2")))

        Dim letto = driver.InizializzaCollettore(0, g3.ToLower)
        ' The numbers are converted with ToString under the current culture, which gives "1,5" for
        ' 1.5.
        Assert.Equal({"Acciaio 42", "42", "1,5"}, {letto.NomeCollettore, letto.DiametroEsterno.ValD("mm").ToString, letto.SpessoreCollettore.ValD("mm").ToString})
        ' The material description is read from the materials database by the GUID stored on the
        ' header.
        Assert.Equal("Acciaio", letto.MaterialeCollettore.Descrizione)
        Assert.Null(driver.InizializzaCollettore(0, "SCONOSCIUTO"))

        ' Ordered by diameter, each header with its material.
        Dim lista = driver.ListaCollettori(0, risc, "M-1")
        Assert.Equal({"Rame 28", "Rame 35 bis"}, {lista(1).NomeCollettore, lista(2).NomeCollettore})
        Assert.Equal(390, lista(1).MaterialeCollettore.ConducibilitaTermica.ValD("W/(m K)"))
        Assert.Null(driver.ListaCollettori(0, risc, "M-2"))

        Dim dt = Utility.CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Collettori ORDER BY DiametroEsterno", TrovaDB(Categoria, 0).Connessione)
        ' The alias supplies a GUIDMateriale column. The assertion below shows that it ends up in
        ' MaterialeCollettore.GUID.
        Dim dtMat = Utility.CUtilityDB.GetFilledTable("SELECT *, MaterialUID AS GUIDMateriale FROM Tbl_Materiali WHERE MaterialID = 1", TrovaDB(Tipi.CategorieDiDatabase.Materiali, 0).Connessione)
        ' The header table is ordered by diameter, and the result is Rame 28, which is the
        ' smallest diameter and so the first row.
        Dim daTabella = driver.InizializzaCollettore_by_DT(dt, dtMat)
        Assert.Equal({"Rame 28", g2, "M-1"}, {daTabella.NomeCollettore, daTabella.GUID, daTabella.MaterialeCollettore.GUID})
        Dim listaDT = driver.ListaCollettori_ByDT(dt)
        ' Rows with equal diameters (35 bis and 35) keep their table order.
        Assert.Equal({"Rame 28", "Rame 35 bis", "Rame 35", "Acciaio 42"}, {listaDT(1).NomeCollettore, listaDT(2).NomeCollettore, listaDT(3).NomeCollettore, listaDT(4).NomeCollettore})

        ' M-2 is used only by a Vapore header, so it counts as enabled for Vapore and not for
        ' Riscaldamento.
        Assert.True(driver.ControllaSeMaterialeCollettoreAbilitatoPerModalitaBatteria(0, "M-2", Tipi.EModalita.Vapore))
        Assert.False(driver.ControllaSeMaterialeCollettoreAbilitatoPerModalitaBatteria(0, "M-2", risc))

        ' Deleting g1 removes both rows that share that GUID, the Riscaldamento one and the
        ' Condensazione one.
        driver.EliminaCollettore(0, g1)
        driver.EliminaCollettore(0, "SCONOSCIUTO")
        Assert.Equal("Rame 28|Acciaio 42", Testi(driver.CaricaCollettori(0)))

        Assert.Null(driver.CaricaCollettori(1))
        Assert.Null(driver.InizializzaCollettore(1, g2))
        Assert.Null(driver.SalvaCollettore(1, Nothing, c1, risc))
        Assert.False(driver.ControllaSeMaterialeCollettoreAbilitatoPerModalitaBatteria(1, "M-1", risc))
    End Sub

    <Fact>
    Public Sub B4_ControllaDatabaseEdElencoDelleTabelle()
        Dim g = Gestore()
        Dim files(1) As String
        For i As Integer = 0 To 1
            files(i) = CreaDatabase("Batterie", Path.Combine(g.CartellaProgramma, "Batterie" & i & ".mdb"))
            Esegui(files(i), "INSERT INTO Tbl_GeometrieVapore (Descrizione) VALUES ('A" & i & "'), ('B" & i & "')")
            ' Each file gets one header with a GUID and one without, so the check has one row to
            ' keep and one to fill.
            Esegui(files(i), "INSERT INTO Tbl_Collettori (IdCollettore, GUIDCollettore) VALUES (1, 'C-1'), (2, NULL)")
            Registra(Categoria, "Batterie" & i & ".mdb")
        Next
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverBatterie

        Assert.True(driver.ControllaDatabase(0))
        Assert.Equal(2L, Esegui(files(0), "SELECT COUNT(DISTINCT GUIDGeometria) FROM Tbl_GeometrieVapore"))
        Assert.Equal("C-1", Esegui(files(0), "SELECT GUIDCollettore FROM Tbl_Collettori WHERE IdCollettore = 1"))
        Assert.Equal(2L, Esegui(files(0), "SELECT COUNT(DISTINCT GUIDCollettore) FROM Tbl_Collettori"))
        ' Only index 0 was checked, so file 1's geometries still have no GUID.
        Assert.Equal(0L, Esegui(files(1), "SELECT COUNT(GUIDGeometria) FROM Tbl_GeometrieVapore"))
        Assert.False(driver.ControllaDatabase(2))

        ' The cache is empty until RicaricaDT loads it, so this lookup returns Nothing.
        Assert.Null(driver.GetDataTable_TabellaDriverBatterie(0, "Tbl_GeometrieVapore"))
        driver.RicaricaDT()
        ' After reloading, index 1's table returns its own rows, and row 1 is B1.
        Assert.Equal("B1", driver.GetDataTable_TabellaDriverBatterie(1, "Tbl_GeometrieVapore").Rows(1)("Descrizione"))
        Assert.Equal(2, driver.GetDataTable_TabellaDriverBatterie(0, "Tbl_Collettori").Rows.Count)
        Assert.Null(driver.GetDataTable_TabellaDriverBatterie(2, "Tbl_Collettori"))
        ' The cache keeps what it read until the next RicaricaDT.
        driver.AggiungiAggiornaPassoAletta(0, 2.1)
        ' A pitch written after the reload does not show in the cache; only the next RicaricaDT
        ' picks it up.
        Assert.Equal(0, driver.GetDataTable_TabellaDriverBatterie(0, "Tbl_PassiAlette").Rows.Count)
        driver.RicaricaDT()
        Assert.Equal(1, driver.GetDataTable_TabellaDriverBatterie(0, "Tbl_PassiAlette").Rows.Count)
    End Sub

End Class
