' Manages translation data kept in up to three OleDb databases: a common dictionary, a standard
' translation database and a custom one. Each has its own connection field, chosen by the
' eSorgenteTraduzioni value that most methods take, so ConnettiDatabase must run for a source
' before any method uses it. In the standard and custom databases, Tbl_Programmi maps each program
' name to its own translation table, which most methods look up through GetTabellaProgramma; the
' dictionary always uses Tbl_DizionarioComune. Languages are listed in Tbl_InfoLingue, and
' translation rows are keyed by IdTraduzione and IdLingua, so adding a language or a translation
' creates one row for each existing counterpart. Writes fill a DataSet through an adapter and save
' it with a command builder.
Imports System.Xml.Schema
Imports Common
Imports Utility

Public Class CDriverGestioneLingue

    ''' <summary>
    ''' Selects which connection a call works on. eNessuna matches no Case in any method, so it
    ''' reaches the Case Else branch (returning Nothing, -1, "" or True) or, where there is none,
    ''' does nothing.
    ''' </summary>
    Public Enum eSorgenteTraduzioni
        eNessuna
        eDizionarioComune
        eTraduzioniStandard
        eTraduzioniCustom
    End Enum

    ''' <summary>
    ''' Built by ListaStatoTraduzioni from the InTraduzione and Tradotto BIT columns of a
    ''' translation row.
    ''' </summary>
    Public Enum eStatoTraduzioni
        eNonImpostato
        eInTraduzione
        eTradotto
    End Enum

#Region "Connessione al Database"
    ''' <summary>
    ''' Each field stays Nothing until ConnettiDatabase sets it and goes back to Nothing in
    ''' DisconnettiDatabase; AggiungiProgramma checks cn_Database_Cst for Nothing to decide whether
    ''' to update the custom database.
    ''' </summary>
    Private cn_Dizionario As System.Data.OleDb.OleDbConnection
    Private cn_Database_Std As System.Data.OleDb.OleDbConnection
    Private cn_Database_Cst As System.Data.OleDb.OleDbConnection

    Private mTabelleProgrammi As Hashtable
    ''' <summary>
    ''' Created empty with the instance and passed to CUtilityDB.ConnettiDatabase on every connect;
    ''' this class adds no entries to it.
    ''' </summary>
    Private sqlServerParameters As New List(Of String)

    ''' <summary>
    ''' Stores the connection returned by CUtilityDB.ConnettiDatabase in the field matching
    ''' Tipo_Database; bServerDSN is passed through unchanged, and eNessuna leaves all three fields
    ''' as they are.
    ''' </summary>
    Public Sub ConnettiDatabase(ByVal Path_Database As String, ByVal Tipo_Database As eSorgenteTraduzioni, Optional ByVal bServerDSN As Boolean = False, Optional ByVal isReadOnly As Boolean = False)
        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                cn_Dizionario = CUtilityDB.ConnettiDatabase(Path_Database, "<DB_PASSWORD>", bServerDSN, sqlServerParameters, "")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                cn_Database_Std = CUtilityDB.ConnettiDatabase(Path_Database, "<DB_PASSWORD>", bServerDSN, sqlServerParameters, "")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                cn_Database_Cst = CUtilityDB.ConnettiDatabase(Path_Database, "<DB_PASSWORD>", bServerDSN, sqlServerParameters, "")

        End Select
    End Sub

    Public Sub DisconnettiDatabase(ByVal Tipo_Database As eSorgenteTraduzioni)
        ' With On Error Resume Next, closing a source that was never connected raises no error,
        ' and the field is still set to Nothing afterwards.
        On Error Resume Next

        'Select Case
        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                cn_Dizionario.Close()
                cn_Dizionario = Nothing

            Case eSorgenteTraduzioni.eTraduzioniStandard
                cn_Database_Std.Close()
                cn_Database_Std = Nothing

            Case eSorgenteTraduzioni.eTraduzioniCustom
                cn_Database_Cst.Close()
                cn_Database_Cst = Nothing

        End Select
    End Sub

    ''' <summary>
    ''' Each call handles one field on its own, so the order of the three calls has no effect, and
    ''' sources that are not connected are skipped without error.
    ''' </summary>
    Public Sub DisconnettiDatabase_Tutti()
        Me.DisconnettiDatabase(eSorgenteTraduzioni.eDizionarioComune)
        Me.DisconnettiDatabase(eSorgenteTraduzioni.eTraduzioniStandard)
        Me.DisconnettiDatabase(eSorgenteTraduzioni.eTraduzioniCustom)

    End Sub

#End Region

#Region "Ritorno informazioni sulle lingue"
    ''' <summary>
    ''' Returns the Nome column of every language in IdLingua order; an empty table gives an empty
    ''' list and eNessuna gives Nothing.
    ''' </summary>
    Public Function ListaLingue(ByVal Tipo_Database As eSorgenteTraduzioni) As List(Of String)
        Dim TL As New List(Of String)
        Dim DR As System.Data.OleDb.OleDbDataReader

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT * From Tbl_InfoLingue ORDER BY IdLingua;")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From Tbl_InfoLingue ORDER BY IdLingua;")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From Tbl_InfoLingue ORDER BY IdLingua;")

            Case Else
                Return Nothing

        End Select

        While DR.Read
            TL.Add(DR("Nome"))
        End While

        DR.Close()

        Return TL
    End Function

    ''' <summary>
    ''' Single quotes in Lingua are doubled so the name stays one SQL literal (L'x becomes 'L''x').
    ''' Returns the IdLingua of the first matching row, or -1 when none matches; for eNessuna,
    ''' Return Nothing yields 0 because Nothing converts to 0 for an Integer.
    ''' </summary>
    Public Function GetIDLingua(ByVal Lingua As String, ByVal Tipo_Database As eSorgenteTraduzioni) As Integer
        Dim DR As System.Data.OleDb.OleDbDataReader

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT * From Tbl_InfoLingue WHERE Nome='" & Replace(Lingua, "'", "''") & "';")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From Tbl_InfoLingue WHERE Nome='" & Replace(Lingua, "'", "''") & "';")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From Tbl_InfoLingue WHERE Nome='" & Replace(Lingua, "'", "''") & "';")

            Case Else
                Return Nothing

        End Select

        If DR.Read Then
            ' Assigning to the function name sets the return value, so the reader can still be
            ' closed before the function ends.
            GetIDLingua = DR("IdLingua")
            DR.Close()
        Else
            DR.Close()
            Return -1
        End If

    End Function

#End Region

#Region "Ritorno informazioni sulle traduzioni"
    ''' <summary>
    ''' The dictionary has no program registry, so it returns Nothing just like eNessuna.
    ''' </summary>
    Public Function ListaProgrammi(ByVal Tipo_Database As eSorgenteTraduzioni) As List(Of String)
        Dim TL As New List(Of String)
        Dim DR As System.Data.OleDb.OleDbDataReader

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                Return Nothing

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From Tbl_Programmi;")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From Tbl_Programmi;")

            Case Else
                Return Nothing

        End Select

        While DR.Read
            TL.Add(DR("Programma"))
        End While

        DR.Close()

        Return TL
    End Function

    ''' <summary>
    ''' Returns the Tabella column for the program, or "" when the program is not registered, the
    ''' source is the dictionary or is eNessuna. Callers use the result directly as a table name in
    ''' their SQL.
    ''' </summary>
    Public Function GetTabellaProgramma(ByVal Programma As String, ByVal Tipo_Database As eSorgenteTraduzioni) As String
        Dim DR As System.Data.OleDb.OleDbDataReader

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                Return ""

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From Tbl_Programmi WHERE Programma='" & Replace(Programma, "'", "''") & "';")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From Tbl_Programmi WHERE Programma='" & Replace(Programma, "'", "''") & "';")

            Case Else
                Return ""

        End Select

        If DR.Read Then
            GetTabellaProgramma = DR("Tabella")
            DR.Close()
        Else
            DR.Close()
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the distinct IdTraduzione values in ascending order, so each id appears once however
    ''' many languages have a row for it. The dictionary always reads Tbl_DizionarioComune and
    ''' ignores both optional arguments.
    ''' </summary>
    Public Function ListaIDTraduzioni(ByVal Tipo_Database As eSorgenteTraduzioni, Optional ByVal Nome_Programma As String = "", Optional ByVal Tabella_Programma As String = "") As List(Of Integer)
        Dim L_ID_Traduzioni As New List(Of Integer)
        Dim DR As System.Data.OleDb.OleDbDataReader
        Dim Tabella_Sorgente As String = ""

        If Nome_Programma <> "" Then Tabella_Sorgente = GetTabellaProgramma(Nome_Programma, Tipo_Database)
        ' An explicit table name wins: if both arguments are given, the lookup by program name
        ' still runs but its result is overwritten here.
        If Tabella_Programma <> "" Then Tabella_Sorgente = Tabella_Programma

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT DISTINCT IdTraduzione From Tbl_DizionarioComune ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT DISTINCT IdTraduzione From " & Tabella_Sorgente & " ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT DISTINCT IdTraduzione From " & Tabella_Sorgente & " ORDER BY IdTraduzione;")

            Case Else
                Return Nothing

        End Select

        While DR.Read
            L_ID_Traduzioni.Add(DR("IdTraduzione"))
        End While

        DR.Close()

        Return L_ID_Traduzioni
    End Function

    ''' <summary>
    ''' Builds a CUniList of Traduzione texts for one language, each item keyed by its IdTraduzione
    ''' and added in id order.
    ''' </summary>
    Public Function ListaTraduzioni(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal IdLingua As Integer, Optional ByVal Nome_Programma As String = "") As CUniList
        Dim TL As New CUniList
        Dim DR As System.Data.OleDb.OleDbDataReader
        Dim Tabella_Sorgente As String = ""
        If Nome_Programma <> "" Then Tabella_Sorgente = GetTabellaProgramma(Nome_Programma, Tipo_Database)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT * From Tbl_DizionarioComune WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From " & Tabella_Sorgente & " WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From " & Tabella_Sorgente & " WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case Else
                Return Nothing

        End Select

        While DR.Read
            ' Concatenating with "" turns a NULL Traduzione into an empty string before it is
            ' added to the list.
            TL.AddItem(DR("Traduzione") & "", DR("IdTraduzione"))
        End While

        DR.Close()

        Return TL
    End Function


    ''' <summary>
    ''' Returns one status per translation row of the language, keyed by IdTraduzione, in id order.
    ''' </summary>
    Public Function ListaStatoTraduzioni(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal IdLingua As Integer, Optional ByVal Nome_Programma As String = "") As CUniList
        Dim TL As New CUniList
        Dim DR As System.Data.OleDb.OleDbDataReader
        Dim Stato As eStatoTraduzioni
        Dim Tabella_Sorgente As String = ""
        If Nome_Programma <> "" Then Tabella_Sorgente = GetTabellaProgramma(Nome_Programma, Tipo_Database)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT * From Tbl_DizionarioComune WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From " & Tabella_Sorgente & " WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From " & Tabella_Sorgente & " WHERE IdLingua=" & IdLingua & " ORDER BY IdTraduzione;")

            Case Else
                Return Nothing

        End Select

        While DR.Read
            ' Tradotto is tested last, so it wins when both flags are set: InTraduzione=True and
            ' Tradotto=True give eTradotto, and both False give eNonImpostato.
            Stato = eStatoTraduzioni.eNonImpostato

            If DR("InTraduzione") = True Then Stato = eStatoTraduzioni.eInTraduzione
            If DR("Tradotto") = True Then Stato = eStatoTraduzioni.eTradotto

            TL.AddItem(Stato, DR("IdTraduzione"))

        End While

        DR.Close()

        Return TL
    End Function
#End Region

#Region "Funzioni aggiunta dati"

    ''' <summary>
    ''' Adds a language row to Tbl_InfoLingue and then gives it placeholder translation rows. The
    ''' dictionary takes a new id from UtilityDB.NewId, while the standard and custom sources store
    ''' the caller's IdLingua, so one language can keep the same id in several databases. Returns
    ''' the id used, or -1 for eNessuna, a duplicate name or the guard below.
    ''' </summary>
    Public Function AggiungiLingua(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal NomeLingua As String, Optional ByVal Nome_Programma As String = "", Optional ByVal IdLingua As Integer = -1) As Integer
        Dim Tab_P As String
        Dim ID_Lingua As Integer
        Dim DS As New DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DRW As DataRow
        Dim Cnt As Integer
        Dim Trovato As Boolean

        ' A program's table cannot receive rows for a language without an explicit id, so this
        ' combination is rejected before anything is written.
        If Nome_Programma <> "" And IdLingua < 0 Then Return -1

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                DA = New OleDb.OleDbDataAdapter("SELECT * From [Tbl_InfoLingue]", cn_Dizionario)
                ID_Lingua = UtilityDB.NewId(cn_Dizionario, "Tbl_InfoLingue", "IdLingua")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DA = New OleDb.OleDbDataAdapter("SELECT * From [Tbl_InfoLingue]", cn_Database_Std)
                ID_Lingua = IdLingua

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DA = New OleDb.OleDbDataAdapter("SELECT * From  [Tbl_InfoLingue]", cn_Database_Cst)
                ID_Lingua = IdLingua

            Case Else
                Return -1

        End Select

        Tab_P = "Tbl_InfoLingue"
        DA.Fill(DS, Tab_P)
        DT = DS.Tables(Tab_P)


        ' Scans every loaded language and stops at the first row whose Nome equals NomeLingua; a
        ' match makes the function return -1 without saving.
        For Cnt = 0 To DT.Rows.Count - 1
            If DT.Rows(Cnt).Item("Nome") = NomeLingua Then
                Trovato = True
                Exit For
            End If
        Next

        If Not Trovato Then
            DRW = DT.NewRow
            DRW.Item("IdLingua") = ID_Lingua
            DRW.Item("Nome") = NomeLingua
            DRW.Item("NomeInternazionale") = NomeLingua
            DRW.Item("Def") = 0

            DT.Rows.Add(DRW)
        Else
            Return -1
        End If

        ' The command builder must exist before Update so it can generate the INSERT from the
        ' adapter's SELECT; without it, Update has no command for the added row.
        Dim NCB As New OleDb.OleDbCommandBuilder(DA)
        DA.Update(DS, Tab_P)

        ' The new language only gets a row for each existing translation after its Tbl_InfoLingue
        ' row has been saved; for the dictionary, AggiornaTabellaTraduzioni switches to
        ' Tbl_DizionarioComune itself.
        Tab_P = GetTabellaProgramma(Nome_Programma, Tipo_Database)
        AggiornaTabellaTraduzioni(Tipo_Database, ID_Lingua, Tab_P)
        Return ID_Lingua
    End Function

    ''' <summary>
    ''' Makes sure every IdTraduzione present in the table has a row for IdLingua, adding rows whose
    ''' Traduzione is "******" for any that are missing. For example, if the table holds ids 1, 2
    ''' and 3 and the language has rows only for 1 and 3, one row for id 2 is added.
    ''' </summary>
    Private Sub AggiornaTabellaTraduzioni(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal IdLingua As Integer, ByVal tabella_programma As String)
        Dim DS As New DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DRW As DataRow
        Dim BaseID As Integer
        Dim Cnt As Integer
        Dim Cnt_a As Integer
        Dim Trovato As Boolean

        ' The id list is read across all languages before the adapter loads only this language's
        ' rows, so the two sets can be compared below.
        Dim L_ID_Traduzioni As List(Of Integer) = ListaIDTraduzioni(Tipo_Database, "", tabella_programma)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                ' For the dictionary the table name is replaced, so that Fill, the DataSet table
                ' name and Update all use Tbl_DizionarioComune.
                tabella_programma = "Tbl_DizionarioComune"
                DA = New OleDb.OleDbDataAdapter("SELECT * From Tbl_DizionarioComune WHERE IdLingua=" & IdLingua, cn_Dizionario)
                BaseID = UtilityDB.NewId(cn_Dizionario, "Tbl_DizionarioComune", "IdTraduzione")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & tabella_programma & " WHERE IdLingua=" & IdLingua, cn_Database_Std)
                BaseID = UtilityDB.NewId(cn_Database_Std, tabella_programma, "IdTraduzione")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & tabella_programma & " WHERE IdLingua=" & IdLingua, cn_Database_Cst)
                BaseID = UtilityDB.NewId(cn_Database_Cst, tabella_programma, "IdTraduzione")

            Case Else
                Return

        End Select

        DA.Fill(DS, tabella_programma)
        DT = DS.Tables(tabella_programma)

        ' For each known id, the language's rows are scanned for a match, so the cost grows with
        ' ids times rows; when the language has no rows yet, the else branch adds every id without
        ' scanning.
        If DT.Rows.Count > 0 Then
            For Cnt_a = 0 To L_ID_Traduzioni.Count - 1
                Trovato = False
                For Cnt = 0 To DT.Rows.Count - 1
                    If DT.Rows(Cnt).Item("IdTraduzione") = L_ID_Traduzioni(Cnt_a) Then
                        Trovato = True
                        Exit For
                    End If
                Next

                If Not Trovato Then
                    DRW = DT.NewRow
                    DRW.Item("IdTraduzione") = L_ID_Traduzioni(Cnt_a)
                    DRW.Item("IdLingua") = IdLingua
                    DRW.Item("Traduzione") = "******"

                    DT.Rows.Add(DRW)
                End If
            Next
        Else
            ' Here the language has no rows at all, so each id from the list gets a placeholder
            ' row.
            For Cnt_a = 0 To L_ID_Traduzioni.Count - 1
                DRW = DT.NewRow
                DRW.Item("IdTraduzione") = L_ID_Traduzioni(Cnt_a)
                DRW.Item("IdLingua") = IdLingua
                DRW.Item("Traduzione") = "******"

                DT.Rows.Add(DRW)
            Next
        End If

        ' Builds the INSERT command for the added rows; with nothing added, Update writes nothing.
        Dim NCB As New OleDb.OleDbCommandBuilder(DA)
        DA.Update(DS, tabella_programma)
    End Sub

    Public Function EliminaLingua(ByVal Tipo_Database As eSorgenteTraduzioni) As Integer

    End Function

    ''' <summary>
    ''' Creates a new translation id with UtilityDB.NewId and adds one row for it per language in
    ''' the same database's Tbl_InfoLingue, leaving Traduzione unset. For example, languages 1 and 2
    ''' with a new id of 7 give rows (7,1) and (7,2). Returns the new id, or -1 for eNessuna.
    ''' </summary>
    Public Function AggiungiTraduzione(ByVal Tipo_Database As eSorgenteTraduzioni, Optional ByVal Nome_Programma As String = "") As Integer
        Dim DS As New DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DR As OleDb.OleDbDataReader
        Dim DT As DataTable
        Dim DRW As DataRow
        Dim Tab_Programma As String = ""
        Dim NewID As Integer

        If Nome_Programma <> "" Then Tab_Programma = GetTabellaProgramma(Nome_Programma, Tipo_Database)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                ' The dictionary ignores any program name and always writes to its own table.
                Tab_Programma = "Tbl_DizionarioComune"
                DA = New OleDb.OleDbDataAdapter("SELECT * From Tbl_DizionarioComune", cn_Dizionario)
                NewID = UtilityDB.NewId(cn_Dizionario, "Tbl_DizionarioComune", "IdTraduzione")
                DR = UtilityDB.OpenDataReader(cn_Dizionario, "SELECT * From Tbl_InfoLingue")

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & Tab_Programma, cn_Database_Std)
                NewID = UtilityDB.NewId(cn_Database_Std, Tab_Programma, "IdTraduzione")
                DR = UtilityDB.OpenDataReader(cn_Database_Std, "SELECT * From Tbl_InfoLingue")

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & Tab_Programma, cn_Database_Cst)
                NewID = UtilityDB.NewId(cn_Database_Cst, Tab_Programma, "IdTraduzione")
                DR = UtilityDB.OpenDataReader(cn_Database_Cst, "SELECT * From Tbl_InfoLingue")

            Case Else
                Return -1

        End Select

        ' The adapter loads the whole table only to get its schema and an insert target; just the
        ' rows added below are written back.
        DA.Fill(DS, Tab_Programma)
        DT = DS.Tables(Tab_Programma)

        ' The reader over Tbl_InfoLingue stays open while rows are added and is closed only after
        ' the last language has been read.
        While DR.Read
            DRW = DT.NewRow
            DRW.Item("IdTraduzione") = NewID
            DRW.Item("IdLingua") = DR("IdLingua")

            DT.Rows.Add(DRW)
        End While

        DR.Close()

        Dim NCB As New OleDb.OleDbCommandBuilder(DA)
        DA.Update(DS, Tab_Programma)
        Return NewID
    End Function


#End Region

#Region "Modifica dati"

    ''' <summary>
    ''' Loads at most the one row matching IdTraduzione and IdLingua and replaces its Traduzione.
    ''' Returns True if that row existed and False if not; for eNessuna it returns True without
    ''' touching any database.
    ''' </summary>
    Public Function SalvaTraduzione(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal IdTraduzione As Integer, ByVal IdLingua As Integer, ByVal Traduzione As String, Optional ByVal Nome_Programma As String = "") As Boolean
        Dim DS As New DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim Tab_Programma As String = ""

        If Nome_Programma <> "" Then Tab_Programma = GetTabellaProgramma(Nome_Programma, Tipo_Database)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                Tab_Programma = "Tbl_DizionarioComune"
                DA = New OleDb.OleDbDataAdapter("SELECT * From Tbl_DizionarioComune WHERE IdTraduzione=" & IdTraduzione & " AND IdLingua=" & IdLingua, cn_Dizionario)

            Case eSorgenteTraduzioni.eTraduzioniStandard
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & Tab_Programma & " WHERE IdTraduzione=" & IdTraduzione & " AND IdLingua=" & IdLingua, cn_Database_Std)

            Case eSorgenteTraduzioni.eTraduzioniCustom
                DA = New OleDb.OleDbDataAdapter("SELECT * From  " & Tab_Programma & " WHERE IdTraduzione=" & IdTraduzione & " AND IdLingua=" & IdLingua, cn_Database_Cst)

            Case Else
                Return True

        End Select

        DA.Fill(DS, Tab_Programma)
        DT = DS.Tables(Tab_Programma)

        ' When no row matches, nothing changes and the Update below writes nothing, so no row is
        ' created here.
        If DT.Rows.Count > 0 Then
            DT.Rows(0).Item("Traduzione") = Traduzione
        End If

        Dim NCB As New OleDb.OleDbCommandBuilder(DA)
        DA.Update(DS, Tab_Programma)
        Return DT.Rows.Count > 0
    End Function

#End Region

#Region "Eliminazione dati"

    ''' <summary>
    ''' Deletes the rows of IdTraduzione for every language at once, using Jet's DELETE * form.
    ''' Returns True once the command has run, and also for eNessuna.
    ''' </summary>
    Public Function EliminaTraduzione(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal IdTraduzione As Integer, Optional ByVal Nome_Programma As String = "") As Boolean
        Dim CMD As OleDb.OleDbCommand
        Dim mSQL As String
        Dim Tab_Programma As String = ""

        If Nome_Programma <> "" Then Tab_Programma = GetTabellaProgramma(Nome_Programma, Tipo_Database)

        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eDizionarioComune
                mSQL = "DELETE * From Tbl_DizionarioComune WHERE IdTraduzione=" & IdTraduzione
                CMD = New OleDb.OleDbCommand(mSQL, cn_Dizionario)

            Case eSorgenteTraduzioni.eTraduzioniStandard
                mSQL = "DELETE * From  " & Tab_Programma & " WHERE IdTraduzione=" & IdTraduzione
                CMD = New OleDb.OleDbCommand(mSQL, cn_Database_Std)

            Case eSorgenteTraduzioni.eTraduzioniCustom
                mSQL = "DELETE * From  " & Tab_Programma & " WHERE IdTraduzione=" & IdTraduzione
                CMD = New OleDb.OleDbCommand(mSQL, cn_Database_Cst)

            Case Else
                Return True

        End Select

        ' Runs on the stored connection, which must be open; a failing delete raises an exception
        ' instead of returning False.
        CMD.ExecuteNonQuery()
        Return True
    End Function

#End Region

#Region "Aggiunta Programmi"

    ''' <summary>
    ''' Registers the program in the standard database's Tbl_Programmi and, when a custom database
    ''' is connected, in that one too, then creates the translation table in each. The table name is
    ''' "Tbl_" plus the result of UtilityDB.ControllaNomeTabella, so both databases use the same
    ''' name.
    ''' </summary>
    Public Function AggiungiProgramma(ByVal Nome_Programma As String) As Integer
        Dim DS As New DataSet
        Dim DA As OleDb.OleDbDataAdapter
        Dim DT As DataTable
        Dim DRW As DataRow
        Dim Tabella As String

        DA = New OleDb.OleDbDataAdapter("SELECT * From Tbl_Programmi WHERE Programma='" & Replace(Nome_Programma, "'", "''") & "'", cn_Database_Std)
        Tabella = "Tbl_" & UtilityDB.ControllaNomeTabella(Nome_Programma)

        DA.Fill(DS, "Tbl_Programmi")
        DT = DS.Tables("Tbl_Programmi")

        ' A row is added only when the program is not yet registered; for an existing program the
        ' Update below writes nothing, but the table creation step still runs.
        If DT.Rows.Count = 0 Then
            DRW = DT.NewRow

            DRW.Item("Programma") = Nome_Programma
            DRW.Item("Tabella") = Tabella

            DT.Rows.Add(DRW)
        End If

        Dim NCB As New OleDb.OleDbCommandBuilder(DA)
        DA.Update(DS, "Tbl_Programmi")

        ' The table is created only if the database does not have it yet.
        AggiungiTabellaTraduzioniProgramma(eSorgenteTraduzioni.eTraduzioniStandard, Tabella)

        ' The custom database is optional; when it is not connected, only the standard one is
        ' changed.
        If Not cn_Database_Cst Is Nothing Then
            ' A fresh DataSet is used so the custom Fill and Update do not mix with the table
            ' already loaded from the standard database.
            DS = New DataSet
            DT = Nothing
            DRW = Nothing

            DA = New OleDb.OleDbDataAdapter("SELECT * From Tbl_Programmi WHERE Programma='" & Replace(Nome_Programma, "'", "''") & "'", cn_Database_Cst)
            DA.Fill(DS, "Tbl_Programmi")

            DT = DS.Tables("Tbl_Programmi")

            If DT.Rows.Count = 0 Then
                DRW = DT.NewRow

                DRW.Item("Programma") = Nome_Programma
                DRW.Item("Tabella") = Tabella

                DT.Rows.Add(DRW)
            End If

            NCB = New OleDb.OleDbCommandBuilder(DA)
            DA.Update(DS, "Tbl_Programmi")

            AggiungiTabellaTraduzioniProgramma(eSorgenteTraduzioni.eTraduzioniCustom, Tabella)
        End If

    End Function

    ''' <summary>
    ''' Creates an empty per-program translation table, unless it exists already. The dictionary
    ''' source is ignored.
    ''' </summary>
    Private Sub AggiungiTabellaTraduzioniProgramma(ByVal Tipo_Database As eSorgenteTraduzioni, ByVal tabella_programma As String)
        Dim CMD As OleDb.OleDbCommand
        Dim sqlString As String
        Dim CN As OleDb.OleDbConnection

        ' Only the standard and custom sources have per-program tables, so every other value
        ' returns before any SQL runs.
        Select Case Tipo_Database
            Case eSorgenteTraduzioni.eTraduzioniStandard
                CN = cn_Database_Std

            Case eSorgenteTraduzioni.eTraduzioniCustom
                CN = cn_Database_Cst

            Case Else
                Return

        End Select

        ' Returning here when the table already exists keeps the CREATE TABLE below from failing
        ' on a repeated call.
        If UtilityDB.ControllaEsistanzaTabella(tabella_programma, CN) Then Return

        ' The schema here is what the rest of the class reads and writes. Traduzione holds at most
        ' 255 characters, and the status is kept in two BIT columns. The key lets SalvaTraduzione's
        ' command builder update a row.
        sqlString = "CREATE TABLE [" & tabella_programma & "] " & _
        "([IdTraduzione] INT," & _
        "[IdLingua] INT," & _
        "[Traduzione] TEXT(255), " & _
        "[InTraduzione] BIT, " & _
        "[Tradotto] BIT, CONSTRAINT PrimaryKey PRIMARY KEY ([IdTraduzione], [IdLingua]))"

        ' Runs the DDL on the chosen connection; the new table starts empty.
        CMD = New OleDb.OleDbCommand(sqlString, CN)
        CMD.ExecuteNonQuery()

    End Sub

#End Region

End Class
