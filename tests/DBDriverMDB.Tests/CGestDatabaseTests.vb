Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Tests the database manager obtained from Gestore: only one instance may exist, databases are
''' added, found and removed per category, labels are looked up for enum values, the registry is
''' saved, loaded and merged as XML, and text files are written and read. Each test takes the
''' manager from Gestore and works through that one object, with module functions such as TrovaDB
''' and ListaIndiciDatabase seeing the same registrations.
''' </summary>
Public Class CGestDatabaseTests

    <Fact>
    Public Sub SecondaIstanzaDaErrore9991EFluidiRicadonoSulProgramma()
        Dim g = Gestore()
        ' A second manager cannot be built while one exists. The constructor throws and leaves
        ' 9991 in Err.Number, which is cleared so later VB error checks start clean.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New CGestDatabase)
        Assert.Equal(9991, Err.Number)
        Err.Clear()

        g.CartellaFluidi(1) = "/fluidi"
        ' Fluids folder 0 follows the program folder, while folder 1 keeps the value assigned.
        Assert.Equal(g.CartellaProgramma, g.CartellaFluidi(0))
        Assert.Equal("/fluidi", g.CartellaFluidi(1))
    End Sub

    <Fact>
    Public Sub AggiungeTrovaERimuoveDatabase()
        Dim g = Gestore()
        Dim a As New CDatabaseMDB With {.NomeFile = "a.mdb", .Percorso = "uno"}
        Dim b As New CDatabaseMDB With {.NomeFile = "b.mdb", .Percorso = "due"}
        Assert.Equal(0, g.AggiungiDatabase(Tipi.CategorieDiDatabase.Tubi, a))
        Assert.Equal(1, g.AggiungiDatabase(Tipi.CategorieDiDatabase.Tubi, b))
        ' AggiungiDatabase returns the new position in the category, or -1 for a category outside
        ' the enum, whose list is Nothing.
        Assert.Equal(-1, g.AggiungiDatabase(CType(25, Tipi.CategorieDiDatabase), a))

        Assert.Equal(2, g.ListaDatabase(Tipi.CategorieDiDatabase.Tubi).Count)
        Assert.Null(g.ListaDatabase(CType(25, Tipi.CategorieDiDatabase)))
        Assert.Equal({0, 1}, ListaIndiciDatabase(Tipi.CategorieDiDatabase.Tubi).ToArray())
        Assert.Same(b, TrovaDB(Tipi.CategorieDiDatabase.Tubi, 1))
        ' The third argument also checks the path: "du" still finds b, whose path is "due", while
        ' "uno" does not.
        Assert.Same(b, TrovaDB(Tipi.CategorieDiDatabase.Tubi, 1, "du"))
        Assert.Null(TrovaDB(Tipi.CategorieDiDatabase.Tubi, 1, "uno"))

        ' Removing index 0 does not shift b, which is still found at 1.
        Assert.True(g.RimuoviDatabase(Tipi.CategorieDiDatabase.Tubi, 0))
        Assert.Null(TrovaDB(Tipi.CategorieDiDatabase.Tubi, 0))
        Assert.Same(b, TrovaDB(Tipi.CategorieDiDatabase.Tubi, 1))

        g.Reset()
        ' Reset empties the lists but keeps them, so Count is 0 rather than the list being
        ' Nothing.
        Assert.Equal(0, g.ListaDatabase(Tipi.CategorieDiDatabase.Tubi).Count)
    End Sub

    <Fact>
    Public Sub EtichetteComprendonoINonImpostati()
        Dim g = Gestore()
        Assert.Equal("Fluidi", g.ListaCategorieDB(Tipi.CategorieDiDatabase.Fluidi))
        Assert.Equal("Fascio Tubiero", g.ListaCategorieDB(Tipi.CategorieDiDatabase.ScambiatoreCalore))
        Assert.Equal("Non Impostato", g.ListaCategorieDB(Tipi.CategorieDiDatabase.NonImpostata))
        Assert.Equal("Relativo Cartella Utente", g.ListaTipoPercorso(CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaUtente))
        Assert.Equal("Non impostato", g.ListaTipoPercorso(CDatabaseMDB.ETipoDiPercorso.NonImpostato))
        Assert.Equal("Personalizzata", g.ListaTipoPassword(CDatabaseMDB.ETipoDiPassword.Personalizzata))
        Assert.Equal("Non Impostata", g.ListaTipoPassword(CDatabaseMDB.ETipoDiPassword.NonImpostata))
        ' Arrangement and baffle lookups return numbers for real members but text for the unset
        ' one.
        Assert.Equal(7002, g.ListaTipoDisposizioneTubi(CFascioTubieroElettrico.EDisposizione.Quadrata90))
        Assert.Equal("Non Impostato", g.ListaTipoDisposizioneTubi(CFascioTubieroElettrico.EDisposizione.NonImpostata))
        Assert.Equal(7006, g.ListaTipoSetto(CFascioTubieroElettrico.ETipoSetto.Triangolare))
        Assert.Equal("Non Impostato", g.ListaTipoSetto(CFascioTubieroElettrico.ETipoSetto.NonImpostato))
    End Sub

    <Fact>
    Public Sub SalvaCaricaEUnisceIlRegistro()
        Dim g = Gestore()
        Dim file As String = Path.Combine(g.CartellaProgramma, "registro.xml")
        Dim tErr As New CErrorObj
        ' The password set on the registered entry must survive the save and load round trip.
        Registra(Tipi.CategorieDiDatabase.Materiali, "Materiali.mdb").Password = "segreta"
        Registra(Tipi.CategorieDiDatabase.Fluidi, "Fluidi.mdb")
        Assert.True(g.SalvaSuFile(file, tErr))

        g.Reset()
        Assert.True(g.CaricaDaFile(file, tErr))
        Dim db As CDatabaseMDB = TrovaDB(Tipi.CategorieDiDatabase.Materiali, 0)
        Assert.Equal("Materiali.mdb", db.NomeFile)
        Assert.Equal("segreta", db.Password)
        ' An entry registered by name alone comes back as relative to the program folder.
        Assert.Equal(CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma, db.TipoDiPercorso)
        Assert.Equal(1, g.ListaDatabase(Tipi.CategorieDiDatabase.Fluidi).Count)

        ' Merging the same file adds its entries to those already loaded, so Materiali now has
        ' two.
        Assert.True(g.MergeDaFile(file, tErr))
        Assert.Equal(2, g.ListaDatabase(Tipi.CategorieDiDatabase.Materiali).Count)
        Assert.False(g.CaricaDaFile(Path.Combine(g.CartellaProgramma, "manca.xml"), tErr))
        Assert.False(g.MergeDaFile(Path.Combine(g.CartellaProgramma, "manca.xml"), tErr))
    End Sub

    <Fact>
    Public Sub FileDiTestoAccodatiERiscrittiSenzaPerdite()
        Dim file = Path.Combine(NuovaCartella(), "info.txt")
        Assert.True(WriteTextFileContents("Tmin $1$ °C" & vbCrLf, file))
        ' The True flag appends to the file instead of overwriting it.
        Assert.True(WriteTextFileContents("è", file, True))
        ' Each placeholder in the first array is replaced by the value at the same position, and
        ' the non-ASCII text written earlier must come back unchanged.
        SovrascriviInfoFile(file, {"$1$"}, {"-10"})
        Assert.Equal("Tmin -10 °C" & vbCrLf & "è", ReadTextFileContents(file))
    End Sub

End Class
