Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

Public Class CDriverFasciTubieriElettriciTests

    ''' <summary>
    ''' The hole diameter is set 0.4 mm above the outer one, so a diameter of 10 gives 10.4; the
    ''' tests rely on that when they read the values back.
    ''' </summary>
    Private Function Geometria(ByVal descrizione As String, ByVal diametro As Double) As CGeometriaFascioTubieroElettrico
        Dim geom As New CGeometriaFascioTubieroElettrico With {.Descrizione = descrizione, .FattoreCorrettivoCoefficiente = 1.05, .FattoreCorrettivoAttrito = 0.95}
        geom.DiametroEsterno.ValD("mm") = diametro
        geom.DiametroForo.ValD("mm") = diametro + 0.4
        Return geom
    End Function

    <Fact>
    Public Sub F1_SalvaCaricaEdEliminaLeGeometrie()
        Dim g = Gestore()
        Dim fileDB = CreaDatabase("FascioTubieroElettrico", Path.Combine(g.CartellaProgramma, "FascioTubieroElettrico.mdb"))
        ' The single FascioTubieroElettrico database registered is index 0; index 1 is used below
        ' as an unregistered one.
        Registra(Tipi.CategorieDiDatabase.FascioTubieroElettrico, "FascioTubieroElettrico.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverFasciTubieriElettrici

        Dim guid1 = driver.SalvaGeometria(0, Geometria("Resistenza 8", 8))
        Dim guid2 = driver.SalvaGeometria(0, Geometria("Resistenza 10", 10))
        Dim lista = driver.CaricaGeometrie(0)
        Assert.Equal(2, lista.Count)
        Assert.Equal({"Resistenza 8", "Resistenza 10"}, {lista(0).Text, lista(1).Text})
        ' IDs are numbered 1 and 2 in save order, and the list keeps that order.
        Assert.Equal({1, 2}, {lista(0).ID, lista(1).ID})
        Assert.Equal({guid1, guid2}, {lista(0).GUID, lista(1).GUID})

        ' The GUID is found without regard to case, and the geometry comes back with the GUID as
        ' it was stored.
        Dim letta = driver.InizializzaGeometria(0, guid2.ToLower)
        Assert.Equal(guid2, letta.GUID)
        Assert.Equal({10, 10.4, 1.05, 0.95}, {letta.DiametroEsterno.ValD("mm"), letta.DiametroForo.ValD("mm"), letta.FattoreCorrettivoCoefficiente, letta.FattoreCorrettivoAttrito})

        ' Saving under a known GUID changes that row; an unknown one adds a row under a new GUID.
        letta.Descrizione = "Resistenza 10 bis"
        letta.DiametroForo.ValD("mm") = 10.6
        Assert.Equal(guid2, driver.SalvaGeometria(0, letta))
        Assert.Equal(10.6, driver.InizializzaGeometria(0, guid2).DiametroForo.ValD("mm"))
        Dim sconosciuta = Geometria("Resistenza 12", 12)
        sconosciuta.GUID = "SCONOSCIUTO"
        ' The given GUID "SCONOSCIUTO" is replaced by a new one, so guid3 differs from it.
        Dim guid3 = driver.SalvaGeometria(0, sconosciuta)
        Assert.NotEqual("SCONOSCIUTO", guid3)
        ' Three rows: the two first saves plus the unknown-GUID one; the update added none.
        Assert.Equal(3L, Esegui(fileDB, "SELECT COUNT(*) FROM GeometrieFasciotubiero"))

        driver.EliminaGeometria(0, guid1)
        ' Deleting an unknown GUID removes nothing, so two rows remain.
        driver.EliminaGeometria(0, "SCONOSCIUTO")
        lista = driver.CaricaGeometrie(0)
        Assert.Equal({"Resistenza 10 bis", "Resistenza 12"}, {lista(0).Text, lista(1).Text})
        Assert.Null(driver.InizializzaGeometria(0, guid1))

        ' Index 1 is not registered: reading, loading and even saving give Nothing.
        Assert.Null(driver.CaricaGeometrie(1))
        Assert.Null(driver.InizializzaGeometria(1, guid2))
        Assert.Null(driver.SalvaGeometria(1, letta))
    End Sub

End Class
