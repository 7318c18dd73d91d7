Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Xunit

' The user fluids of CDriverFluidi (pure fluids, mixtures, refrigerants, the custom fluid), saved
' through the native stand-in (stubs/UnilabSNew) into the fluid folder, and loaded back.
Public Class CDriverFluidiUtenteTests

    ''' <summary>
    ''' Root folder of the fluid tree that Esiste, Leggi and Elenco resolve their relative names
    ''' against. The constructor hands it to CDriverFluidiTests.Prepara together with m_FileDB.
    ''' </summary>
    Private m_Radice As String
    Private m_FileDB As String
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts with its own driver and
    ''' shares no saved fluids with the others.
    ''' </summary>
    Private ReadOnly m_Driver As CDriverFluidi

    Public Sub New()
        m_Driver = CDriverFluidiTests.Prepara(m_Radice, m_FileDB)
    End Sub

    Private Function Esiste(ByVal nome As String) As Boolean
        Return File.Exists(Path.Combine(m_Radice, nome))
    End Function

    ''' <summary>
    ''' File.ReadAllText throws if the file is absent, so a wrong extension in an expected name
    ''' fails outright instead of comparing against empty text.
    ''' </summary>
    Private Function Leggi(ByVal nome As String) As String
        Return File.ReadAllText(Path.Combine(m_Radice, nome))
    End Function

    ''' <summary>
    ''' Bare names of one subfolder, sorted ordinally and joined by spaces. "." sorts before
    ''' letters, so ".gitkeep" comes first. "NEUTRO.FLSP" precedes "NEUTRO_P8.FGSP" because "." &lt;
    ''' "_", and "NEUTRO_P8" precedes "Neutro_MIX" because "E" &lt; "e".
    ''' </summary>
    Private Function Elenco(ByVal cartella As String) As String
        Return String.Join(" ", Directory.GetFiles(Path.Combine(m_Radice, cartella)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Sets the components of a mixture (any of the classes): name, share, name, share, ...
    ''' </summary>
    Private Shared Sub Componenti(ByVal miscela As Object, ParamArray valori() As Object)
        ' The parameter is late-bound, so any mixture class exposing these three members fits. The
        ' count is set before the slots are written. Integer division drops an unpaired trailing
        ' value.
        miscela.ImpostaNrFluidi(valori.Length \ 2)
        For i = 1 To valori.Length \ 2
            ' Slots are 1-based: pair i takes valori(2i-2) as name and valori(2i-1) as share. Four
            ' values therefore fill slot 1 from indices 0,1 and slot 2 from indices 2,3.
            miscela.ListaFluidi(i) = valori(2 * i - 2)
            miscela.ListaPercentuali(i) = valori(2 * i - 1)
        Next
    End Sub

    <Fact>
    Public Sub F4_SalvaCaricaEliminaIFluidiPuri()
        ' Registers R134A.FLD with MaxTemp 455 so the PROP8-derived OLIO has a refrigerant to
        ' refer to. That 455 reappears as Temp_Max_K further down. Enabled -1 is the VB value of
        ' True.
        Esegui(m_FileDB, "INSERT INTO Tbl_NewFluidi_Fluids (ID, FileName, MaxTemp, MaxPress, Enabled) VALUES (1, 'R134A.FLD', 455, 4060, -1)")
        ' NomeFile has no extension, yet the row and file come out as ACQUA.FLSP, so Salva
        ' supplies it. AZOTO keeps the .FGSP it is given.
        Dim acqua As New CDriverFluidi.CFluidoPuro(0) With {.NomeFile = "ACQUA", .TipoFluidoPuro = CDriverFluidi.TipoFluidoConst.LiquidoPuro,
            .TipoDati = Tipi.TipoStruttura.Classica, .PM = 18.02, .Tmin = 273.15, .Tmax = 373.15, .Tfreeze = 273.15, .IdDescrizione = 7}
        For p = 0 To 2
            For v = 0 To 4
                ' Fills only columns 0 to 2, each cell distinct: (v 0, p 2) is 102.25 and (v 4, p
                ' 1) is 501.25. The reload then reports 3 points and a 0 in column 3.
                acqua.Punti(v, p) = (v + 1) * 100 + p + 0.25
            Next
        Next
        Dim azoto As New CDriverFluidi.CFluidoPuro(0) With {.NomeFile = "AZOTO.FGSP", .TipoFluidoPuro = CDriverFluidi.TipoFluidoConst.GasPuro,
            .TipoDati = Tipi.TipoStruttura.ConDescrizioneFissa, .Tmin = 70, .Tmax = 500}
        For c = 0 To 3
            For p = 0 To 4
                ' Each coefficient encodes its position: (c 0, p 0) is 1.1 and (c 3, p 4) is 4.5.
                azoto.CoeffiPolt(c, p) = (c + 1) + (p + 1) / 10
            Next
        Next
        ' Replaces the 2.1 at (1, 0) with a negative value so the round trip also covers the sign.
        azoto.CoeffiPolt(1, 0) = -0.5
        Dim olio As New CDriverFluidi.CFluidoPuro(0) With {.NomeFile = "OLIO", .TipoFluidoPuro = CDriverFluidi.TipoFluidoConst.LiquidoPuro,
            .TipoDati = Tipi.TipoStruttura.DerivatoProp8, .NomefileProp8 = "R134A.FLD", .Tfreeze = 250.5, .Tmin = 260, .Tmax = 380.25}

        Assert.True(acqua.Salva())
        Assert.True(azoto.Salva())
        Assert.True(olio.Salva())
        ' Rows are joined by commas. IDs follow the save order. Tipologia is 1 for both liquids
        ' and 3 for the gas. TipoStruttura 1, 2, 3 match Classica, ConDescrizioneFissa and
        ' DerivatoProp8 as set above.
        Assert.Equal("1 ACQUA.FLSP 1 1 1 5,2 AZOTO.FGSP 3 2 1 5,3 OLIO.FLSP 1 3 1 5", Esegui(m_FileDB, "SELECT group_concat(ID || ' ' || FileName || ' ' || Tipologia || ' ' || TipoStruttura || ' ' || Attivo || ' ' || LivelloAttivazioneMinimo) FROM Tbl_NewFluidi_SFluids"))
        Assert.StartsWith("{LIQUIDO PURO} (ACQUA.FLSP) ", Leggi("sfluids/ACQUA.FLSP"))
        ' The fixed-description gas is written both to sfluids and to Support with identical text.
        Assert.Equal(Leggi("sfluids/AZOTO.FGSP"), Leggi("Support/AZOTO.FGSP"))
        ' The file uses a point (250.5), while values read back and joined later show a comma
        ' (250,5), since Double-to-String follows the current culture. IDDESCR is 0 because no
        ' description id was set.
        Assert.EndsWith("ID      3" & vbCrLf & "IDDESCR 0" & vbCrLf & "TFREEZE 250.5" & vbCrLf & "XMIN    260" & vbCrLf & "XMAX    380.25" & vbCrLf, Leggi("sfluids/OLIO.FLSP"))

        ' Loaded back as the host does, through the interface; a saved fluid can be saved again.
        acqua.Tmax = 363.15
        ' The second save must rewrite the existing entry: the reload below reports 363.15, not
        ' 373.15.
        Assert.True(acqua.Salva())
        Assert.True(azoto.Salva())
        Dim fluidi(2) As IDriverFluidi.IFluido
        For i = 0 To 2
            ' Fresh objects carrying only the full file name and loaded through the interface, so
            ' every value checked below comes from what was saved.
            fluidi(i) = New CDriverFluidi.CFluidoPuro(0) With {.NomeFile = {"ACQUA.FLSP", "AZOTO.FGSP", "OLIO.FLSP"}(i)}
            Assert.True(fluidi(i).Carica())
        Next
        Dim caricato As CDriverFluidi.CFluidoPuro = fluidi(0)
        ' Traced from the fill loop: 3 filled columns, 102.25 and 501.25 at their cells, 0 in
        ' column 3. It also checks PM 18.02, the updated Tmax and description id 7.
        Assert.Equal("3 102,25 501,25 0 18,02 363,15 7", String.Join(" ", caricato.NPunti, caricato.Punti(0, 2), caricato.Punti(4, 1), caricato.Punti(0, 3), caricato.PM, caricato.Tmax, caricato.IdDescrizione))
        caricato = fluidi(1)
        Assert.Equal("1,1 -0,5 4,5 70 500", String.Join(" ", caricato.CoeffiPolt(0, 0), caricato.CoeffiPolt(1, 0), caricato.CoeffiPolt(3, 4), caricato.Tmin, caricato.Tmax))
        caricato = fluidi(2)
        ' IdFluido 3 is the ID the third save received in Tbl_NewFluidi_SFluids.
        Assert.Equal("R134A.FLD 250,5 260 380,25 3", String.Join(" ", caricato.NomefileProp8, caricato.Tfreeze, caricato.Tmin, caricato.Tmax, caricato.IdFluido))

        ' The driver finds them: the PROP8-derived one with its refrigerant's limits.
        Dim nomi() As String = Nothing, ids() As String = Nothing
        ' Two of the three saved fluids are liquids, and the listing for SubCritico_Acqua counts
        ' 2.
        Assert.Equal(2, m_Driver.ListaFluidi2Id(Tipi.TipoFluidoConst.SubCritico_Acqua, nomi, ids))
        ' Id 3 is OLIO. Its maximum comes from R134A.FLD's MaxTemp of 455, not from its own Tmax
        ' of 380.25.
        Assert.Equal(455.0, m_Driver.InizializzaFluidoSecondario(Tipi.TipoFluidoConst.SubCritico_Acqua, 0, 3).Temp_Max_K)

        For Each f In fluidi
            ' Each deletion removes the row and the file, so sfluids ends with only .gitkeep.
            Assert.True(f.Elimina())
        Next
        Assert.Equal(0L, Esegui(m_FileDB, "SELECT COUNT(*) FROM Tbl_NewFluidi_SFluids"))
        Assert.Equal({".gitkeep"}, Directory.GetFiles(Path.Combine(m_Radice, "sfluids")).Select(Function(f) Path.GetFileName(f)))

        ' No data structure, and a database that is not registered.
        Assert.False(New CDriverFluidi.CFluidoPuro(0) With {.NomeFile = "NESSUNO.FLSP"}.Salva())
        ' Constructed with 3, the fluid can neither save nor load, even with a data structure set.
        olio = New CDriverFluidi.CFluidoPuro(3) With {.NomeFile = "OLIO", .TipoDati = Tipi.TipoStruttura.DerivatoProp8}
        Assert.False(olio.Salva())
        Assert.False(olio.Carica())
    End Sub

    <Fact>
    Public Sub F5_SalvaCaricaEliminaLeMiscele()
        ' Empty files satisfy the component check. R404A.FLD is never created, which is what makes
        ' a later check fail.
        For Each nome In {"fluids/R32.FLD", "fluids/R125.FLD"}
            File.WriteAllText(Path.Combine(m_Radice, nome), "")
        Next
        Dim gas As New CDriverFluidi.CMiscelaGas(0) With {.NomeFile = "MIXGAS.FGSM", .Descrizione = "MIXGAS",
            .TipoDati = CDriverFluidi.CMiscelaGas.TipoStruttura.DerivatoProp8, .TipoPercentuali = CDriverFluidi.CMiscelaGas.TipoPercentuale.PercVolume}
        ' 62.5 + 37.5 makes 100.
        Componenti(gas, "R32.FLD", 62.5, "R125.FLD", 37.5)
        Dim aria As New CDriverFluidi.CMiscelaGas(0) With {.NomeFile = "ARIA.FGSM", .TipoDati = CDriverFluidi.CMiscelaGas.TipoStruttura.MiscelaClassica}
        Componenti(aria, "AZOTO.FGSP", 78, "OSSIGENO.FGSP", 22)
        Dim glicole As New CDriverFluidi.CMiscLiq(0) With {.NomeFile = "GLICOLE.FLSM", .Descrizione = "GLICOLE", .TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.DerivatoProp8}
        Componenti(glicole, "R32.FLD", 30, "R125.FLD", 70)
        Dim salamoia As New CDriverFluidi.CMiscLiq(0) With {.NomeFile = "SALAMOIA.FLSM", .TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.MiscelaClassica}
        Componenti(salamoia, "ACQUA.FLSP", 80.5, "SALE.FLSP", 19.5)

        ' And, not AndAlso, so all four checks run.
        Assert.True(gas.VerificaCoerenzaDati() And aria.VerificaCoerenzaDati() And glicole.VerificaCoerenzaDati() And salamoia.VerificaCoerenzaDati())
        Dim miscele() As IDriverFluidi.IFluido = {gas, aria, glicole, salamoia}
        For Each m In miscele
            Assert.True(m.Salva())
        Next
        ' Stored names depend on structure: classic mixtures become .MXG and .MXL, and the
        ' PROP8-derived liquid becomes .F8SM. Tipologia is 14 for gas and 12 for liquid mixtures.
        ' TipoStruttura is 3 for PROP8-derived and 4 for classic. Only the PercVolume gas stores
        ' TipoPercentuali 2.
        Assert.Equal("1 MIXGAS.FGSM 14 3 2,2 ARIA.MXG 14 4 0,3 GLICOLE.F8SM 12 3 0,4 SALAMOIA.MXL 12 4 0", Esegui(m_FileDB, "SELECT group_concat(ID || ' ' || FileName || ' ' || Tipologia || ' ' || TipoStruttura || ' ' || TipoPercentuali) FROM Tbl_NewFluidi_SFluids"))
        ' Only the two PROP8-derived mixtures get a .MIX file.
        Assert.Equal(".gitkeep GLICOLE.MIX MIXGAS.MIX", Elenco("mixtures"))
        Assert.StartsWith("{-1} MISCELA DI GAS [MIXGAS.MIX]" & vbCrLf & "ID      [1]", Leggi("sfluids/MIXGAS.FGSM"))
        Assert.StartsWith("{-1} MISCELA DI LIQUIDI [GLICOLE.MIX]" & vbCrLf & "ID      [3]", Leggi("sfluids/GLICOLE.F8SM"))
        ' Each name in brackets is padded to 50 characters: "[ACQUA.FLSP]" is 12 plus 38 spaces.
        ' Each share is padded to 10: "80.5" plus 6 spaces. FINE closes the list.
        Assert.Equal("[ACQUA.FLSP]" & Space(38) & "80.5      " & vbCrLf & "[SALE.FLSP]" & Space(39) & "19.5      " & vbCrLf & "FINE" & vbCrLf, Leggi("sfluids/SALAMOIA.MXL"))

        ' Loaded back through the interface.
        For i = 0 To 3
            ' CType gives the If operator a type both branches convert to, so gas and liquid
            ' mixtures share one IFluido array.
            miscele(i) = If(i < 2, New CDriverFluidi.CMiscelaGas(0), CType(New CDriverFluidi.CMiscLiq(0), IDriverFluidi.IFluido))
            miscele(i).NomeFile = {"MIXGAS.FGSM", "ARIA.MXG", "GLICOLE.F8SM", "SALAMOIA.MXL"}(i)
            Assert.True(miscele(i).Carica())
            Assert.Equal(2, miscele(i).NFluidi)
        Next
        gas = miscele(0)
        ' gas(1) and gas(2) read component names through the default indexed property; PercVolume
        ' survives the round trip.
        Assert.Equal("R32.FLD 62,5 R125.FLD 37,5 PercVolume", String.Join(" ", gas(1), gas.ListaPercentuali(1), gas(2), gas.ListaPercentuali(2), gas.TipoPercentuali))
        Assert.Equal("OSSIGENO.FGSP 22", miscele(1).ListaFluidi(2) & " " & CType(miscele(1), CDriverFluidi.CMiscelaGas).ListaPercentuali(2))
        Assert.Equal("R125.FLD 70", miscele(2).ListaFluidi(2) & " " & CType(miscele(2), CDriverFluidi.CMiscLiq).ListaPercentuali(2))
        Assert.Equal("ACQUA.FLSP 80,5", miscele(3).ListaFluidi(1) & " " & CType(miscele(3), CDriverFluidi.CMiscLiq).ListaPercentuali(1))

        For Each m In miscele
            Assert.True(m.Elimina())
        Next
        Assert.Equal(0L, Esegui(m_FileDB, "SELECT COUNT(*) FROM Tbl_NewFluidi_SFluids"))
        ' Deleting a mixture also removes its .MIX file.
        Assert.Equal(".gitkeep .gitkeep", Elenco("sfluids") & " " & Elenco("mixtures"))
        ' Replace drops FLUIDTEMPMIX.TMP whether or not it is present. What remains shows that
        ' only the NEUTRO files are left in Support.
        Assert.Equal("NEUTRO.FLSP NEUTRO_P8.FGSP NEUTRO_P8.FLSP Neutro_MIX.FGSP Neutro_MIX.FLSP", Elenco("Support").Replace("FLUIDTEMPMIX.TMP ", ""))

        ' Shares that do not make 100, a component file that is missing, a mixture that is not there, a database that is not registered.
        Componenti(gas, "R32.FLD", 60, "R125.FLD", 30)
        ' 50 + 50 makes 100, so this fails only on the component file never written.
        Componenti(glicole, "R32.FLD", 50, "R404A.FLD", 50)
        ' 60 + 30 makes 90.
        Assert.False(gas.VerificaCoerenzaDati())
        Assert.False(glicole.VerificaCoerenzaDati())
        Assert.False(New CDriverFluidi.CMiscelaGas(0) With {.NomeFile = "NESSUNO.FGSM"}.Carica())
        Assert.False(New CDriverFluidi.CMiscLiq(0) With {.NomeFile = "NESSUNO.FLSM"}.Carica())
        Assert.False(New CDriverFluidi.CMiscLiq(3) With {.NomeFile = "X.FLSM"}.Salva())
    End Sub

    <Fact>
    Public Sub F6_SalvaCaricaEliminaIRefrigeranti()
        ' R1234YF.FLD is needed only by the three-component check near the end.
        For Each nome In {"fluids/R32.FLD", "fluids/R125.FLD", "fluids/R1234YF.FLD"}
            File.WriteAllText(Path.Combine(m_Radice, nome), "")
        Next
        ' FluidoFast True is stored as Fast -1; a pure refrigerant has no components.
        Dim r600 As New CDriverFluidi.CRefrig(0) With {.NomeFile = "R600A.FLD", .Descrizione = "R600A", .IdDescrizione = 5, .FluidoFast = True}
        Dim r999 As New CDriverFluidi.CRefrig(0) With {.NomeFile = "R999.MIX", .Descrizione = "R999", .IdDescrizione = 6}
        ' Refrigerant shares are fractions of 1: 0.25 + 0.75.
        Componenti(r999, "R32.FLD", 0.25, "R125.FLD", 0.75)
        Assert.True(r999.VerificaCoerenzaDati())
        Assert.True(r600.Salva())
        Assert.True(r999.Salva())
        ' Mix is 0 for the pure refrigerant and -1 for the mixture. Fast is -1 only for R600A.
        ' DescriptionID carries 5 and 6. Both rows are active (-1).
        Assert.Equal("1 R600A.FLD 0 -1 5 -1,2 R999.MIX -1 0 6 -1", Esegui(m_FileDB, "SELECT group_concat(ID || ' ' || FileName || ' ' || Mix || ' ' || Fast || ' ' || DescriptionID || ' ' || Attivo) FROM Tbl_NewFluidi_Fluids"))
        Assert.Equal(".gitkeep R999.MIX", Elenco("mixtures"))
        ' Looked up by category and file name, it matches the second save.
        Assert.Equal(2L, m_Driver.GetIdFluido(Tipi.TipoFluidoConst.Refrigerante_PROP8, "R999.MIX"))

        Dim caricati(1) As IDriverFluidi.IFluido
        For i = 0 To 1
            caricati(i) = New CDriverFluidi.CRefrig(0) With {.NomeFile = {"R600A.FLD", "R999.MIX"}(i)}
            Assert.True(caricati(i).Carica())
        Next
        ' NFluidi is 0 for the pure refrigerant.
        Assert.Equal("1 5 True 0", String.Join(" ", caricati(0).IdFluido, caricati(0).IdDescrizione, caricati(0).FluidoFast, caricati(0).NFluidi))
        r999 = caricati(1)
        Assert.Equal("2 R999 R32.FLD 0,25 R125.FLD 0,75", String.Join(" ", r999.NFluidi, r999.Descrizione, r999(1), r999.ListaPercentuali(1), r999(2), r999.ListaPercentuali(2)))
        Assert.True(r999.VerificaCoerenzaDati())

        For Each r In caricati
            Assert.True(r.Elimina())
        Next
        Assert.Equal(0L, Esegui(m_FileDB, "SELECT COUNT(*) FROM Tbl_NewFluidi_Fluids"))
        Assert.Equal(".gitkeep", Elenco("mixtures"))
        ' The deleted mixture leaves no copy in Support either.
        Assert.False(File.Exists(Path.Combine(m_Radice, "Support", "R999.MIX")))

        ' Fractions that make 1 only up to rounding; fractions that do not make 1, a refrigerant that is not there, a database that is not registered.
        Componenti(r999, "R32.FLD", 0.7, "R125.FLD", 0.2, "R1234YF.FLD", 0.1)
        ' In floating point 0.7 + 0.2 is 0.8999999999999999, and adding 0.1 gives
        ' 0.9999999999999999. The check still passes, so it allows for rounding.
        Assert.True(r999.VerificaCoerenzaDati())
        Componenti(r999, "R32.FLD", 0.5, "R125.FLD", 0.4)
        ' 0.5 + 0.4 makes 0.9 and is refused.
        Assert.False(r999.VerificaCoerenzaDati())
        ' R600A.FLD was deleted through caricati(0), so the original object finds nothing to load.
        Assert.False(r600.Carica())
        Assert.False(New CDriverFluidi.CRefrig(3) With {.NomeFile = "R600A.FLD"}.Salva())
    End Sub

    <Fact>
    Public Sub F7_CreaIlFileDelFluidoCustom()
        Dim coefficienti(3, 4) As Double
        For c = 0 To 3
            For p = 0 To 4
                ' Coefficient (c, p) is c + p/10. The file row labelled p + 1 therefore lists
                ' p/10, 1 + p/10, 2 + p/10 and 3 + p/10.
                coefficienti(c, p) = c + p / 10
            Next
        Next
        Assert.True(m_Driver.CreaFileFluidoCustom(coefficienti))
        Dim righe() As String = File.ReadAllLines(Path.Combine(m_Radice, "fluids", "CUSTOMFLUID.FCHE"))
        ' righe(1), the file's second line, holds PMOLARE with six decimals.
        Assert.Equal("PMOLARE 1.000000", righe(1))
        ' righe(7) is p = 1, labelled 2, in scientific notation with eight decimals; righe(10) is
        ' p = 4, labelled 5.
        Assert.Equal("         2   1.00000000E-01    1.10000000E+00    2.10000000E+00    3.10000000E+00", righe(7))
        Assert.Equal("         5   4.00000000E-01    1.40000000E+00    2.40000000E+00    3.40000000E+00", righe(10))

        ' The native routine fails where there is no fluids folder.
        m_Driver.SetAppPath(NuovaCartella())
        ' Once SetAppPath points at another folder, the same coefficients yield False.
        Assert.False(m_Driver.CreaFileFluidoCustom(coefficienti))
    End Sub

End Class
