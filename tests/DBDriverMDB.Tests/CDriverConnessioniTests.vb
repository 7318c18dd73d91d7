Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

''' <summary>
''' Indices 0 and -1 are contrasted throughout: -1 searches or merges all registered connection
''' databases, while a single index reads only its own file.
''' </summary>
Public Class CDriverConnessioniTests

    ''' <summary>
    ''' Two connections databases (ids 0 and 1), connected and checked as the host does.
    ''' </summary>
    Private Function Prepara(ByRef file() As String) As CDriverConnessioni
        ' The files are registered in array order, so Connessioni.mdb is index 0 and
        ' Connessioni2.mdb is index 1. Each is checked as it would be on start-up, which also adds
        ' the STANDARD type.
        Dim g = Gestore()
        file = {Path.Combine(g.CartellaProgramma, "Connessioni.mdb"), Path.Combine(g.CartellaProgramma, "Connessioni2.mdb")}
        For Each f In file
            CreaDatabase("Connessioni", f)
            Registra(Tipi.CategorieDiDatabase.Connessioni, Path.GetFileName(f))
        Next
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverConnessioni
        Assert.True(driver.ControllaDatabase(0))
        Assert.True(driver.ControllaDatabase(1))
        Return driver
    End Function

    ''' <summary>
    ''' The outer diameter is the inner one plus 6.4. EHE is removed before it is added, because a
    ''' Collection rejects a key that is already present.
    ''' </summary>
    Private Function Connessione(ByVal driver As CDriverConnessioni, ByVal guid As String, ByVal descrizione As String, ByVal ordine As Integer, ByVal pressione As Integer, ByVal interno As Double, ByVal ehe As Boolean) As CConnessione
        Dim c As New CConnessione With {.GUID = guid, .Descrizione = descrizione, .OrderID = ordine, .PressioneID = pressione}
        c.DiametroInterno.ValD("mm") = interno
        c.DiametroEsterno.ValD("mm") = interno + 6.4
        c.iApp = driver.GetCollectionApps()
        c.iApp.Remove("EHE")
        c.iApp.Add(ehe, "EHE")
        Return c
    End Function


    ''' <summary>
    ''' Renders each row as first column=second column, joined by "|".
    ''' </summary>
    Private Shared Function Righe(ByVal dt As DataTable) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r(1)))
    End Function

    <Fact>
    Public Sub ControllaDatabaseCompletaLaTabellaECreaLeTipologie()
        Dim g = Gestore()
        Dim file As String = CreaDatabase("Connessioni", Path.Combine(g.CartellaProgramma, "Connessioni.mdb"))
        Esegui(file, "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, DiamEsterno, DiamInterno, OrderID) VALUES (1, 'DN 25', 33.7, 27.3, 1), (2, 'DN 32', 42.4, 36, 2)")
        Registra(Tipi.CategorieDiDatabase.Connessioni, "Connessioni.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverConnessioni

        Assert.True(driver.ControllaDatabase(0))
        ' A second check on the same database still returns True.
        Assert.True(driver.ControllaDatabase(0))
        Assert.Equal(2L, Esegui(file, "SELECT COUNT(DISTINCT ConnectionUID) FROM Tbl_Connections WHERE length(ConnectionUID) = 36"))
        ' -1 is Jet's stored True. The flags EHE through TTnew were set to True and COAX left at
        ' 0, and the type was filled with STANDARD.
        Assert.Equal("-1|-1|-1|-1|-1|0|STANDARD", Esegui(file, "SELECT EHE || '|' || PHE || '|' || SHELL || '|' || TT || '|' || TTnew || '|' || COAX || '|' || Conn_Type_GUID FROM Tbl_Connections WHERE IdConnessione = 2"))
        ' After the check, the types table holds exactly one row, STANDARD.
        Assert.Equal("STANDARD|Universal connection|-1", Esegui(file, "SELECT group_concat(Conn_Type_GUID || '|' || Descr || '|' || ID_Descr) FROM Tbl_Connections_Type"))
        Assert.False(driver.ControllaDatabase(1))
    End Sub

    <Fact>
    Public Sub SalvaCaricaElencaEdEliminaLeConnessioni()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Dim a = Connessione(driver, "GUID-A", "DN 25", 2, 3, 27.3, True)
        a.Guid_Type = "FLANGIA"
        ' A GUID set on the object is kept and returned rather than replaced.
        Assert.Equal("GUID-A", driver.SalvaConnessione(0, a))
        Assert.Equal("GUID-B", driver.SalvaConnessione(0, Connessione(driver, "GUID-B", "DN 15", 1, 3, 16.1, False)))
        Assert.Equal("GUID-C", driver.SalvaConnessione(1, Connessione(driver, "GUID-C", "DN 40", 1, 5, 41.9, True)))

        ' Found in the second database by its GUID, written in another case as Jet allows.
        Dim c = driver.InizializzaConnessione(-1, "guid-c")
        Assert.Equal("DN 40|1|1|5|STANDARD", String.Join("|", c.Descrizione, c.IDConnessione, c.OrderID, c.PressioneID, c.Guid_Type))
        Assert.Equal(41.9, c.DiametroInterno.ValD("mm"), 9)
        ' The outer diameter comes back as 41.9 + 6.4 = 48.3, compared to 9 decimal places.
        Assert.Equal(48.3, c.DiametroEsterno.ValD("mm"), 9)
        Assert.True(c.iApp("EHE") = True)
        Assert.False(c.iApp("PHE") = True)

        ' Saved again, the row is updated, not added.
        a.Descrizione = "DN 25 PN16"
        Assert.Equal("GUID-A", driver.SalvaConnessione(0, a))
        Dim a1 = driver.InizializzaConnessione(0, "GUID-A")
        Assert.Equal("DN 25 PN16|1|FLANGIA", String.Join("|", a1.Descrizione, a1.IDConnessione, a1.Guid_Type))
        Assert.Equal(2L, Esegui(file(0), "SELECT COUNT(*) FROM Tbl_Connections"))

        ' Lists follow OrderID, so B (OrderID 1) comes before A (OrderID 2).
        Assert.Equal("DN 15|DN 25 PN16", Testi(driver.CaricaListaConnessioni(0)))
        Assert.Equal("GUID-B", driver.CaricaListaConnessioni(0).Item(0).GUID)
        ' The app filter keeps connections whose flag is True: A and C have EHE set, B does not.
        Assert.Equal("DN 25 PN16|DN 40", Testi(driver.CaricaListaConnessioni(-1, "EHE")))
        ' The third argument filters by pressure: only C has PressioneID 5.
        Assert.Equal("DN 40", Testi(driver.CaricaListaConnessioni(-1, "", 5)))
        Assert.Equal("DN 25 PN16", Testi(driver.CaricaListaConnessioni(-1, "EHE", 3)))

        Assert.True(driver.EliminaConnessione(0, "GUID-B"))
        Assert.Null(driver.InizializzaConnessione(-1, "GUID-B"))
        Assert.Equal("DN 25 PN16", Testi(driver.CaricaListaConnessioni(0)))

        Assert.Null(driver.InizializzaConnessione(-1, "SCONOSCIUTO"))
        ' For an unregistered index, Nothing or False comes back rather than an exception.
        Assert.Null(driver.InizializzaConnessione(7, "GUID-A"))
        Assert.Null(driver.SalvaConnessione(7, a))
        Assert.False(driver.EliminaConnessione(7, "GUID-A"))
        Assert.Null(driver.CaricaListaConnessioni(7))
        Assert.NotNull(driver.GetConnection(1))
        Assert.Null(driver.GetConnection(7))
    End Sub

    <Fact>
    Public Sub LeggeLeConnessioniAPiastraPerNome()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        ' The doubled quote puts a literal " into the name G 1".
        Esegui(file(0), "INSERT INTO Tbl_Connections_PP (IdConnessione, NomeConnessione, Codice, OrderID) VALUES (1, 'G 1""', 'C-G1', 2), (2, 'DN 50', 'C-50', 1)")

        Dim lista = driver.CaricaConnessioneById(0, "dn 50")
        Assert.Equal("DN 50", Testi(lista))
        Assert.Equal(2, lista.Item(0).ID)
        Assert.Equal("", Testi(driver.CaricaConnessioneById(0, "DN 80")))
        Assert.Equal("C-G1", driver.GetCodiceConnessione(0, "G 1"""))
        Assert.Equal("", driver.GetCodiceConnessione(0, "DN 80"))
        Assert.Equal("1", driver.GetInfoConnessione(0, "DN 50", "OrderID"))
        ' A missing name gives "-1" unless another default is passed as the last argument.
        Assert.Equal("-1", driver.GetInfoConnessione(0, "DN 80", "OrderID"))
        Assert.Equal("n.d.", driver.GetInfoConnessione(0, "DN 80", "Codice", "n.d."))

        Assert.Null(driver.CaricaConnessioneById(7, "DN 50"))
        Assert.Null(driver.GetCodiceConnessione(7, "DN 50"))
        Assert.Null(driver.GetInfoConnessione(7, "DN 50", "Codice"))
    End Sub

    <Fact>
    Public Sub ElencaLeConnessioniAPiastraEIloroAbbinamenti()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Esegui(file(0), "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, ConnectionUID, OrderID) VALUES (1, 'DN 25', 'GUID-A', 2), (2, 'DN 15', 'GUID-B', 1)")
        Esegui(file(0), "INSERT INTO Tbl_Connections_PP (IdConnessione, NomeConnessione, OrderID) VALUES (1, 'G 1', 3), (2, 'DN 50', 1), (3, 'DN 65', 2)")
        Esegui(file(0), "INSERT INTO Tbl_AssociazioneConnessioni (IdConnessione1, IdConnessione2) VALUES (1, 2), (1, 3), (2, 1)")

        Assert.Equal("DN 15=GUID-B|DN 25=GUID-A", Righe(driver.CaricaListaConnessioni_DataTable(0)))
        ' Connection 1 is paired with 2 and 3, returned as DN 50 and DN 65 in OrderID order.
        Assert.Equal("DN 50=2|DN 65=3", Righe(driver.CaricaListaConnessioni_DataTable(0, 1)))
        Assert.Equal("DN 50=2|DN 65=3|G 1=1", Righe(driver.CaricaListaConnessioni_DataTable_PP(0)))
        ' Connection 2 is paired only with 1, G 1.
        Assert.Equal("G 1=1", Righe(driver.CaricaListaConnessioni_DataTable_PP(0, 2)))
        ' With these rows, the frame arguments 4 and 9 filter nothing out; adding the pairing
        ' argument 1 narrows the result as before.
        Assert.Equal("DN 50=2|DN 65=3|G 1=1", Righe(driver.CaricaListaConnessioni_DataTable_PP_Telaio(0, 4, 9)))
        Assert.Equal("DN 50=2|DN 65=3", Righe(driver.CaricaListaConnessioni_DataTable_PP_Telaio(0, 4, 9, 1)))

        ' Index -1 gives the empty table; a database that is not registered gives Nothing.
        Assert.Equal(0, driver.CaricaListaConnessioni_DataTable_PP(-1).Rows.Count)
        Assert.Null(driver.CaricaListaConnessioni_DataTable(7))
        Assert.Null(driver.CaricaListaConnessioni_DataTable_PP(7))
        Assert.Null(driver.CaricaListaConnessioni_DataTable_PP_Telaio(7, 4, 9))
    End Sub

    <Fact>
    Public Sub LeggeClassiDiPressioneETipologie()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Esegui(file(0), "INSERT INTO Tbl_ConnectionsPressure (IdPressione, Pressione, IdTraduzione, OrderID) VALUES (1, 'PN10', 100, 2), (2, 'PN16', 101, 1)")
        Esegui(file(1), "INSERT INTO Tbl_ConnectionsPressure (IdPressione, Pressione, IdTraduzione, OrderID) VALUES (3, 'PN25', 102, 1)")
        Esegui(file(1), "INSERT INTO Tbl_Connections_Type (Conn_Type_GUID, Descr, ID_Descr) VALUES ('FLANGIA', 'Flangia', 7)")

        ' Across databases the order is by OrderID within each file, taken in index order: PN16,
        ' PN10, then PN25 from file 1. ID carries IdTraduzione and GUID carries IdPressione.
        Dim pressioni = driver.CaricaListaPressioni(-1)
        Assert.Equal("PN16|PN10|PN25", Testi(pressioni))
        Assert.Equal("101 2", pressioni.Item(0).ID & " " & pressioni.Item(0).GUID)
        ' The pressure name match ignores case. An unknown name gives -1, an unregistered database
        ' 0.
        Assert.Equal(2, driver.GetIDPressione(0, "pn16"))
        Assert.Equal(-1, driver.GetIDPressione(0, "PN40"))
        Assert.Equal("PN10", driver.GetPressioneByID(0, 1))
        ' Id 3 exists only in file 1, so index 0 returns "". The one-argument call searches every
        ' database.
        Assert.Equal("", driver.GetPressioneByID(0, 3))
        Assert.Equal("PN25", driver.GetPressioneByID(3))

        Dim tipologie = driver.CaricaListeTipologie(-1)
        Assert.Equal("Universal connection|Flangia", Testi(tipologie))
        Assert.Equal("FLANGIA", tipologie.Item(1).GUID)
        ' The type lookup ignores case and surrounding spaces; an unknown description falls back
        ' to STANDARD.
        Assert.Equal("FLANGIA", driver.GetGUID_Tipologia(" flangia "))
        Assert.Equal("STANDARD", driver.GetGUID_Tipologia("Filettata"))
        Assert.Equal("Flangia", driver.GetTipologiaByGUID("FLANGIA"))
        Assert.Equal("", driver.GetTipologiaByGUID("SCONOSCIUTA"))

        Assert.Null(driver.CaricaListaPressioni(7))
        Assert.Equal(0, driver.GetIDPressione(7, "PN16"))
        Assert.Null(driver.GetPressioneByID(7, 1))
        Assert.Null(driver.GetPressioneByID(99))
        Assert.Null(driver.CaricaListeTipologie(7))
    End Sub

    <Fact>
    Public Sub GeneraIlFileDelleConnessioniPerIlSolutore()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Const Colonne As String = "INSERT INTO Tbl_Connections (IdConnessione, Descrizione, ConnectionUID, OrderID, DiamInterno, DiamEsterno, PressureID, EHE, PHE, COAX) VALUES "
        Esegui(file(0), Colonne & "(1, 'A', 'G-A', 1, 20.5, 26.9, 3, -1, 0, 0), (2, 'B', 'G-B', 2, 10, 13.5, 1, -1, -1, 0), (3, 'C', 'G-C', 3, 30, 33.7, 2, -1, 0, 0), (4, 'D', 'G-D', 4, 5, 8, 1, 0, -1, 0)")
        Esegui(file(1), Colonne & "(1, 'E', 'G-E', 1, 10, 12, 4, -1, 0, 0)")

        Assert.True(driver.EsisteCampoApp(0, "SHELL"))
        Assert.False(driver.EsisteCampoApp(0, "HEATPIPE"))
        Assert.False(driver.EsisteCampoApp(7, "EHE"))
        Dim apps = driver.GetCollectionApps()
        ' The app collection has six keys, and TTnew defaults to False.
        Assert.Equal(6, apps.Cast(Of Object)().Count())
        Assert.False(apps("TTnew"))

        Dim cartella As String = NuovaCartella()
        ' D is left out because its EHE is 0; A, B, C and E from both files are written. Each line
        ' holds PressureID, inner and outer diameter with a decimal point.
        driver.GeneraFileConnessioni("EHE", cartella)
        Dim testo As String = IO.File.ReadAllText(Path.Combine(cartella, "CID_EHE.sfi"))
        ' Splitting on LF gives exactly 200 parts, so the file holds 200 lines with no trailing
        ' line feed.
        Dim righe() As String = testo.Split(ControlChars.Lf)
        Assert.Equal(200, righe.Length)
        ' By inner diameter, equal ones all kept; then the last two alternate up to 200 lines.
        Assert.Equal({"4 10 12", "1 10 13.5", "3 20.5 26.9", "2 30 33.7", "3 20.5 26.9", "2 30 33.7"}, righe.Take(6).ToArray())
        ' Sorted by inner diameter: E and B share 10, then 20.5 and 30. The last two lines then
        ' repeat alternately until there are 200, ending on C.
        Assert.Equal("2 30 33.7", righe(199))

        driver.GeneraFileConnessioni("COAX", cartella)
        ' No connection has COAX set, yet the file is still created, with length 0.
        Assert.Equal(0L, New FileInfo(Path.Combine(cartella, "CID_COAX.sfi")).Length)
    End Sub

    <Fact>
    Public Sub SenzaFlagTipologiaOColonnaPressioneLaConnessioneSiLeggeESiSalva()
        Dim file() As String = Nothing
        Dim driver = Prepara(file)
        Dim a = Connessione(driver, "GUID-A", "DN 25", 1, 3, 27.3, True)
        driver.SalvaConnessione(0, a)

        ' bypass_app leaves the flags out both ways: nothing loaded, the stored ones kept.
        ' Saved with no type, the connection loads as STANDARD.
        Dim a1 = driver.InizializzaConnessione(0, "GUID-A", True)
        Assert.False(a1.iApp.Contains("EHE"))
        Assert.Equal("STANDARD", a1.Guid_Type)
        a1.Descrizione = "DN 25 PN16"
        driver.SalvaConnessione(0, a1, True)
        ' The save with bypass keeps the stored EHE value of -1.
        Assert.Equal("DN 25 PN16|-1", Esegui(file(0), "SELECT Descrizione || '|' || EHE FROM Tbl_Connections"))

        ' An older database without PressureID: PressioneID stays 0 and is not written.
        Esegui(file(1), "ALTER TABLE Tbl_Connections DROP COLUMN PressureID")
        Assert.Equal("GUID-A", driver.SalvaConnessione(1, a))
        Assert.Equal(0, driver.InizializzaConnessione(1, "GUID-A").PressioneID)
        Assert.Equal(3, driver.InizializzaConnessione(0, "GUID-A").PressioneID)
    End Sub

End Class
