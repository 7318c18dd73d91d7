Imports System.IO
Imports Common
Imports DBDriverMDB

''' <summary>
''' Does the host program's part: creates the registry, sets the program folder from its argument,
''' registers each (Category).mdb and (Category)_1.mdb found there under that category, connects
''' them and prints, per database, whether it is connected.
''' </summary>
Module Program

    ''' <summary>
    ''' Main expects the program folder as its first argument; with no arguments, args(0) throws
    ''' before anything is registered. Steps run in a fixed order: register the files, connect them
    ''' all, report each database, run the driver checks, then the language drivers.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim gestore As New CGestDatabase
        ' The folder is set on the registry before any database is added, because every database
        ' below is described only by its file name relative to that folder.
        gestore.CartellaProgramma = args(0)

        ' A second database of a category, (Category)_1.mdb, is registered after the first (id 1).
        For Each nome As String In [Enum].GetNames(GetType(Tipi.CategorieDiDatabase))
            ' Two candidate names are tried per category in this order, so for a category named
            ' Tubi, Tubi.mdb is registered before Tubi_1.mdb.
            For Each nomeFile As String In {nome & ".mdb", nome & "_1.mdb"}
                ' Missing files are skipped without a message, so a category can end up with zero,
                ' one or two registered databases.
                If File.Exists(Path.Combine(args(0), nomeFile)) Then
                    Dim db As New CDatabaseMDB
                    db.NomeFile = nomeFile
                    db.Percorso = ""
                    db.TipoDiPercorso = CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma
                    ' Enum.Parse turns the name back into its category value; it cannot fail here
                    ' because the name came from GetNames of the same enum.
                    gestore.AggiungiDatabase([Enum].Parse(GetType(Tipi.CategorieDiDatabase), nome), db)
                End If
            Next
        Next

        ' Connecting happens once, after every file is registered, so each registered database
        ' gets a connection attempt.
        gestore.ConnettiDatabaseTutti()

        ' DisconnettiDatabaseSpecifico answers whether the database was connected; it is then connected again.
        For categoria As Integer = 0 To 24
            For i As Integer = 0 To gestore.ListaDatabase(categoria).Count - 1
                Dim voce As CUniListItem = gestore.ListaDatabase(categoria).Item(i)
                Dim connesso As Boolean = gestore.DisconnettiDatabaseSpecifico(categoria, voce.ID)
                ' Reconnecting only the databases that were connected leaves the same state as
                ' after ConnettiDatabaseTutti, which the driver checks below rely on.
                If connesso Then gestore.ConnettiDatabaseSpecifico(categoria, voce.ID)
                Console.WriteLine(gestore.ListaCategorieDB(categoria) & ": " & voce.Text & If(connesso, " connesso", " non connesso"))
            Next
        Next

        ' Each driver in the build checks its databases.
        Dim batterieElettriche As New CDriverBatterieElettriche
        ' Each lambda captures the driver instance created just above and receives the ID of one
        ' registered database of the given category.
        Controlla(gestore, "CDriverBatterieElettriche", Tipi.CategorieDiDatabase.BatterieElettriche, Function(i) batterieElettriche.ControllaDatabase(i))
        Dim fasciTubieriElettrici As New CDriverFasciTubieriElettrici
        Controlla(gestore, "CDriverFasciTubieriElettrici", Tipi.CategorieDiDatabase.FascioTubieroElettrico, Function(i) fasciTubieriElettrici.ControllaDatabase(i))
        Dim connessioni As New CDriverConnessioni
        Controlla(gestore, "CDriverConnessioni", Tipi.CategorieDiDatabase.Connessioni, Function(i) connessioni.ControllaDatabase(i))
        Dim disegni As New CDriverDrawings("")
        Controlla(gestore, "CDriverDrawings", Tipi.CategorieDiDatabase.Drawings, Function(i) disegni.ControllaDatabase(i))
        Dim materiali As New CDriverMateriali
        Controlla(gestore, "CDriverMateriali", Tipi.CategorieDiDatabase.Materiali, Function(i) materiali.ControllaDatabase(i))
        Dim clienti As New CDriverClienti
        Controlla(gestore, "CDriverClienti", Tipi.CategorieDiDatabase.Clienti, Function(i) clienti.ControllaDatabase(i))
        Dim batterie As New CDriverBatterie
        Controlla(gestore, "CDriverBatterie", Tipi.CategorieDiDatabase.Batterie, Function(i) batterie.ControllaDatabase(i))
        Dim heatPipe As New CDriverHeatPipe
        Controlla(gestore, "CDriverHeatPipe", Tipi.CategorieDiDatabase.HeatPipe, Function(i) heatPipe.ControllaDatabase(i))
        Dim tubi As New CDriverTubi
        Controlla(gestore, "CDriverTubi", Tipi.CategorieDiDatabase.Tubi, Function(i) tubi.ControllaDatabase(i))
        Dim fluidi As New CDriverFluidi(args(0))
        Controlla(gestore, "CDriverFluidi", Tipi.CategorieDiDatabase.Fluidi, Function(i) fluidi.ControllaDatabase(i))
        Dim piastre As New CDriverPiastre
        Controlla(gestore, "CDriverPiastre", Tipi.CategorieDiDatabase.Piastre, Function(i) piastre.ControllaDatabase(i))
        Dim fasciTubieriTT As New CDriverFasciTubieriTT
        Controlla(gestore, "CDriverFasciTubieriTT", Tipi.CategorieDiDatabase.Tubi, Function(i) fasciTubieriTT.ControllaDatabase(i))
        ' The bundle driver is handed the connections driver built earlier, so that instance must
        ' already exist here.
        Dim fasciTubieri As New CDriverFasciTubieri(connessioni)
        Controlla(gestore, "CDriverFasciTubieri", Tipi.CategorieDiDatabase.ScambiatoreCalore, Function(i) fasciTubieri.ControllaDatabase(i))

        ' The language drivers connect their own databases by path: the standard and the customer one.
        Dim lingue As New CDriverLingue(Path.Combine(args(0), "Lingue.mdb"), Path.Combine(args(0), "Lingue_Cst.mdb"))
        ' The If operator evaluates only the chosen branch, so ListaLingue is called only when the
        ' standard connection exists.
        Console.WriteLine("CDriverLingue Lingue.mdb: " & If(lingue.Cn_Std Is Nothing, "non connesso", "connesso, lingue abilitate: " & String.Join(", ", lingue.ListaLingue())))
        Console.WriteLine("CDriverLingue Lingue_Cst.mdb: " & If(lingue.Cn_Cst Is Nothing, "non connesso", "connesso, lingue abilitate: " & String.Join(", ", lingue.ListaLingue(True, True))))
        Dim editor As New CDriverGestioneLingue
        editor.ConnettiDatabase(Path.Combine(args(0), "Lingue.mdb"), CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniStandard)
        If lingue.Cn_Std IsNot Nothing Then Console.WriteLine("CDriverGestioneLingue Lingue.mdb: programmi: " & String.Join(", ", editor.ListaProgrammi(CDriverGestioneLingue.eSorgenteTraduzioni.eTraduzioniStandard)))
    End Sub

    ''' <summary>
    ''' Runs a driver's ControllaDatabase on each database of its category, one line per database.
    ''' </summary>
    Private Sub Controlla(ByVal gestore As CGestDatabase, ByVal driver As String, ByVal categoria As Tipi.CategorieDiDatabase, ByVal controllaDatabase As Func(Of Integer, Boolean))
        ' A category with no registered database prints nothing, because the loop runs from 0 to
        ' -1.
        For i As Integer = 0 To gestore.ListaDatabase(categoria).Count - 1
            Dim voce As CUniListItem = gestore.ListaDatabase(categoria).Item(i)
            ' The Boolean result is concatenated as True or False, giving a line such as
            ' "CDriverTubi <item text>: ControllaDatabase True".
            Console.WriteLine(driver & " " & voce.Text & ": ControllaDatabase " & controllaDatabase(voce.ID))
        Next
    End Sub

End Module
