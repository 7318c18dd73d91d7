Imports System.IO
Imports DBDriverMDB
Imports Xunit

Public Class CDriverLingueTests

    ''' <summary>
    ''' Paths of the standard and customer databases built by the constructor.
    ''' </summary>
    Private m_Std, m_Cst As String

    ''' <summary>
    ''' A standard database with three languages (German disabled), a common dictionary and the
    ''' program "NewAhuCad3D", registered by the editor in both databases; an empty customer database.
    ''' </summary>
    Public Sub New()
        Dim cartella As String = NuovaCartella()
        m_Std = CreaDatabase("Lingue", Path.Combine(cartella, "Lingue.mdb"))
        m_Cst = CreaDatabase("Lingue", Path.Combine(cartella, "Lingue_Cst.mdb"))
        Esegui(m_Std, "INSERT INTO Tbl_InfoLingue (IdLingua, Nome, NomeInternazionale, Icona, Def, Enabled) VALUES " &
            "(1, 'Italiano', 'Italian', 'it.png', -1, -1), (2, 'English', 'English', 'en.png', 0, -1), (3, 'Deutsch', 'German', 'de.png', 0, 0)")
        Esegui(m_Std, "INSERT INTO Tbl_DizionarioComune (IdTraduzione, IdLingua, Traduzione) VALUES (10, 1, 'porta'), (10, 2, 'door')")
        ' The editor creates Tbl_NewAhuCad3D in both databases, then disconnects so each
        ' CDriverLingue opens its own connections.
        Dim editor As New CDriverGestioneLingue
        editor.ConnettiDatabase(m_Std, CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniStandard)
        editor.ConnettiDatabase(m_Cst, CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniCustom)
        editor.AggiungiProgramma("NewAhuCad3D")
        editor.DisconnettiDatabase_Tutti()
        ' "#10" refers to dictionary id 10, present in Italian and English. "#99" refers to an
        ' absent id. Id 3 has no English row.
        Esegui(m_Std, "INSERT INTO Tbl_NewAhuCad3D (IdTraduzione, IdLingua, Traduzione) VALUES " &
            "(1, 1, 'Apri la #10'), (1, 2, 'Open the #10'), (2, 1, 'Chiudi'), (2, 2, 'Close'), (3, 1, 'Vedi #99')")
    End Sub

    <Fact>
    Public Sub L1_ConnetteCompattaECambiaIlDatabaseCliente()
        ' The count of 1 read after construction shows the constructor restores the dropped
        ' Enabled column.
        Esegui(m_Cst, "ALTER TABLE Tbl_InfoLingue DROP COLUMN Enabled")
        Dim lingue As New CDriverLingue(m_Std, m_Cst)
        Assert.Equal(ConnectionState.Open, lingue.Cn_Std.State)
        Assert.Equal(m_Cst, lingue.Cn_Cst.DataSource)
        Assert.Equal(1L, Esegui(m_Cst, "SELECT COUNT(*) FROM pragma_table_info('Tbl_InfoLingue') WHERE name = 'Enabled'"))

        Dim altro As String = CreaDatabase("Lingue", Path.Combine(Path.GetDirectoryName(m_Cst), "Altro_Cst.mdb"))
        lingue.SettaDB_Cst(altro)
        Assert.Equal(altro, lingue.Cn_Cst.DataSource)
        ' After compacting both databases, the connections stay on the same files, the standard
        ' one is open, and no Lingue_TEMP.mdb remains.
        lingue.CompattaDB(True, True)
        Assert.Equal(altro, lingue.Cn_Cst.DataSource)
        Assert.Equal(ConnectionState.Open, lingue.Cn_Std.State)
        ' Deutsch is disabled, so two names come back.
        Assert.Equal(New String() {"Italiano", "English"}, lingue.ListaLingue().ToArray())
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(m_Std), "Lingue_TEMP.mdb")))

        ' A customer database that does not exist is not connected: customer reads go to the standard one.
        Dim soloStd As New CDriverLingue(m_Std, m_Cst & ".manca")
        Assert.Null(soloStd.Cn_Cst)
        ' All three rows come back, including the disabled Deutsch.
        Assert.Equal(3, soloStd.GetDataTableLingue(True).Rows.Count)
    End Sub

    <Fact>
    Public Sub L2_TabelleDelProgrammaConLaTraduzioneDelCliente()
        Esegui(m_Cst, "INSERT INTO Tbl_NewAhuCad3D (IdTraduzione, IdLingua, Traduzione) VALUES (2, 1, 'Chiudi subito')")
        Dim lingue As New CDriverLingue(m_Std, m_Cst)
        Dim tabelle = lingue.GetTabellaLingue("NewAhuCad3D")
        Dim it = tabelle.TabelleLingua(1)
        Assert.Equal("Italiano|it.png", it.Nome & "|" & it.Icona)
        ' "#10" becomes that language's dictionary text, "porta". The customer row overrides
        ' "Chiudi". Id 99 becomes "[missing 99@1 from common dict]", where 1 is the language.
        Assert.Equal("Apri la porta|Chiudi subito|Vedi [missing 99@1 from common dict]", it.Traduzioni(1) & "|" & it.Traduzioni(2) & "|" & it.Traduzioni(3))
        ' English holds only ids 1 and 2.
        Assert.Equal("Open the door|Close", String.Join("|", tabelle.TabelleLingua(2).Traduzioni.Values))
        ' The table is cached per program; a second call returns the same object.
        Assert.Same(tabelle, lingue.GetTabellaLingue("NewAhuCad3D"))

        lingue.IdLinguaAttiva = 2
        lingue.IdLinguaAttiva_Stampa = 1
        lingue.ShowTranslationsID = True
        ' Setting the driver's properties reaches the cached table.
        Assert.Equal("2|1|True", tabelle.LinguaAttiva & "|" & tabelle.IdLinguaAttiva_Stampa & "|" & tabelle.bShowIdTraduzione)

        Esegui(m_Cst, "UPDATE Tbl_NewAhuCad3D SET Traduzione = 'Chiudi ora'")
        ' AggiornaTabellaLingue rereads the databases, where GetTabellaLingue would return the
        ' cache.
        Assert.Equal("Chiudi ora", lingue.AggiornaTabellaLingue("NewAhuCad3D").TabelleLingua(1).Traduzioni(2))
        Dim altro As New CDriverLingue(m_Std)
        ' Built on the standard database alone, the driver sees the standard text. Passing the
        ' other driver's customer connection brings in the override.
        Assert.Equal("Chiudi", altro.AggiornaTabellaLingue("NewAhuCad3D").TabelleLingua(1).Traduzioni(2))
        Assert.Equal("Chiudi ora", altro.AggiornaTabellaLingue("NewAhuCad3D", lingue.Cn_Cst).TabelleLingua(1).Traduzioni(2))

        Assert.Equal("NewAhuCad3D", lingue.GetListaProgrammi().Rows(0)("Programma"))
        Assert.Null(lingue.GetTabellaLingue("Sconosciuto"))
        ' A customer database without the program's table gives no table at all.
        Esegui(m_Cst, "DROP TABLE Tbl_NewAhuCad3D")
        ' Without the program table in the customer database, the reload gives Nothing.
        Assert.Null(lingue.AggiornaTabellaLingue("NewAhuCad3D"))
    End Sub

    <Fact>
    Public Sub L3_DatiDelleLingue()
        Dim lingue As New CDriverLingue(m_Std, m_Cst)
        Assert.Equal(New String() {"Italiano", "English"}, lingue.ListaLingue().ToArray())
        ' False includes disabled languages, giving 3.
        Assert.Equal(3, lingue.ListaLingue(False).Count)
        Assert.Equal(2, lingue.ListaLingue_dt().Rows.Count)
        Dim abilitate = lingue.GetInfoLingueAbilitate()
        Assert.Equal("Italiano|English", abilitate.Rows(0)("Nome") & "|" & abilitate.Rows(1)("Nome"))
        ' Icons come for all three languages, including the disabled one.
        Assert.Equal(New String() {"it.png", "en.png", "de.png"}, lingue.ListaIconeLingue().ToArray())
        lingue.ForzaLingueAbilitate = ",en,de,"
        ' With ",en,de," forced, only English returns; Deutsch, disabled in the database, stays
        ' out.
        Assert.Equal(New String() {"English"}, lingue.ListaLingue().ToArray())

        ' The name match ignores case.
        Assert.Equal(2, lingue.IdLinguaDaNome("english"))
        Assert.Equal(-1, lingue.IdLinguaDaNome("Klingon"))
        Assert.Equal("Deutsch", lingue.DaNomeIdLingua(3))
        ' An unknown id gives "L" followed by the number.
        Assert.Equal("L7", lingue.DaNomeIdLingua(7))
        Assert.Equal("de.png", lingue.IconaDaNomeLingua("Deutsch"))
        Assert.Equal("German", lingue.NomeInternazionale("Deutsch"))
        ' An unknown name comes back unchanged.
        Assert.Equal("Klingon", lingue.NomeInternazionale("Klingon"))
        Assert.True(lingue.LinguaDefault("Italiano"))
        Assert.False(lingue.LinguaDefault("English"))

        ' The customer database takes the standard languages; only those listed are enabled.
        lingue.SincronizzaListaLingueDBCustomer("2,3")
        ' After syncing with "2,3", the customer list holds English and Deutsch, and Italiano is
        ' no longer default there.
        Assert.Equal(New String() {"English", "Deutsch"}, lingue.ListaLingue(True, True).ToArray())
        Assert.False(lingue.LinguaDefault("Italiano", True))
        Assert.Equal(3, lingue.IdLinguaDaNome("Deutsch", True))

        ' A language that the editor adds has no icon, and reads back as such.
        Dim editor As New CDriverGestioneLingue
        editor.ConnettiDatabase(m_Std, CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniStandard)
        ' The explicit id 4 becomes the language id, and each program id gets a placeholder row.
        Assert.Equal(4, editor.AggiungiLingua(CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniStandard, "Francais", "NewAhuCad3D", 4))
        editor.DisconnettiDatabase_Tutti()
        ' The icon is empty. GetTabellaLingue was not called earlier in this Fact, so the table
        ' loads fresh and includes language 4.
        Assert.Equal("|Francais|******", lingue.IconaDaNomeLingua("Francais") & "|" & lingue.GetTabellaLingue("NewAhuCad3D").TabelleLingua(4).Nome & "|" & lingue.GetTabellaLingue("NewAhuCad3D").TabelleLingua(4).Traduzioni(2))
        Assert.Equal(New String() {"it.png", "en.png", "de.png", ""}, lingue.ListaIconeLingue().ToArray())
        ' With the forced list still set, English and Francais come back.
        Assert.Equal(New String() {"English", "Francais"}, lingue.ListaLingue().ToArray())
    End Sub

    <Fact>
    Public Sub L4_TraduzioniDelCliente()
        Dim lingue As New CDriverLingue(m_Std, m_Cst)
        Dim cn = lingue.Cn_Cst
        ' The arguments are table, language, id, text and connection. The second call updates the
        ' same row, and the reload shows the later text.
        Assert.Equal(2, lingue.AggiornaTraduzioneCustomer("Tbl_NewAhuCad3D", 1, 2, "Chiudi l'anta", cn))
        Assert.Equal(2, lingue.AggiornaTraduzioneCustomer("Tbl_NewAhuCad3D", 1, 2, "Chiudi l'anta adesso", cn))
        ' A new row for language 2 with id 5 returns that id.
        Assert.Equal(5, lingue.AggiungiTraduzioneCustomer("Tbl_NewAhuCad3D", 2, 5, "Wait", cn))
        Assert.Equal("Chiudi l'anta adesso", lingue.AggiornaTabellaLingue("NewAhuCad3D").TabelleLingua(1).Traduzioni(2))

        ' A new id for every standard language, from the floor given on.
        Assert.Equal(100, lingue.AggiungiTraduzioneCustomer(2, "Filter", 100))
        ' 100 is the lowest id used: the first call takes 100 and the next 101.
        Assert.Equal(101, lingue.AggiungiTraduzioneCustomer(1, "Filtro", 100))
        ' One row per standard language, all with the same text.
        Assert.Equal(3L, Esegui(m_Cst, "SELECT COUNT(*) FROM Tbl_NewAhuCad3D WHERE IdTraduzione = 101 AND Traduzione = 'Filtro'"))
        lingue.ModificaTraduzioneCustomer(3, 101, "Filter", 100)
        ' Only language 3's row for id 101 changes.
        Assert.Equal("Filter", Esegui(m_Cst, "SELECT Traduzione FROM Tbl_NewAhuCad3D WHERE IdTraduzione = 101 AND IdLingua = 3"))
        Assert.Equal(4, lingue.AggiungiTraduzioneCustomer(1, "Generale", 0, True))
        ' With True the text goes to the standard database and takes id 4, after 1 to 3, in three
        ' rows.
        Assert.Equal(3L, Esegui(m_Std, "SELECT COUNT(*) FROM Tbl_NewAhuCad3D WHERE IdTraduzione = 4"))

        Assert.True(lingue.ImpostaTraduzione_DizComune(1, 10, "anta"))
        ' Id 11 is not in the common dictionary, so the call returns False, whereas id 10 is.
        Assert.False(lingue.ImpostaTraduzione_DizComune(1, 11, "anta"))
    End Sub

End Class
