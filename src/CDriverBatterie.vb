' Reads and writes coil data held in an OLE DB database: fin pitches, fin thicknesses, tube
' thicknesses, geometries split into one table per operating mode, and header (collettore)
' records. Each database-backed method first resolves a database through TrovaDB, using the class
' category and the caller's index. It gives up early with Nothing, False or 0 when no database or
' connection is found. Geometry methods pick their table through TabellaGeometrie, and the
' _DataTable wrappers turn the list loaders' results into plain tables for binding. The _by_DT and
' ByDT variants build the same objects from tables the caller has already filled, for example from
' the in-memory cache that RicaricaDT fills and GetDataTable_TabellaDriverBatterie reads.
#Region "Imports"

Imports Common
Imports Common.Tipi

#End Region

''' <summary>
''' The ComClass attribute takes its class, interface and events identifiers from the three
''' constants below, so changing any of them changes the identity that COM clients bind to.
''' </summary>
<ComClass(CDriverBatterie.ClassId, CDriverBatterie.InterfaceId, CDriverBatterie.EventsId)> _
Public Class CDriverBatterie
    Implements Common.IDriverBatterie

#Region "Costanti (Class Id, interface Id, events id)"
    Public Const ClassId As String = "70e506b9-525e-42a1-aedf-bc7849c427c3"
    Public Const InterfaceId As String = "2f81ac28-1c13-4c6c-adf4-ae57f0ea0e80"
    Public Const EventsId As String = "7139ea1a-df5f-4029-b584-ec4d7bbcb577"
#End Region

#Region "Variabili membro private"
    ''' <summary>
    ''' Category passed to TrovaDB and ListaIndiciDatabase by every method here, and used as the
    ''' first part of every cache key; it is Friend, so code elsewhere in the assembly can change
    ''' which category this driver serves.
    ''' </summary>
    Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Batterie

    ''' <summary>
    ''' Cache of whole tables keyed as category, database index and table name joined by
    ''' underscores; it stays Nothing until RicaricaDT runs.
    ''' </summary>
    Dim tabelle_DriverBatterie As Hashtable


#End Region

    ''' <summary>
    ''' Copies the fin pitch list into a three-column table; the columns are created without a type,
    ''' so they are String columns and the integer id is stored as text.
    ''' </summary>
    Public Function CaricaPassiAletta_DataTable(ByVal index_db As Integer) As DataTable
        Dim uniList As CUniList
        Dim i As Integer
        Dim dt As New DataTable

        ' The loader returns Nothing, not an empty list, when no database or connection is found
        ' for index_db.
        uniList = CaricaPassiAletta(index_db)

        dt.Columns.Add("Text")
        dt.Columns.Add("Guid")
        dt.Columns.Add("id")
        ' Rows keep the list order, which is the ORDER BY of the loader.
        For i = 0 To uniList.Count - 1
            dt.Rows.Add(uniList(i).Text, uniList(i).GUID, uniList(i).ID)
        Next i

        Return dt
    End Function

    ''' <summary>
    ''' Carica in memoria i passi alette
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CaricaPassiAletta(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverBatterie.CaricaPassiAletta

        Dim drAcc As OleDb.OleDbDataReader
        Dim cols As New Common.CUniList

        ' A missing database or connection yields Nothing, while a reachable database with no rows
        ' yields an empty list, so callers can tell the two cases apart.
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing


        ' Sorting is done by the database on PassoAletta, so the list order follows that column's
        ' type and collation.
        drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_PassiAlette ORDER BY PassoAletta")
        While drAcc.Read

            ' The id goes through ToString before CInt, so a null PassiAletteID becomes an empty
            ' string and the conversion throws; the value and GUID are kept as text.
            cols.AddItem(drAcc("PassoAletta").ToString, CInt(drAcc("PassiAletteID").ToString), drAcc("GUIDPassoAletta").ToString, Nothing)

        End While

        ' Chiudo il Datareader
        drAcc.Close()
        drAcc = Nothing

        Return cols

    End Function

    ''' <summary>
    ''' Same shape as the fin pitch wrapper: Text, Guid and id columns, all untyped and therefore
    ''' String.
    ''' </summary>
    Public Function CaricaSpessoriAletta_DataTable(ByVal index_db As Integer) As DataTable
        Dim uniList As CUniList
        Dim i As Integer
        Dim dt As New DataTable

        uniList = CaricaSpessoriAletta(index_db)

        dt.Columns.Add("Text")
        dt.Columns.Add("Guid")
        dt.Columns.Add("id")
        For i = 0 To uniList.Count - 1
            dt.Rows.Add(uniList(i).Text, uniList(i).GUID, uniList(i).ID)
        Next i

        Return dt
    End Function

    ''' <summary>
    ''' Carica in memoria gli spessori alette
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CaricaSpessoriAletta(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverBatterie.CaricaSpessoriAletta

        Dim drAcc As OleDb.OleDbDataReader
        Dim cols As New Common.CUniList

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing


        ' Same read pattern as the fin pitch loader, against the fin thickness table and its own
        ' ID and GUID columns.
        drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_SpessoreAletta ORDER BY SpessoreAletta")
        While drAcc.Read
            cols.AddItem(drAcc("SpessoreAletta").ToString, CInt(drAcc("SpessoreAlettaID").ToString), drAcc("GUIDSpessoreAletta").ToString, Nothing)
        End While

        ' Chiudo il Datareader
        drAcc.Close()
        drAcc = Nothing

        Return cols

    End Function

    ''' <summary>
    ''' Same three-column conversion, applied to the tube thickness list.
    ''' </summary>
    Public Function CaricaSpessoriTubi_DataTable(ByVal index_db As Integer) As DataTable
        Dim uniList As CUniList
        Dim i As Integer
        Dim dt As New DataTable

        uniList = CaricaSpessoriTubi(index_db)

        dt.Columns.Add("Text")
        dt.Columns.Add("Guid")
        dt.Columns.Add("id")
        For i = 0 To uniList.Count - 1
            dt.Rows.Add(uniList(i).Text, uniList(i).GUID, uniList(i).ID)
        Next i

        Return dt
    End Function

    ''' <summary>
    ''' Carica in memoria gli spessori tubi
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CaricaSpessoriTubi(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverBatterie.CaricaSpessoriTubi

        Dim drAcc As OleDb.OleDbDataReader
        Dim cols As New Common.CUniList

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing


        ' Rows come back sorted by SpessoreTubo, and each becomes one list item with its text
        ' value, integer ID and GUID.
        drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_SpessoriTubi ORDER BY SpessoreTubo")
        While drAcc.Read
            cols.AddItem(drAcc("SpessoreTubo").ToString, CInt(drAcc("SpessoreTuboID").ToString), drAcc("GUIDSpessoreTubo").ToString, Nothing)
        End While

        ' Chiudo il Datareader
        drAcc.Close()
        drAcc = Nothing

        Return cols

    End Function

    ''' <summary>
    ''' Unlike the other _DataTable wrappers, this one has only Text and Guid columns, and both
    ''' values are trimmed; for example a padded description such as " R12 " is stored as "R12".
    ''' </summary>
    Public Function CaricaGeometrie_DataTable(ByVal index_DB As Integer, ByVal modalita As EModalita) As DataTable
        Dim uniList As CUniList
        Dim i As Integer
        Dim dt As New DataTable
        Dim desc, guid As String

        uniList = CaricaGeometrie(index_DB, modalita)

        dt.Columns.Add("Text")
        dt.Columns.Add("Guid")
        For i = 0 To uniList.Count - 1
            desc = Trim(uniList(i).Text)
            guid = Trim(uniList(i).GUID)
            dt.Rows.Add(desc, guid)
        Next i

        Return dt
    End Function

    ''' <summary>
    ''' Carica in memoria il Database delle geometrie
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CaricaGeometrie(ByVal index_DB As Integer, ByVal modalita As EModalita) As Common.CUniList Implements Common.IDriverBatterie.CaricaGeometrie
        Dim drAcc As OleDb.OleDbDataReader
        Dim cols As New Common.CUniList
        Dim nRow As Integer
        Dim nomeTabella As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        nRow = 0
        ' TabellaGeometrie returns Nothing for a mode it does not map, and in Visual Basic Nothing
        ' compares equal to "", so an unmapped mode returns an empty list without any query.
        nomeTabella = Me.TabellaGeometrie(modalita)
        If nomeTabella = "" Then Return cols
        ' Apro la tabella
        drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  " & nomeTabella)
        While drAcc.Read
            ' CodiceBatteria is converted with CInt straight from the field, so a DBNull value
            ' throws; the descriptions are not ordered by the query.
            cols.AddItem(drAcc("Descrizione").ToString, CInt(drAcc("CodiceBatteria")), drAcc("GuidGeometria").ToString, Nothing)
            nRow += 1
        End While

        ' Chiudo il Datareader
        drAcc.Close()
        drAcc = Nothing

        Return cols

    End Function

    ''' <summary>
    ''' Carica la lista delle geometrie da una datatable.
    ''' Riporta direttamente la descrizione, il codice batteria e la guid.
    ''' Causa BUG CONFERMATO VB.NET, fare una function a parte rispetto a CaricaGeometrie.
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CaricaGeometrie_ByDT(ByVal dt As DataTable) As Common.CUniList

        ' Builds the same three-part items as CaricaGeometrie, but from a table the caller
        ' supplies; a Nothing table gives an empty list, not Nothing.
        Dim i As Integer
        Dim cols As New CUniList

        If Not dt Is Nothing Then
            ' Popolo la collections
            For i = 0 To dt.Rows.Count - 1
                ' Rows are taken in the table's own order, and the table must have Descrizione,
                ' CodiceBatteria and GuidGeometria columns.
                cols.AddItem(dt.Rows(i).Item("Descrizione").ToString, CInt(dt.Rows(i).Item("CodiceBatteria")), dt.Rows(i).Item("GuidGeometria").ToString, Nothing)
            Next i
        End If

        Return cols

    End Function

    ''' <summary>
    ''' Counts by reading every row, because the data reader exposes no row count.
    ''' </summary>
    Public Function ContaGeometrie(ByVal index_DB As Integer, ByVal modalita As EModalita) As Integer
        Dim drAcc As OleDb.OleDbDataReader
        Dim nRow As Integer
        Dim nomeTabella As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        ' Return Nothing in an Integer function returns 0, so a missing database reads the same as
        ' an empty geometry table.
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        nRow = 0
        nomeTabella = Me.TabellaGeometrie(modalita)
        drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  " & nomeTabella)
        While drAcc.Read
            nRow = nRow + 1
        End While
        drAcc.Close()
        drAcc = Nothing

        ' Restituisco il risultato
        Return nRow

    End Function


    ''' <summary>
    ''' Return Nothing in a Boolean function returns False, so False means no database or connection
    ''' was found; otherwise the result is True once all calls below finish.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements Common.IDriverBatterie.ControllaDatabase
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' The six geometry tables here are the same six that TabellaGeometrie maps, each with its
        ' GUIDGeometria column.
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieCondensazione", "GUIDGeometria")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieEspansioneDiretta", "GUIDGeometria")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieEvaporatoriaPompa", "GUIDGeometria")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieRaffreddamento", "GUIDGeometria")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieRiscaldamento", "GUIDGeometria")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_GeometrieVapore", "GUIDGeometria")

        ' The four lookup tables are passed with their own GUID column names, matching the columns
        ' read by the loaders.
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_PassiAlette", "GUIDPassoAletta")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_SpessoreAletta", "GUIDSpessoreAletta")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_SpessoriTubi", "GUIDSpessoreTubo")
        UtilityDB.ControllaGUID(mDB.Connessione, "Tbl_Collettori", "GUIDCollettore")

        Return True

    End Function


    ''' <summary>
    ''' Ritorna la tabella con le geometrie di un certo tipo di batteria 
    ''' </summary>
    ''' <param name="index_DB"></param>
    ''' <param name="Guid"></param>
    ''' <param name="modalita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDatatableGeometria(ByVal index_DB As Integer, ByVal Guid As String, ByVal modalita As EModalita) As DataTable
        ' Produces the one-geometry table that InizializzaGeometria_by_DT expects; an unmatched
        ' GUID gives a table with no rows.
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim table As String = TabellaGeometrie(modalita)

        ' Single quotes in the GUID are doubled, so the value stays inside the SQL string literal;
        ' for example "a'b" is sent as 'a''b'.
        Return UtilityDB.GetFilledTable("SELECT * From  " & table & " WHERE GUIDGeometria = '" & Replace(Guid, "'", "''") & "'", mDB.Connessione)
    End Function

    ''' <summary>
    ''' Only the first row is used, and a Nothing or empty table returns Nothing; columns read
    ''' without a Contains check must exist, or the row indexer throws.
    ''' </summary>
    Public Function InizializzaGeometria_by_DT(ByVal dt As DataTable) As CGeometria
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Dim row As DataRow = dt.Rows(0)

        Dim Geometria As New CGeometria

        Geometria.Descrizione = row("Descrizione").ToString
        Geometria.Sigla = row("Sigla").ToString

        ' The lengths are read here and written in SalvaGeometria with the same "mm" unit, so the
        ' columns round-trip in millimetres.
        Geometria.DiametroTubo.ValD("mm") = row("DiamEster")

        Geometria.PassoRanghi.ValD("mm") = row("PassoRanghi")
        Geometria.PassoTubi.ValD("mm") = row("PassoTubi")

        Geometria.SpessoreAletta.ValD("mm") = row("SpessoreAletta")

        Geometria.SpessoreTubo.ValD("mm") = row("SpessoreTubo")
        Geometria.AltezzaAletta.ValD("mm") = row("AltezzaAletta")

        ' Unlike InizializzaGeometria, the GUID comes from the row, not from an argument.
        Geometria.GUID = CStr(row("GuidGeometria"))

        ' Only "S", "Q" and "SS" set PSQ; any other text leaves PSQ at whatever value a new
        ' CGeometria has.
        Select Case row("PSQ")
            Case "S"
                Geometria.PSQ = CGeometria.SQ.S
            Case "Q"
                Geometria.PSQ = CGeometria.SQ.Q
            Case "SS"
                Geometria.PSQ = CGeometria.SQ.SS
        End Select
        ' A null AlCS defaults to 1; for example a stored 0.8 gives 0.8 and DBNull gives 1.
        Geometria.AICS = IIf(IsDBNull(row("AlCS")), 1, row("AlCS"))
        Geometria.FatCorAl = row("FatCorAl")

        Geometria.SlopeFatCorAl = row("SlopeFatCorAl")

        Geometria.FatRidAumSup = row("fatRidAumSup")

        Geometria.FatCoeflattub = row("FatCoeflattub")
        Geometria.SlopeFatCoeflattub = row("SlopeFatCoeflattub")
        Geometria.FatCorrFatAttr = row("FatCorrFatAttr")
        Geometria.SlopeFatCorrFatAttr = row("SlopeFatCorrFatAttr")
        Geometria.RidAreaPasstubo = row("RidAreaPasstubo")
        Geometria.FattAttrAria = row("FattoreAttrAria")
        Geometria.SlopeFattoreAttrAria = row("SlopeFattoreAttrAria")
        Geometria.FattoreAttrAriaLatente = row("FattoreAttrAriaLatente")
        ' Optional columns: when the table lacks one, the matching property keeps its CGeometria
        ' default.
        If dt.Columns.Contains("FattoreSensibile") Then
            Geometria.FatSens = row("FattoreSensibile")
        End If

        ' 01/02/2017 ho aggiunto campi
        If dt.Columns.Contains("FattIdrofilica") Then
            Geometria.FattIdrofilica = row("FattIdrofilica")
        End If
        If dt.Columns.Contains("RappSuperficiInterne") Then
            Geometria.FatRappSupIntTubo = row("RappSuperficiInterne")
        End If
        If dt.Columns.Contains("MultiFattori") Then
            Geometria.MultiFattori = row("MultiFattori")
        End If

        ' 31/10/2018
        Geometria.SecurityFactor = row("SecurityFactor")

        ' 15/02/2019 Perte de charge
        If dt.Columns.Contains("TipoCorrugazioneAletta") Then
            Geometria.FinCorrugationType = row("TipoCorrugazioneAletta")
        Else
            Geometria.FinCorrugationType = CGeometria.eFinCorrugationType.None
        End If
        If dt.Columns.Contains("TipoCorrugazioneTubo") Then
            Geometria.TubeCorrugationType = row("TipoCorrugazioneTubo")
        Else
            Geometria.TubeCorrugationType = CGeometria.eTubeCorrugationType.None
        End If
        Geometria.Certificata = row("Certificata")
        ' fine modifica

        Return Geometria

    End Function

    ''' <summary>
    ''' Legge tutti i parametri necessari per definire una geometria
    ''' </summary>
    ''' <param name="Guid">indice della riga del db</param>
    ''' <remarks></remarks>
    Public Function InizializzaGeometria(ByVal index_DB As Integer, ByVal Guid As String, ByVal modalita As EModalita) As Common.CGeometria Implements Common.IDriverBatterie.InizializzaGeometria

        Dim rs As OleDb.OleDbDataReader
        Dim Geometria As Common.CGeometria
        Dim nomeTabella As String
        Dim ok As Boolean, i As Integer

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing


        nomeTabella = Me.TabellaGeometrie(modalita)
        ' Reads only the first row that matches the GUID; further matches are ignored.
        rs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  " & nomeTabella & " WHERE GUIDGeometria = '" & Replace(Guid, "'", "''") & "'")

        ' ++++++++++++++++++++++++++ATTENZIONE ++++++++++++++++++++++++++++++++
        If rs.Read Then

            Geometria = New Common.CGeometria
            Geometria.Descrizione = rs("Descrizione").ToString
            Geometria.Sigla = rs("Sigla").ToString

            Geometria.DiametroTubo.ValD("mm") = rs("DiamEster")

            Geometria.PassoRanghi.ValD("mm") = rs("PassoRanghi")
            Geometria.PassoTubi.ValD("mm") = rs("PassoTubi")

            Geometria.SpessoreAletta.ValD("mm") = rs("SpessoreAletta")

            Geometria.SpessoreTubo.ValD("mm") = rs("SpessoreTubo")
            Geometria.AltezzaAletta.ValD("mm") = rs("AltezzaAletta")

            ' The GUID is taken from the argument, so the object carries exactly the string the
            ' caller searched with.
            Geometria.GUID = Guid

            Select Case rs("PSQ")
                Case "S"
                    Geometria.PSQ = CGeometria.SQ.S
                Case "Q"
                    Geometria.PSQ = CGeometria.SQ.Q
                Case "SS"
                    Geometria.PSQ = CGeometria.SQ.SS
            End Select
            Geometria.AICS = IIf(IsDBNull(rs("AlCS")), 1, rs("AlCS"))
            Geometria.FatCorAl = rs("FatCorAl")

            Geometria.SlopeFatCorAl = rs("SlopeFatCorAl")

            Geometria.FatRidAumSup = rs("fatRidAumSup")

            Geometria.FatCoeflattub = rs("FatCoeflattub")
            Geometria.SlopeFatCoeflattub = rs("SlopeFatCoeflattub")
            Geometria.FatCorrFatAttr = rs("FatCorrFatAttr")
            Geometria.SlopeFatCorrFatAttr = rs("SlopeFatCorrFatAttr")
            Geometria.RidAreaPasstubo = rs("RidAreaPasstubo")
            Geometria.FattAttrAria = rs("FattoreAttrAria")
            Geometria.SlopeFattoreAttrAria = rs("SlopeFattoreAttrAria")
            Geometria.FattoreAttrAriaLatente = rs("FattoreAttrAriaLatente")
            ' Each optional field is read only when UtilityDB.ControllaEsistenzaCampo returns True
            ' for that table and column.
            If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "FattoreSensibile", False, False) Then
                Geometria.FatSens = rs("FattoreSensibile")
            End If


            ' 01/02/2017 ho aggiunto campi
            If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "FattIdrofilica", False, False) Then
                Geometria.FattIdrofilica = rs("FattIdrofilica")
            End If
            If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "RappSuperficiInterne", False, False) Then
                Geometria.FatRappSupIntTubo = rs("RappSuperficiInterne")
            End If
            If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "MultiFattori", False, False) Then
                Geometria.MultiFattori = rs("MultiFattori")
            End If

            ' 31/10/2018
            Geometria.SecurityFactor = rs("SecurityFactor")

            ' 15/02/2019 Perte de charge
            ok = False
            ' Scans the reader's field names instead of indexing by name, which would throw when
            ' the column is absent. Prefixing "" turns DBNull into "", which is not numeric, so a
            ' present column holding 2 gives 2, while a null value or an absent column gives None.
            For i = 0 To rs.FieldCount - 1
                If rs.GetName(i) = "TipoCorrugazioneAletta" AndAlso IsNumeric("" & rs("TipoCorrugazioneAletta")) Then
                    Geometria.FinCorrugationType = rs("TipoCorrugazioneAletta")
                    ok = True
                    Exit For
                End If
            Next
            If Not ok Then
                Geometria.FinCorrugationType = CGeometria.eFinCorrugationType.None
            End If
            ok = False
            ' Same scan for the tube corrugation column, with the same fallback to None.
            For i = 0 To rs.FieldCount - 1
                If rs.GetName(i) = "TipoCorrugazioneTubo" AndAlso IsNumeric("" & rs("TipoCorrugazioneTubo")) Then
                    Geometria.TubeCorrugationType = rs("TipoCorrugazioneTubo")
                    ok = True
                    Exit For
                End If
            Next
            If Not ok Then
                Geometria.TubeCorrugationType = CGeometria.eTubeCorrugationType.None
            End If
            Geometria.Certificata = rs("Certificata")
            ' fine modifica

            rs.Close()
            ' The reader is closed on both the found and the not-found branches before returning.
            Return Geometria
        Else
            rs.Close()
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads one header by GUID, then resolves its material through CDriverMateriali, using the
    ''' same database index and the row's GUIDMateriale.
    ''' </summary>
    Public Function InizializzaCollettore(ByVal index_DB As Integer, ByVal Guid As String) As Common.CCollettore Implements Common.IDriverBatterie.InizializzaCollettore
        Dim rs As OleDb.OleDbDataReader
        Dim coll As Common.CCollettore

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing


        ' A new CDriverMateriali is created on every call, so building a list of headers creates
        ' one material driver per header.
        Dim driverMateriali As New CDriverMateriali()
        rs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From Tbl_Collettori WHERE (GUIDCollettore ='" & Replace(Guid, "'", "''") & "');")
        ' ++++++++++++++++++++++++++ATTENZIONE ++++++++++++++++++++++++++++++++
        If rs.Read Then
            coll = New CCollettore
            coll.DiametroEsterno.ValD("mm") = rs("DiametroEsterno")
            coll.SpessoreCollettore.ValD("mm") = rs("Spessore")
            coll.NomeCollettore = rs("Descrizione").ToString

            ' CStr on a DBNull GUIDMateriale throws, so each header row needs a material GUID.
            coll.MaterialeCollettore = driverMateriali.InizializzaMateriale(index_DB, CStr(rs("GUIDMateriale")))
            coll.GUID = Guid
            rs.Close()
            rs = Nothing
            Return coll
        Else
            rs.Close()
            rs = Nothing
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Table-based counterpart of InizializzaCollettore: it reads Rows(0) of dt and hands dtMat to
    ''' InizializzaMateriale_By_DT for the material, so the material's result depends on what that
    ''' method does with the table it receives.
    ''' </summary>
    Public Function InizializzaCollettore_by_DT(ByVal dt As DataTable, ByVal dtMat As DataTable) As Common.CCollettore
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Dim driverMateriali As New CDriverMateriali()
        Dim row As DataRow = dt.Rows(0)


        Dim coll As New CCollettore
        coll.DiametroEsterno.ValD("mm") = row("DiametroEsterno")
        coll.SpessoreCollettore.ValD("mm") = row("Spessore")
        coll.NomeCollettore = row("Descrizione").ToString

        coll.MaterialeCollettore = driverMateriali.InizializzaMateriale_By_DT(dtMat)
        ' Here the GUID comes from the row's GUIDCollettore column, not from an argument.
        coll.GUID = CStr(row("GUIDCollettore"))

        Return coll
    End Function

    ''' <summary>
    ''' Legge tutti i collettori per la modalità passata come parametro
    ''' </summary>
    ''' <param name="index_db"></param>
    ''' <param name="guidmatcollettori"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CaricaCollettori(ByVal index_db As Integer, Optional ByVal guidmatcollettori As String = "") As Common.CUniList Implements Common.IDriverBatterie.CaricaCollettori

        ' The filter is by material GUID only; no mode or TipoBatteria condition is applied,
        ' despite the summary.
        Dim drAcc As OleDb.OleDbDataReader
        Dim cols As New Common.CUniList

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' An empty guidmatcollettori, which is also the default, lists every header row.
        If guidmatcollettori = "" Then
            ' Apro la tabella dei collettori
            drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_Collettori")
        Else
            ' Apro la tabella dei collettori
            drAcc = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_Collettori WHERE GUIDMateriale='" & Replace(guidmatcollettori, "'", "''") & "'")
        End If



        While drAcc.Read
            ' IdCollettore is converted directly with CInt, so a null id throws.
            cols.AddItem(drAcc("Descrizione").ToString, CInt(drAcc("IdCollettore")), CStr(drAcc("GUIDCollettore")), Nothing)
        End While

        ' Chiudo il Datareader
        drAcc.Close()
        drAcc = Nothing

        Return cols

    End Function


    ''' <summary>
    ''' Headers for one mode and material come back in DiametroEsterno order; a full header object
    ''' is built for each row. The function returns Nothing, not an empty Collection, when nothing
    ''' matches or the query gives no table.
    ''' </summary>
    Public Function ListaCollettori(ByVal index_DB As Integer, ByVal tipobatteria As Integer, ByVal guidmateriale As String) As Collection
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim dtColl As DataTable = UtilityDB.GetFilledTable("SELECT * From Tbl_Collettori WHERE TipoBatteria=" & tipobatteria & " AND GUIDMateriale='" & Replace(guidmateriale, "'", "''") & "' ORDER BY DiametroEsterno", mDB.Connessione)
        Dim col As Collection
        Dim i As Integer
        Dim gcoll As Common.CCollettore

        If Not dtColl Is Nothing AndAlso dtColl.Rows.Count > 0 Then
            col = New Collection
            For i = 0 To dtColl.Rows.Count - 1
                gcoll = New CCollettore
                ' Every row triggers a second query by GUID inside InizializzaCollettore, plus a
                ' material lookup, so the cost grows with the number of matching rows.
                gcoll = InizializzaCollettore(index_DB, CStr(dtColl.Rows(i).Item("GUIDCollettore")))
                col.Add(gcoll)
            Next
        End If

        Return col

    End Function

    ''' <summary>
    ''' Builds one header per row of dt, keeping the row order, and passes no material table;
    ''' Nothing is returned for a Nothing or empty input.
    ''' </summary>
    Public Function ListaCollettori_ByDT(ByVal dt As DataTable) As Collection
        Dim dtcoll As DataTable
        Dim col As Collection
        Dim i As Integer
        Dim gcoll As Common.CCollettore

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' Clone copies only the schema, giving a one-row scratch table with the same columns
            ' as dt.
            dtcoll = dt.Clone
            col = New Collection
            For i = 0 To dt.Rows.Count - 1
                ' The scratch table is emptied before each copy, because
                ' InizializzaCollettore_by_DT reads Rows(0); without the Clear, every header would
                ' be built from the first row.
                dtcoll.Rows.Clear()
                CopiaRigaDT(dtcoll, dt.Rows(i), False)
                gcoll = New CCollettore
                gcoll = InizializzaCollettore_by_DT(dtcoll, Nothing)
                col.Add(gcoll)
            Next
        End If

        Return col

    End Function


    Public Sub EliminaGeometria(ByVal index_db As Integer, ByVal Guid As String, ByVal modalita As EModalita) Implements Common.IDriverBatterie.EliminaGeometria

        Dim sSql As String
        Dim nomeTabella As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If (mDB Is Nothing) Then Return
        If mDB.Connessione Is Nothing Then Return


        nomeTabella = Me.TabellaGeometrie(modalita)
        ' From here any runtime error is recorded in Err instead of being thrown, so the first
        ' DELETE cannot abort the method.
        On Error Resume Next
        ' Preparo la query SQL
        sSql = "DELETE From " & nomeTabella & "  WHERE IdModalita = " & modalita & " AND GUIDGeometria = ?"
        ' Eseguo la query
        Dim cm As New OleDb.OleDbCommand(sSql, mDB.Connessione)
        cm.Parameters.AddWithValue("?", If(Guid, ""))
        ' If the DELETE filtered by IdModalita, the mode's numeric value, raises any error, the
        ' second DELETE by GUID alone runs. If it succeeds but matches no rows, there is no retry.
        cm.ExecuteNonQuery()
        If Err.Number <> 0 Then
            ' Normal error handling is restored first, so a failure of the fallback DELETE reaches
            ' the caller.
            On Error GoTo 0
            sSql = "DELETE From " & nomeTabella & "  WHERE GUIDGeometria = ?"
            cm = New OleDb.OleDbCommand(sSql, mDB.Connessione)
            cm.Parameters.AddWithValue("?", If(Guid, ""))
            cm.ExecuteNonQuery()
        End If


    End Sub


    ''' <summary>
    ''' Salva in modo permanente nel DB la categoria selezionata.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SalvaGeometria(ByVal index_db As Integer, ByRef Geom As Common.CGeometria, ByVal modalita As EModalita) As String Implements Common.IDriverBatterie.SalvaGeometria

        Dim dad As OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim dt As DataTable
        Dim riga As DataRow
        Dim sSql As String, IDBatteria As String
        Dim nomeTabella As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        ' Returns Nothing, instead of a GUID, when no database or connection is found.
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ds = New DataSet

        nomeTabella = Me.TabellaGeometrie(modalita)
        ' Preparo il comando SQL
        sSql = "SELECT * From  " & nomeTabella & " WHERE GUIDGeometria = ?"
        dad = New OleDb.OleDbDataAdapter(sSql, mDB.Connessione)
        ' A Nothing GUID is sent as "", which matches no row, so the record is treated as new.
        dad.SelectCommand.Parameters.AddWithValue("?", If(Geom.GUID, ""))
        ' Riempio il DataSet
        dad.Fill(ds, nomeTabella)
        ' Ottengo il riferimento alla tabella
        dt = ds.Tables(nomeTabella)
        ' Se il record esiste lo carico
        If dt.Rows.Count > 0 Then
            ' E'una modifica
            riga = dt.Rows(0)
            ' Update path: the existing row is kept and every mapped column is overwritten below.
            riga("GUIDGeometria") = Geom.GUID
        Else
            ' E'un' inserimento di un nuovo record
            riga = dt.NewRow
            ' Assegno i nuovi valori (dall'oggetto al record) come values di una query Insert
            If Geom.GUID = "" Then
                ' A Nothing GUID also compares equal to "", so it gets a freshly created GUID
                ' here; that value is written back into Geom so the caller sees the saved
                ' identifier.
                riga("GUIDGeometria") = UtilityDB.CreateGUID()
                Geom.GUID = riga("GUIDGeometria")
            Else
                riga("GUIDGeometria") = Geom.GUID
            End If
            dt.Rows.Add(riga)
        End If
        ' Assegno i nuovi valori (dall'oggetto al record) come values di una query Insert

        IDBatteria = riga("GUIDGeometria")
        ' ItipoB is written here, but neither geometry loader reads it back.
        riga("AlCS") = Geom.AICS
        riga("ItipoB") = Geom.ItipoB
        riga("Descrizione") = Geom.Descrizione
        riga("Sigla") = Geom.Sigla
        riga("DiamEster") = Geom.DiametroTubo.ValD("mm")
        riga("PassoRanghi") = Geom.PassoRanghi.ValD("mm")
        riga("PassoTubi") = Geom.PassoTubi.ValD("mm")
        riga("SpessoreAletta") = Geom.SpessoreAletta.ValD("mm")
        riga("SpessoreTubo") = Geom.SpessoreTubo.ValD("mm")
        riga("AltezzaAletta") = Geom.AltezzaAletta.ValD("mm")
        ' Inverse of the loaders' PSQ mapping; an enum value outside S, Q and SS leaves the PSQ
        ' cell unchanged, which for a new row means its default.
        Select Case Geom.PSQ
            Case CGeometria.SQ.S
                riga("PSQ") = "S"
            Case CGeometria.SQ.Q
                riga("PSQ") = "Q"
            Case CGeometria.SQ.SS
                riga("PSQ") = "SS"
        End Select
        ' Reads back the AlCS value written above, so Geom.AICS only changes, to 1, when that cell
        ' holds DBNull.
        Geom.AICS = IIf(IsDBNull(riga("AlCS")), 1, riga("AlCS"))
        riga("FatCorAl") = Geom.FatCorAl
        riga("SlopeFatCorAl") = Geom.SlopeFatCorAl
        riga("fatRidAumSup") = Geom.FatRidAumSup
        riga("FatCoeflattub") = Geom.FatCoeflattub
        riga("SlopeFatCoeflattub") = Geom.SlopeFatCoeflattub
        riga("FatCorrFatAttr") = Geom.FatCorrFatAttr
        riga("SlopeFatCorrFatAttr") = Geom.SlopeFatCorrFatAttr
        riga("RidAreaPasstubo") = Geom.RidAreaPasstubo
        riga("FattoreAttrAria") = Geom.FattAttrAria
        riga("SlopeFattoreAttrAria") = Geom.SlopeFattoreAttrAria
        riga("FattoreAttrAriaLatente") = Geom.FattoreAttrAriaLatente
        ' Optional columns are written only when UtilityDB.ControllaEsistenzaCampo returns True
        ' for them, matching the checks in InizializzaGeometria.
        If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "FattoreSensibile", False, False) Then
            riga("FattoreSensibile") = Geom.FatSens
        End If
        If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "RappSuperficiInterne", False, False) Then
            riga("RappSuperficiInterne") = Geom.FatRappSupIntTubo
        End If
        ' 01/02/2017 ho aggiunto campi
        If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "FattIdrofilica", False, False) Then
            riga("FattIdrofilica") = Geom.FattIdrofilica
        End If
        If UtilityDB.ControllaEsistenzaCampo(mDB.Connessione, nomeTabella, "MultiFattori", False, False) Then
            riga("MultiFattori") = Geom.MultiFattori
        End If
        ' 31/10/2018
        riga("SecurityFactor") = Geom.SecurityFactor

        ' 15/02/2019 Perte de charge
        If dt.Columns.Contains("TipoCorrugazioneAletta") Then
            riga("TipoCorrugazioneAletta") = Geom.FinCorrugationType
        End If
        If dt.Columns.Contains("TipoCorrugazioneTubo") Then
            riga("TipoCorrugazioneTubo") = Geom.TubeCorrugationType
        End If
        riga("Certificata") = Geom.Certificata
        ' fine modifica

        ' Abilito la modifica
        Dim cmBld As New OleDb.OleDbCommandBuilder(dad)


        ' Aggiorno lo stato della tabella
        dad.Update(ds, nomeTabella)

        ' The OleDbCommandBuilder created just before Update generates the INSERT or UPDATE from
        ' the parameterised SELECT; to update existing rows, that SELECT must return a key column.
        ' The GUID is returned for both inserts and updates.
        Return IDBatteria

    End Function

    ''' <summary>
    ''' Upserts one fin thickness; an empty, Nothing or unknown Guid inserts a new row, and the
    ''' caller's GUID is not kept. The method returns the row's GUID.
    ''' </summary>
    Public Function AggiungiAggiornaSpessoreAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String Implements Common.IDriverBatterie.AggiungiAggiornaSpessoreAletta

        Dim dad As OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow
        Dim IDSpessoreAletta As String


        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ds = New DataSet

        dad = New OleDb.OleDbDataAdapter("SELECT * FROM Tbl_SpessoreAletta WHERE GUIDSpessoreAletta = ?", mDB.Connessione)
        dad.SelectCommand.Parameters.AddWithValue("?", If(Guid, ""))
        dad.Fill(ds, "Tbl_SpessoreAletta")
        dt = ds.Tables("Tbl_SpessoreAletta")
        If dt.Rows.Count > 0 Then
            ' ESISTE: quindi lo modifichiamo
            dr = dt.Rows(0)
        Else
            ' NON ESISTE: quindi lo aggiungiamo
            dr = dt.NewRow()
            dr("GUIDSpessoreAletta") = UtilityDB.CreateGUID
            ' The new integer key comes from UtilityDB.NewId, because the GUID and the integer ID
            ' are separate columns that the list loaders both read.
            dr("SpessoreAlettaID") = UtilityDB.NewId(mDB.Connessione, "Tbl_SpessoreAletta", "SpessoreAlettaID")
            dt.Rows.Add(dr)
        End If
        IDSpessoreAletta = dr("GUIDSpessoreAletta")
        dr("SpessoreAletta") = NewValue


        ' Abilito la modifica
        Dim cmBld As New OleDb.OleDbCommandBuilder(dad)
        ' Aggiorno lo stato della tabella
        dad.Update(ds, "Tbl_SpessoreAletta")


        ' For example, calling with Guid "" and 0.12 inserts a row and returns its new GUID, while
        ' calling with that GUID and 0.15 changes the same row.
        Return IDSpessoreAletta

    End Function

    ''' <summary>
    ''' Upserts one fin pitch, following the same rules as AggiungiAggiornaSpessoreAletta: an
    ''' unknown or empty Guid inserts a row with a new GUID and a new PassiAletteID.
    ''' </summary>
    Public Function AggiungiAggiornaPassoAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String Implements Common.IDriverBatterie.AggiungiAggiornaPassoAletta

        Dim dad As OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow
        Dim IDPassoAletta As String


        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ds = New DataSet

        dad = New OleDb.OleDbDataAdapter("SELECT * FROM Tbl_PassiAlette WHERE GUIDPassoAletta = ?", mDB.Connessione)
        dad.SelectCommand.Parameters.AddWithValue("?", If(Guid, ""))
        dad.Fill(ds, "Tbl_PassiAlette")
        dt = ds.Tables("Tbl_PassiAlette")
        If dt.Rows.Count > 0 Then
            ' ESISTE: quindi lo modifichiamo
            dr = dt.Rows(0)
        Else
            ' NON ESISTE: quindi lo aggiungiamo
            dr = dt.NewRow()
            dr("GUIDPassoAletta") = UtilityDB.CreateGUID
            dr("PassiAletteID") = UtilityDB.NewId(mDB.Connessione, "Tbl_PassiAlette", "PassiAletteID")
            dt.Rows.Add(dr)
        End If
        IDPassoAletta = dr("GUIDPassoAletta")
        dr("PassoAletta") = NewValue

        ' Abilito la modifica
        Dim cmBld As New OleDb.OleDbCommandBuilder(dad)
        ' Aggiorno lo stato della tabella
        dad.Update(ds, "Tbl_PassiAlette")

        Return IDPassoAletta

    End Function

    ''' <summary>
    ''' Deletes by GUID with a parameter; an unknown GUID deletes nothing and raises no error, and
    ''' Nothing is sent as "".
    ''' </summary>
    Public Sub RimuoviPassoAletta(ByVal index_db As Integer, ByVal Guid As String) Implements Common.IDriverBatterie.RimuoviPassoAletta
        Dim sSql As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return
        If mDB.Connessione Is Nothing Then Return

        ' Preparo la query SQL
        sSql = "DELETE From Tbl_PassiAlette WHERE GUIDPassoAletta = ?"
        ' Eseguo la query
        Dim cm As New OleDb.OleDbCommand(sSql, mDB.Connessione)
        cm.Parameters.AddWithValue("?", If(Guid, ""))
        cm.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Same parameterised delete by GUID, applied to the fin thickness table.
    ''' </summary>
    Public Sub RimuoviSpessoreAletta(ByVal index_db As Integer, ByVal Guid As String) Implements Common.IDriverBatterie.RimuoviSpessoreAletta
        Dim sSql As String

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return
        If mDB.Connessione Is Nothing Then Return

        ' Preparo la query SQL
        sSql = "DELETE FROM Tbl_SpessoreAletta WHERE GUIDSpessoreAletta = ?"
        ' Eseguo la query
        Dim cm As New OleDb.OleDbCommand(sSql, mDB.Connessione)
        cm.Parameters.AddWithValue("?", If(Guid, ""))
        cm.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' No Case Else: an unmapped mode returns Nothing, which callers that compare with "" treat as
    ''' an empty name.
    ''' </summary>
    Public Function TabellaGeometrie(ByVal modalita As EModalita) As String
        Select Case modalita
            Case EModalita.Riscaldamento
                Return "Tbl_GeometrieRiscaldamento"
            Case EModalita.Raffrescamento
                Return "Tbl_GeometrieRaffreddamento"
            Case EModalita.EspansioneDiretta
                Return "Tbl_GeometrieEspansioneDiretta"
            Case EModalita.Condensazione
                Return "Tbl_GeometrieCondensazione"
            Case EModalita.Vapore
                Return "Tbl_GeometrieVapore"
            Case EModalita.EvaporatoriaPompa
                Return "Tbl_GeometrieEvaporatoriaPompa"
        End Select
    End Function

    ''' <summary>
    ''' With no declared return type the result is Object: the header's GUID, or Nothing when no
    ''' database or connection is found.
    ''' </summary>
    Public Function SalvaCollettore(ByVal index_DB As Integer, ByVal Guid As String, ByRef tmp_coll As Common.CCollettore, ByVal tipobatteria As EModalita)

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_DB, "")
        If (mDB Is Nothing) Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim dad As OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow
        Dim newID As String

        ds = New DataSet
        With tmp_coll
            Dim nomeTabella As String
            nomeTabella = "Tbl_Collettori"
            ' The lookup matches both the GUID and TipoBatteria, so a known GUID saved under a
            ' different mode goes down the insert path and keeps that GUID.
            dad = New OleDb.OleDbDataAdapter("SELECT * From  " & nomeTabella & " WHERE GUIDCollettore = ? And TipoBatteria=" & tipobatteria, mDB.Connessione)
            dad.SelectCommand.Parameters.AddWithValue("?", If(.GUID, ""))
            dad.Fill(ds, nomeTabella)
            dt = ds.Tables(nomeTabella)
            ' Se il record esiste lo carico
            If dt.Rows.Count > 0 Then
                ' E'una modifica
                dr = dt.Rows(0)


            Else
                ' E'un' inserimento di un nuovo record
                dr = dt.NewRow

                ' Assegno i nuovi valori (dall'oggetto al record) come values di una query Insert
                If .GUID = "" Then
                    dr("GUIDCollettore") = UtilityDB.CreateGUID()
                    .GUID = dr("GUIDCollettore")
                Else
                    dr("GUIDCollettore") = .GUID
                End If
                ' A new row's IdCollettore is DBNull unless the column has a default, and "" &
                ' DBNull is "", so a fresh ID is normally allocated through NewId.
                If "" & dr("IdCollettore") = "" Then
                    dr("IdCollettore") = UtilityDB.NewId(mDB.Connessione, nomeTabella, "IdCollettore")
                End If
                dt.Rows.Add(dr)
            End If
            dr("Descrizione") = .NomeCollettore
            dr("DiametroEsterno") = .DiametroEsterno.ValD("mm")
            dr("Spessore") = .SpessoreCollettore.ValD("mm")
            ' MaterialeCollettore must be set on tmp_coll, because its GUID is read
            ' unconditionally.
            dr("GUIDMateriale") = .MaterialeCollettore.GUID
            dr("TipoBatteria") = tipobatteria
            newID = dr("GUIDCollettore")
            ' Abilito la modifica
            Dim cmBld As New OleDb.OleDbCommandBuilder(dad)
            ' Aggiorno lo stato della tabella
            dad.Update(ds, nomeTabella)

        End With

        Return newID

    End Function

    ''' <summary>
    ''' Deletes every header row with this GUID, whatever its TipoBatteria.
    ''' </summary>
    Public Sub EliminaCollettore(ByVal index_db As Integer, ByVal Guid As String)

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If (mDB Is Nothing) Then Return
        If mDB.Connessione Is Nothing Then Return

        Dim nomeTabella As String
        Dim sSql As String
        nomeTabella = "Tbl_Collettori"
        ' Preparo la query SQL
        sSql = "DELETE From " & nomeTabella & "  WHERE GUIDCollettore = ?"
        ' Eseguo la query
        Dim cm As New OleDb.OleDbCommand(sSql, mDB.Connessione)
        cm.Parameters.AddWithValue("?", If(Guid, ""))
        cm.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Returns True when at least one header row exists for the material and mode; when no database
    ''' or connection is found the function ends without Return, so the result is False.
    ''' </summary>
    Public Function ControllaSeMaterialeCollettoreAbilitatoPerModalitaBatteria(ByVal index_db As Integer, ByVal vGuidMateriale As String, ByVal tipoBatteria As Integer) As Boolean
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If Not mDB Is Nothing AndAlso Not mDB.Connessione Is Nothing Then
            Dim dt As DataTable = UtilityDB.GetFilledTable("SELECT * FROM Tbl_Collettori WHERE GUIDMateriale = '" & Replace(vGuidMateriale, "'", "''") & "' AND TipoBatteria = " & tipoBatteria, mDB.Connessione)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the Descrizione of the geometry, or "" for an unmapped mode or an unknown GUID;
    ''' without a database or connection it ends without Return and gives Nothing.
    ''' </summary>
    Public Function GetNomeGeometria(ByVal index_db As Integer, ByVal modalita As Tipi.EModalita, ByVal guidGeom As String) As String
        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        If Not mDB Is Nothing AndAlso Not mDB.Connessione Is Nothing Then
            Dim tabella As String = TabellaGeometrie(modalita)
            If tabella = "" Then
                Return ""
            Else
                Dim dt As DataTable = UtilityDB.GetFilledTable("SELECT * FROM " & tabella & " WHERE GuidGeometria = '" & Replace(guidGeom, "'", "''") & "'", mDB.Connessione)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return dt.Rows(0)("Descrizione")
                Else
                    Return ""
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the whole cache from the databases; it must run before
    ''' GetDataTable_TabellaDriverBatterie can return anything.
    ''' </summary>
    Public Sub RicaricaDT()
        CaricaHashTableDriverBatterie()
    End Sub

    ''' <summary>
    ''' Loads every table of every database index registered for the category fully into memory, so
    ''' cost and memory grow with table sizes.
    ''' </summary>
    Private Sub CaricaHashTableDriverBatterie()
        Dim lista As List(Of Integer) = ListaIndiciDatabase(c_CategoriaDB)
        Dim i As Integer, k As Integer
        ' The table is emptied, not replaced, so existing references to it see the new contents.
        If Not tabelle_DriverBatterie Is Nothing Then
            tabelle_DriverBatterie.Clear()
        Else
            tabelle_DriverBatterie = New Hashtable
        End If
        For i = 0 To lista.Count - 1
            Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, lista(i), "")
            If Not mDB Is Nothing AndAlso Not mDB.Connessione Is Nothing Then
                Dim elencoTabelle As DataTable = UtilityDB.GetTablesList(mDB.Connessione, False)
                If Not elencoTabelle Is Nothing Then
                    For k = 0 To elencoTabelle.Rows.Count - 1
                        ' Hashtable.Add throws on a duplicate key, which the Clear above prevents
                        ' across reloads. For example, index 2 and table Tbl_Collettori give the
                        ' category value followed by "_2_Tbl_Collettori".
                        tabelle_DriverBatterie.Add(c_CategoriaDB & "_" & lista(i) & "_" & elencoTabelle.Rows(k)("TABLE_NAME"), UtilityDB.GetFilledTable("SELECT * From " & elencoTabelle.Rows(k)("TABLE_NAME"), mDB.Connessione))
                    Next
                End If
            End If
        Next
    End Sub

    Public Function GetDataTable_TabellaDriverBatterie(ByVal index_db As Integer, ByVal nomeTabella As String) As DataTable
        If Not tabelle_DriverBatterie Is Nothing Then
            ' The key must be built exactly as in CaricaHashTableDriverBatterie, and the default
            ' Hashtable comparison is case-sensitive; an unknown key returns Nothing.
            Return tabelle_DriverBatterie(c_CategoriaDB & "_" & index_db & "_" & nomeTabella)
        Else
            Return Nothing
        End If
    End Function
End Class
