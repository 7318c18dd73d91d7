Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverMaterialiTests

    ''' <summary>
    ''' Category shortcut passed to Registra and TrovaDB in this class.
    ''' </summary>
    Private Const Materiali As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Materiali

    ''' <summary>
    ''' Two material databases, 0 and 1, checked by the driver as the host does, each with two
    ''' materials (ids 1 and 2) and their specialisations; returns the files.
    ''' </summary>
    Private Function DueDatabase() As String()
        Dim g = Gestore()
        Dim files(1) As String
        For i As Integer = 0 To 1
            files(i) = CreaDatabase("Materiali", Path.Combine(g.CartellaProgramma, "Materiali" & i & ".mdb"))
            ' Material 1 has translation id 100 and material 2 has -1; CaricaMateriali returns
            ' these as each entry's ID, and CaricaMaterialiByID2 later translates only 100.
            Esegui(files(i), "INSERT INTO Tbl_Materiali (MaterialID, Description, IdTraduzione, ThermalConductivity, Density, Price) VALUES " &
                   "(1, 'Rame" & i & "', 100, 390, 8900, 9.5), (2, 'Alluminio" & i & "', -1, 220, 2700, 3.25)")
            ' Tubi is added here with default 0 and set to -1, the value VB uses for True, only
            ' for material 2, so a Tubi filter keeps just the two Alluminio rows.
            Esegui(files(i), "ALTER TABLE Tbl_Materiali ADD COLUMN Tubi BIT NOT NULL DEFAULT 0")
            Esegui(files(i), "UPDATE Tbl_Materiali SET Tubi = -1 WHERE MaterialID = 2")
            ' ORDERID lists Rotativo (index 6) before Circoli (index 0), the order
            ' ListaSpeclializzazioni returns.
            Esegui(files(i), "INSERT INTO Tbl_Tipologie (IndiceEnum, Descrizione, ORDERID) VALUES (6, 'Rotativo', 1), (0, 'Circoli', 2)")
            ' Registered in loop order, so Materiali0.mdb is database 0 and Materiali1.mdb
            ' database 1 for the driver calls.
            Registra(Materiali, "Materiali" & i & ".mdb")
        Next
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverMateriali
        For i As Integer = 0 To 1
            ' The check runs first, then the UPDATE below overwrites every MaterialUID it filled
            ' with readable values such as M1-2 for material 2 of database 1, and sets Codice to
            ' C1 or C2.
            Assert.True(driver.ControllaDatabase(i))
            Esegui(files(i), "UPDATE Tbl_Materiali SET MaterialUID = 'M" & i & "-' || MaterialID, Codice = 'C' || MaterialID")
            ' Material 1 gets type 0 and material 2 types 0 and 6, read back later as
            ' Specializza(0) and Specializza(6).
            Esegui(files(i), "INSERT INTO Tbl_Materiale_Tipologia (MaterialUID, IndiceEnum, Ordine) VALUES ('M" & i & "-1', 0, 2), ('M" & i & "-2', 0, 1), ('M" & i & "-2', 6, 0)")
        Next
        Return files
    End Function

    ''' <summary>
    ''' A database with two bare materials, a registered file never created (index 1) and an index
    ''' with nothing registered (2).
    ''' </summary>
    <Fact>
    Public Sub ControllaDatabaseDaIGuidEIlCodice()
        Dim g = Gestore()
        Dim fileDB = CreaDatabase("Materiali", Path.Combine(g.CartellaProgramma, "Materiali.mdb"))
        Esegui(fileDB, "INSERT INTO Tbl_Materiali (MaterialID, Description) VALUES (1, 'Rame'), (2, 'Acciaio')")
        Registra(Materiali, "Materiali.mdb")
        Registra(Materiali, "Manca.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverMateriali

        Assert.True(driver.ControllaDatabase(0))
        ' The check gave both rows distinct 36-character MaterialUID values, the length of a GUID
        ' in hyphenated text.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(DISTINCT MaterialUID) FROM Tbl_Materiali WHERE length(MaterialUID) = 36"))
        ' COUNT skips NULLs, so 0 means the check filled no Codice.
        Assert.Equal(0L, Esegui(fileDB, "SELECT COUNT(Codice) FROM Tbl_Materiali"))
        ' A row inserted without Ordine reads back 0.
        Esegui(fileDB, "INSERT INTO Tbl_Materiale_Tipologia (MaterialUID, IndiceEnum) VALUES ('X', 1)")
        Assert.Equal(0L, Esegui(fileDB, "SELECT Ordine FROM Tbl_Materiale_Tipologia"))
        Assert.False(driver.ControllaDatabase(1))
        Assert.False(driver.ControllaDatabase(2))
        ' GetConnection returns the very connection object the registry holds for that index.
        Assert.Same(TrovaDB(Materiali, 0).Connessione, driver.GetConnection(0))
        Assert.Null(driver.GetConnection(1))
        Assert.Null(driver.GetConnection(2))
    End Sub

    <Fact>
    Public Sub CaricaLeListeDeiMateriali()
        DueDatabase()
        Dim driver As New CDriverMateriali

        ' Sorted by text, so Alluminio0 precedes Rame0; ID holds IdTraduzione (-1, 100), GUID the
        ' MaterialUID and Obj the Codice.
        Dim lista = driver.CaricaMateriali(0)
        Assert.Equal({"Alluminio0", "Rame0"}, {lista(0).Text, lista(1).Text})
        Assert.Equal({-1, 100}, {lista(0).ID, lista(1).ID})
        Assert.Equal({"M0-2", "C2"}, {lista(0).GUID, lista(0).Obj})
        ' Index -1 spans both databases, 2 materials each giving 4; a type of -1 removes none.
        Assert.Equal(4, driver.CaricaMateriali(-1, CType(-1, Tipi.TipologiaMateriale)).Count)

        Dim dt = driver.CaricaMateriali_DT(-1)
        Assert.Equal(4, dt.Rows.Count)
        ' Database 0's rows come first, so row 2 is Alluminio1, with columns Description,
        ' IdTraduzione, MaterialUID, Codice, ThermalConductivity.
        Assert.Equal("Alluminio1|-1|M1-2|C2|220", String.Join("|", dt.Rows(2).ItemArray))

        Dim l As New CTabelleLinguaProgramma With {.LinguaAttiva = 2}
        l.AggTabellaLingua(2, New CTabellaLingua(2, "English", "English", Nothing, Nothing))
        l.TabelleLingua(2).AggTraduzione(100, "Copper")
        ' ByID2 orders by MaterialID, so Copper (id 1, from IdTraduzione 100) precedes Alluminio1,
        ' whose -1 keeps the stored text; ID here is MaterialID.
        lista = driver.CaricaMaterialiByID2(1, -1, l)
        Assert.Equal({"Copper", "Alluminio1"}, {lista(0).Text, lista(1).Text})
        Assert.Equal({1, 2}, {lista(0).ID, lista(1).ID})

        ' The filter matches the Tubi column regardless of case and keeps rows where it is true.
        lista = driver.CaricaMateriali(-1, "tubi")
        Assert.Equal({"Alluminio0", "Alluminio1"}, {lista(0).Text, lista(1).Text})
        Assert.Equal(4, driver.CaricaMateriali(-1, "").Count)
        Assert.Equal(2, driver.CaricaMaterialiById(1, "").Count)
        lista = driver.CaricaMaterialiById(-1, "Tubi")
        Assert.Equal({2, 2}, {lista(0).ID, lista(1).ID})
        Assert.Equal(1, driver.CaricaMaterialeById(0, 1, "").Count)
        Assert.Equal("Alluminio0", driver.CaricaMaterialeById(-1, 2, "Tubi")(0).Text)
        ' An unrecognised filter raises ArgumentException instead of giving an empty list.
        Assert.Throws(Of ArgumentException)(Function() driver.CaricaMateriali(0, "Nessuno"))

        lista = driver.ListaSpeclializzazioni(0)
        Assert.Equal({"Rotativo", "Circoli"}, {lista(0).Text, lista(1).Text})
        Assert.Equal(6, lista(0).ID)

        ' An index with nothing registered yields Nothing, not an empty list.
        Assert.Null(driver.CaricaMateriali(2))
        Assert.Null(driver.ListaSpeclializzazioni(2))
    End Sub

    <Fact>
    Public Sub LeggeSalvaEdEliminaUnMateriale()
        Dim files = DueDatabase()
        ' Coefficients exist only for M1-2 in database 1; database 0 loses the coefficient table
        ' entirely.
        Esegui(files(1), "INSERT INTO Tbl_Coeff_CondTermica (GUIDMateriale, CoeffA, CoeffB, CoeffC) VALUES ('M1-2', 1.5, 0.25, -0.125)")
        Esegui(files(0), "DROP TABLE Tbl_Coeff_CondTermica")
        Dim driver As New CDriverMateriali

        Dim mat = driver.InizializzaMateriale(-1, "M1-2")
        ' Join formats numbers with the current culture, so 3,25 expects a decimal comma;
        ' IDDescrizione is the IdTraduzione -1.
        Assert.Equal("Alluminio1|C2|2|-1|3,25|220|2700", String.Join("|", mat.Descrizione, mat.Codice, mat.IdMateriale, mat.IDDescrizione, mat.Costo, mat.ConducibilitaTermica.ValD("W/(m K)"), mat.Densita.ValD("kg/m³")))
        Assert.Equal({True, False, True}, {mat.Specializza(0), mat.Specializza(1), mat.Specializza(6)})
        Assert.Equal({1.5, 0.25, -0.125}, {mat.Coeff_A, mat.Coeff_B, mat.Coeff_C})
        Dim senzaCoeff = driver.InizializzaMateriale(0, "M0-2")
        ' Without a coefficient table the material still loads, with Coeff_A 0.
        Assert.Equal({True, True, 0.0}, {senzaCoeff.Specializza(0), senzaCoeff.Specializza(6), senzaCoeff.Coeff_A})
        Assert.Null(driver.InizializzaMateriale(-1, "ignoto"))
        Assert.Null(driver.InizializzaMateriale(2, "M1-2"))

        mat.Descrizione = "Alluminio 6060"
        mat.Specializza(0) = False
        mat.Specializza(3) = True
        ' Saving an existing material returns its own GUID and replaces its specialisations,
        ' leaving types 3 and 6.
        Assert.Equal("M1-2", driver.SalvaMateriale(-1, mat))
        Dim nuovo As New CMateriale With {.Codice = "T1", .Costo = 12.5}
        nuovo.Descrizione = "Titanio"
        nuovo.ConducibilitaTermica.ValD("W/(m K)") = 21.9
        nuovo.Specializza(6) = True
        ' A new material gets a fresh GUID, also written into nuovo.GUID.
        Dim guid = driver.SalvaMateriale(1, nuovo)
        Assert.Equal(guid, nuovo.GUID)
        Assert.Equal("Alluminio 6060|-1", Esegui(files(1), "SELECT Description || '|' || IdTraduzione FROM Tbl_Materiali WHERE MaterialUID = 'M1-2'"))
        ' group_concat joins with commas by default: 3,6 for M1-2 and 6 for the new material.
        Assert.Equal("3,6|6", String.Join("|", {Esegui(files(1), "SELECT group_concat(IndiceEnum) FROM Tbl_Materiale_Tipologia WHERE MaterialUID = 'M1-2'"),
                                              Esegui(files(1), "SELECT group_concat(IndiceEnum) FROM Tbl_Materiale_Tipologia WHERE MaterialUID = '" & guid & "'")}))

        ' The new material took MaterialID 3, one past the largest id 2; the id is passed as text.
        mat = driver.InizializzaMaterialeByID(-1, "3")
        Assert.Equal("Titanio|T1|3|12,5|21,9", String.Join("|", mat.Descrizione, mat.Codice, mat.IdMateriale, mat.Costo, mat.ConducibilitaTermica.ValD("W/(m K)")))
        mat.Costo = 13
        Assert.Equal(guid, driver.SalvaMateriale(-1, mat))
        Assert.Equal(13.0, Esegui(files(1), "SELECT Price FROM Tbl_Materiali WHERE MaterialID = 3"))
        Assert.Null(driver.InizializzaMaterialeByID(-1, "9"))

        ' A web service's table carries the GUID in GUIDMateriale.
        Dim dt As New DataTable
        For Each c In {"GUIDMateriale", "Description", "Codice", "ThermalConductivity", "density", "Price", "IdTraduzione", "MaterialID"}
            dt.Columns.Add(c)
        Next
        ' Every cell is text, including 2,5 with a decimal comma, and the density column is in
        ' lower case.
        dt.Rows.Add("G-7", "Zinco", "Z", "116", "7140", "2,5", "-1", "7")
        mat = driver.InizializzaMateriale_By_DT(dt)
        Assert.Equal("G-7|Zinco|7|2,5|7140", String.Join("|", mat.GUID, mat.Descrizione, mat.IdMateriale, mat.Costo, mat.Densita.ValD("kg/m³")))

        ' Deleting also removes the material's specialisation rows; an unknown GUID raises
        ' nothing.
        driver.EliminaMateriale(-1, guid)
        driver.EliminaMateriale(-1, "ignoto")
        Assert.Equal(0L, Esegui(files(1), "SELECT COUNT(*) FROM Tbl_Materiali WHERE MaterialUID = '" & guid & "'"))
        Assert.Equal(0L, Esegui(files(1), "SELECT COUNT(*) FROM Tbl_Materiale_Tipologia WHERE MaterialUID = '" & guid & "'"))
        ' Database 1 held 3 materials, so 2 remain.
        Assert.Equal(2L, Esegui(files(1), "SELECT COUNT(*) FROM Tbl_Materiali"))
    End Sub

End Class
