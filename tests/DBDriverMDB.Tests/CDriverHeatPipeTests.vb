Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverHeatPipeTests

    <Fact>
    Public Sub H1_MeshEControlliDeiDati()
        Dim g = Gestore()
        ' Both files are created in the program folder of the object Gestore returns, then
        ' registered by file name and connected.
        Dim fileDB = CreaDatabase("HeatPipe", Path.Combine(g.CartellaProgramma, "HeatPipe.mdb"))
        Dim fileBatterie = CreaDatabase("Batterie", Path.Combine(g.CartellaProgramma, "Batterie.mdb"))
        Esegui(fileDB, "INSERT INTO Tbl_Dati_Porosity (IdPorosity, Descrizione, Porosity, PoreRadius, Permeability) VALUES (3, 'Rete 100', 0.6, 0.05, 0.0002), (7, 'Rete 200', 0.55, 0.025, 0.00005)")
        Esegui(fileDB, "INSERT INTO Tbl_ControllaDati (IDDati, IO, IndiceControllato, IndiceControllore, IndiceIO, IndiceConfronto, Value, IndiceDLL) VALUES " &
               "(5, 1, 10, 11, 12, 13, 2.5, 14), (2, 1, 20, 21, 22, 23, 0.5, 24), (4, 0, 30, 31, 32, 33, 1, 34)")
        Registra(Tipi.CategorieDiDatabase.HeatPipe, "HeatPipe.mdb")
        Registra(Tipi.CategorieDiDatabase.Batterie, "Batterie.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverHeatPipe

        Dim meshes = driver.CaricaMesh()
        ' GUID carries IdPorosity as text while ID stays -1; the list reads Rete 100, then Rete
        ' 200.
        Assert.Equal({"Rete 100", "3", "-1", "Rete 200", "7"}, {meshes(0).Text, meshes(0).GUID, meshes(0).ID.ToString, meshes(1).Text, meshes(1).GUID})
        Dim mesh = driver.InizializzaMesh(meshes(1).GUID)
        ' Radius and permeability, read in mm and mm², equal the stored 0.025 and 0.00005.
        Assert.Equal({7, 0.55, 0.025, 0.00005}, {mesh.ID, mesh.Porosita, mesh.Wick_Raggio.ValD("mm"), mesh.Permeabilita.ValD("mm²")})
        Assert.Equal("Rete 200", mesh.Description)
        Assert.Null(driver.InizializzaMesh("Rete"))
        ' Both a non-numeric GUID and an unknown id give Nothing.
        Assert.Null(driver.InizializzaMesh("99"))

        ' One column per rule of that IO, by IDDati.
        Dim n As Integer
        ' Only the two IO 1 rules are read. The result has 8 rows, one per stored field, and n is
        ' set to 2.
        Dim controlli = driver.InizializzaControlloDati(1, n)
        Assert.Equal(2, n)
        ' IDDati 2 goes to column 0 and IDDati 5 to column 1, although 5 was inserted first.
        Assert.Equal({2, 1, 20, 21, 22, 23, 0.5, 24}, Enumerable.Range(0, 8).Select(Function(r) controlli(r, 0)))
        Assert.Equal({5, 1, 10, 11, 12, 13, 2.5, 14}, Enumerable.Range(0, 8).Select(Function(r) controlli(r, 1)))
        Assert.Null(driver.InizializzaControlloDati(9, n))
        ' n is reset to 0 when no rule matches, after being 2.
        Assert.Equal(0, n)

        ' The coil jobs it inherits work on the heat-pipe database.
        Assert.True(driver.ControllaDatabase(0))
        driver.AggiungiAggiornaPassoAletta(0, 2.1)
        Assert.Equal(1L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_PassiAlette"))
        ' The pitch row lands in HeatPipe.mdb; Batterie.mdb, also connected, stays empty.
        Assert.Equal(0L, Esegui(fileBatterie, "SELECT COUNT(*) FROM Tbl_PassiAlette"))

        ' Without a heat-pipe database there is nothing to read.
        Gestore()
        Assert.Null(driver.CaricaMesh())
        Assert.Null(driver.InizializzaMesh("3"))
        Assert.Null(driver.InizializzaControlloDati(1, n))
    End Sub

End Class
