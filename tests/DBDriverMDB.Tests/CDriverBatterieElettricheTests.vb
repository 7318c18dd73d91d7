Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Each test builds its own registry and database files, so no state carries over from one test to
''' the next. The electric coil database always sits at index 0, and index 1 is left unregistered so
''' that the negative cases can be tested.
''' </summary>
Public Class CDriverBatterieElettricheTests

    ''' <summary>
    ''' Category under which every Registra call in this class records the electric coil database
    ''' file.
    ''' </summary>
    Private Const Categoria As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.BatterieElettriche

    ''' <summary>
    ''' A registry holding one electric coil database (index 0), connected; returns its file.
    ''' </summary>
    Private Function Prepara() As String
        ' The file is created and registered before ConnettiDatabaseTutti, so the connection step
        ' finds it at index 0; the tests then use the returned path for direct SQL checks.
        Dim g = Gestore()
        Dim fileDB As String = CreaDatabase("BatterieElettriche", Path.Combine(g.CartellaProgramma, "BatterieElettriche.mdb"))
        Registra(Categoria, "BatterieElettriche.mdb")
        g.ConnettiDatabaseTutti()
        Return fileDB
    End Function


    ''' <summary>
    ''' Fixes every factor and every dimension in mm, so that the round-trip assertions can compare
    ''' exact numbers. Sigla is "S" followed by the diameter, which means its text depends on the
    ''' current culture's decimal separator.
    ''' </summary>
    Private Function Geometria(ByVal descrizione As String, ByVal diametro As Double, ByVal psq As CGeometria.SQ) As CGeometria
        Dim geom As New CGeometria With {.Descrizione = descrizione, .Sigla = "S" & diametro, .PSQ = psq, .AICS = 2, .FattAttrAria = 1.1, .FatCorAl = 0.9, .FatRidAumSup = 0.8}
        geom.DiametroTubo.ValD("mm") = diametro
        geom.PassoRanghi.ValD("mm") = 21.65
        geom.PassoTubi.ValD("mm") = 25
        geom.SpessoreAletta.ValD("mm") = 0.12
        geom.AltezzaAletta.ValD("mm") = 10
        Return geom
    End Function

    ''' <summary>
    ''' Covers both geometry tables: the finned one (no last argument) and the smooth-tube one (last
    ''' argument True).
    ''' </summary>
    <Fact>
    Public Sub E1_SalvaCaricaEdEliminaLeGeometrie()
        Dim fileDB = Prepara()
        Dim driver As New CDriverBatterieElettriche
        Dim g1 = Geometria("Alettata 3/8", 9.52, CGeometria.SQ.Q)
        ' Geometries saved without a GUID get new IDs in save order, so g1 becomes ID 1 and the
        ' next one ID 2.
        Dim guid1 = driver.SalvaGeometria(0, g1)
        Dim guid2 = driver.SalvaGeometria(0, Geometria("Alettata 1/2", 12.7, CGeometria.SQ.SS))
        Dim liscio = Geometria("Liscio 5/8", 15.88, CGeometria.SQ.S)
        liscio.FatCorAl = 1.3
        ' The True flag sends this geometry to the smooth-tube table, so it is absent from the
        ' finned list below and is the only item in the smooth list.
        Dim guid3 = driver.SalvaGeometria(0, liscio, True)

        Dim alettate = driver.CaricaGeometrie(0)
        Assert.Equal("Alettata 3/8|Alettata 1/2", Testi(alettate))
        Assert.Equal({1, 2}, {alettate(0).ID, alettate(1).ID})
        Assert.Equal(guid2, alettate(1).GUID)
        Assert.Equal("Liscio 5/8", Testi(driver.CaricaGeometrie(0, True)))

        ' Jet compares text without case: a GUID in lower case finds the same geometry.
        Dim letta = driver.InizializzaGeometria(0, guid1.ToLower)
        ' Every dimension written in mm by Geometria must come back unchanged after a save and a
        ' load.
        Assert.Equal({9.52, 21.65, 25, 0.12, 10}, {letta.DiametroTubo.ValD("mm"), letta.PassoRanghi.ValD("mm"), letta.PassoTubi.ValD("mm"), letta.SpessoreAletta.ValD("mm"), letta.AltezzaAletta.ValD("mm")})
        Assert.Equal(CGeometria.SQ.Q, letta.PSQ)
        Assert.Equal({1.1, 0.9, 0.8}, {letta.FattAttrAria, letta.FatCorAl, letta.FatRidAumSup})
        Assert.Equal(2, letta.AICS)
        Dim lettaLiscio = driver.InizializzaGeometria(0, guid3, True)
        Assert.Equal(1.3, lettaLiscio.FatCorAl)
        ' For smooth tubes, FatCorAl is stored in the FattoreHeatAria column; reading the raw
        ' table confirms that mapping.
        Assert.Equal(1.3, Esegui(fileDB, "SELECT FattoreHeatAria FROM Tbl_GeometrieTuboliscio"))

        ' Saving under a known GUID changes that row; an unknown one adds a row under a new GUID.
        letta.Descrizione = "Alettata 3/8 bis"
        letta.PSQ = CGeometria.SQ.S
        ' The returned GUID equals guid1, and the list still holds two items, so the existing row
        ' was overwritten rather than duplicated.
        Assert.Equal(guid1, driver.SalvaGeometria(0, letta))
        Assert.Equal("Alettata 3/8 bis|Alettata 1/2", Testi(driver.CaricaGeometrie(0)))
        Assert.Equal(CGeometria.SQ.S, driver.InizializzaGeometria(0, guid1).PSQ)
        ' "SCONOSCIUTO" matches no row, so the driver inserts a new row under a fresh GUID. With
        ' IDs 1 and 2 already taken, MAX(CodiceBatteria) rising to 3 proves the row was added.
        Dim nuova = Geometria("Altra", 7, CGeometria.SQ.Q)
        nuova.GUID = "SCONOSCIUTO"
        Assert.NotEqual("SCONOSCIUTO", driver.SalvaGeometria(0, nuova))
        Assert.Equal(3L, Esegui(fileDB, "SELECT MAX(CodiceBatteria) FROM Tbl_GeometrieBatterieAlettate"))

        driver.EliminaGeometria(0, guid2)
        ' Deleting a GUID that no row holds throws nothing and leaves both tables as they are.
        driver.EliminaGeometria(0, "SCONOSCIUTO")
        ' With True the delete looks only in the smooth-tube table, where guid1 does not exist, so
        ' the finned "Alettata 3/8 bis" survives, as the next assertion shows.
        driver.EliminaGeometria(0, guid1, True)
        Assert.Equal("Alettata 3/8 bis|Altra", Testi(driver.CaricaGeometrie(0)))
        Assert.Null(driver.InizializzaGeometria(0, guid2))
        driver.EliminaGeometria(0, guid3, True)
        ' Once its last row is gone, the smooth list is empty rather than Nothing.
        Assert.Equal(0, driver.CaricaGeometrie(0, True).Count)

        ' A database index that is not registered gives nothing.
        Assert.Null(driver.CaricaGeometrie(1))
        Assert.Null(driver.InizializzaGeometria(1, guid1))
        Assert.Null(driver.SalvaGeometria(1, letta))
    End Sub

    ''' <summary>
    ''' Fin heights, fin pitches and fin thicknesses share one add-or-update pattern: no GUID (or an
    ''' unknown one) adds a row, and a known GUID changes that row.
    ''' </summary>
    <Fact>
    Public Sub E2_AltezzePassiESpessoriAletta()
        Prepara()
        Dim driver As New CDriverBatterieElettriche

        Dim h1 = driver.AggiungiAggiornaAltezzaAletta(0, 12)
        Dim h2 = driver.AggiungiAggiornaAltezzaAletta(0, 9.5)
        Dim p1 = driver.AggiungiAggiornaPassoAletta(0, 2.5)
        Dim p2 = driver.AggiungiAggiornaPassoAletta(0, 1.8)
        ' A GUID that matches nothing is not adopted; a fresh one is returned instead, as the
        ' NotEqual check below confirms.
        Dim p3 = driver.AggiungiAggiornaPassoAletta(0, 3.2, "SCONOSCIUTO")
        Dim s1 = driver.AggiungiAggiornaSpessoreAletta(0, 0.15)
        Dim s2 = driver.AggiungiAggiornaSpessoreAletta(0, 0.1)

        ' Lists run from the lowest value up (the Italian culture writes a decimal comma).
        Assert.Equal("9,5|12", Testi(driver.CaricaAltezzeAletta(0)))
        Dim passi = driver.CaricaPassiAletta(0)
        Assert.Equal("1,8|2,5|3,2", Testi(passi))
        ' Lists are sorted by value but IDs keep insertion order: 1.8 was the second pitch added,
        ' so the first item has ID 2.
        Assert.Equal({2, 1, 3}, {passi(0).ID, passi(1).ID, passi(2).ID})
        Assert.Equal(p2, passi(0).GUID)
        Assert.NotEqual("SCONOSCIUTO", p3)
        Assert.Equal("0,1|0,15", Testi(driver.CaricaSpessoriAletta(0)))
        Dim tabella = driver.CaricaSpessoriAletta_DataTable(0)
        ' Each DataTable row holds the value as text, its GUID and its ID as text. The smallest
        ' thickness, 0.1, was added second, so its row is {"0,1", s2, "2"}.
        Assert.Equal(New Object() {"0,1", s2, "2"}, tabella.Rows(0).ItemArray)
        Assert.Equal(3, driver.CaricaPassiAletta_DataTable(0).Rows.Count)

        ' An update keeps the GUID and moves the value in the order.
        Assert.Equal(h2, driver.AggiungiAggiornaAltezzaAletta(0, 15, h2))
        Assert.Equal(p1, driver.AggiungiAggiornaPassoAletta(0, 1.6, p1))
        Assert.Equal(s1, driver.AggiungiAggiornaSpessoreAletta(0, 0.08, s1))
        Assert.Equal("12|15", Testi(driver.CaricaAltezzeAletta(0)))
        Assert.Equal("1,6|1,8|3,2", Testi(driver.CaricaPassiAletta(0)))
        Assert.Equal("0,08|0,1", Testi(driver.CaricaSpessoriAletta(0)))

        driver.RimuoviAltezzaAletta(0, h1)
        driver.RimuoviPassoAletta(0, p2)
        ' Removing an unknown GUID is a silent no-op.
        driver.RimuoviPassoAletta(0, "SCONOSCIUTO")
        driver.RimuoviSpessoreAletta(0, s2)
        Assert.Equal("15", Testi(driver.CaricaAltezzeAletta(0)))
        Assert.Equal("1,6|3,2", Testi(driver.CaricaPassiAletta(0)))
        Assert.Equal("0,08", Testi(driver.CaricaSpessoriAletta(0)))

        ' With index 1 unregistered, both reading and writing return Nothing instead of throwing.
        Assert.Null(driver.CaricaPassiAletta(1))
        Assert.Null(driver.AggiungiAggiornaAltezzaAletta(1, 5))
    End Sub

    ''' <summary>
    ''' ControllaDatabase gives a GUID to each row that lacks one (NULL or empty) and keeps the
    ''' GUIDs already present. The test checks this in two drivers with their own database files.
    ''' </summary>
    <Fact>
    Public Sub E3_ControllaDatabaseDaIlGUIDAlleRigheCheNonLoHanno()
        Dim g = Gestore()
        Dim fileDB = CreaDatabase("BatterieElettriche", Path.Combine(g.CartellaProgramma, "BatterieElettriche.mdb"))
        Dim fileFasci = CreaDatabase("FascioTubieroElettrico", Path.Combine(g.CartellaProgramma, "FascioTubieroElettrico.mdb"))
        ' Rows are inserted by raw SQL without GUIDs, so only ControllaDatabase can fill them.
        Esegui(fileDB, "INSERT INTO Tbl_GeometrieBatterieAlettate (CodiceBatteria, Descrizione) VALUES (1, 'A'), (2, 'B')")
        Esegui(fileDB, "INSERT INTO Tbl_PassiAlette (PassiAletteID, PassoAletta, GUIDPassoAletta) VALUES (1, 2, 'P-1'), (2, 3, NULL)")
        Esegui(fileDB, "INSERT INTO Tbl_AltezzaAletta (AltezzaAlettaID, AltezzaAletta) VALUES (1, 10)")
        ' Row A has a NULL GUID, row B an empty one and row C a set one, to test each case of the
        ' check.
        Esegui(fileFasci, "INSERT INTO GeometrieFasciotubiero (Descrizione, GeometryUID) VALUES ('A', NULL), ('B', ''), ('C', 'G-3')")
        Registra(Categoria, "BatterieElettriche.mdb")
        Registra(Tipi.CategorieDiDatabase.FascioTubieroElettrico, "FascioTubieroElettrico.mdb")
        g.ConnettiDatabaseTutti()
        Dim batterie As New CDriverBatterieElettriche
        Dim fasci As New CDriverFasciTubieriElettrici

        Assert.True(batterie.ControllaDatabase(0))
        ' Two distinct values across the two rows show that each row received its own GUID.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(DISTINCT GUIDGeometria) FROM Tbl_GeometrieBatterieAlettate"))
        Assert.Equal("P-1", Esegui(fileDB, "SELECT GUIDPassoAletta FROM Tbl_PassiAlette WHERE PassiAletteID = 1"))
        ' 'P-1' is kept, and the row that had NULL gets a new GUID different from it, giving two
        ' distinct values.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(DISTINCT GUIDPassoAletta) FROM Tbl_PassiAlette"))
        Assert.Equal(1L, Esegui(fileDB, "SELECT COUNT(GUIDAltezzaAletta) FROM Tbl_AltezzaAletta"))
        Assert.True(fasci.ControllaDatabase(0))
        ' Both the NULL and the empty GeometryUID were filled, and with distinct values, so three
        ' distinct non-empty GUIDs remain.
        Assert.Equal(3L, Esegui(fileFasci, "SELECT COUNT(DISTINCT GeometryUID) FROM GeometrieFasciotubiero WHERE GeometryUID <> ''"))
        Assert.Equal("G-3", Esegui(fileFasci, "SELECT GeometryUID FROM GeometrieFasciotubiero WHERE Descrizione = 'C'"))

        ' For an index with no registered database, the check returns False.
        Assert.False(batterie.ControllaDatabase(1))
        Assert.False(fasci.ControllaDatabase(1))
    End Sub

End Class
