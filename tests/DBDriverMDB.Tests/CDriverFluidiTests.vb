Imports System.IO
Imports Common
Imports DBDriverMDB
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

''' <summary>
''' Each fact works in the program folder, which also serves as the fluid folder. Results are
''' checked through the driver, through its IDriverFluidi interface and with SQL on the database
''' file.
''' </summary>
Public Class CDriverFluidiTests

    Private Const Fluidi As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Fluidi

    ''' <summary>
    ''' The program folder, which is also the fluid folder: a copy of the shipped src/Fluidi (its
    ''' symlinks kept) and a registered Fluidi.mdb, connected and checked by the driver as the host
    ''' does.
    ''' </summary>
    Friend Shared Function Prepara(ByRef radice As String, ByRef fileDB As String) As CDriverFluidi
        Dim g = Gestore()
        radice = g.CartellaProgramma
        ' The path goes five levels up from the test binary folder, then into src/Fluidi.
        Dim fluidiSrc As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "Fluidi"))
        ' cp runs as an external process, so this needs a cp command on the PATH. The trailing /.
        ' copies the folder's contents, not the folder itself, into radice. WaitForExit keeps the
        ' database from being created before the copy ends.
        Process.Start("cp", "-a """ & fluidiSrc & "/."" """ & radice & """").WaitForExit()
        ' radice and fileDB are ByRef outputs, so the facts can query the file directly.
        fileDB = CreaDatabase("Fluidi", Path.Combine(radice, "Fluidi.mdb"))
        Registra(Fluidi, "Fluidi.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverFluidi(radice)
        ' Unlike F1, this does not assert the result of the check.
        driver.ControllaDatabase(0)
        Return driver
    End Function

    ''' <summary>
    ''' Each entry holds its own name as text. recurse False packs only the top-level files of the
    ''' new folder.
    ''' </summary>
    Private Shared Sub CreaZip(ByVal fileZip As String, ParamArray nomi() As String)
        Dim cartella As String = NuovaCartella()
        For Each nome In nomi
            File.WriteAllText(Path.Combine(cartella, nome), nome)
        Next
        Call New FastZip().CreateZip(fileZip, cartella, False, "")
    End Sub

    <Fact>
    Public Sub F1_PreparaLeCartelleEControllaIDatabase()
        Dim g = Gestore()
        Dim radice As String = g.CartellaProgramma
        ' There are two databases, 0 and 1. Only db0 starts with rows: two P8 files that differ
        ' only in name, OrderID and Teltavel.
        Dim db0 As String = CreaDatabase("Fluidi", Path.Combine(radice, "Fluidi.mdb"))
        Dim db1 As String = CreaDatabase("Fluidi", Path.Combine(radice, "Fluidi1.mdb"))
        Esegui(db0, "INSERT INTO Tbl_NewFluidi_SFluids (ID, FileName, OrderID, TipoStruttura, RequiredPressure, Teltavel) VALUES (1, 'P8.FLSP', 1, 3, 0, -1), (2, 'P8B.FLSP', 2, 3, 0, 0)")
        Registra(Fluidi, "Fluidi.mdb")
        Registra(Fluidi, "Fluidi1.mdb")
        g.ConnettiDatabaseTutti()
        ' Before the driver's check, sfluids holds three empty fluid files and the program folder
        ' holds UpdateFluids.ini.
        Directory.CreateDirectory(Path.Combine(radice, "sfluids"))
        For Each nome In {"sfluids/SUGAR.FLSM", "sfluids/BEER_WORT.FLSP", "sfluids/OIL ISO VG22.FLSP", "UpdateFluids.ini"}
            File.WriteAllText(Path.Combine(radice, nome), "")
        Next

        Dim driver As New CDriverFluidi(radice)
        ' A second check of the same database must still succeed, and an index with no registered
        ' database gives False.
        Assert.True(driver.ControllaDatabase(0))
        Assert.True(driver.ControllaDatabase(0))
        Assert.True(driver.ControllaDatabase(1))
        Assert.False(driver.ControllaDatabase(5))
        For Each db In {db0, db1}
            ' After the check, both databases list the three sfluids files as active rows in ID
            ' order. .FLSM gets Tipologia 12 and .FLSP gets 11, and only OIL ISO VG22 is fast
            ' (-1). The P8 rows inserted above are not in this list.
            Assert.Equal("SUGAR.FLSM 12 0,BEER_WORT.FLSP 11 0,OIL ISO VG22.FLSP 11 -1", Esegui(db, "SELECT group_concat(FileName || ' ' || Tipologia || ' ' || Fast) FROM (SELECT * FROM Tbl_NewFluidi_SFluids WHERE Tipologia > 0 AND Attivo = -1 ORDER BY ID)"))
            ' Each database ends up with one refrigerant row, R407F.MIX, flagged as a mixture and
            ' enabled, with MaxPress 35000.
            Assert.Equal("R407F.MIX -1 -1 35000.0", Esegui(db, "SELECT FileName || ' ' || Mix || ' ' || Enabled || ' ' || MaxPress FROM Tbl_NewFluidi_Fluids"))
        Next
        ' RequiredPressure becomes -1 for P8.FLSP and stays 0 for P8B.FLSP, the row inserted with
        ' Teltavel 0.
        Assert.Equal("-1 0", Esegui(db0, "SELECT group_concat(RequiredPressure, ' ') FROM Tbl_NewFluidi_SFluids WHERE ID <= 2"))
        ' Every fluid row, old or added, now has a 36-character GUIDFluido.
        Assert.Equal(0L, Esegui(db0, "SELECT COUNT(*) FROM Tbl_NewFluidi_SFluids WHERE length(GUIDFluido) <> 36"))

        ' The archives are unpacked into folders that lack their marker file; EliminaFile removes
        ' only what the archives hold, and never the .BNC and .FCHE files.
        CreaZip(Path.Combine(radice, "fluids.zip"), "R22.FLD", "R134A.FLD", "LEGGIMI.TXT", "SFONDO.BNC")
        ' The fluids archive mixes two .FLD files with a .TXT and a .BNC, yet only the .FLD files
        ' are expected in the fluids folder after unpacking.
        CreaZip(Path.Combine(radice, "mixtures.zip"), "R407C.MIX", "R410A.MIX")
        ' This driver is built without a path and receives it through SetAppPath on the interface.
        Dim host As IDriverFluidi = New CDriverFluidi()
        host.SetAppPath(radice)
        host.DecomprimiFile()
        Assert.Equal({"R134A.FLD", "R22.FLD"}, Directory.GetFiles(Path.Combine(radice, "fluids")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(radice, "mixtures")).Length)
        ' MIO.FLD is in no archive and SFONDO.BNC is in one, yet both survive EliminaFile, while
        ' R22.FLD and R134A.FLD are removed.
        For Each nome In {"SFONDO.BNC", "MIO.FLD"}
            File.WriteAllText(Path.Combine(radice, "fluids", nome), "")
        Next
        host.EliminaFile()
        Assert.Equal({"MIO.FLD", "SFONDO.BNC"}, Directory.GetFiles(Path.Combine(radice, "fluids")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Empty(Directory.GetFiles(Path.Combine(radice, "mixtures")))
        ' Unpacking again after the deletion puts the mixtures back.
        host.DecomprimiFile()
        Assert.True(File.Exists(Path.Combine(radice, "mixtures", "R407C.MIX")))
    End Sub

    <Fact>
    Public Sub F2_TabelleRicercheEAttivazioneDeiFluidi()
        Dim radice As String = Nothing, fileDB As String = Nothing
        Dim driver = Prepara(radice, fileDB)
        ' ACQUA and MIO are Tipologia 11 (.FLSP) and GLICOLE is 12 (.FLSM). MIO alone is inactive
        ' with Teltavel 0, ACQUA alone is fast, and ARIA has TipoStruttura 3. The OrderIDs put MIO
        ' before ACQUA.
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_SFluids (ID, FileName, Tipologia, DescriptionID, OrderID, Fast, Teltavel, Attivo, TipoStruttura) VALUES " &
               "(1, 'ACQUA.FLSP', 11, 101, 3, -1, -1, -1, 1), (2, 'GLICOLE.FLSM', 12, 102, 1, 0, -1, -1, 1), (3, 'MIO.FLSP', 11, 103, 2, 0, 0, 0, 1), (4, 'ARIA.FGSM', 14, 104, 4, 0, -1, -1, 3)")
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_Fluids (ID, FileName, DescriptionID, OrderID, MaxTemp, MaxPress, Enabled, Attivo) VALUES " &
               "(1, 'R134A.FLD', 201, 2, 455.4, 4059.6, -1, -1), (2, 'R407C.MIX', 202, 1, 400, 3000, 0, -1)")
        Dim host As IDriverFluidi = driver

        Assert.Equal(4, host.TabellaFluidi(False).Rows.Count)
        ' With True, the table starts with MIO.FLSP, the one row inserted with Attivo and Teltavel
        ' both 0.
        Assert.Equal("MIO.FLSP", host.TabellaFluidi(True).Rows(0)("FileName"))
        ' Names match without regard to case. SubCritico_Freon finds fluid rows and
        ' Refrigerante_PROP8 finds refrigerant rows, and an unknown name gives -1.
        Assert.Equal(1L, host.GetIdFluido(Tipi.TipoFluidoConst.SubCritico_Freon, "acqua.flsp"))
        Assert.Equal(2L, host.GetIdFluido(Tipi.TipoFluidoConst.Refrigerante_PROP8, "R407C.MIX"))
        Assert.Equal(-1L, host.GetIdFluido(Tipi.TipoFluidoConst.SubCritico_Freon, "IGNOTO.FLSP"))
        ' GetIdLingua returns the DescriptionID. Id 2 is GLICOLE, Tipologia 12, which
        ' SubCritico_Organico finds and SubCritico_Freon does not.
        Assert.Equal(102L, host.GetIdLingua(Tipi.TipoFluidoConst.SubCritico_Organico, 2))
        Assert.Equal(201L, host.GetIdLingua(Tipi.TipoFluidoConst.Refrigerante_PROP8, 1))
        Assert.Equal(-1L, host.GetIdLingua(Tipi.TipoFluidoConst.SubCritico_Freon, 2))
        Assert.True(host.EsisteFluido("acqua.flsp"))
        ' ARIA.FLD is found although the row holds ARIA.FGSM, and R407C.fld although the row holds
        ' R407C.MIX. ARIA.MIX is not found.
        Assert.True(host.EsisteFluido("ARIA.FLD"))
        Assert.True(host.EsisteFluido("R407C.fld"))
        Assert.False(host.EsisteFluido("ARIA.MIX"))

        ' Listed by OrderID; inactive ones only when asked, quick-pick ones alone when asked.
        Dim nomi() As String = Nothing, ids() As String = Nothing, descrizioni() As String = Nothing
        ' By default only active fluids count, so MIO is left out. The return value is the number
        ' of names.
        Assert.Equal(1, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids))
        Assert.Equal(2, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids, SoloAttivi:=False, vettIdTradFluidi:=descrizioni))
        ' MIO (OrderID 2) comes before ACQUA (OrderID 3). Ids and description ids come back as
        ' strings.
        Assert.Equal({"MIO.FLSP", "ACQUA.FLSP"}, nomi)
        Assert.Equal({"3", "1"}, ids)
        Assert.Equal({"103", "101"}, descrizioni)
        ' R407C.MIX is listed even though Enabled is 0, and it comes first with OrderID 1.
        Assert.Equal(2, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.Refrigerante_PROP8, nomi, ids))
        Assert.Equal({"R407C.MIX", "R134A.FLD"}, nomi)
        Assert.Equal(1, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids, onlyFast:=True))
        ' A kind with no fluids gives -1, while an unregistered database gives 0 below.
        Assert.Equal(-1, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Acqua, nomi, ids))
        ' The driver's own LiquidoPuro_Secondario reaches the same rows as SubCritico_Freon:
        ' activating fluid 3 (MIO) raises the active count to 2.
        driver.SettaAttivaFluido(CDriverFluidi.TipoFluidoConst.LiquidoPuro_Secondario, 3, True)
        Assert.Equal(2, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids))

        ' The activation level: 5 when never set, 0 when there is no such fluid.
        host.SalvaLivelloAttivazioneFLuido(Tipi.TipoFluidoConst.SubCritico_Freon, 1, 3)
        host.SalvaLivelloAttivazioneFLuido(Tipi.TipoFluidoConst.Refrigerante_PROP8, 2, 2)
        Assert.Equal(3, host.GetLivelloAttivazioneFluido(Tipi.TipoFluidoConst.SubCritico_Freon, 1))
        Assert.Equal(5, host.GetLivelloAttivazioneFluido(Tipi.TipoFluidoConst.SubCritico_Freon, 3))
        Assert.Equal(2, host.GetLivelloAttivazioneFluido(Tipi.TipoFluidoConst.Refrigerante_PROP8, 2))
        Assert.Equal(0, host.GetLivelloAttivazioneFluido(Tipi.TipoFluidoConst.SubCritico_Freon, 9))
        ' With threshold 4, ACQUA at level 3 stays and MIO at the default 5 is dropped.
        Assert.Equal(1, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids, consideraAttivazione:=True, attivazione:=4))
        Assert.Equal("ACQUA.FLSP", nomi(0))

        ' PROP8 limits of an enabled refrigerant, else the Teltavel ceiling.
        Assert.Equal(455.0, host.Get_TempMax_PROP8("R134A.FLD"))
        ' R134A is enabled, and its stored 455,4 and 4059,6 come back rounded to 455 and 4060. The
        ' lookup ignores case. R407C (not enabled) and an unknown name both give 100000.
        Assert.Equal(4060.0, host.Get_PressMax_PROP8("r134a.fld"))
        Assert.Equal(100000.0, host.Get_TempMax_PROP8("R407C.MIX"))
        Assert.Equal(100000.0, host.Get_PressMax_PROP8("IGNOTO.FLD"))
        ' The extension is cut off and inner spaces are kept.
        Assert.Equal("R134A OIL ISO VG22", driver.PulisciNomeFluido("R134A.FLD") & " " & driver.PulisciNomeFluido("OIL ISO VG22.FLSP"))

        ' A fluid saved by the driver is listed and built.
        driver.SalvaFluidoSecondario(CDriverFluidi.TipoFluidoConst.LiquidoPuro_Secondario, 5, 105, "NUOVO.FLSP", 5)
        ' After the kind come id 5, description id 105, the file name and OrderID 5. The default
        ' active-only listing now counts 3, and the fluid is built back by id 5.
        Assert.Equal(3, driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids))
        Assert.Equal("NUOVO.FLSP", driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.SubCritico_Freon, 0, 5).FluidName)

        ' A database that is not registered.
        Dim altro As New CDriverFluidi(radice, False, 3)
        ' Database 3 is not registered: the table is Nothing, the id lookup and list count give 0,
        ' and EsisteFluido gives False.
        Assert.Null(altro.TabellaFluidi(False))
        Assert.Equal(0L, altro.GetIdFluido(Tipi.TipoFluidoConst.SubCritico_Freon, "ACQUA.FLSP"))
        Assert.Equal(0, altro.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Freon, nomi, ids))
        Assert.False(altro.EsisteFluido("ACQUA.FLSP"))
    End Sub

    <Fact>
    Public Sub F3_CostruisceIlFluidoDalDatabaseEDaiFile()
        Dim radice As String = Nothing, fileDB As String = Nothing
        Dim driver = Prepara(radice, fileDB)
        ' GLICOLE has GUID G-1, concentration 10 to 60 and category 4. DERIVATO has G-5,
        ' RequiredPressure -1 and no category.
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_SFluids (ID, GUIDFluido, FileName, Tipologia, DescriptionID, OrderID, RequiredPressure, TipoStruttura, ConcMinima, ConcMassima, IdCategoria) VALUES " &
               "(1, 'G-1', 'GLICOLE.FLSM', 12, 102, 1, 0, 1, 10, 60, 4), (5, 'G-5', 'DERIVATO.FLSP', 11, 105, 2, -1, 3, 0, 0, NULL)")
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_Fluids (ID, FileName, DescriptionID, OrderID, Mix, MaxTemp, MaxPress, Enabled) VALUES (1, 'R134A.FLD', 201, 2, 0, 455, 4060, -1), (2, 'R407C.MIX', 202, 1, -1, 400, 3000, -1)")
        ' The file names its refrigerant in brackets after the marker. R134A.FLD has MaxTemp 455
        ' and MaxPress 4060 in the row above.
        File.WriteAllText(Path.Combine(radice, "sfluids", "DERIVATO.FLSP"), "{LIQUIDO DERIVATO PROP8} [R134A.FLD]" & vbCrLf)

        ' A PROP8-derived fluid takes its limits from the refrigerant its file points to.
        Dim cf As CFluido = driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.SubCritico_Freon, 1, 5, bForzaInizializzazione:=True)
        ' RequiredPressure -1 reads as True and the NULL category as 0, and the limits 455 and
        ' 4060 are R134A's.
        Assert.Equal("DERIVATO.FLSP G-5 105 2 True True 0", String.Join(" ", cf.FluidName, cf.GUID, cf.IdDescrizione, cf.OrderID, cf.PressioneRichiesta, cf.Elaborated, cf.IdCategoria))
        ' Backslashes become slashes, so the path compares equal to Path.Combine whichever
        ' separator the driver used.
        Assert.Equal(Path.Combine(radice, "sfluids", "DERIVATO.FLSP"), cf.FluidName_Completed.Replace("\", "/"))
        Assert.Equal(455.0, cf.Temp_Max_K)
        Assert.Equal(4060.0, cf.Press_Max_kPa)
        ' Asked as Organico with id 0, the driver points to CUSTOMFLUID.FLSP in sfluids.
        Assert.Equal(Path.Combine(radice, "sfluids", "CUSTOMFLUID.FLSP"), driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.Organico, 0, 0).FluidName_Completed.Replace("\", "/"))

        ' Shark: fluid 1 is water with liquid 3 at the fluid's concentration; water has polynomials.
        Dim punti As String = String.Join(", ", Enumerable.Range(1, 50))
        ' The 50 property columns hold 1 to 50, so each value read back shows which column it came
        ' from. Water, fluid 1, has molar mass 18, and liquid 3 has 62.
        Esegui(fileDB, "INSERT INTO Tbl_LiquidiPuri VALUES (1, 18, " & punti & ", -1), (3, 62, " & punti & ", 0)")
        Esegui(fileDB, "INSERT INTO Tbl_LiquidiPuri_Equazioni VALUES (1, 273, 373, " & String.Join(", ", Enumerable.Range(1, 20)) & ")")
        ' With myConc 30, the first component gets 1 - 30/100 = 0,7, compared to nine decimals.
        ' The concentration range and category come from GLICOLE's row.
        cf = driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.SubCritico_Organico, 0, 1, SharkCompatibilty:=True, myConc:=30)
        Assert.Equal("10 60 4 False", String.Join(" ", cf.ConcentrazioneMinima, cf.ConcentrazioneMassima, cf.IdCategoria, cf.Elaborated))
        Dim acqua As CLiquido = cf.LiquidoMischela.m_Miscela(1).m_Fluido
        Assert.Equal(0.7, cf.LiquidoMischela.m_Miscela(1).m_Perc, 9)
        Assert.Equal(62.0, cf.LiquidoMischela.m_Miscela(2).m_Fluido.m_Pm)
        Assert.Equal(12.0, acqua.m_dbPropTF(2).Densita)
        ' The equation row gives Tmin 273, Tmax 373 and the twenty coefficients 1 to 20.
        Assert.Equal("273 373 6", String.Join(" ", acqua.m_dbPropTF_Poli.Tmin, acqua.m_dbPropTF_Poli.Tmax, acqua.m_dbPropTF_Poli.Cs(0)))

        ' A refrigerant: its folder by the Mix flag, and with Shark its fast-property coefficients
        ' and bands.
        Esegui(fileDB, "INSERT INTO Tbl_ThermoPhisicalProperties VALUES (1, 2, 3, 1.5, 2, 3, 4, 5, 6, 7.5, 0, 0), " &
               "(1, 1, 14, 0, 0, 0, 0, 0, 0, 0, 250, 300), (1, 2, 14, 0, 0, 0, 0, 0, 0, 0, 200, 250), (1, 1, 15, 0, 0, 0, 0, 0, 0, 0, 1, 10)")
        Esegui(fileDB, "INSERT INTO Tbl_RefrigerantOverHeatingSubcooling VALUES (1, 4, 2, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 9.5)")
        ' Rows with 14 in the third column become temperature bands and the one with 15 a pressure
        ' band, as the counts asserted below show.
        cf = driver.InizializzaRefrigerante(1, 1, SharkCompatibility:=True)
        Assert.Equal(Path.Combine(radice, "fluids", "R134A.FLD"), cf.FluidName_Completed.Replace("\", "/"))
        Assert.Equal(CFluido.eRefrigerant.Pure, cf.TipoRefrigetante)
        Assert.True(cf.UseFastProp)
        ' The expected text writes 1,5 and 7,5 with a comma, so it depends on a current culture
        ' with a comma decimal separator.
        Assert.Equal("1,5 7,5 9,5", String.Join(" ", cf.PtPh(1, 3, 2), cf.PtPh(7, 3, 2), cf.PtPh(12, 17, 4)))
        ' The two temperature bands come back ordered by value: 200 with index 2 first, then 250,
        ' although the 200 row was inserted second.
        Assert.Equal("2 200 2 250 1", String.Join(" ", cf.m_NTemp2, cf.m_QTemp2(0).value, cf.m_QTemp2(0).index, cf.m_QTemp2(1).value, cf.m_NPress2))
        ' R407C has Mix -1, so it is looked for in mixtures, and IndicePosizione 3 reaches INDFL.
        cf = driver.InizializzaRefrigerante(0, 2, IndicePosizione:=3, bForzaInizializzazione:=True)
        Assert.Equal(Path.Combine(radice, "mixtures", "R407C.MIX"), cf.FluidName_Completed.Replace("\", "/"))
        Assert.Equal("Mix True 3", String.Join(" ", cf.TipoRefrigetante, cf.Elaborated, cf.INDFL))

        ' No fluid asked for, and a database that is not registered.
        Assert.Null(driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.SubCritico_Freon, 0, -1))
        ' Id -1 above gives Nothing, and so does any call on database 3, which is not registered.
        Assert.Null(New CDriverFluidi(radice, False, 3).InizializzaRefrigerante(0, 1))
    End Sub

End Class
