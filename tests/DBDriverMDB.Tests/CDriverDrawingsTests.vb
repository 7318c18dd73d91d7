Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverDrawingsTests

    ''' <summary>
    ''' A drawings database in the program folder's "Disegni" subfolder, connected; the driver is
    ''' built with that folder as its connection string, which TrovaDB looks for in the Percorso.
    ''' </summary>
    Private Function Prepara(ByRef fileDB As String) As CDriverDrawings
        ' The "Disegni" folder has to exist before CreaDatabase can place the file in it; fileDB
        ' is passed back ByRef so that each test can run its own SQL on the same file through
        ' Esegui.
        Dim g = Gestore()
        Directory.CreateDirectory(Path.Combine(g.CartellaProgramma, "Disegni"))
        fileDB = CreaDatabase("Drawings", Path.Combine(g.CartellaProgramma, "Disegni", "Drawings.mdb"))
        ' Registration comes before ConnettiDatabaseTutti so that the connect step includes this
        ' file; as the only Drawings database registered, the tests address it as index 0.
        Registra(Tipi.CategorieDiDatabase.Drawings, "Drawings.mdb").Percorso = "Disegni"
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverDrawings("Disegni")
        ' Every test starts from a database that this check accepts; an unregistered index gives
        ' False instead, as the second test shows.
        Assert.True(driver.ControllaDatabase(0))
        Return driver
    End Function

    ''' <summary>
    ''' The first array holds the column names and each later array is one data row, so
    ''' Tabella({"A","B"},{1,2}) gives columns A and B with the single row 1,2. Columns added by
    ''' name alone are of type String, so every value is stored as text. A call with no arrays at
    ''' all fails on righe(0).
    ''' </summary>
    Private Shared Function Tabella(ByVal ParamArray righe()() As Object) As DataTable
        Dim dt As New DataTable
        For Each nome As String In righe(0)
            dt.Columns.Add(nome)
        Next
        For i As Integer = 1 To righe.Length - 1
            dt.Rows.Add(righe(i))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Fields are joined by spaces and rows by "|", so rows (1,"a") and (2,"b") give "1 a|2 b"; the
    ''' assertions compare against this text, so row order counts.
    ''' </summary>
    Private Shared Function Righe(ByVal dt As DataTable) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub VariabiliSetDiQuoteEDisegniDeiModelli()
        Dim fileDB As String = Nothing
        Dim driver = Prepara(fileDB)
        ' The rows go in out of order (IdTraduzione 502 first) to show that the driver sorts them.
        Esegui(fileDB, "INSERT INTO Tbl_Variabili (IdDimensione, IdTraduzione, Variabile, Dimensione, Modalita) VALUES (2, 502, 'L2', 12.5, 1), (1, 501, 'L1', 100, 1), (3, 503, 'H', 40, 2)")

        Dim variabili = driver.CaricaListaVariabili(0)
        ' Each item carries IdTraduzione in Text, IdDimensione in ID, the variable name in GUID
        ' and Dimensione in Obj, so the L1 row reads "501 1 L1 100". "12,5" expects the number to
        ' be formatted with a comma decimal separator.
        Assert.Equal("501 1 L1 100|502 2 L2 12,5|503 3 H 40", String.Join("|", Enumerable.Range(0, variabili.Count).Select(Function(i) variabili.Item(i).Text & " " & variabili.Item(i).ID & " " & variabili.Item(i).GUID & " " & variabili.Item(i).Obj)))
        ' Passing 2 as a second argument narrows the three rows down to one.
        Assert.Equal(1, driver.CaricaListaVariabili(0, 2).Count)

        driver.SalvaDatatableSetQuote(0, Tabella({"CodiceSet", "IdDimensione", "Valore"}, {"SET-A", 1, 250}, {"SET-A", 2, 30}), "SET-A")
        driver.SalvaDatatableSetQuote(0, Tabella({"CodiceSet", "IdDimensione", "Valore"}, {"SET-B", 3, 80}), "SET-B")
        ' Saving a set replaces all of that set's rows, and the code is matched without regard to
        ' case: "set-a" removes both SET-A rows (250 and 30), leaving only the 260 row.
        driver.SalvaDatatableSetQuote(0, Tabella({"CodiceSet", "IdDimensione", "Valore"}, {"SET-A", 1, 260}), "set-a")
        Assert.Equal("SET-A 1 260", Righe(driver.GetDatatableSetQuote(0, "SET-A")))
        ' The list has one row per set code, in order, not one row per dimension.
        Assert.Equal("SET-A|SET-B", Righe(driver.GetDatatableListaSetQuote(0)))

        driver.SalvaDatatableDisegni(0, Tabella({"IDDisegno", "PathDisegno"}, {1, "Disegni\Piastra.dwg"}, {2, "Disegni\Fascio.dwg"}))
        ' Saving back what was just read leaves exactly the same two drawings, with no duplicates.
        driver.SalvaDatatableDisegni(0, driver.GetDatatableDisegni(0))
        Assert.Equal("1 Disegni\Piastra.dwg|2 Disegni\Fascio.dwg", Righe(driver.GetDatatableDisegni(0)))
        ' A column that the table lacks: the save fails and the drawings stay.
        Assert.ThrowsAny(Of Exception)(Sub() driver.SalvaDatatableDisegni(0, Tabella({"IDDisegno", "Scala"}, {3, "1:10"})))
        Assert.Equal("1 Disegni\Piastra.dwg|2 Disegni\Fascio.dwg", Righe(driver.GetDatatableDisegni(0)))
        Assert.Equal("Disegni\Fascio.dwg", driver.GetNomeFileDisegno(0, 2))
        ' An unknown IDDisegno gives the string "-1", not an empty string.
        Assert.Equal("-1", driver.GetNomeFileDisegno(0, 9))

        ' Declared as Object() so that the names can be passed as the first row of Tabella's
        ' ParamArray.
        Dim colonne() As Object = {"IDTipologiaScambiatore", "GUIDSerie", "GUIDScambiatore", "IDSetQuote", "IDDisegno"}
        driver.SalvaAssociazioneModelloDisegnoQuote(0, Tabella(colonne, {4, "SERIE-1", "MOD-1", "SET-A", 1}), 4, "SERIE-1", "MOD-1")
        ' A second save for the same type, series and model replaces the first, so SET-B and
        ' drawing 2 are what the lookups return.
        driver.SalvaAssociazioneModelloDisegnoQuote(0, Tabella(colonne, {4, "SERIE-1", "MOD-1", "SET-B", 2}), 4, "SERIE-1", "MOD-1")
        driver.SalvaAssociazioneModelloDisegnoQuote_NoSerie(0, Tabella(colonne, {5, "SERIE-2", "MOD-2", "SET-A", 1}), "MOD-2")
        Assert.Equal("SET-B", driver.GetIDSetQuote(0, 4, "SERIE-1", "MOD-1"))
        ' Series and model are matched without regard to case.
        Assert.Equal(2, driver.GetIDDisegno(0, 4, "serie-1", "mod-1"))
        Assert.Equal("SET-A", driver.GetIDSetQuote_NoSerie(0, "MOD-2"))
        Assert.Equal(1, driver.GetIDDisegno_NoSerie(0, "MOD-2"))
        ' Two rows in total: one for MOD-1 under series SERIE-1 and one for MOD-2 saved without a
        ' series.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_AssociazioneQuoteDisegniModelli"))

        ' When the database is found but nothing matches, the set lookup gives an empty string and
        ' the drawing lookup gives -1. An unregistered database gives "-1" for the set instead, as
        ' the next test shows.
        Assert.Equal("", driver.GetIDSetQuote(0, 5, "SERIE-1", "MOD-1"))
        Assert.Equal(-1, driver.GetIDDisegno(0, 5, "SERIE-1", "MOD-1"))
        Assert.Equal("", driver.GetIDSetQuote_NoSerie(0, "MOD-9"))
        Assert.Equal(-1, driver.GetIDDisegno_NoSerie(0, "MOD-9"))
    End Sub

    <Fact>
    Public Sub UnDatabaseNonRegistratoONonNelPercorsoNonSiTrova()
        Dim fileDB As String = Nothing
        Dim driver = Prepara(fileDB)
        ' "Altrove" is no registered Percorso, so this driver finds no database even at index 0.
        Dim altrove As New CDriverDrawings("Altrove")

        For Each d In {driver, altrove}
            ' The prepared driver does have database 0, so index 7, beyond the single registered
            ' file, is used to make it miss.
            Dim indice As Integer = If(d Is driver, 7, 0)
            Assert.False(d.ControllaDatabase(indice))
            Assert.Null(d.CaricaListaVariabili(indice))
            Assert.Equal("-1", d.GetIDSetQuote(indice, 4, "SERIE-1", "MOD-1"))
            Assert.Equal("-1", d.GetIDSetQuote_NoSerie(indice, "MOD-1"))
            Assert.Equal(-1, d.GetIDDisegno(indice, 4, "SERIE-1", "MOD-1"))
            Assert.Equal(-1, d.GetIDDisegno_NoSerie(indice, "MOD-1"))
            Assert.Null(d.GetDatatableSetQuote(indice, "SET-A"))
            Assert.Null(d.GetDatatableDisegni(indice))
            Assert.Null(d.GetDatatableListaSetQuote(indice))
            Assert.Equal("-1", d.GetNomeFileDisegno(indice, 1))
            ' The association queries return empty tables rather than Nothing when no database is
            ' found.
            Assert.Equal(0, d.GetAssociazioni_ByDisegno(indice, "D1.dwg").Rows.Count)
            Assert.Equal(0, d.GetAssociazioni_ByElemento(indice, "EL-1").Rows.Count)
        Next
        ' The association table does exist in the file, so the empty results above come from the
        ' database not being found, not from a missing table.
        Assert.Equal(1L, Esegui(fileDB, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Tbl_Associazioni_Disegni_Elementi'"))
    End Sub

    <Fact>
    Public Sub AbbinaERimuoveElementiEDisegni()
        Dim fileDB As String = Nothing
        Dim driver = Prepara(fileDB)
        driver.SalvaAssociazioneModelloDisegno(0, "EL-1", "D1.dwg")
        driver.SalvaAssociazioneModelloDisegno(0, "EL-1", "D2.dwg")
        ' The rows are numbered 1, 2 and 3 in insertion order; that is the first field in the
        ' expected texts below.
        driver.SalvaAssociazioneModelloDisegno(0, "EL-2", "D1.dwg")
        Assert.True(driver.ControllaDatabase(0))

        ' The drawing name is matched without regard to case: "d1.dwg" finds both rows stored as
        ' D1.dwg.
        Assert.Equal("1 EL-1 D1.dwg|3 EL-2 D1.dwg", Righe(driver.GetAssociazioni_ByDisegno(0, "d1.dwg")))
        Assert.Equal("1 EL-1 D1.dwg|2 EL-1 D2.dwg", Righe(driver.GetAssociazioni_ByElemento(0, "EL-1")))
        driver.RimuoviAssociazioneModelloDisegno(0, "EL-1", "D1.dwg")
        ' Removing a pair that was never saved changes nothing and does not throw.
        driver.RimuoviAssociazioneModelloDisegno(0, "EL-9", "D1.dwg")
        Assert.Equal("3 EL-2 D1.dwg", Righe(driver.GetAssociazioni_ByDisegno(0, "D1.dwg")))

        ' Not registered: nothing is written and nothing throws.
        driver.SalvaAssociazioneModelloDisegno(7, "EL-3", "D3.dwg")
        driver.RimuoviAssociazioneModelloDisegno(7, "EL-2", "D1.dwg")
        driver.SalvaDatatableDisegni(7, New DataTable)
        driver.SalvaDatatableSetQuote(7, New DataTable, "SET-A")
        ' Still two rows: the removal and the saves aimed at index 7 reached no database.
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_Associazioni_Disegni_Elementi"))
    End Sub

End Class
