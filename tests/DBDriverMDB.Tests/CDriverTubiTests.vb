Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Exercises the tube driver CDriverTubi against tube databases built fresh for each test, mostly
''' through DueDatabase, which creates two tube files and a materials file, registers them and
''' connects them. It then runs ControllaDatabase and only afterwards fills the UID columns and the
''' catalogue, since those statements rely on the schema the check leaves behind. Results are read
''' back through the driver or by querying the file with Esegui. In the calls that take it, database
''' index -1 searches every registered tube database. An index with no registered database (2 here)
''' is expected to give Nothing, zero or False rather than an error.
''' </summary>
Public Class CDriverTubiTests

    Private Const Tubi As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Tubi

    ''' <summary>
    ''' Tube databases 0 and 1 and a materials database (CU, AL), checked by the drivers as the host
    ''' does. Each tube database holds two smooth tubes L(db)-1 and L(db)-2; database 0 holds the
    ''' catalogue: types 1 and 2 (3 disabled), subtypes 1 smooth, 2 grooved (type 1), 3 finned,
    ''' 4 porous (type 2), and the thicknesses, layouts, porosity data and applications.
    ''' </summary>
    Private Function DueDatabase() As String()
        Dim g = Gestore()
        Dim files(1) As String
        For i As Integer = 0 To 1
            ' The file goes into the program folder and is registered by bare name.
            ' CGestDatabaseTests shows such an entry is resolved relative to the program folder,
            ' so registration index i matches files(i).
            files(i) = CreaDatabase("Tubi", Path.Combine(g.CartellaProgramma, "Tubi" & i & ".mdb"))
            ' Tube 1 gets two materials and two wall layers (0.5 + 0.25 mm); tube 2 has one
            ' material and an empty second UID. T2 and T3 read these values back as default
            ' materials and diameters.
            Esegui(files(i), "INSERT INTO Tbl_TubiLisci (IdTuboLiscio, Descrizione, RapR1, RapR2, DiametroEst, SpessoreMat1, SpessoreMat2, CorrugFactor, Material1UID, Material2UID) VALUES " &
                   "(1, 'Liscio " & i & "-1', 1.1, 0.9, 12.7, 0.5, 0.25, 1.2, 'CU', 'AL'), (2, 'Liscio " & i & "-2', 1, 1, 9.52, 0.3, 0, 1, 'AL', '')")
            Registra(Tubi, "Tubi" & i & ".mdb")
        Next
        Dim fileMat = CreaDatabase("Materiali", Path.Combine(g.CartellaProgramma, "Materiali.mdb"))
        Esegui(fileMat, "INSERT INTO Tbl_Materiali (MaterialID, Description, IdTraduzione, ThermalConductivity, Density, Price) VALUES (1, 'Rame', -1, 390, 8900, 9), (2, 'Alluminio', -1, 220, 2700, 3)")
        Registra(Tipi.CategorieDiDatabase.Materiali, "Materiali.mdb")
        ' Every file must be connected before any driver check runs, because the drivers query
        ' through the registered connections.
        g.ConnettiDatabaseTutti()
        ' MaterialUID is not in the INSERT above; it is set only after the materials check, so the
        ' column exists when the UPDATE runs. Tubes refer to materials by these 'CU' and 'AL'
        ' UIDs.
        Assert.True(New CDriverMateriali().ControllaDatabase(0))
        Esegui(fileMat, "UPDATE Tbl_Materiali SET MaterialUID = CASE MaterialID WHEN 1 THEN 'CU' ELSE 'AL' END")

        Dim driver As New CDriverTubi
        For i As Integer = 0 To 1
            Assert.True(driver.ControllaDatabase(i))
            ' TubeUID is built from the database index and the row id, e.g. 'L1-' || 2 gives
            ' 'L1-2'. SpessoreUID is emptied, which T3 later sees reported as "#12#".
            Esegui(files(i), "UPDATE Tbl_TubiLisci SET TubeUID = 'L" & i & "-' || IdTuboLiscio, SpessoreUID = ''")
        Next
        ' In T1 the three ';'-terminated lists of each type and subtype act as the Shell,
        ' Coassiali and TubeInTube mode lists. Enabled flags are -1 or 0. Type 3 and application 5
        ' are disabled, so they are expected never to be listed.
        For Each istruzione As String In {
            "INSERT INTO Tbl_Tipologie VALUES (1, 'Lisci', 100, -1, '3;12;', '1;', ''), (2, 'Speciali', 200, -1, '5;', '', '2;'), (3, 'Vecchi', 300, 0, '3;', '1;', '2;')",
            "INSERT INTO Tbl_SottoTipologie VALUES (1, 1, 'Liscio', 101, -1, 2, '3;', '1;', '', 'Tbl_TubiLisci', 1, -1), (2, 1, 'Rigato', 102, -1, 1, '12;', '', '', 'Tbl_TubiGrooved', 71, 0), " &
                "(3, 2, 'Alettato', 103, -1, 1, '5;', '', '2;', 'Tbl_TubiAletRad', 2, 0), (4, 2, 'Poroso', 104, -1, 2, '', '', '2;', 'Tbl_TubiSpeciali', 3, 0)",
            "INSERT INTO Tbl_Spessori (IdSpessore, SpessoreTubo, Spessore, Descrizione, Tipo, IdTipo, [Default], SpessoreUID) VALUES (1, 0.5, 0.5, '0,5 mm', 'A', 1, -1, 'S1'), (2, 1, 1, '1 mm', 'A', 1, 0, 'S2'), (3, 0.8, 0.8, '0,8 mm', 'B', 2, 0, 'S3')",
            "INSERT INTO Tbl_TipiSpessori VALUES (2, 'Acciaio'), (1, 'Rame')",
            "INSERT INTO Tbl_Dati_Porosity VALUES (1, 'Rame sinterizzato', 0.5, 0.01, 0.25), (2, 'Nichel', 0.6, 0.02, 0.5)",
            "INSERT INTO Tbl_DisposizioneTubi VALUES (1, 'Quadrata', 200), (2, 'Triangolare', 201)",
            "INSERT INTO Tbl_Applicazioni VALUES (2, 'Shell and tube', -1), (4, 'Coassiali', -1), (5, 'Vecchia', 0)",
            "INSERT INTO Tbl_Applicazioni_Modalita VALUES (2, 3, 'Evaporatore', 0, -1, -1), (2, 12, 'Condensatore', 300, -1, 0), (2, 7, 'Spento', 0, 0, -1)",
            "INSERT INTO Tbl_TubiParametri VALUES (1, 1, 'Passo', 0, 20, 'Passo', 5)",
            "INSERT INTO Tbl_IndiciCalcolo VALUES (2, 1, 'Standard', 0, '3;12;', 'std.png', -1, 0, 0), (2, 4, 'Bifase', 400, '3;', NULL, -1, -1, -1), (2, 5, 'Spento', 0, '3;', '', 0, -1, 0)",
            "INSERT INTO Tbl_IndiciCalcolo_Parametri VALUES (1, 1, 'Passo', 0, 2, -1), (1, 2, 'Angolo', 500, 1, 0)"}
            ' Only database 0 receives the catalogue, so the catalogue lookups on database 1 (as
            ' in T4) come back empty rather than Nothing.
            Esegui(files(0), istruzione)
        Next
        Return files
    End Function


    <Fact>
    Public Sub T1_CaricaTipologieESottotipologie()
        DueDatabase()
        Dim d As New CDriverTubi
        ' With Shell and mode 12, only Lisci has 12 in its Shell list ('3;12;'); Speciali's '5;'
        ' does not.
        Assert.Equal("Lisci=100/1", Voci(d.CaricaTipologieTubi(0, CategorieApplicazione.Shell, 12)))
        ' Mode 2 is not listed in "3;12;": only whole entries match.
        Assert.Equal({0, 0}, {d.CaricaTipologieTubi(0, CategorieApplicazione.Shell, 2).Count, d.CaricaSottoTipologieTubi(0, 1, CategorieApplicazione.Shell, 2).Count})
        ' Mode -1 accepts any mode, so both enabled types with a non-empty Shell list are
        ' returned, while disabled Vecchi is left out.
        Assert.Equal("Lisci=100/1|Speciali=200/2", Voci(d.CaricaTipologieTubi(0, CategorieApplicazione.Shell, -1)))
        Assert.Equal("Lisci=100/1", Voci(d.CaricaTipologieTubi(0, CategorieApplicazione.Coassiali, 1)))
        Assert.Equal("Speciali=200/2", Voci(d.CaricaTipologieTubi(0, CategorieApplicazione.TubeInTube, 2)))
        ' Tutte returns every enabled type even for mode 7, which appears in no list, so with
        ' Tutte the mode is not checked.
        Assert.Equal("Lisci=100/1|Speciali=200/2", Voci(d.CaricaTipologieTubi(0, CategorieApplicazione.Tutte, 7)))
        ' No list serves Batterie, so the result is an empty list rather than Nothing.
        Assert.Equal(0, d.CaricaTipologieTubi(0, CategorieApplicazione.Batterie, -1).Count)

        ' With Nessuna both subtypes of type 1 come back, Rigato before Liscio. This matches their
        ' sixth values (1 and 2), not their ids.
        Assert.Equal("Rigato=102/2|Liscio=101/1", Voci(d.CaricaSottoTipologieTubi(0, 1, CategorieApplicazione.Nessuna, 0)))
        Assert.Equal("Liscio=101/1", Voci(d.CaricaSottoTipologieTubi(0, 1, CategorieApplicazione.Shell, 3)))
        Assert.Equal("Alettato=103/3|Poroso=104/4", Voci(d.CaricaSottoTipologieTubi(0, 2, CategorieApplicazione.TubeInTube, 2)))

        ' The tube kind comes from the subtype's IndiceEnumerato (71 for subtype 2, 3 for subtype
        ' 4); an unknown subtype gives the zero value of ETipoTubo.
        Assert.Equal({ETipoTubo.Grooved, ETipoTubo.Porosi, CType(0, ETipoTubo)}, {d.GetTipoTubo(0, 2), d.GetTipoTubo(0, 4), d.GetTipoTubo(0, 9)})
        Assert.Null(d.CaricaTipologieTubi(2, CategorieApplicazione.Tutte, -1))
        Assert.Null(d.CaricaSottoTipologieTubi(2, 1, CategorieApplicazione.Tutte, -1))
    End Sub

    <Fact>
    Public Sub T2_ListeDeiTubiEDoveStanno()
        Dim files = DueDatabase()
        ' Link rows tie a tube UID to an application and mode; db 1 deliberately stores 'l1-1' in
        ' lower case.
        Esegui(files(0), "INSERT INTO Tbl_Applicazioni_Modalita_Tubo VALUES ('L0-2', 2, 3, 1, 'a.txt')")
        Esegui(files(1), "INSERT INTO Tbl_Applicazioni_Modalita_Tubo VALUES ('l1-1', 2, 12, 4, 'b.txt'), ('L1-2', 4, 1, 1, 'c.txt')")
        Dim d As New CDriverTubi

        Assert.Equal("Liscio 0-1=1/L0-1|Liscio 0-2=2/L0-2", Voci(d.CaricaListaTubi(0, 1)))
        Dim tutti = d.CaricaListaTubi(-1, 1)
        Assert.Equal("Liscio 0-1=1/L0-1|Liscio 0-2=2/L0-2|Liscio 1-1=1/L1-1|Liscio 1-2=2/L1-2", Voci(tutti))
        ' Obj carries the index of the database each tube came from, which is how callers tell
        ' apart tubes with the same id in different files.
        Assert.Equal({0, 0, 1, 1}, {tutti(0).Obj, tutti(1).Obj, tutti(2).Obj, tutti(3).Obj})
        ' Only tubes linked to application 2 pass the Shell filter: L0-2 in db 0 and, despite its
        ' lower-case link, L1-1 in db 1. L1-2 is linked to application 4.
        Assert.Equal("Liscio 0-2=2/L0-2|Liscio 1-1=1/L1-1", Voci(d.CaricaListaTubi(-1, 1, CategorieApplicazione.Shell)))
        Assert.Equal(0, d.CaricaListaTubi(0, 9).Count)

        ' The UID lookup ignores case ("l1-2" finds db 1); an unknown UID or unknown subtype gives
        ' -1.
        Assert.Equal({1, -1, -1}, {d.GetIndexdb_byGUID("l1-2", 1), d.GetIndexdb_byGUID("ignoto", 1), d.GetIndexdb_byGUID("L0-1", 9)})
        Assert.Equal({12.7, 0.0}, {d.GetDiametroEsterno(-1, "L1-1", 1), d.GetDiametroEsterno(-1, "ignoto", 1)})
        Assert.Equal({"CU", "AL", ""}, {d.GetMaterialeDefautTubo(-1, "L1-1", 1), d.GetMaterialeDefautTubo(-1, "L1-1", 1, True), d.GetMaterialeDefautTubo(0, "ignoto", 1)})
        Assert.Null(d.CaricaListaTubi(2, 1))
        Assert.Null(d.GetMaterialeDefautTubo(-1, "ignoto", 1))
    End Sub

    <Fact>
    Public Sub T3_LeggeSalvaEdEliminaUnTuboPerOgniTipoDiTabella()
        Dim files = DueDatabase()
        Dim d As New CDriverTubi
        ' The copper material is loaded from the materials database by its UID so the new tubes
        ' below can reference it.
        Dim rame = New CDriverMateriali().InizializzaMateriale(0, "CU")

        ' A smooth tube (nRigati) read, changed and saved in place.
        Dim t As CTubo = d.InizializzaTubo(-1, 0, "L1-1", 1)
        ' The derived values follow from the row: wall 0.5 + 0.25 = 0.75 mm, inner diameter 12.7 -
        ' 2 × 0.75 = 11.2 mm. The materials resolve through CU and AL to the materials database
        ' descriptions.
        Assert.Equal("nRigati|1|L1-1|Liscio 1-1|1,1|12,7|11,2|0,75|1,2|#12#|0|1|Rame|Alluminio", String.Join("|", t.Tipo, t.IdTipologia, t.GUID, t.Descrizione, t.RapR1, t.DiametroEsterno.ValD("mm"),
            t.DiametroInterno.ValD("mm"), t.SpessoreTubo.ValD("mm"), t.CorrugFactor, t.SpessoreUID, t.ForoSetto.ValD("mm"), t.SurfaceFactor, t.MaterialeInterno.Descrizione, t.MaterialeEsterno.Descrizione))
        t.Descrizione = "Liscio 15"
        t.SpessoreUID = "S2"
        t.MaterialeEsterno = Nothing
        t.Code = "C15"
        ' The save returns the existing UID and rewrites the row in database 1 in place. Clearing
        ' MaterialeEsterno stores an empty Material2UID.
        Assert.Equal("L1-1", d.SalvaTubo(-1, t, 1))
        Assert.Equal("Liscio 15|S2|CU||C15", Esegui(files(1), "SELECT Descrizione || '|' || SpessoreUID || '|' || Material1UID || '|' || Material2UID || '|' || Code FROM Tbl_TubiLisci WHERE TubeUID = 'L1-1'"))

        ' New tubes of the other kinds: grooved, finned, porous.
        Dim g As New CTubo With {.Tipo = ETipoTubo.Grooved, .Descrizione = "Rigato", .SurfaceFactor = 1.8, .GroovesNumber = 60, .ApexAngle = 40, .MaterialeInterno = rame}
        g.DiametroEsterno.ValD("mm") = 9.52
        g.SpessoreInterno.ValD("mm") = 0.3
        Dim a As New CTubo With {.Tipo = ETipoTubo.Alettati, .Descrizione = "Alettato", .NAletteMetro = 750, .GlobalFactor = 0.9, .MaterialeTubo = rame}
        a.DiametroEsternoSottoAletta.ValD("mm") = 16.5
        Dim p As New CTubo With {.Tipo = ETipoTubo.Porosi, .Descrizione = "Poroso", .IdTipoPorosity = 2, .MaterialeTubo = rame}
        p.DiametroEsterno.ValD("mm") = 16
        Dim guid = {d.SalvaTubo(0, g, 2), d.SalvaTubo(0, a, 3), d.SalvaTubo(1, p, 4)}
        Assert.Equal(guid, {g.GUID, a.GUID, p.GUID})

        g = d.InizializzaTubo(0, 0, guid(0), 2)
        ' Inner diameter 9.52 - 2 × 0.3 = 8.92 mm. The material set as MaterialeInterno reads back
        ' as MaterialeTubo, and the empty thickness UID again becomes "#12#".
        Assert.Equal("Grooved|Rigato|8,92|1,8|60|40|Rame|#12#", String.Join("|", g.Tipo, g.Descrizione, g.DiametroInterno.ValD("mm"), g.SurfaceFactor, g.GroovesNumber, g.ApexAngle, g.MaterialeTubo.Descrizione, g.SpessoreUID))
        a = d.InizializzaTubo(-1, 0, guid(1), 3)
        ' IdTipologia 2 is taken from the catalogue row of subtype 3, not from the saved object.
        Assert.Equal("Alettati|2|Alettato|16,5|750|0,9|Rame", String.Join("|", a.Tipo, a.IdTipologia, a.Descrizione, a.DiametroEsternoSottoAletta.ValD("mm"), a.NAletteMetro, a.GlobalFactor, a.MaterialeTubo.Descrizione))
        ' For a finned tube GetDiametroEsterno returns the under-fin diameter, and the default
        ' material is its single tube material.
        Assert.Equal({"16,5", "CU", "CU"}, {d.GetDiametroEsterno(0, guid(1), 3).ToString, d.GetMaterialeDefautTubo(0, guid(1), 3), d.GetMaterialeDefautTubo(0, guid(0), 2)})
        p = d.InizializzaTubo(-1, 0, guid(2), 4)
        Assert.Equal("Porosi|Poroso|16|2|Rame", String.Join("|", p.Tipo, p.Descrizione, p.DiametroEsterno.ValD("mm"), p.IdTipoPorosity, p.MaterialeTubo?.Descrizione))
        ' Saving again through index -1 updates the porous tube where it lives, so database 1
        ' still holds one row with the id 1 given on first save.
        d.SalvaTubo(-1, p, 4)
        Assert.Equal("1|16.0|CU|2", Esegui(files(1), "SELECT IdTuboLiscio || '|' || DiametroEst || '|' || MaterialUID || '|' || IdPorosity FROM Tbl_TubiSpeciali"))

        d.EliminaTubo(-1, t, 1)
        d.EliminaTubo(0, a, 3)
        ' Deleting an unknown UID must not throw; the following count shows only L1-1 was removed
        ' from the four smooth tubes.
        d.EliminaTubo(-1, New CTubo With {.GUID = "ignoto"}, 1)
        Assert.Equal(3, d.CaricaListaTubi(-1, 1).Count)
        Assert.Equal(0, d.CaricaListaTubi(0, 3).Count)

        ' Unknown UIDs, a subtype outside the catalogue, or a missing database all give Nothing
        ' instead of throwing.
        Assert.Null(d.InizializzaTubo(0, 0, "ignoto", 1))
        Assert.Null(d.InizializzaTubo(-1, 0, "ignoto", 1))
        Assert.Null(d.InizializzaTubo(0, 0, "L0-1", 9))
        Assert.Null(d.SalvaTubo(2, g, 2))
        Assert.Null(d.SalvaTubo(0, g, 9))
    End Sub

    <Fact>
    Public Sub T4_SpessoriDeiTubi()
        DueDatabase()
        Dim d As New CDriverTubi
        ' All three thicknesses are returned, in id order, with the UID as Obj.
        Assert.Equal("0,5=1/S1|1=2/S2|0,8=3/S3", Voci(d.CaricaSpessoriTubi(0)))
        Assert.Equal("Rame=1/1|Acciaio=2/2", Voci(d.CaricaTipiSpessoriTubi(0)))
        ' The type letter matches regardless of case ('a' finds type 'A').
        Assert.Equal("1 mm=2/S2|0,5 mm=1/S1", Voci(d.CaricaSpessoriTubiByTipo(0, "a")))
        ' The one-argument overload filters on IdTipo and returns a DataTable. Its flag column
        ' turns the stored -1/0 into True/False.
        Dim dt = d.CaricaSpessoriTubiByTipo(1)
        Assert.Equal("0,5 mm|1|S1|0,5|True;1 mm|2|S2|1|False", String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        ' The UID lookup ignores case, and an unknown UID gives 0 rather than an error.
        Assert.Equal({1.0, 0.8, 0.0}, {d.GetSpessoreValore(0, "s2"), d.GetSpessoreValore(0, "S3"), d.GetSpessoreValore(0, "ignoto")})
        Assert.Equal({"B", ""}, {d.GetTipoSpessoreByUID(0, "S3"), d.GetTipoSpessoreByUID(0, "ignoto")})
        Assert.Equal({True, False, False}, {d.TipologiaSpessori(1), d.TipologiaSpessori(2), d.TipologiaSpessori(9)})
        Assert.Equal(0, d.CaricaSpessoriTubi(1).Count)
        Assert.Null(d.CaricaSpessoriTubi(2))
        Assert.Equal(0.0, d.GetSpessoreValore(2, "S1"))
        Assert.Null(d.GetTipoSpessoreByUID(2, "S1"))
    End Sub

    <Fact>
    Public Sub T5_MaterialiEApplicazioniDelTubo()
        Dim files = DueDatabase()
        Dim d As New CDriverTubi
        Dim mat As New CUniList
        ' The list may hold the same material twice; the duplicate CU is kept when saved.
        For Each m In {"CU", "AL", "CU"}
            mat.AddItem(m, -1, m)
        Next
        Assert.True(d.SalvaCompMat(0, "L0-1", mat))
        Assert.True(d.SalvaCompMat(1, "L0-1", mat))
        mat.Remove(-1)
        mat.AddItem("AL", -1, "AL")
        Assert.True(d.SalvaCompMat(1, "L0-1", mat))
        ' Only three entries come back, in the order last saved, so saving a tube's list a second
        ' time replaces it instead of adding to it.
        Assert.Equal("AL=-1/AL|CU=-1/CU|AL=-1/AL", Voci(d.CaricaCompMat(-1, "L0-1")))
        Assert.Equal(0, d.CaricaCompMat(0, "ignoto").Count)

        Dim app = d.CaricaCompAppMode(0, "L0-1")
        app.Rows.Add(2, 3, Nothing, True)
        app.Rows.Add(4, 1, Nothing, False)
        Assert.True(d.SalvaCompAppMode(0, "L0-1", app))
        Assert.Equal("2|3|L0-1|True;4|1|L0-1|False", String.Join(";", d.CaricaCompAppMode(0, "L0-1").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        ' The flag is stored in the file as -1 for True and 0 for False.
        Assert.Equal("-1,0", Esegui(files(0), "SELECT group_concat(MultiCalc) FROM Tbl_Applications_Comp"))
        Assert.Equal({True, False, False}, {d.CaricaMultiCalcState(0, "L0-1", 2, 3), d.CaricaMultiCalcState(0, "L0-1", 4, 1), d.CaricaMultiCalcState(0, "L0-1", 9, 9)})
        d.SalvaMultiCalcState(0, "L0-1", 4, 1, True)
        d.SalvaMultiCalcState(0, "L0-1", 2, 3, False)
        ' Saving a state for a pair that has no row does not create one: the count stays at 2.
        d.SalvaMultiCalcState(0, "L0-1", 9, 9, True)
        Assert.Equal({False, True}, {d.CaricaMultiCalcState(0, "L0-1", 2, 3), d.CaricaMultiCalcState(0, "L0-1", 4, 1)})
        Assert.Equal(2L, Esegui(files(0), "SELECT COUNT(*) FROM Tbl_Applications_Comp"))

        ' With no database these calls give Nothing, or False for the Boolean reader, rather than
        ' throwing.
        Assert.Null(d.SalvaCompMat(2, "L0-1", mat))
        Assert.Null(d.CaricaCompAppMode(2, "L0-1"))
        Assert.Null(d.SalvaCompAppMode(2, "L0-1", app))
        Assert.False(d.CaricaMultiCalcState(2, "L0-1", 2, 3))
    End Sub

    <Fact>
    Public Sub T6_PorositaEDisposizioni()
        DueDatabase()
        Dim d As New CDriverTubi
        ' Porosity entries carry their id but an empty Obj.
        Assert.Equal("Rame sinterizzato=1/|Nichel=2/", Voci(d.GetPorosityDataList(0)))
        Dim id As Integer = -1, porosita As Double = -1, raggio As Double = -1, permeabilita As Double = -1
        ' The description match ignores case ("nichel"), and the four ByRef outputs are
        ' overwritten with id, porosity, radius and permeability.
        d.SetPorosityData(0, "nichel", id, porosita, raggio, permeabilita)
        Assert.Equal({2.0, 0.6, 0.02, 0.5}, {id, porosita, raggio, permeabilita})
        ' An unknown description leaves the ByRef values as they were, so id is still 2.
        d.SetPorosityData(0, "ignoto", id, porosita, raggio, permeabilita)
        Assert.Equal(2, id)

        Assert.Equal("Quadrata=200/1|Triangolare=201/2", Voci(d.CaricaDisposizioniTubi(0)))
        ' The lookup by id returns the description, and the lookup by description
        ' (case-insensitive) returns the id as text. Unknown values give Nothing.
        Assert.Equal({"Triangolare", Nothing}, {d.GetDisposizioneTuboByGUID(0, 2), d.GetDisposizioneTuboByGUID(0, 9)})
        Assert.Equal({"1", Nothing}, {d.GetDisposizioneTuboByDescr(0, "quadrata"), d.GetDisposizioneTuboByDescr(0, "ignota")})
        Assert.Null(d.GetPorosityDataList(2))
        Assert.Null(d.CaricaDisposizioniTubi(2))
    End Sub

    <Fact>
    Public Sub T7_FileDiCalcoloDelTubo()
        Dim files = DueDatabase()
        Dim d As New CDriverTubi
        ' SalvaTuboFile writes into the Tubes folder under the program folder, which must exist
        ' beforehand.
        Dim cartella = Path.Combine(GestoreCorrente.CartellaProgramma, "Tubes")
        Directory.CreateDirectory(cartella)

        Dim f As New CTuboFile With {.Filename = "L1-1_1.txt", .IdApplicazione = 2, .IdModalita = 3}
        f.IndiceCalcolo(0) = 1
        f.IndiceCalcolo(1) = 4
        f.Parametro(0, 0) = 1.5
        f.Parametro(0, 19) = -2.25
        f.Parametro(1, 5) = 1000
        d.SalvaTuboFile(f)
        Dim righe = File.ReadAllText(Path.Combine(cartella, "L1-1_1.txt")).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"1,4", "1.5" & String.Concat(Enumerable.Repeat(",0.", 18)) & ",-2.25"}, righe.Take(2).ToArray())
        d.SalvaParametriTuboFile(1, "L1-1", False, f)
        f.Filename = "L1-1_2.txt"
        f.IndiceCalcolo(0) = 2
        ' Registering the same file and index twice leaves a single entry, so the list holds
        ' indices 1 and 2 once each.
        d.SalvaParametriTuboFile(1, "L1-1", True, f)
        d.SalvaParametriTuboFile(1, "L1-1", True, f)
        Assert.Equal({1, 2}, d.CaricaListaTuboFile(1, "L1-1", 2, 3))

        ' Index -1 finds the tube in database 1. The file is read back into a new object whose
        ' Percorso ends with a path separator.
        Dim letto = d.CaricaParametriTuboFile(-1, "L1-1", 2, 3, 1)
        Assert.Equal("L1-1_1.txt|2|3|1|4|1,5|-2,25|1000", String.Join("|", letto.Filename, letto.IdApplicazione, letto.IdModalita, letto.IndiceCalcolo(0), letto.IndiceCalcolo(1), letto.Parametro(0, 0), letto.Parametro(0, 19), letto.Parametro(1, 5)))
        Assert.Equal(GestoreCorrente.CartellaProgramma & "\Tubes\", letto.Percorso)
        ' The row of index 2 names a file that was never written: it is skipped.
        Assert.Null(d.CaricaParametriTuboFile(1, "L1-1", 2, 3, 2))
        ' Asking for index 9 with the True flag falls back to the first usable file, L1-1_1.txt.
        Assert.Equal("L1-1_1.txt", d.CaricaParametriTuboFile(1, "L1-1", 2, 3, 9, True).Filename)

        f.IndiceCalcolo(0) = 1
        ' With False, the earlier rows for this application and mode give way: only index 1
        ' remains, now naming L1-1_2.txt.
        d.SalvaParametriTuboFile(1, "L1-1", False, f)
        Assert.Equal({1}, d.CaricaListaTuboFile(1, "L1-1", 2, 3))
        Assert.Equal("L1-1_2.txt", Esegui(files(1), "SELECT Filename FROM Tbl_Applicazioni_Modalita_Tubo"))
        Assert.Null(d.CaricaParametriTuboFile(-1, "ignoto", 2, 3, 1))
        Assert.Null(d.CaricaListaTuboFile(2, "L1-1", 2, 3))
    End Sub

    <Fact>
    Public Sub T8_ApplicazioniModalitaEIndiciDiCalcolo()
        DueDatabase()
        Dim d As New CDriverTubi
        ' Disabled application 5 is not listed.
        Assert.Equal("Shell and tube=2/2|Coassiali=4/4", Voci(d.CaricaApplicazioni(0)))
        ' A mode with a non-zero translation id (300) is shown by that id here, and disabled mode
        ' 7 is left out.
        Assert.Equal("Evaporatore=3/3|300=12/12", Voci(d.CaricaApplicazioni_Modalita(0, 2)))
        Dim par = d.CaricaParametriTubo(0, ETipoTubo.nRigati)
        ' A SurfaceFactor entry precedes the database's own Passo row, whose Obj holds the stored
        ' value 5.
        Assert.Equal("1019=13/SurfaceFactor|Passo=1/Passo", Voci(par))
        Assert.Equal({"0", "5"}, {par(0).Obj, par(1).Obj})
        ' Indices whose mode list contains the mode are returned, and disabled index 5 is not.
        ' Mode 2 matches no list.
        Assert.Equal("Standard=1/1|400=4/4", Voci(d.CaricaConfigurazioniTuboCalcolo(0, 2, 3)))
        Assert.Equal("Standard=1/1", Voci(d.CaricaConfigurazioniTuboCalcolo(0, 2, 12)))
        Assert.Equal(0, d.CaricaConfigurazioniTuboCalcolo(0, 2, 2).Count)
        Assert.Equal("400=4/4", Voci(d.CaricaConfigurazioniTuboCalcolo(0, 2, 12, True)))
        ' Evaporatore and Condensatore differ in the last flag, and Spento is disabled, so it
        ' gives False even though its flag is set.
        Assert.Equal({True, False, False}, {d.Applicazione_Modalita_Richiede2Fase(0, 2, 3), d.Applicazione_Modalita_Richiede2Fase(0, 2, 12), d.Applicazione_Modalita_Richiede2Fase(0, 2, 7)})
        Assert.Equal({True, False}, {d.IndiceCalcolo_Richiede2Fase(0, 2, 4), d.IndiceCalcolo_Richiede2Fase(0, 2, 5)})
        Assert.Equal({"std.png", ""}, {d.GetPicFilename(0, 2, 1), d.GetPicFilename(0, 2, 9)})
        Dim dt = d.CaricaDatiParametri(0, 1)
        ' Parameter rows come ordered by their order value (Angolo 1, Passo 2), with the -1/0 flag
        ' turned into True/False.
        Assert.Equal("1|2|Angolo|False|500;1|1|Passo|True|0", String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray))))
        Assert.Null(d.CaricaApplicazioni(2))
        Assert.Null(d.CaricaConfigurazioniTuboCalcolo(2, 2, 3))
        Assert.False(d.Applicazione_Modalita_Richiede2Fase(2, 2, 3))
        Assert.Null(d.GetPicFilename(2, 2, 1))
    End Sub

    <Fact>
    Public Sub T9_ControllaDatabaseAggiornaLoSchema()
        Dim g = Gestore()
        ' This test builds its own single database: smooth and grooved tubes without UIDs or
        ' surface factors, plus subtype 5 pointing at a table the file lacks.
        Dim file = CreaDatabase("Tubi", Path.Combine(g.CartellaProgramma, "Tubi.mdb"))
        Esegui(file, "INSERT INTO Tbl_TubiLisci (IdTuboLiscio, Descrizione) VALUES (1, 'A'), (2, 'B')")
        Esegui(file, "INSERT INTO Tbl_TubiGrooved (IdTuboLiscio, Descrizione) VALUES (1, 'C')")
        Esegui(file, "INSERT INTO Tbl_SottoTipologie (IDSottotipologia, Tabella, IndiceEnumerato, IdTipologia) VALUES (5, 'Tbl_Wolverine_EvapSpray', 2, 2)")
        Registra(Tubi, "Tubi.mdb")
        ' Manca.mdb is registered at index 1 but never created, so it stays unconnected.
        Registra(Tubi, "Manca.mdb")
        g.ConnettiDatabaseTutti()
        Dim d As New CDriverTubi

        Assert.True(d.ControllaDatabase(0))
        ' Running the check twice must succeed and still leave exactly two distinct 36-character
        ' TubeUIDs.
        Assert.True(d.ControllaDatabase(0))
        Assert.Equal(2L, Esegui(file, "SELECT COUNT(DISTINCT TubeUID) FROM Tbl_TubiLisci WHERE length(TubeUID) = 36"))
        ' The check fills a missing SurfaceFactor with 1.0 in both tube tables.
        Assert.Equal("1.0|1.0", Esegui(file, "SELECT group_concat(SurfaceFactor, '|') FROM Tbl_TubiLisci"))
        Assert.Equal(1.0, Esegui(file, "SELECT SurfaceFactor FROM Tbl_TubiGrooved"))
        ' Parameter rows are added for types 1 and 71.
        Assert.Equal("1/13/11;71/11/11", Esegui(file, "SELECT group_concat(IdTipologia || '/' || IdParametro || '/' || Ordine, ';') FROM Tbl_TubiParametri"))
        ' EsisteCampoApp matches column names regardless of case.
        Assert.Equal({True, True, False}, {d.EsisteCampoApp(0, "code"), d.EsisteCampoApp(0, "SpessoreUID"), d.EsisteCampoApp(0, "Manca")})

        ' A finned tube in a spray table that ControllaDatabase created.
        Dim a As New CTubo With {.Tipo = ETipoTubo.Alettati, .Descrizione = "Spray", .NAletteMetro = 1000, .Code = "W"}
        a.DiametroEsternoSottoAletta.ValD("mm") = 18
        ' Saving through subtype 5 and reading back with the returned UID proves the spray table
        ' is usable.
        a = d.InizializzaTubo(0, 0, d.SalvaTubo(0, a, 5), 5)
        Assert.Equal("Spray|1000|W|18", String.Join("|", a.Descrizione, a.NAletteMetro, a.Code, a.DiametroEsternoSottoAletta.ValD("mm")))

        ' An unconnected file and an unregistered index both make the check return False.
        Assert.False(d.ControllaDatabase(1))
        Assert.False(d.ControllaDatabase(2))
        Assert.False(d.EsisteCampoApp(1, "Code"))
    End Sub

End Class
