' Loads and serves per-program translation tables from two OleDb databases: a standard one
' connected at construction, and an optional customer one that is opened only when its path names
' an existing file. GetTabellaLingue and AggiornaTabellaLingue look up the program's table name in
' Tbl_Programmi on the standard database. InizializzaTabella then fills one
' CTabelleLinguaProgramma from the customer database first and the standard one second, and caches
' it in mTabelleProgrammi. The write-only language properties push their value only into tables
' already cached, so they must be set again after new loads. Language metadata comes from
' Tbl_InfoLingue, and every translation text is expanded through a common dictionary that replaces
' #number tokens.
Imports System.Data.OleDb
Imports Common
Imports TeltavelGDPR_DotNet
Imports Utility

Public Class CDriverLingue
    Implements Common.IDriverLingue
    ''' <summary>
    ''' Customer connection. It stays Nothing when no customer path was given or the file is
    ''' missing, so most readers below test it and fall back to myDatabase_Std.
    ''' </summary>
    Private myDatabase_Cst As OleDbConnection
    Private myDatabase_Std As OleDbConnection
    Private sqlServerParameters As New List(Of String)

    ''' <summary>
    ''' Backing field for the filter that ListaLingue applies when the value is non-empty.
    ''' </summary>
    Private _ForzaLingueAbilitate As String

    ''' <summary>
    ''' Read by ListaLingue: an icon "it.png" becomes ",it," and must appear in this string. The
    ''' value therefore needs a comma before and after each entry, e.g. ",it,en,".
    ''' </summary>
    Public Property ForzaLingueAbilitate As String
        Get
            Return _ForzaLingueAbilitate
        End Get
        Set(value As String)
            _ForzaLingueAbilitate = value
        End Set
    End Property

    ''' <summary>
    ''' Cache of loaded tables keyed by program name, each value a CTabelleLinguaProgramma; entries
    ''' are added only by InizializzaTabella and removed only by AggiornaTabellaLingue.
    ''' </summary>
    Private mTabelleProgrammi As Hashtable
    ''' <summary>
    ''' Program names in the order they were first loaded, without duplicates. AggiornaTabellaLingue
    ''' never removes from it, so it can name programs no longer in the cache; the setters check the
    ''' cache before casting.
    ''' </summary>
    Private ListKey As List(Of String)

    Dim mPathStd As String
    Dim mPathCst As String
    Dim serverDSN As Boolean
    Dim mSqlServerParameters As List(Of String)
    Dim mPassword As String

    ''' <summary>
    ''' Stores every setting before connecting, because ConnettiDB reads the paths, password and
    ''' server parameters from these fields. The cache is created after the connections.
    ''' </summary>
    Public Sub New(Language_Database_Path_Std As String, Optional Language_Database_Path_Cst As String = "", Optional bServerDSN As Boolean = False, Optional sqlServerParameters As List(Of String) = Nothing, Optional myPass As String = "DATABASE_PASSWORD_PLACEHOLDER", Optional isReadOnly As Boolean = False)
        mPathStd = Language_Database_Path_Std
        mPathCst = Language_Database_Path_Cst
        serverDSN = bServerDSN
        mSqlServerParameters = sqlServerParameters
        mPassword = myPass
        isDBReadOnly = isReadOnly
        ConnettiDB()

        mTabelleProgrammi = New Hashtable()
        ListKey = New List(Of String)
    End Sub

    ''' <summary>
    ''' The standard database is connected first; the customer one is optional and may stay Nothing.
    ''' </summary>
    Private Sub ConnettiDB()
        ConnettiDB_Std()
        ConnettiDB_Cst()
    End Sub

    Private Sub ConnettiDB_Std()
        myDatabase_Std = CUtilityDB.ConnettiDatabase(mPathStd, mPassword, serverDSN, mSqlServerParameters, "")
    End Sub

    Private Sub ConnettiDB_Cst()
        ' In VB a string compared with Nothing is compared with "", so an empty customer path
        ' skips the connection entirely.
        If mPathCst <> Nothing Then
            If IO.File.Exists(mPathCst) Then
                myDatabase_Cst = CUtilityDB.ConnettiDatabase(mPathCst, mPassword, serverDSN, mSqlServerParameters, "")
                ' The column check runs only on an open connection; if opening fails,
                ' myDatabase_Cst is kept but no check is made.
                If myDatabase_Cst.State = ConnectionState.Open Then
                    ControllaDatabase_Cst()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes the customer connection, table Tbl_InfoLingue, column Enabled, type INT and the
    ''' values True and -1 to UtilityDB.ControllaEsistenzaCampo. No result is assigned, so the
    ''' function returns False, and its only caller ignores it.
    ''' </summary>
    Private Function ControllaDatabase_Cst() As Boolean
        UtilityDB.ControllaEsistenzaCampo(myDatabase_Cst, "Tbl_InfoLingue", "Enabled", "INT", True, -1)
    End Function

    ''' <summary>
    ''' Closes only when open, so calling it twice does nothing the second time.
    ''' </summary>
    Private Sub DisconnettiDB_Std()
        If myDatabase_Std.State = ConnectionState.Open Then
            myDatabase_Std.Close()
        End If
    End Sub

    Private Sub DisconnettiDB_Cst()
        If Not myDatabase_Cst Is Nothing Then
            If myDatabase_Cst.State = ConnectionState.Open Then
                myDatabase_Cst.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each selected database: close it, delete its lock file, compact it, reconnect. The lock
    ''' path comes from the data path, e.g. "lingue.mdb" gives "lingue.ldb". Cached tables stay in
    ''' memory and are not reloaded. The customer reconnect goes through ConnettiDB_Cst again, so
    ''' the Enabled check is repeated.
    ''' </summary>
    Public Sub CompattaDB(standard As Boolean, customer As Boolean)
        If standard Then
            DisconnettiDB_Std()
            EliminaLDB_Database(Replace(mPathStd, ".mdb", ".ldb"))
            CompattaDatabase(mPathStd, mPassword)
            ConnettiDB_Std()
        End If
        If customer Then
            DisconnettiDB_Cst()
            EliminaLDB_Database(Replace(mPathCst, ".mdb", ".ldb"))
            CompattaDatabase(mPathCst, mPassword)
            ConnettiDB_Cst()
        End If
    End Sub

    ''' <summary>
    ''' Loads lazily: the first call for a program builds and caches its table, and later calls
    ''' return the cached object. The result is Nothing when the program is not in Tbl_Programmi or
    ''' the customer load fails.
    ''' </summary>
    Public Function GetTabellaLingue(Programma As String) As Common.CTabelleLinguaProgramma Implements Common.IDriverLingue.GetTabellaLingue
        If mTabelleProgrammi.ContainsKey(Programma) = False Then
            'se non ho la tabella in memoria allora chiamo carica tabelle lingue... e se passa vado avanti
            'se non passa non ho trovato nulla quindi uscita
            If InizializzaTabella(Programma) = False Then
                Return Nothing
            End If
        End If

        ' Safe to read by key here because InizializzaTabella adds the entry before returning
        ' True.
        Return (CType(mTabelleProgrammi.Item(Programma), Common.CTabelleLinguaProgramma))
    End Function

    ''' <summary>
    ''' Only tables already cached receive the value; nothing is stored here, so a program loaded
    ''' later starts with whatever CTabelleLinguaProgramma sets by default.
    ''' </summary>
    Public WriteOnly Property IdLinguaAttiva_Stampa As Integer Implements Common.IDriverLingue.IdLinguaAttiva_Stampa
        Set(value As Integer)
            'devo chiamare tutte le tabelle e impostare l'id lingua stampa

            For i As Integer = 0 To ListKey.Count - 1
                If mTabelleProgrammi.Contains(ListKey.Item(i)) = True Then
                    CType(mTabelleProgrammi.Item(ListKey.Item(i)), CTabelleLinguaProgramma).IdLinguaAttiva_Stampa = value
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as IdLinguaAttiva_Stampa: changes the active language only of the programs
    ''' loaded so far.
    ''' </summary>
    Public WriteOnly Property IdLinguaAttiva As Integer Implements Common.IDriverLingue.IdLinguaAttiva
        Set(value As Integer)
            'devo chiamare tutte le tabelle e impostare la lingua attiva

            For i As Integer = 0 To ListKey.Count - 1
                If mTabelleProgrammi.Contains(ListKey.Item(i)) = True Then
                    CType(mTabelleProgrammi.Item(ListKey.Item(i)), CTabelleLinguaProgramma).LinguaAttiva = value
                End If
            Next
        End Set
    End Property


    ''' <summary>
    ''' Same pattern: sets bShowIdTraduzione on each cached table.
    ''' </summary>
    Public WriteOnly Property ShowTranslationsID As Boolean Implements Common.IDriverLingue.ShowTranslationsID
        Set(value As Boolean)
            'devo chiamare tutte le tabelle e impostare la visualizzazione dell'id traduzione

            For i As Integer = 0 To ListKey.Count - 1
                If mTabelleProgrammi.Contains(ListKey.Item(i)) = True Then
                    CType(mTabelleProgrammi.Item(ListKey.Item(i)), CTabelleLinguaProgramma).bShowIdTraduzione = value
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Forces a reload from the databases. The optional connection replaces the customer database
    ''' for this one load only. If the reload fails, the program is left out of the cache but still
    ''' listed in ListKey.
    ''' </summary>
    Public Function AggiornaTabellaLingue(Programma As String, Optional overrideDatabase_Cst As OleDbConnection = Nothing) As Common.CTabelleLinguaProgramma Implements Common.IDriverLingue.AggiornaTabellaLingue
        'elimino la tabella
        If mTabelleProgrammi.ContainsKey(Programma) Then
            mTabelleProgrammi.Remove(Programma)
        End If

        'se non ho la tabella in memoria allora chiamo carica tabelle lingue... e se passa vado avanti
        'se non passa non ho trovato nulla quindi uscita
        If InizializzaTabella(Programma, overrideDatabase_Cst) = False Then
            Return Nothing
        End If
        Return (CType(mTabelleProgrammi.Item(Programma), Common.CTabelleLinguaProgramma))
    End Function

    Public Function GetListaProgrammi() As DataTable Implements IDriverLingue.GetListaProgrammi
        ' Reads every program row from the standard database only.
        Return CUtilityDB.GetFilledTable("SELECT * From Tbl_Programmi;", myDatabase_Std)
    End Function

    ''' <summary>
    ''' Finds the program's translation table name, then loads languages and texts into a new
    ''' CTabelleLinguaProgramma and caches it. Returns False, caching nothing, when the program is
    ''' unknown or the customer-side load cannot open its reader.
    ''' </summary>
    Private Function InizializzaTabella(Programma As String, Optional overrideDatabase_Cst As OleDbConnection = Nothing) As Boolean
        Dim strSQL As String
        Dim sNomeTabella As String

        ' Single quotes in the program name are doubled so the literal stays well formed, e.g.
        ' O'Neil becomes O''Neil.
        strSQL = "SELECT * From  Tbl_Programmi WHERE Programma='" & Replace(Programma, "'", "''") & "';"

        'apro il recordset
        Dim rsAPPOGGIO As OleDbDataReader
        rsAPPOGGIO = UtilityDB.OpenDataReader(myDatabase_Std, strSQL)

        sNomeTabella = "" 'inizializzo
        ' Only the first matching row is used. Its Tabella column names the table that every later
        ' query for this program reads.
        If rsAPPOGGIO.Read Then
            sNomeTabella = rsAPPOGGIO.Item("Tabella")
        End If
        rsAPPOGGIO.Close()
        rsAPPOGGIO = Nothing

        If sNomeTabella = "" Then
            Return False
        End If

        Dim LinguaProgramma As Common.CTabelleLinguaProgramma
        LinguaProgramma = New Common.CTabelleLinguaProgramma()

        ' With no override and no customer database, the customer step is skipped and only
        ' standard data is loaded.
        If overrideDatabase_Cst Is Nothing Then
            If Not (myDatabase_Cst Is Nothing) Then
                If CaricaListaTabelle(myDatabase_Cst, sNomeTabella, LinguaProgramma) = False Then
                    Return False
                End If
            End If
        Else
            If CaricaListaTabelle(overrideDatabase_Cst, sNomeTabella, LinguaProgramma) = False Then
                Return False
            End If
        End If

        'prima carico tabella alternativa e poi carico tabella primaria
        CaricaListaTabelle(myDatabase_Std, sNomeTabella, LinguaProgramma)
        ' Hashtable.Add throws on a duplicate key; both callers make sure the program is absent
        ' before calling.
        mTabelleProgrammi.Add(Programma, LinguaProgramma)

        If Not ListKey.Contains(Programma) Then
            ListKey.Add(Programma)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Reads the distinct language ids in the table. For each one it creates a CTabellaLingua the
    ''' first time, named from Tbl_InfoLingue on the standard database, or reuses the one already
    ''' present, then loads that language's texts. Returns False only when the reader could not be
    ''' opened.
    ''' </summary>
    Private Function CaricaListaTabelle(ByRef pConnessione As OleDbConnection, sNomeTabella As String, ByRef pLingueProgramma As Common.CTabelleLinguaProgramma) As Boolean
        Dim rs As OleDbDataReader

        'apro elenco lingue
        rs = UtilityDB.OpenDataReader(pConnessione, "SELECT DISTINCT IdLingua AS LL From " & sNomeTabella & ";")
        If rs Is Nothing Then
            Return False
        End If

        Dim pTabellaLingua As CTabellaLingua
        Do While rs.Read
            If Not (pLingueProgramma.TabelleLingua.ContainsKey(rs("LL"))) Then
                'carico nome lingua
                Dim sNomeLingua As String = Nothing
                Dim sNomeLinguaInternaz As String = Nothing
                Dim sIcona As String = Nothing
                Dim sCodice As String = Nothing
                ' The four outputs stay Nothing when the standard database has no row for this id,
                ' and sCodice also stays Nothing when there is no CODICE column.
                GetNomeLingua(rs("LL"), sNomeLingua, sNomeLinguaInternaz, sIcona, sCodice)

                pTabellaLingua = New Common.CTabellaLingua(rs("LL"), sNomeLingua, sNomeLinguaInternaz, sIcona, sCodice)
                pLingueProgramma.AggTabellaLingua(rs("LL"), pTabellaLingua)
            Else
                ' A language already added by an earlier call, such as the customer pass, is
                ' reused, so its texts accumulate in one object.
                pTabellaLingua = pLingueProgramma.TabelleLingua.Item(rs("LL"))
            End If

            CaricaTabellaLingua(pConnessione, sNomeTabella, pTabellaLingua, rs("LL"))
        Loop

        rs.Close()
        rs = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Reads all rows of one language ordered by IdTraduzione, expands each text through
    ''' DizionarioComune, and adds it to the language table. Returns True in every case that does
    ''' not throw.
    ''' </summary>
    Private Function CaricaTabellaLingua(ByRef pConnessione As OleDbConnection, sNomeTabella As String, ByRef pTabella As Common.CTabellaLingua, idLingua As Integer) As Boolean


        Dim rs As OleDbDataReader
        rs = UtilityDB.OpenDataReader(pConnessione, "SELECT * From " & sNomeTabella & " WHERE IdLingua = " & idLingua & " ORDER BY IdTraduzione;")
        Dim sTraduzione As String

        Dim bGeneraFileAppoggio As Boolean = False
        Dim sStringaTotaleCsv As String = ""
        If bGeneraFileAppoggio = True Then
            sStringaTotaleCsv = "IdTraduzione;Traduzione;Diz Comune"
        End If
        Do While rs.Read()
            ' Concatenating with "" turns a DBNull text into an empty string before expansion.
            sTraduzione = DizionarioComune(rs("Traduzione") & "", idLingua)

            pTabella.AggTraduzione(rs("IdTraduzione"), sTraduzione)
            If bGeneraFileAppoggio = True Then
                If sTraduzione <> rs("Traduzione") & "" Then
                    sStringaTotaleCsv = sStringaTotaleCsv & vbCrLf & rs("IdTraduzione") & ";" & rs("Traduzione") & ";" & sTraduzione
                Else
                    sStringaTotaleCsv = sStringaTotaleCsv & vbCrLf & rs("IdTraduzione") & ";" & " " & ";" & sTraduzione
                End If
            End If


        Loop

        rs.Close()
        rs = Nothing

        If bGeneraFileAppoggio = True Then
            WriteTextFileContents(sStringaTotaleCsv, "J:\LingueEx\" & sNomeTabella & ".csv", True, False)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills the outputs from the standard database's Tbl_InfoLingue row for the id. Returns True
    ''' when a row exists; otherwise nothing is assigned, so the result is False and the outputs are
    ''' unchanged.
    ''' </summary>
    Private Function GetNomeLingua(idLingua As Integer, ByRef sNomeLingua As String, ByRef sNomeLinguaInternaz As String, ByRef sIcona As String, ByRef sCodice As String) As Boolean
        Dim pTable As DataTable
        pTable = CUtilityDB.GetFilledTable("SELECT * From  Tbl_InfoLingue WHERE IdLingua =" & idLingua & ";", myDatabase_Std)

        If Not pTable Is Nothing Then
            If pTable.Rows.Count > 0 Then

                sNomeLingua = pTable.Rows(0).Item("Nome")
                sNomeLinguaInternaz = pTable.Rows(0).Item("NomeInternazionale")
                sIcona = pTable.Rows(0).Item("Icona")
                If pTable.Columns.Contains("CODICE") Then
                    sCodice = pTable.Rows(0).Item("CODICE")
                End If
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces each "#" followed by digits with the common-dictionary text for that number in the
    ''' given language. Example: "Apri #12 ora" finds "#" at 6, collects "12" and ends with i=9. It
    ''' becomes "Apri #12£ ora", and "#12£" is replaced by the entry for 12. The inserted "£" stops
    ''' "#12" from also matching the start of "#123". A "#" with no digits after it is left
    ''' unchanged, and a digit group too large for an Integer raises an overflow.
    ''' </summary>
    Private Function DizionarioComune(sTesto As String, idLingua As Integer) As String
        'cerco tutti i # all'interno
        Dim Pos As Integer

        Pos = InStr(Pos + 1, sTesto, "#")
        Do While Pos > 0
            Dim sUltimoGruppoNumerico As String = ""
            Dim i As Integer = Pos + 1
            Do While i < Len(sTesto) + 1 And IsNumeric(Mid(sTesto, i, 1))
                sUltimoGruppoNumerico = sUltimoGruppoNumerico & Mid(sTesto, i, 1)
                i += 1
            Loop
            If sUltimoGruppoNumerico <> "" Then
                sTesto = Mid(sTesto, 1, i - 1) & "£" & Mid(sTesto, i)
                sTesto = Replace(sTesto, "#" & sUltimoGruppoNumerico & "£", GetTraduzioniDizComune(CLng(sUltimoGruppoNumerico), idLingua))
            End If

            ' The search resumes one past the replaced "#", so a "#" inside the inserted
            ' translation, other than its first character, is expanded too.
            Pos = InStr(Pos + 1, sTesto, "#")
        Loop


        Return sTesto
    End Function

    ''' <summary>
    ''' The whole Tbl_DizionarioComune table, read from the standard database on first use and never
    ''' reloaded. Later changes, including those made by ImpostaTraduzione_DizComune, are not seen
    ''' by this instance.
    ''' </summary>
    Dim DT_DizionarioComune As DataTable
    Private Function GetTraduzioniDizComune(idTesto As Integer, idLingua As Integer) As String

        If DT_DizionarioComune Is Nothing Then
            DT_DizionarioComune = CUtilityDB.GetFilledTable("SELECT * From  Tbl_DizionarioComune", myDatabase_Std)
        End If

        Dim RowsResults() As DataRow = Nothing

        ' Filters the in-memory table rather than querying, so each lookup costs no database round
        ' trip.
        RowsResults = DT_DizionarioComune.Select("IdLingua = " & idLingua & " AND IdTraduzione = " & idTesto)

        If RowsResults IsNot Nothing AndAlso RowsResults.Length > 0 Then
            Return RowsResults(0).Item("Traduzione") & ""
        Else
            ' A readable placeholder instead of an error, e.g. id 12 in language 3 gives "[missing
            ' 12@3 from common dict]".
            Return "[missing " & idTesto & "@" & idLingua & " from common dict]"
        End If


    End Function

    ''' <summary>
    ''' Returns the IdLingua of the row whose Nome matches, or -1 when none does. The customer
    ''' database is used only when it is requested and connected.
    ''' </summary>
    Public Function IdLinguaDaNome(sLingua As String, Optional bDBCustomer As Boolean = False) As Integer Implements IDriverLingue.IdLinguaDaNome
        Dim rsAPPOGGIO As OleDbDataReader

        Dim cn As OleDbConnection

        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If

        rsAPPOGGIO = UtilityDB.OpenDataReader(cn, "SELECT * From Tbl_InfoLingue WHERE Nome = '" & Replace(sLingua, "'", "''") & "';")

        If rsAPPOGGIO.Read Then
            IdLinguaDaNome = rsAPPOGGIO("IdLingua")
            rsAPPOGGIO.Close()
            Return IdLinguaDaNome
        End If
        rsAPPOGGIO.Close()
        Return -1
    End Function

    ''' <summary>
    ''' Returns the Nome for the id, or "L" followed by the id when no row matches, e.g. 7 gives
    ''' "L7".
    ''' </summary>
    Public Function DaNomeIdLingua(IdLingua As Integer, Optional bDBCustomer As Boolean = False) As String Implements IDriverLingue.DaNomeIdLingua
        Dim rsAPPOGGIO As OleDbDataReader

        Dim cn As OleDbConnection

        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If

        rsAPPOGGIO = UtilityDB.OpenDataReader(cn, "SELECT * From Tbl_InfoLingue WHERE IdLingua = " & IdLingua & ";")

        If rsAPPOGGIO.Read Then
            DaNomeIdLingua = rsAPPOGGIO("Nome")
            rsAPPOGGIO.Close()
            Return DaNomeIdLingua
        End If
        rsAPPOGGIO.Close()
        Return "L" & IdLingua
    End Function

    ''' <summary>
    ''' Returns the Icona of the named language, or Nothing when no row matches.
    ''' </summary>
    Public Function IconaDaNomeLingua(sLingua As String, Optional bDBCustomer As Boolean = False) As String Implements IDriverLingue.IconaDaNomeLingua
        Dim rsAPPOGGIO As OleDbDataReader
        Dim cn As OleDbConnection

        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If

        rsAPPOGGIO = UtilityDB.OpenDataReader(cn, "SELECT * From Tbl_InfoLingue WHERE Nome = '" & Replace(sLingua, "'", "''") & "';")

        If rsAPPOGGIO.Read Then
            IconaDaNomeLingua = rsAPPOGGIO("Icona")
            rsAPPOGGIO.Close()
            Return IconaDaNomeLingua
        End If
        rsAPPOGGIO.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to the name it was given when the language is unknown or the table has no
    ''' NomeInternazionale column, so callers always get some text.
    ''' </summary>
    Public Function NomeInternazionale(sLingua As String, Optional bDBCustomer As Boolean = False) As String Implements IDriverLingue.NomeInternazionale
        Dim cn As OleDbConnection
        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If
        Dim pTable As DataTable

        pTable = CUtilityDB.GetFilledTable("SELECT * From Tbl_InfoLingue WHERE Nome = '" & Replace(sLingua, "'", "''") & "';", cn)

        If Not pTable Is Nothing Then
            If pTable.Rows.Count > 0 Then
                If pTable.Columns.Contains("NomeInternazionale") Then
                    Return pTable.Rows(0).Item("NomeInternazionale")
                End If
            End If
        End If

        'se lo trovo prendo quello altrimenti
        Return sLingua  'meglio niente che rottura
    End Function

    ''' <summary>
    ''' Returns the Def column of the named language, or False when it is not found.
    ''' </summary>
    Public Function LinguaDefault(sLingua As String, Optional bDBCustomer As Boolean = False) As Boolean Implements IDriverLingue.LinguaDefault
        Dim rsAPPOGGIO As OleDbDataReader

        Dim cn As OleDbConnection
        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If

        rsAPPOGGIO = UtilityDB.OpenDataReader(cn, "SELECT * From Tbl_InfoLingue WHERE Nome = '" & Replace(sLingua, "'", "''") & "';")

        If rsAPPOGGIO.Read Then
            LinguaDefault = rsAPPOGGIO("Def")
            rsAPPOGGIO.Close()
            Return LinguaDefault
        End If
        rsAPPOGGIO.Close()
        Return False
    End Function

    ''' <summary>
    ''' Whole Tbl_InfoLingue ordered by IdLingua; with no customer connection it reads the standard
    ''' database even when bDBCustomer is True.
    ''' </summary>
    Public Function GetDataTableLingue(Optional bDBCustomer As Boolean = False) As DataTable
        Dim cn As OleDbConnection
        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If
        Return CUtilityDB.GetFilledTable("SELECT * FROM Tbl_InfoLingue ORDER BY IdLingua;", cn)
    End Function

    ''' <summary>
    ''' Copies into the customer Tbl_InfoLingue every language that exists only in the standard one,
    ''' with Def False and Enabled set from the list. Existing customer rows are not changed.
    ''' Without a customer connection both tables come from the standard database, every id matches,
    ''' and nothing is inserted.
    ''' </summary>
    Public Sub SincronizzaListaLingueDBCustomer(Optional ListaLinguaDaAbilitare As String = "")
        Dim DTLinguaStandard As DataTable
        Dim DTLinguaCustomer As DataTable

        DTLinguaStandard = GetDataTableLingue(False)
        DTLinguaCustomer = GetDataTableLingue(True)

        'sistemo ListaLinguaDaAbilitare
        '"54,31,21,18,9,12,43,51,35,44,49,2,22,55"
        ListaLinguaDaAbilitare = Replace(ListaLinguaDaAbilitare, ",", ";")
        ' Turns "54,31" into ";54;31;" so a test for ";31;" matches whole ids only and not the
        ' "31" inside "131".
        ListaLinguaDaAbilitare = ";" & ListaLinguaDaAbilitare & ";"

        For i As Integer = 0 To DTLinguaStandard.Rows.Count - 1
            Dim dr() As DataRow = DTLinguaCustomer.Select("IdLingua=" & DTLinguaStandard.Rows(i).Item("IdLingua"))

            If dr Is Nothing OrElse dr.Length <= 0 Then
                Dim Abilitata As Boolean = InStr(ListaLinguaDaAbilitare, ";" & DTLinguaStandard.Rows(i).Item("IdLingua") & ";") > 0
                ' Boolean values are concatenated into the statement as the words True and False;
                ' text values get their quotes doubled.
                Dim sSQL As String = "INSERT INTO Tbl_infoLingue (IdLingua,Nome,NomeInternazionale,Def,Icona,Enabled) VALUES(" & DTLinguaStandard.Rows(i).Item("IdLingua") & ",'" & Replace(DTLinguaStandard.Rows(i).Item("Nome") & "", "'", "''") & "','" & Replace(DTLinguaStandard.Rows(i).Item("NomeInternazionale") & "", "'", "''") & "'," & False & ",'" & Replace(DTLinguaStandard.Rows(i).Item("Icona") & "", "'", "''") & "'," & Abilitata & ")"
                Dim comm As OleDbCommand = New OleDbCommand(sSQL, Cn_Cst)
                comm.ExecuteNonQuery()
                comm.Dispose()
            End If
        Next
    End Sub

    'SENZA PARAMETRO, RESTITUISCE LISTA DELLE LINGUE ABILITATE
    Public Function ListaLingue_dt(Optional bSoloAbilitate As Boolean = True, Optional bDBCustomer As Boolean = False) As DataTable Implements Common.IDriverLingue.ListaLingue_dt
        Dim cn As OleDbConnection
        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If
        Dim sSQL As String = ""

        If bSoloAbilitate Then
            sSQL = "WHERE Enabled=True "
        End If

        Return CUtilityDB.GetFilledTable("SELECT * From Tbl_InfoLingue " & sSQL & "ORDER BY IdLingua;", cn)

    End Function

    ''' <summary>
    ''' Returns language names ordered by IdLingua, optionally only the enabled ones, and further
    ''' limited by ForzaLingueAbilitate when that is set.
    ''' </summary>
    Public Function ListaLingue(Optional bSoloAbilitate As Boolean = True, Optional bDBCustomer As Boolean = False) As System.Collections.Generic.List(Of String) Implements Common.IDriverLingue.ListaLingue
        Dim rsAPPOGGIO As OleDbDataReader
        Dim listaNomi As New List(Of String)

        Dim cn As OleDbConnection
        If bDBCustomer And (Not (myDatabase_Cst Is Nothing)) Then
            cn = myDatabase_Cst
        Else
            cn = myDatabase_Std
        End If

        ' If the check reports the Enabled column as missing on the chosen database, the list is
        ' read from the standard database instead.
        If UtilityDB.ControllaEsistenzaCampo(cn, "Tbl_InfoLingue", "Enabled", False, False) = False Then
            cn = myDatabase_Std
        End If

        rsAPPOGGIO = UtilityDB.OpenDataReader(cn, "SELECT * From Tbl_InfoLingue ORDER BY IdLingua;")

        Do While rsAPPOGGIO.Read
            Dim bDaAggiungere As Boolean = False

            If bSoloAbilitate Then
                If rsAPPOGGIO("Enabled") Then
                    bDaAggiungere = True
                End If
            Else
                bDaAggiungere = True ' aggiungo tutto tanto ora tutto è visibile
            End If


            If bDaAggiungere And (ForzaLingueAbilitate & "" <> "") Then
                ' The icon file name without ".png", wrapped in commas, must occur in
                ' ForzaLingueAbilitate; see that property for the expected format.
                If Not ForzaLingueAbilitate.Contains("," & Replace(rsAPPOGGIO("Icona"), ".png", ",")) Then
                    bDaAggiungere = False
                End If
            End If

            If bDaAggiungere Then
                listaNomi.Add(rsAPPOGGIO("Nome"))
            End If
        Loop

        rsAPPOGGIO.Close()
        rsAPPOGGIO = Nothing

        Return listaNomi
    End Function

    ''' <summary>
    ''' Icon names of all languages, enabled or not, from the standard database only.
    ''' </summary>
    Public Function ListaIconeLingue() As System.Collections.Generic.List(Of String) Implements Common.IDriverLingue.ListaIconeLingue
        Dim rsAPPOGGIO As OleDbDataReader
        Dim listaNomeIcona As New List(Of String)

        rsAPPOGGIO = UtilityDB.OpenDataReader(myDatabase_Std, "SELECT * From Tbl_InfoLingue ORDER BY IdLingua;")

        Do While rsAPPOGGIO.Read
            listaNomeIcona.Add(rsAPPOGGIO("Icona"))
        Loop

        rsAPPOGGIO.Close()
        rsAPPOGGIO = Nothing

        Return listaNomeIcona
    End Function

    ''' <summary>
    ''' Updates one common-dictionary text on the standard database and returns True when at least
    ''' one row changed. The in-memory DT_DizionarioComune is not refreshed.
    ''' </summary>
    Public Function ImpostaTraduzione_DizComune(idLingua As Integer, idTraduzione As Integer, sTraduzione As String) As Boolean
        sTraduzione = Replace(sTraduzione, "'", "''")
        Dim comString As String = "UPDATE Tbl_DizionarioComune SET Traduzione = '" & sTraduzione & "' WHERE IdTraduzione = " & idTraduzione & " AND IdLingua = " & idLingua
        Dim comm As OleDbCommand = New OleDbCommand(comString, myDatabase_Std)
        If (comm.ExecuteNonQuery() > 0) Then
            comm.Dispose()
            comm = Nothing
            Return True
        Else
            comm.Dispose()
            comm = Nothing
            Return False
        End If
    End Function



    ''' <summary>
    ''' Builds a DataTable from a reader on the standard database. First it creates one DataColumn
    ''' per schema row, copying nullability, auto-increment, name, type, read-only and uniqueness,
    ''' and copying length only for string columns. Then it copies the enabled rows by column
    ''' ordinal.
    ''' </summary>
    Public Function GetInfoLingueAbilitate() As DataTable Implements IDriverLingue.GetInfoLingueAbilitate
        Dim rsAPPOGGIO As OleDbDataReader

        rsAPPOGGIO = UtilityDB.OpenDataReader(myDatabase_Std, "SELECT * From Tbl_InfoLingue WHERE Enabled=True ORDER BY IdLingua")

        Dim rsSchemaTable As DataTable
        rsSchemaTable = rsAPPOGGIO.GetSchemaTable()

        Dim cols(rsSchemaTable.Rows.Count - 1) As DataColumn
        For i As Integer = 0 To cols.GetUpperBound(0)
            Dim col As DataColumn = New DataColumn()
            col.AllowDBNull = CType(rsSchemaTable.Rows(i).Item("AllowDBNull"), Boolean)
            col.AutoIncrement = CType(rsSchemaTable.Rows(i).Item("IsAutoIncrement"), Boolean)
            col.ColumnName = CType(rsSchemaTable.Rows(i).Item("ColumnName"), String)
            col.DataType = CType(rsSchemaTable.Rows(i).Item("DataType"), Type)
            If col.DataType Is GetType(String) Then
                col.MaxLength = CType(rsSchemaTable.Rows(i).Item("ColumnSize"), Integer)
            End If
            col.ReadOnly = CType(rsSchemaTable.Rows(i).Item("IsReadOnly"), Boolean)
            col.Unique = CType(rsSchemaTable.Rows(i).Item("IsUnique"), Boolean)
            cols(i) = col
        Next

        Dim returnTable As DataTable = New DataTable()
        returnTable.Columns.AddRange(cols)

        Do While rsAPPOGGIO.Read
            Dim row As DataRow
            row = returnTable.NewRow
            For i As Integer = 0 To cols.GetUpperBound(0)
                row(i) = rsAPPOGGIO(i)
            Next
            returnTable.Rows.Add(row)
        Loop
        rsAPPOGGIO.Close()
        rsAPPOGGIO = Nothing

        Return returnTable
    End Function

    ''' <summary>
    ''' Updates the text if a row with this IdTraduzione and IdLingua exists, otherwise inserts it;
    ''' either way IDT is returned.
    ''' </summary>
    Public Function AggiornaTraduzioneCustomer(Table As String, IDL As Integer, IDT As Integer, S As String, ByRef cn As OleDbConnection) As Integer
        ' The unescaped text is kept for the insert path because AggiungiTraduzioneCustomer
        ' doubles the quotes itself; passing S would double them twice.
        Dim sOriginale As String = S
        S = Replace(S, "'", "''")

        Dim dt As DataTable = CUtilityDB.GetFilledTable("SELECT * FROM " & Table & " WHERE IdTraduzione=" & IDT & "AND IdLingua=" & IDL, cn)
        If dt.Rows.Count > 0 Then
            AggiornaTraduzioneCustomer = IDT
            'UPDATE 
            Dim sSQL As String = "UPDATE " & Table & " SET Traduzione='" & S & "' WHERE IdTraduzione=" & IDT & "AND IdLingua=" & IDL
            Dim comm As OleDbCommand = New OleDbCommand(sSQL, cn)
            comm.ExecuteNonQuery()
            comm.Dispose()
        Else
            AggiornaTraduzioneCustomer = AggiungiTraduzioneCustomer(Table, IDL, IDT, sOriginale, cn)
        End If

        Return AggiornaTraduzioneCustomer
    End Function

    ''' <summary>
    ''' Inserts one row into the named table on the given connection and returns the IDT it was
    ''' given.
    ''' </summary>
    Public Function AggiungiTraduzioneCustomer(Table As String, IDL As Integer, IDT As Integer, S As String, ByRef cn As OleDbConnection) As Integer
        S = Replace(S, "'", "''")

        Dim sSQL As String = "INSERT INTO " & Table & " (IdTraduzione,IdLingua,Traduzione) VALUES(" & IDT & "," & IDL & ",'" & S & "')"
        Dim comm As OleDbCommand = New OleDbCommand(sSQL, cn)
        comm.ExecuteNonQuery()
        comm.Dispose()
        Return IDT
    End Function

    ''' <summary>
    ''' Creates a new text id on the customer database, or on the standard one when dbGeneral is
    ''' set. It inserts the text for idLingua and then the same text for every other language listed
    ''' in the standard Tbl_InfoLingue, so each language gets a row to translate later.
    ''' </summary>
    Public Function AggiungiTraduzioneCustomer(idLingua As Integer, sTraduzione As String, idPartenza As Integer, Optional dbGeneral As Boolean = False) As Integer
        Dim cn As OleDbConnection

        If dbGeneral Then
            cn = myDatabase_Std
        Else
            cn = myDatabase_Cst
        End If

        sTraduzione = Replace(sTraduzione, "'", "''")


        Dim IDT As Integer

        IDT = ModGenerale.UtilityDB.NewId(cn, "Tbl_NewAhuCad3D", "IdTraduzione")

        ' The id returned by NewId is raised to idPartenza when it is lower, e.g. 120 with
        ' idPartenza 500 gives 500.
        If IDT < idPartenza Then
            IDT = idPartenza
        End If

        Dim sSQL As String = "INSERT INTO Tbl_NewAhuCad3D (IdTraduzione,IdLingua,Traduzione) VALUES(" & IDT & "," & idLingua & ",'" & sTraduzione & "')"
        Dim comm As OleDbCommand = New OleDbCommand(sSQL, cn)
        comm.ExecuteNonQuery()

        Dim tabellaLingue As DataTable = GetDataTableLingue()
        If Not tabellaLingue Is Nothing Then

            For i As Integer = 0 To tabellaLingue.Rows.Count - 1
                If tabellaLingue.Rows(i).Item("IdLingua") <> idLingua Then
                    sSQL = "INSERT INTO Tbl_NewAhuCad3D (IdTraduzione,IdLingua,Traduzione) VALUES(" & IDT & "," & tabellaLingue.Rows(i).Item("IdLingua") & ",'" & sTraduzione & "')"

                    comm = New OleDbCommand(sSQL, cn)
                    comm.ExecuteNonQuery()
                End If
            Next
        End If
        comm.Dispose()
        comm = Nothing

        Return IDT
    End Function


    ''' <summary>
    ''' Updates one text on the customer database only. No result is assigned, so the function
    ''' returns 0.
    ''' </summary>
    Public Function ModificaTraduzioneCustomer(idLingua As Integer, idTraduzione As Integer, sTraduzione As String, idPartenza As Integer) As Integer
        sTraduzione = Replace(sTraduzione, "'", "''")

        Dim sSQL As String = "UPDATE Tbl_NewAhuCad3D SET Traduzione='" & sTraduzione & "' WHERE IdTraduzione=" & idTraduzione & "AND IdLingua=" & idLingua
        Dim comm As OleDbCommand = New OleDbCommand(sSQL, myDatabase_Cst)
        comm.ExecuteNonQuery()
        comm.Dispose()

    End Function

    Public ReadOnly Property Cn_Std As OleDbConnection
        Get
            Return myDatabase_Std
        End Get
    End Property

    Public ReadOnly Property Cn_Cst As OleDbConnection
        Get
            Return myDatabase_Cst
        End Get
    End Property

    ''' <summary>
    ''' Replaces the customer connection without the file-existence and Enabled checks that
    ''' ConnettiDB_Cst makes. bServerDSN applies to this call only, and cached tables keep their old
    ''' content until reloaded.
    ''' </summary>
    Public Sub SettaDB_Cst(path As String, Optional bServerDSN As Boolean = False, Optional isReadOnly As Boolean = False)
        If path <> Nothing Then
            mPathCst = path
            myDatabase_Cst = CUtilityDB.ConnettiDatabase(path, mPassword, bServerDSN, mSqlServerParameters, "")
        End If
    End Sub

    ''' <summary>
    ''' Runs the given SQL text unchanged on the chosen connection; bCustomer with no customer
    ''' connection leaves the command without a connection.
    ''' </summary>
    Public Sub EliminaByStringaSQL(sql As String, bCustomer As Boolean)
        Dim c As New OleDbCommand
        If bCustomer Then
            c.Connection = myDatabase_Cst
        Else
            c.Connection = myDatabase_Std
        End If
        c.CommandText = sql
        c.ExecuteNonQuery()
        c.Dispose()
    End Sub

#Region "Database read only"

    Dim isDBReadOnly As Boolean

#End Region
End Class
