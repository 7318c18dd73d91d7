Imports System.IO
Imports DBDriverMDB
Imports Xunit
Imports Sorgente = DBDriverMDB.CDriverGestioneLingue.eSorgenteTraduzioni

Public Class CDriverGestioneLingueTests

    ''' <summary>
    ''' Paths of the standard and customer databases, both built from the "Lingue" schema in the
    ''' constructor.
    ''' </summary>
    Private m_Std, m_Cst As String
    ''' <summary>
    ''' A fresh editor per Fact, since xUnit creates a new instance for each.
    ''' </summary>
    Private m_Editor As New CDriverGestioneLingue

    ''' <summary>
    ''' The editor connected to a standard database (which also holds the common dictionary) with
    ''' two languages, and to a customer database.
    ''' </summary>
    Public Sub New()
        Dim cartella As String = NuovaCartella()
        m_Std = CreaDatabase("Lingue", Path.Combine(cartella, "Lingue.mdb"))
        m_Cst = CreaDatabase("Lingue", Path.Combine(cartella, "Lingue_Cst.mdb"))
        Esegui(m_Std, "INSERT INTO Tbl_InfoLingue (IdLingua, Nome, NomeInternazionale, Icona) VALUES (1, 'Italiano', 'Italian', 'it.png'), (2, 'English', 'English', 'en.png')")
        ' The standard file is connected twice, as dictionary and as standard translations, so
        ' both sources write into the same database.
        m_Editor.ConnettiDatabase(m_Std, Sorgente.eDizionarioComune)
        m_Editor.ConnettiDatabase(m_Std, Sorgente.eTraduzioniStandard)
        m_Editor.ConnettiDatabase(m_Cst, Sorgente.eTraduzioniCustom)
    End Sub

    ''' <summary>
    ''' Renders one language's list as "id=text" pairs joined by spaces; an empty translation shows
    ''' as "2=".
    ''' </summary>
    Private Function Testi(ByVal sorgente As Sorgente, ByVal idLingua As Integer, Optional ByVal programma As String = "") As String
        Dim lista = m_Editor.ListaTraduzioni(sorgente, idLingua, programma)
        Dim testo As New List(Of String)
        For i As Integer = 0 To lista.Count - 1
            testo.Add(lista(i).ID & "=" & lista(i).Text)
        Next
        Return String.Join(" ", testo)
    End Function

    <Fact>
    Public Sub G1_ProgrammiTraduzioniELingue()
        m_Editor.AggiungiProgramma("Ahu Cad")
        Assert.Equal(New String() {"Ahu Cad"}, m_Editor.ListaProgrammi(Sorgente.eTraduzioniCustom).ToArray())
        ' The table name is Tbl_ followed by the program name with its space turned into an
        ' underscore.
        Assert.Equal("Tbl_Ahu_Cad", m_Editor.GetTabellaProgramma("Ahu Cad", Sorgente.eTraduzioniStandard))

        ' A new id, with a row for each language, then its text in each language.
        Dim id1 As Integer = m_Editor.AggiungiTraduzione(Sorgente.eTraduzioniStandard, "Ahu Cad")
        ' Ids are handed out in sequence, starting from 1 in an empty table.
        Dim id2 As Integer = m_Editor.AggiungiTraduzione(Sorgente.eTraduzioniStandard, "Ahu Cad")
        Assert.Equal("1 2", id1 & " " & id2)
        Assert.True(m_Editor.SalvaTraduzione(Sorgente.eTraduzioniStandard, id1, 1, "Apri", "Ahu Cad"))
        m_Editor.SalvaTraduzione(Sorgente.eTraduzioniStandard, id2, 1, "Chiudi", "Ahu Cad")
        m_Editor.SalvaTraduzione(Sorgente.eTraduzioniStandard, id1, 2, "Open", "Ahu Cad")
        Assert.Equal("1=Apri 2=Chiudi", Testi(Sorgente.eTraduzioniStandard, 1, "Ahu Cad"))
        ' Id 2 never got an English text, yet its row exists with empty text.
        Assert.Equal("1=Open 2=", Testi(Sorgente.eTraduzioniStandard, 2, "Ahu Cad"))

        Esegui(m_Std, "UPDATE Tbl_Ahu_Cad SET Tradotto = -1 WHERE IdTraduzione = 1 AND IdLingua = 1")
        Esegui(m_Std, "UPDATE Tbl_Ahu_Cad SET InTraduzione = -1 WHERE IdTraduzione = 2 AND IdLingua = 1")
        Dim stati = m_Editor.ListaStatoTraduzioni(Sorgente.eTraduzioniStandard, 1, "Ahu Cad")
        ' With id 1 flagged Tradotto and id 2 InTraduzione in language 1, the entries read 2 and
        ' 1. Language 2, with neither flag, reads 0.
        Assert.Equal("2 1", stati(0).Text & " " & stati(1).Text)
        Assert.Equal("0", m_Editor.ListaStatoTraduzioni(Sorgente.eTraduzioniStandard, 2, "Ahu Cad")(0).Text)

        ' A new language gets a placeholder row for every id.
        Assert.Equal(3, m_Editor.AggiungiLingua(Sorgente.eTraduzioniStandard, "Deutsch", "Ahu Cad", 3))
        Assert.Equal("1=****** 2=******", Testi(Sorgente.eTraduzioniStandard, 3, "Ahu Cad"))
        Assert.Equal(New String() {"Italiano", "English", "Deutsch"}, m_Editor.ListaLingue(Sorgente.eTraduzioniStandard).ToArray())
        Assert.Equal(3, m_Editor.GetIDLingua("Deutsch", Sorgente.eTraduzioniStandard))

        Assert.True(m_Editor.EliminaTraduzione(Sorgente.eTraduzioniStandard, id1, "Ahu Cad"))
        Assert.Equal("2=Chiudi", Testi(Sorgente.eTraduzioniStandard, 1, "Ahu Cad"))
        ' Two ids in three languages made 6 rows; removing id 1 from every language leaves 3.
        Assert.Equal(3L, Esegui(m_Std, "SELECT COUNT(*) FROM Tbl_Ahu_Cad"))
    End Sub

    <Fact>
    Public Sub G1_DizionarioComune()
        Assert.Equal(1, m_Editor.AggiungiTraduzione(Sorgente.eDizionarioComune))
        ' The dictionary numbers its own ids, again from 1.
        Assert.Equal(2, m_Editor.AggiungiTraduzione(Sorgente.eDizionarioComune))
        m_Editor.SalvaTraduzione(Sorgente.eDizionarioComune, 2, 2, "door")
        Assert.Equal("1= 2=door", Testi(Sorgente.eDizionarioComune, 2))
        ' The dictionary holds no programs, so the list is Nothing, not empty.
        Assert.Null(m_Editor.ListaProgrammi(Sorgente.eDizionarioComune))

        ' The dictionary gives the new language its id.
        Assert.Equal(3, m_Editor.AggiungiLingua(Sorgente.eDizionarioComune, "Francais"))
        ' Both existing ids get the placeholder in the new language.
        Assert.Equal("1=****** 2=******", Testi(Sorgente.eDizionarioComune, 3))
        m_Editor.EliminaTraduzione(Sorgente.eDizionarioComune, 1)
        Assert.Equal("2=******", Testi(Sorgente.eDizionarioComune, 3))
    End Sub

    <Fact>
    Public Sub G1_ErroriEFontiMancanti()
        ' A program registered without the customer database, then again with it, reaches it too.
        m_Editor.DisconnettiDatabase(Sorgente.eTraduzioniCustom)
        m_Editor.AggiungiProgramma("Ahu Cad")
        m_Editor.ConnettiDatabase(m_Cst, Sorgente.eTraduzioniCustom)
        m_Editor.AggiungiProgramma("Ahu Cad")
        ' Registering twice does not duplicate the program in the list.
        Assert.Equal(New String() {"Ahu Cad"}, m_Editor.ListaProgrammi(Sorgente.eTraduzioniCustom).ToArray())
        ' A language already there, or a program-scoped language without an id, is refused.
        Assert.Equal(-1, m_Editor.AggiungiLingua(Sorgente.eDizionarioComune, "Italiano"))
        ' Without the trailing id argument, a program-scoped source refuses the language, whereas
        ' the dictionary assigns an id itself.
        Assert.Equal(-1, m_Editor.AggiungiLingua(Sorgente.eTraduzioniStandard, "Deutsch", "Ahu Cad"))
        Assert.Equal(-1, m_Editor.GetIDLingua("Klingon", Sorgente.eTraduzioniStandard))
        Assert.Equal("", m_Editor.GetTabellaProgramma("Sconosciuto", Sorgente.eTraduzioniStandard))
        ' eNessuna has no database: adding gives -1 and listing gives Nothing.
        Assert.Equal(-1, m_Editor.AggiungiTraduzione(Sorgente.eNessuna))
        Assert.Null(m_Editor.ListaLingue(Sorgente.eNessuna))

        ' A customer table holding some of a language's ids gets only the missing ones.
        Esegui(m_Cst, "INSERT INTO Tbl_Ahu_Cad (IdTraduzione, IdLingua, Traduzione) VALUES (1, 1, 'a'), (2, 1, 'b'), (3, 1, 'c'), (1, 2, 'A'), (3, 2, 'C')")
        m_Editor.AggiungiLingua(Sorgente.eTraduzioniCustom, "English", "Ahu Cad", 2)
        ' Language 2 held ids 1 and 3, so only id 2 gets the placeholder, and A and C stay.
        Assert.Equal("1=A 2=****** 3=C", Testi(Sorgente.eTraduzioniCustom, 2, "Ahu Cad"))

        m_Editor.DisconnettiDatabase_Tutti()
        ' A second full disconnect does not throw.
        m_Editor.DisconnettiDatabase_Tutti()
    End Sub

End Class
