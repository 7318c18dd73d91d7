Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Tests how the manager opens and closes registered databases, how paths are resolved among the
''' program, user and debug folders, how a pending .Update file replaces a fluids database,
''' compaction, and the fluids lookup class. Every test registers files through Registra or
''' AggiungiDatabase before calling ConnettiDatabaseTutti, and checks state through each entry's
''' Connessione.
''' </summary>
Public Class ConnessioniTests

    Private Const Fluidi As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Fluidi

    <Fact>
    Public Sub ConnetteEDisconnetteIDatabase()
        Dim g = Gestore()
        CreaDatabase("Fluidi", Path.Combine(g.CartellaProgramma, "Fluidi.mdb"))
        Dim db = Registra(Fluidi, "Fluidi.mdb")
        Dim manca = Registra(Fluidi, "Manca.mdb")
        Dim assoluto As New CDatabaseMDB With {.NomeFile = "Fluidi.mdb", .Percorso = g.CartellaProgramma,
            .TipoDiPercorso = CDatabaseMDB.ETipoDiPercorso.Assoluto, .TipoDiPassword = CDatabaseMDB.ETipoDiPassword.Personalizzata, .Password = "pw"}
        g.AggiungiDatabase(Fluidi, assoluto)

        g.ConnettiDatabaseTutti()
        Assert.Equal(ConnectionState.Open, db.Connessione.State)
        Assert.Equal(ConnectionState.Open, assoluto.Connessione.State)
        ' A registered file that does not exist is skipped, and its Connessione stays Nothing.
        Assert.Null(manca.Connessione)
        ' Connecting gives False for an entry already open (0), one whose file is missing (1) and
        ' an index with no entry (7).
        Assert.False(g.ConnettiDatabaseSpecifico(Fluidi, 0))
        Assert.False(g.ConnettiDatabaseSpecifico(Fluidi, 1))
        Assert.False(g.ConnettiDatabaseSpecifico(Fluidi, 7))

        Assert.True(g.DisconnettiDatabaseSpecifico(Fluidi, 0))
        Assert.Null(db.Connessione)
        ' A second disconnect gives False, since there is no open connection left.
        Assert.False(g.DisconnettiDatabaseSpecifico(Fluidi, 0))
        Assert.True(g.ConnettiDatabaseSpecifico(Fluidi, 0))
        Dim prima = db.Connessione
        Assert.True(g.RiConnettiDatabaseSpecifico(Fluidi, 0))
        ' Reconnecting replaces the connection with a new object instead of reopening the old one.
        Assert.NotSame(prima, db.Connessione)
        Assert.False(g.RiConnettiDatabaseSpecifico(Fluidi, 1))

        g.DisconnettiDatabaseTutti()
        Assert.Null(db.Connessione)
        Assert.Null(assoluto.Connessione)

        g.Reset()
        ' InizializzaSingoloDB takes a full path and opens the database at once, here under
        ' another category.
        g.InizializzaSingoloDB(Tipi.CategorieDiDatabase.Materiali, Path.Combine(g.CartellaProgramma, "Fluidi.mdb"), CDatabaseMDB.ETipoDiPassword.NonImpostata)
        Assert.NotNull(TrovaDB(Tipi.CategorieDiDatabase.Materiali, 0).Connessione)
    End Sub

    <Fact>
    Public Sub LaCopiaDellUtenteEQuellaDiDebugHannoPrecedenza()
        Dim g = Gestore()
        Dim utente As String = NuovaCartella()
        Dim debug As String = NuovaCartella()
        Directory.CreateDirectory(Path.Combine(g.CartellaProgramma, "Dati"))
        Directory.CreateDirectory(Path.Combine(utente, "Comune", "Dati"))
        Directory.CreateDirectory(Path.Combine(debug, "Comune", "Dati"))
        ' A.mdb exists in the program folder and the user copy, and B_Cst.mdb in the program
        ' folder and the debug copy.
        For Each nome In {"A.mdb", "B_Cst.mdb"}
            CreaDatabase("Fluidi", Path.Combine(g.CartellaProgramma, "Dati", nome))
        Next
        CreaDatabase("Fluidi", Path.Combine(utente, "Comune", "Dati", "A.mdb"))
        CreaDatabase("Fluidi", Path.Combine(debug, "Comune", "Dati", "B_Cst.mdb"))
        CreaDatabase("Fluidi", Path.Combine(utente, "C.mdb"))
        g.CartellaUtente = utente
        g.CartellaUtenteDebug = debug

        Dim a = Registra(Fluidi, "A.mdb")
        Dim b = Registra(Fluidi, "B_Cst.mdb")
        a.Percorso = "Dati"
        b.Percorso = "Dati"
        Dim c As New CDatabaseMDB With {.NomeFile = "C.mdb", .Percorso = "", .TipoDiPercorso = CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaUtente}
        g.AggiungiDatabase(Fluidi, c)
        g.ConnettiDatabaseTutti()

        ' Each database connects to its copy outside the program folder, and C.mdb, with an empty
        ' path, resolves directly in the user folder.
        Assert.Equal(Path.Combine(utente, "Comune", "Dati", "A.mdb"), a.Connessione.DataSource)
        Assert.Equal(Path.Combine(debug, "Comune", "Dati", "B_Cst.mdb"), b.Connessione.DataSource)
        Assert.Equal(Path.Combine(utente, "C.mdb"), c.Connessione.DataSource)
    End Sub

    <Fact>
    Public Sub UnAggiornamentoSostituisceIlDatabaseEPortaIFluidiDelVecchio()
        Dim g = Gestore()
        Dim fileDB As String = Path.Combine(g.CartellaProgramma, "Fluidi.mdb")
        CreaDatabase("Fluidi", fileDB)
        CreaDatabase("Fluidi", fileDB & ".Update")
        Const Colonne As String = "INSERT INTO Tbl_NewFluidi_SFluids (ID, GUIDFluido, Tipologia, FileName, DescriptionID, OrderID, Fast, RequiredPressure, Teltavel, TipoStruttura) VALUES "
        ' The row with the long GUID is expected not to survive the update.
        Esegui(fileDB, Colonne & "(1, 'G-1', 11, 'acqua.fld', 5, 1, -1, 0, 0, 1), (2, 'G-2', 12, 'glicole.fld', 6, 2, 0, -1, 0, 2), (3, '20404AF4-787F-4D9D-B6F5-D1A46506E8A1', 11, 'escluso.fld', 7, 3, 0, 0, 0, 1)")
        Esegui(fileDB & ".Update", Colonne & "(1, 'G-1', 11, 'acqua nuova.fld', 5, 1, -1, 0, -1, 1)")
        Registra(Fluidi, "Fluidi.mdb")

        g.ConnettiDatabaseTutti()
        ' After connecting, the .Update file has replaced the database and the old file is kept as
        ' .Old.
        Assert.False(File.Exists(fileDB & ".Update"))
        Assert.True(File.Exists(fileDB & ".Old"))
        ' G-1 takes the updated row, G-2 is carried over from the old file with its values, and
        ' the third row is dropped, giving 2 rows.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_NewFluidi_SFluids"))
        Assert.Equal("acqua nuova.fld", Esegui(fileDB, "SELECT FileName FROM Tbl_NewFluidi_SFluids WHERE ID = 1"))
        Assert.Equal("glicole.fld|6|-1", Esegui(fileDB, "SELECT FileName || '|' || DescriptionID || '|' || RequiredPressure FROM Tbl_NewFluidi_SFluids WHERE GUIDFluido = 'G-2'"))

        g.DisconnettiDatabaseTutti()
        File.Copy(fileDB & ".Old", fileDB & ".Update")
        g.ConnettiDatabaseTutti()
        ' When .Old already exists, the next backup gets the suffix _1 instead of overwriting it.
        Assert.True(File.Exists(fileDB & ".Old_1"))
    End Sub

    <Fact>
    Public Sub CompattaMantieneLeRighe()
        Dim g = Gestore()
        Dim fileDB As String = Path.Combine(g.CartellaProgramma, "Fluidi.mdb")
        CreaDatabase("Fluidi", fileDB)
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_Fluids (ID, FileName, DescriptionID) VALUES (1, 'R134a.fld', 10), (2, 'R410a.mix', 11)")

        ' Compaction goes through a _TEMP file that must be gone afterwards, while every row is
        ' kept.
        g.CompattaDB(fileDB, "")
        Assert.False(File.Exists(Path.Combine(g.CartellaProgramma, "Fluidi_TEMP.mdb")))
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_NewFluidi_Fluids"))
    End Sub

    <Fact>
    Public Sub CercaIFluidiPerNomeFile()
        Dim g = Gestore()
        Dim fileDB As String = Path.Combine(g.CartellaProgramma, "Fluidi.mdb")
        CreaDatabase("Fluidi", fileDB)
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_Fluids (ID, FileName, DescriptionID, RichiediFase) VALUES (1, 'R134a.fld', 10, -1), (2, 'R410A.mix', 11, 0)")
        Esegui(fileDB, "INSERT INTO Tbl_NewFluidi_SFluids (ID, GUIDFluido, Tipologia, FileName, DescriptionID) VALUES (1, 'G-1', 11, 'Acqua.fld', 20)")
        Registra(Fluidi, "Fluidi.mdb")
        g.ConnettiDatabaseTutti()
        Dim supporto As New CSupportFluidi(TrovaDB(Fluidi, 0).Connessione)

        Dim dati As New CSupportFluidi.NewDatiFluido
        ' File names match without folder or case, and Key tells which table answered: "fluids"
        ' or, for Acqua.fld, "sfluids".
        Assert.True(supporto.GetDatiFluido_ByFileName("C:\Fluidi\r134A.FLD", dati))
        Assert.Equal(1, dati.ID)
        Assert.Equal("fluids", dati.Key)
        Assert.True(dati.RichiediFase)
        Assert.True(supporto.GetDatiFluido_ByFileName("acqua.fld", dati))
        Assert.Equal("sfluids", dati.Key)
        Assert.False(supporto.GetDatiFluido_ByFileName("ignoto.fld", dati))

        ' The DescriptionID is returned as language id, and an unknown file gives -1.
        Assert.Equal(11, supporto.GetIdLingua_FluidoFile("R410A.mix"))
        Assert.Equal(-1, supporto.GetIdLingua_FluidoFile("ignoto.fld"))
        ' The description is the file name stripped of its folder and extension.
        Assert.Equal("R410A", supporto.GetDescrFluido("C:\Fluidi\R410A.mix"))
    End Sub

End Class
