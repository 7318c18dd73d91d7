Imports System.IO
Imports Common
Imports DBDriverMDB
Imports UnilabGDPR_DotNet
Imports Xunit

''' <summary>
''' Client data is stored encrypted, so the tests check that the plain values appear only through
''' the driver and never in the raw table.
''' </summary>
Public Class CDriverClientiTests

    Private Const Clienti As Tipi.CategorieDiDatabase = Tipi.CategorieDiDatabase.Clienti

    ''' <summary>
    ''' Every field is filled and most depend on the name, so a round trip can compare all of them
    ''' at once.
    ''' </summary>
    Private Function Cliente(ByVal nome As String, ByVal attenzione As String) As CCliente
        Return New CCliente With {.NomeAzienda = nome, .Attenzione = attenzione, .Indirizzo = "Via Roma 1", .CAP = "20100",
            .Citta = "Milano", .Provincia = "MI", .Paese = "Italia", .Telefono = "02 123", .Fax = "02 124",
            .EMail = "info@" & nome & ".it", .SitoWeb = "www." & nome & ".it", .Riferimento = "Rossi", .Note = "Note di " & nome}
    End Function

    <Fact>
    Public Sub GestisceIClientiCifrati()
        Dim g = Gestore()
        Dim fileDB = CreaDatabase("Clienti", Path.Combine(g.CartellaProgramma, "Clienti.mdb"))
        Registra(Clienti, "Clienti.mdb")
        g.ConnettiDatabaseTutti()
        Dim driver As New CDriverClienti
        ' Login becomes valid here after LoginBypass is set together with the GDPR language. In
        ' the second test, with only the bypass set, it stays invalid until CriptaPerGDPR is
        ' called.
        driver.LoginBypass = True
        driver.SettaLinguaGDPR(CUniGDPR.ELang.Ita)
        Assert.True(driver.IsLoginValid())
        Assert.True(driver.ControllaDatabase(0))
        Assert.False(driver.ControllaDatabase(1))

        Dim zeta = driver.SalvaCliente(0, Cliente("Zeta", ""))
        Dim alfa = driver.SalvaCliente(0, Cliente("Alfa", "Ufficio acquisti"))
        Assert.Equal(36, alfa.Length)
        ' None of the plain name, the GUID or the notes can be found in the table, which shows
        ' that they are not stored as plain text.
        Assert.Equal(0L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_Clienti WHERE NomeAzienda = 'Alfa' OR GUID = '" & alfa & "' OR Notazioni LIKE 'Note%'"))

        Dim lista = driver.CaricaListaClienti(0)
        ' The list is sorted by its text, which joins the name and Attenzione with " - " and shows
        ' the name alone when Attenzione is empty.
        Assert.Equal({"Alfa - Ufficio acquisti", "Zeta"}, {lista(0).Text, lista(1).Text})
        Assert.Equal({2, 1}, {lista(0).ID, lista(1).ID})
        Assert.Equal(alfa, lista(0).GUID)
        Dim dt = driver.ListaClientiDT(0)
        ' The DataTable follows ID order, holds decoded values and names the mail column "E-Mail".
        Assert.Equal({"Zeta", "Alfa"}, {dt.Rows(0)("NomeAzienda"), dt.Rows(1)("NomeAzienda")})
        Assert.Equal("info@Alfa.it", dt.Rows(1)("E-Mail"))

        Dim c = driver.InizializzaCliente(0, alfa)
        Assert.Equal("2|Alfa|Ufficio acquisti|Via Roma 1|20100|Milano|MI|Italia|02 123|02 124|info@Alfa.it|www.Alfa.it|Rossi|Note di Alfa",
                     String.Join("|", c.ID, c.NomeAzienda, c.Attenzione, c.Indirizzo, c.CAP, c.Citta, c.Provincia, c.Paese, c.Telefono, c.Fax, c.EMail, c.SitoWeb, c.Riferimento, c.Note))
        Assert.Equal(zeta, driver.GetGuidbyID(0, 1))
        ' An ID with no row gives an empty string.
        Assert.Equal("", driver.GetGuidbyID(0, 9))
        Assert.Null(driver.InizializzaCliente(0, "ignoto"))
        Assert.Null(driver.CaricaListaClienti(1))

        c.NomeAzienda = "Alfa Spa"
        ' Notes set to Nothing are saved and read back as an empty string.
        c.Note = Nothing
        Assert.Equal(alfa, driver.SalvaCliente(0, c))
        Assert.Equal(2L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_Clienti"))
        c = driver.InizializzaCliente(0, alfa)
        Assert.Equal({"Alfa Spa", ""}, {c.NomeAzienda, c.Note})

        driver.EliminaCliente(0, zeta)
        driver.EliminaCliente(0, "ignoto")
        Assert.Equal(1L, Esegui(fileDB, "SELECT COUNT(*) FROM Tbl_Clienti"))
        ' After the delete, the ID that belonged to the removed client maps to an empty string.
        Assert.Equal("", driver.GetGuidbyID(0, 1))
    End Sub

    <Fact>
    Public Sub SenzaAccessoNonDaDatiFinoACriptaPerGDPR()
        Dim g = Gestore()
        CreaDatabase("Clienti", Path.Combine(g.CartellaProgramma, "Clienti.mdb"))
        Registra(Clienti, "Clienti.mdb")
        Dim driver As New CDriverClienti
        driver.LoginBypass = True

        g.ConnettiDatabaseTutti()
        Assert.False(driver.IsLoginValid())
        Assert.Null(driver.SalvaCliente(0, Cliente("Alfa", "")))
        Assert.Null(driver.CaricaListaClienti(0))
        Assert.Equal("", driver.GetGuidbyID(0, 1))

        driver.CriptaPerGDPR()
        Dim alfa = driver.SalvaCliente(0, Cliente("Alfa", ""))
        Assert.Equal("Alfa", driver.InizializzaCliente(0, alfa).NomeAzienda)
    End Sub

End Class
