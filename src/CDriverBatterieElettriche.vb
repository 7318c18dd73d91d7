Option Explicit On

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUIDs fix the COM identity of the class, its interface and its events. Changing any of
''' them breaks clients registered against the old values.
''' </summary>
<ComClass(CDriverBatterieElettriche.ClassId, CDriverBatterieElettriche.InterfaceId, CDriverBatterieElettriche.EventsId)> _
Public Class CDriverBatterieElettriche
    Implements Common.IDriverBatterieElettriche

#Region "COM GUIDs"
    ''' <summary>
    ''' Must stay unchanged once clients are registered.
    ''' </summary>
    Public Const ClassId As String = "4c083dff-2d88-44a9-b737-0fc26d2e8b6f"
    Public Const InterfaceId As String = "0c6e5b8e-b48c-4820-817f-3710ca225c99"
    Public Const EventsId As String = "1f4f7f63-5972-47ad-9f00-4ec3a458e1f6"
#End Region

    ''' <summary>
    ''' Categoria Database delle batterie elettriche
    ''' </summary>

    Const c_CategoriaDB As Common.Tipi.CategorieDiDatabase = Common.Tipi.CategorieDiDatabase.BatterieElettriche

    ''' <summary>
    ''' COM clients create the class through this public constructor with no parameters, so it must
    ''' stay.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Controlla i GUID delle tabelle del database
    ''' </summary>
    ''' <param name="index_DB">Indice database nella collection databases</param>
    ''' <returns>True se il database è stato trovato ed è aperto</returns>

    Public Function ControllaDatabase(ByVal index_DB As Integer) As Boolean Implements Common.IDriverBatterieElettriche.ControllaDatabase
        ' Runs the GUID check on each of the five tables this driver uses, each with the name of
        ' its own GUID column.
        Dim m_database As CDatabaseMDB

        'Nota il database è già aperto
        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_DB, "")

        ' Every public method starts with these two checks. Functions return Nothing and subs do
        ' nothing when the database is missing or not open.
        If m_database Is Nothing Then
            ControllaDatabase = False
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            ControllaDatabase = False
            Exit Function
        End If

        'Controllo GUID in tabelle Tbl_GeometrieBatterieAlettate
        UtilityDB.ControllaGUID(m_database.Connessione, "Tbl_GeometrieBatterieAlettate", "GuidGeometria")


        'Controllo GUID in tabelle Tbl_GeometrieTuboliscio
        UtilityDB.ControllaGUID(m_database.Connessione, "Tbl_GeometrieTuboliscio", "GuidGeometria")

        'Controllo GUID in tabelle Tbl_AltezzaAletta
        UtilityDB.ControllaGUID(m_database.Connessione, "Tbl_AltezzaAletta", "GuidAltezzaAletta")

        'Controllo GUID in tabelle Tbl_PassiAlette
        UtilityDB.ControllaGUID(m_database.Connessione, "Tbl_PassiAlette", "GUIDPassoAletta")

        'Controllo GUID in tabelle Tbl_SpessoreAletta
        UtilityDB.ControllaGUID(m_database.Connessione, "Tbl_SpessoreAletta", "GUIDSpessoreAletta")

        ' True only says the database was found and open. The results of the ControllaGUID calls
        ' are not looked at, and an exception from them propagates to the caller.
        ControllaDatabase = True
    End Function

    ''' <summary>
    ''' Carica la lista delle geometrie batterie alettate o tubo liscio
    ''' </summary>
    ''' <param name="index_DB">Indice database nella collection databases</param>
    ''' <param name="vtuboliscio">True per le geometrie tubo liscio</param>
    ''' <returns>Lista delle geometrie</returns>

    Public Function CaricaGeometrie(ByVal index_DB As Integer, Optional ByVal vtuboliscio As Boolean = False) As Common.CUniList Implements Common.IDriverBatterieElettriche.CaricaGeometrie

        Dim dr As OleDbDataReader
        Dim m_database As CDatabaseMDB
        Dim lista As Common.CUniList
        Dim i As Integer

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_DB, "")

        If m_database Is Nothing Then
            CaricaGeometrie = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            CaricaGeometrie = Nothing
            Exit Function
        End If

        ' An empty table yields an empty list, not Nothing.
        lista = New Common.CUniList

        i = 0

        If vtuboliscio = False Then
            ' There is no ORDER BY here, unlike the fin lists, so the order is whatever the
            ' provider returns.
            dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * From  Tbl_GeometrieBatterieAlettate;")
        Else
            dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * From  Tbl_GeometrieTuboliscio;")

        End If
        While dr.Read
            ' DBNull.ToString gives an empty string, so NULL columns appear as empty text instead
            ' of failing.
            lista.AddItem(dr("Descrizione").ToString, dr("CodiceBatteria").ToString, dr("GuidGeometria").ToString)
            i = i + 1
        End While
        dr.Close()
        dr = Nothing

        CaricaGeometrie = lista

    End Function


    ''' <summary>
    ''' Carica la lista delle altezze aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <returns>Lista delle altezze aletta</returns>

    Public Function CaricaAltezzeAletta(ByVal index_db As Integer) As Common.CUniList
        Dim dr As OleDbDataReader
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            CaricaAltezzeAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            CaricaAltezzeAletta = Nothing
            Exit Function
        End If

        Dim L As New Common.CUniList

        ' Sorted by value, so the list runs from the lowest fin height up.
        dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * FROM Tbl_AltezzaAletta ORDER BY AltezzaAletta")

        While dr.Read
            L.AddItem(dr("AltezzaAletta").ToString, dr("AltezzaAlettaID").ToString, dr("GUIDAltezzaAletta").ToString)
        End While
        dr.Close()
        dr = Nothing

        CaricaAltezzeAletta = L
    End Function

    ''' <summary>
    ''' Aggiunge o aggiorna un'altezza aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="NewValue">nuovo valore</param>
    ''' <param name="Guid">optional guid</param>
    ''' <returns>guid dell'altezza aletta</returns>

    Public Function AggiungiAggiornaAltezzaAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            AggiungiAggiornaAltezzaAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            AggiungiAggiornaAltezzaAletta = Nothing
            Exit Function
        End If

        Dim mDataSet As New DataSet

        ' OLE DB uses positional ? markers: the parameter name is ignored and only the order of
        ' the parameters counts.
        Dim mAdp As New OleDbDataAdapter("SELECT * FROM Tbl_AltezzaAletta WHERE GUIDAltezzaAletta = ?", m_database.Connessione)
        ' A Guid that matches no row, including Nothing, which is sent as an empty string, takes
        ' the insert path. The new row gets a freshly created GUID, not the one passed in, so
        ' callers must keep the returned value.
        mAdp.SelectCommand.Parameters.AddWithValue("?", If(Guid, ""))

        mAdp.Fill(mDataSet, "Tbl_AltezzaAletta")

        Dim mTab As DataTable = mDataSet.Tables("Tbl_AltezzaAletta")

        Dim mRow As DataRow

        ' If several rows share the GUID, only the first one returned is changed.
        If mTab.Rows.Count > 0 Then

            mRow = mTab.Rows(0)

        Else

            mRow = mTab.NewRow()
            mRow("GUIDAltezzaAletta") = UtilityDB.CreateGUID
            ' The new ID is taken from the database before the row is saved. It is the value
            ' CaricaAltezzeAletta lists beside the height text.
            mRow("AltezzaAlettaID") = UtilityDB.NewId(m_database.Connessione, "Tbl_AltezzaAletta", "AltezzaAlettaID")
            mTab.Rows.Add(mRow)

        End If

        ' The GUID is read before Update, so the value returned is the one stored, on both the
        ' update and the insert path.
        Dim mID As String = CType(mRow("GUIDAltezzaAletta"), String)

        mRow("AltezzaAletta") = NewValue

        ' The builder is never read, but creating it attaches generated INSERT and UPDATE commands
        ' to mAdp, and without it Update throws. Generating the UPDATE needs a primary key or
        ' unique column in the selected table.
        Dim mCmb As New OleDbCommandBuilder(mAdp)

        ' Sends an INSERT for a row added above or an UPDATE for the row found.
        mAdp.Update(mDataSet, "Tbl_AltezzaAletta")

        AggiungiAggiornaAltezzaAletta = mID
    End Function

    ''' <summary>
    ''' Rimuove un'altezza aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="Guid">identificativo altezza aletta</param>

    Public Sub RimuoviAltezzaAletta(ByVal index_db As Integer, ByVal Guid As String)
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            Exit Sub
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            Exit Sub
        End If

        Dim CmdSql As String
        CmdSql = "DELETE From Tbl_AltezzaAletta WHERE GUIDAltezzaAletta = ?"

        Dim Cmd As New OleDbCommand(CmdSql, m_database.Connessione)
        Cmd.Parameters.AddWithValue("?", If(Guid, ""))
        ' A GUID with no matching row deletes nothing and raises no error; the affected-row count
        ' is discarded.
        Cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Carica una geometria identificata da GUID
    ''' </summary>
    ''' <param name="index_DB">database in cui cercare la geometria</param>
    ''' <param name="Guid">identificativo geometria</param>
    ''' <param name="vtuboliscio">True per le geometrie tubo liscio</param>
    ''' <returns>Geometria batteria, Nothing se non trovata</returns>

    Public Function InizializzaGeometria(ByVal index_DB As Integer, ByVal Guid As String, Optional ByVal vtuboliscio As Boolean = False) As Common.CGeometria Implements Common.IDriverBatterieElettriche.InizializzaGeometria

        Dim dr As OleDbDataReader
        Dim m_database As CDatabaseMDB
        Dim Geom As Common.CGeometria

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_DB, "")

        If m_database Is Nothing Then
            InizializzaGeometria = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            InizializzaGeometria = Nothing
            Exit Function
        End If

        If vtuboliscio = False Then
            ' The GUID is put into the SQL text with single quotes doubled, so it stays inside the
            ' literal. The other methods pass it as a parameter instead.
            dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * From  Tbl_GeometrieBatterieAlettate WHERE GUIDGeometria = '" & Replace(Guid, "'", "''") & "'")
        Else
            dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * From  Tbl_GeometrieTuboliscio WHERE GUIDGeometria = '" & Replace(Guid, "'", "''") & "'")
        End If

        ' Only the first matching row is read.
        If dr.Read Then
            Geom = New Common.CGeometria
            ' GuidGeometria and GUIDGeometria name the same column, because the reader falls back
            ' to a case-insensitive name match.
            Geom.GUID = dr("GuidGeometria").ToString
            Geom.Descrizione = dr("Descrizione").ToString
            Geom.Sigla = dr("Sigla").ToString
            ' CType throws InvalidCastException if any of these numeric columns holds NULL, so
            ' every record must have them filled to load.
            Geom.DiametroTubo.ValD("mm") = CType(dr("DiamEster"), Double)
            Geom.PassoRanghi.ValD("mm") = CType(dr("PassoRanghi"), Double)
            Geom.PassoTubi.ValD("mm") = CType(dr("PassoTubi"), Double)
            ' Replaces the GUID read from the column with the argument as passed, so Geom.GUID
            ' keeps the caller's text.
            Geom.GUID = Guid
            Geom.FattAttrAria = CType(dr("FattoreAttrAria"), Double)
            If vtuboliscio = False Then
                Geom.SpessoreAletta.ValD("mm") = CType(dr("SpessoreAletta"), Double)
                Geom.AltezzaAletta.ValD("mm") = CType(dr("AltezzaAletta"), Double)
                Geom.FatCorAl = CType(dr("FatCorAl"), Double)
                Geom.FatRidAumSup = CType(dr("FatRidAumSup"), Double)
            Else
                ' Smooth-tube rows keep this factor in FattoreHeatAria, and SalvaGeometria writes
                ' it back to the same column, so the two mappings must change together. Fin
                ' thickness, fin height and FatRidAumSup stay at their defaults here.
                Geom.FatCorAl = CType(dr("FattoreHeatAria"), Double)
            End If
            ' Any other PSQ text leaves Geom.PSQ at its default.
            Select Case dr("PSQ")
                Case "S"
                    Geom.PSQ = Common.CGeometria.SQ.S
                Case "Q"
                    Geom.PSQ = Common.CGeometria.SQ.Q
                Case "SS"
                    Geom.PSQ = Common.CGeometria.SQ.SS
            End Select
            ' The column is AlCS and the property AICS; both spellings must be kept as they are.
            Geom.AICS = CType(dr("AlCS"), Integer)

            InizializzaGeometria = Geom
            dr.Close()
            Exit Function
        End If
        ' Reached when no row matches the GUID.
        dr.Close()
        InizializzaGeometria = Nothing
    End Function

    ''' <summary>
    ''' Elimina una geometria
    ''' </summary>
    ''' <param name="index_DB">database in cui cercare la geometria</param>
    ''' <param name="Guid">identificativo geometria</param>
    ''' <param name="vtuboliscio">True per le geometrie tubo liscio</param>

    Public Sub EliminaGeometria(ByVal index_DB As Integer, ByVal Guid As String, Optional ByVal vtuboliscio As Boolean = False) Implements Common.IDriverBatterieElettriche.EliminaGeometria
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_DB, "")

        If m_database Is Nothing Then

            Exit Sub

        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            Exit Sub
        End If

        Dim CmdSql As String

        If vtuboliscio = False Then
            CmdSql = "DELETE FROM Tbl_GeometrieBatterieAlettate WHERE GUIDGeometria = ?"
        Else
            CmdSql = "DELETE FROM Tbl_GeometrieTuboliscio WHERE GUIDGeometria = ?"
        End If

        Dim Cmd As New OleDbCommand(CmdSql, m_database.Connessione)
        Cmd.Parameters.AddWithValue("?", If(Guid, ""))
        ' Deleting an unknown GUID has no effect and no error.
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Aggiungi aggiorna una geometria se il guid è passato lo usa per aggiornare altrimenti aggiunge una nuova geometria
    ''' </summary>
    ''' <param name="index_db">Indice del db in cui aggiungere o aggiornare</param>
    ''' <param name="Geom">geometria da aggiungere o aggiornare</param>
    ''' <param name="vtuboliscio">True per le geometrie tubo liscio</param>
    ''' <returns>guid geometria</returns>

    Public Function SalvaGeometria(ByVal index_db As Integer, ByRef Geom As Common.CGeometria, Optional ByVal vtuboliscio As Boolean = False) As String
        ' Geom must not be Nothing. It is passed ByRef but never replaced, and its GUID is not
        ' updated on insert, so the new GUID must be taken from the return value.
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            SalvaGeometria = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            SalvaGeometria = Nothing
            Exit Function
        End If

        Dim SelStr As String
        Dim TableName As String

        If vtuboliscio = False Then
            SelStr = "SELECT * From  Tbl_GeometrieBatterieAlettate WHERE GUIDGeometria = ?"
            TableName = "Tbl_GeometrieBatterieAlettate"
        Else
            SelStr = "SELECT * From  Tbl_GeometrieTuboliscio WHERE GUIDGeometria = ?"
            TableName = "Tbl_GeometrieTuboliscio"
        End If


        Dim mDataSet As New DataSet

        Dim mAdp As New OleDbDataAdapter(SelStr, m_database.Connessione)
        ' As with the fin values, a GUID not in the table inserts a new geometry under a new GUID,
        ' whatever Geom.GUID held.
        mAdp.SelectCommand.Parameters.AddWithValue("?", If(Geom.GUID, ""))

        mAdp.Fill(mDataSet, TableName)

        Dim mTab As DataTable = mDataSet.Tables(TableName)

        Dim mRow As DataRow

        If mTab.Rows.Count > 0 Then

            mRow = mTab.Rows(0)

        Else

            mRow = mTab.NewRow()
            mRow("GUIDGeometria") = UtilityDB.CreateGUID
            ' CodiceBatteria is the code CaricaGeometrie lists beside the description; a new row
            ' gets it from NewId before saving.
            mRow("CodiceBatteria") = UtilityDB.NewId(m_database.Connessione, TableName, "CodiceBatteria")
            mTab.Rows.Add(mRow)

        End If

        Dim mID As String = CType(mRow("GUIDGeometria"), String)

        mRow("Descrizione") = Geom.Descrizione
        mRow("Sigla") = Geom.Sigla
        mRow("DiamEster") = Geom.DiametroTubo.ValD("mm")
        mRow("PassoRanghi") = Geom.PassoRanghi.ValD("mm")
        mRow("PassoTubi") = Geom.PassoTubi.ValD("mm")
        mRow("FattoreAttrAria") = Geom.FattAttrAria
        ' For smooth tubes the fin columns are not written, and FatCorAl goes to FattoreHeatAria.
        ' This must stay in step with the mapping in InizializzaGeometria.
        If vtuboliscio = False Then
            mRow("SpessoreAletta") = Geom.SpessoreAletta.ValD("mm")
            mRow("AltezzaAletta") = Geom.AltezzaAletta.ValD("mm")
            mRow("FatCorAl") = Geom.FatCorAl
            mRow("FatRidAumSup") = Geom.FatRidAumSup
        Else
            mRow("FattoreHeatAria") = Geom.FatCorAl
        End If

        ' A PSQ outside S, Q and SS writes nothing, so the column keeps its stored value on an
        ' update and stays unset on an insert.
        Select Case Geom.PSQ
            Case Common.CGeometria.SQ.S
                mRow("PSQ") = "S"
            Case Common.CGeometria.SQ.Q
                mRow("PSQ") = "Q"
            Case Common.CGeometria.SQ.SS
                mRow("PSQ") = "SS"
        End Select
        mRow("AlCS") = Geom.AICS

        ' Must be created before Update, as in the fin-value methods.
        Dim mCmb As New OleDbCommandBuilder(mAdp)

        mAdp.Update(mDataSet, TableName)

        SalvaGeometria = mID
    End Function

    ''' <summary>
    ''' Restituisce la table dei passi aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <returns>Datatable contenente testo, guid e id</returns>
    ''' <remarks>
    ''' colonne table restituita: Text, Guid, id
    ''' </remarks>

    Public Function CaricaPassiAletta_DataTable(ByVal index_db As Integer) As DataTable
        ' CaricaPassiAletta returns Nothing when the database is missing or closed, so index_db
        ' must name an open database before arr.Count is read.
        Dim arr As Common.CUniList = CaricaPassiAletta(index_db)
        Dim tab As New DataTable
        ' Columns added by name only are String columns, and Rows.Add fills them in the order
        ' Text, Guid, id.
        tab.Columns.Add("Text")
        tab.Columns.Add("Guid")
        tab.Columns.Add("id")
        For i = 0 To arr.Count - 1
            tab.Rows.Add(arr.Item(i).Text, arr.Item(i).GUID, arr.Item(i).ID)
        Next
        Return tab
    End Function

    ''' <summary>
    ''' Carica una lista dei passi aletta, presi dal db 
    ''' </summary>
    ''' <param name="index_db">Database da cui caricare la lista gia aperto</param>
    ''' <returns>lista dei passi aletta</returns>

    Public Function CaricaPassiAletta(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverBatterieElettriche.CaricaPassiAletta
        Dim dr As OleDbDataReader
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            CaricaPassiAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            CaricaPassiAletta = Nothing
            Exit Function
        End If

        Dim L As New Common.CUniList

        ' Sorted by value, so the list runs from the lowest fin pitch up. The ID column is
        ' PassiAletteID and the GUID column GUIDPassoAletta.
        dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * FROM Tbl_PassiAlette ORDER BY PassoAletta")

        While dr.Read
            L.AddItem(dr("PassoAletta").ToString, dr("PassiAletteID").ToString, dr("GUIDPassoAletta").ToString)
        End While
        dr.Close()
        dr = Nothing

        CaricaPassiAletta = L
    End Function


    ''' <summary>
    ''' Restituisce la table degli spessori aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <returns>Datatable contenente testo, guid e id</returns>
    ''' <remarks>
    ''' colonne table restituita: Text, Guid, id
    ''' </remarks>

    Public Function CaricaSpessoriAletta_DataTable(ByVal index_db As Integer) As DataTable
        ' CaricaSpessoriAletta returns Nothing when the database is missing or closed, so index_db
        ' must name an open database here.
        Dim arr As Common.CUniList = CaricaSpessoriAletta(index_db)
        Dim tab As New DataTable
        tab.Columns.Add("Text")
        tab.Columns.Add("Guid")
        tab.Columns.Add("id")
        For i = 0 To arr.Count - 1
            tab.Rows.Add(arr.Item(i).Text, arr.Item(i).GUID, arr.Item(i).ID)
        Next
        Return tab
    End Function

    ''' <summary>
    ''' Carica la lista degli spessori aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <returns>lista degli spessori aletta</returns>

    Public Function CaricaSpessoriAletta(ByVal index_db As Integer) As Common.CUniList Implements Common.IDriverBatterieElettriche.CaricaSpessoriAletta
        Dim dr As OleDbDataReader
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            CaricaSpessoriAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            CaricaSpessoriAletta = Nothing
            Exit Function
        End If

        Dim L As New Common.CUniList

        ' Sorted by value, so the list runs from the lowest fin thickness up.
        dr = UtilityDB.OpenDataReader(m_database.Connessione, "SELECT * FROM Tbl_SpessoreAletta ORDER BY SpessoreAletta")

        While dr.Read
            L.AddItem(dr("SpessoreAletta").ToString, dr("SpessoreAlettaID").ToString, dr("GUIDSpessoreAletta").ToString)
        End While
        dr.Close()
        dr = Nothing

        CaricaSpessoriAletta = L
    End Function


    ''' <summary>
    ''' Rimuove un passo aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="Guid">identificativo passo aletta</param>

    Public Sub RimuoviPassoAletta(ByVal index_db As Integer, ByVal Guid As String) Implements Common.IDriverBatterieElettriche.RimuoviPassoAletta
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            Exit Sub
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            Exit Sub
        End If

        Dim CmdSql As String
        CmdSql = "DELETE From Tbl_PassiAlette WHERE GUIDPassoAletta = ?"

        Dim Cmd As New OleDbCommand(CmdSql, m_database.Connessione)
        Cmd.Parameters.AddWithValue("?", If(Guid, ""))
        ' Deleting an unknown GUID has no effect and no error.
        Cmd.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Rimuove uno spessore aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="Guid">identificativo spessore aletta</param>

    Public Sub RimuoviSpessoreAletta(ByVal index_db As Integer, ByVal Guid As String) Implements Common.IDriverBatterieElettriche.RimuoviSpessoreAletta
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            Exit Sub
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            Exit Sub
        End If

        Dim CmdSql As String
        CmdSql = "DELETE FROM Tbl_SpessoreAletta WHERE GUIDSpessoreAletta = ?"

        Dim Cmd As New OleDbCommand(CmdSql, m_database.Connessione)
        Cmd.Parameters.AddWithValue("?", If(Guid, ""))
        Cmd.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Aggiunge o aggiorna uno spessore aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="NewValue">nuovo valore</param>
    ''' <param name="Guid">optional guid</param>
    ''' <returns>guid dello spessore aletta</returns>

    Public Function AggiungiAggiornaSpessoreAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String Implements Common.IDriverBatterieElettriche.AggiungiAggiornaSpessoreAletta
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            AggiungiAggiornaSpessoreAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            AggiungiAggiornaSpessoreAletta = Nothing
            Exit Function
        End If

        Dim mDataSet As New DataSet

        Dim mAdp As New OleDbDataAdapter("SELECT * FROM Tbl_SpessoreAletta WHERE GUIDSpessoreAletta = ?", m_database.Connessione)
        ' As for fin heights, an unknown or Nothing Guid inserts a row under a new GUID, and that
        ' new GUID is what is returned.
        mAdp.SelectCommand.Parameters.AddWithValue("?", If(Guid, ""))

        mAdp.Fill(mDataSet, "Tbl_SpessoreAletta")

        Dim mTab As DataTable = mDataSet.Tables("Tbl_SpessoreAletta")

        Dim mRow As DataRow

        If mTab.Rows.Count > 0 Then

            mRow = mTab.Rows(0)

        Else

            mRow = mTab.NewRow()
            mRow("GUIDSpessoreAletta") = UtilityDB.CreateGUID
            mRow("SpessoreAlettaID") = UtilityDB.NewId(m_database.Connessione, "Tbl_SpessoreAletta", "SpessoreAlettaID")
            mTab.Rows.Add(mRow)

        End If

        Dim mID As String = CType(mRow("GUIDSpessoreAletta"), String)

        mRow("SpessoreAletta") = NewValue

        ' Must exist before Update; it supplies the INSERT and UPDATE commands.
        Dim mCmb As New OleDbCommandBuilder(mAdp)

        mAdp.Update(mDataSet, "Tbl_SpessoreAletta")

        AggiungiAggiornaSpessoreAletta = mID
    End Function


    ''' <summary>
    ''' Aggiunge o aggiorna un passo aletta
    ''' </summary>
    ''' <param name="index_db">Indice database</param>
    ''' <param name="NewValue">nuovo valore</param>
    ''' <param name="Guid">optional guid</param>
    ''' <returns>guid del passo aletta</returns>

    Public Function AggiungiAggiornaPassoAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String Implements Common.IDriverBatterieElettriche.AggiungiAggiornaPassoAletta
        Dim m_database As CDatabaseMDB

        'cerco il database nella collection
        m_database = TrovaDB(c_CategoriaDB, index_db, "")

        If m_database Is Nothing Then
            AggiungiAggiornaPassoAletta = Nothing
            Exit Function
        End If

        'Se il database non è aperto non faccio niente
        If m_database.Connessione Is Nothing Then
            AggiungiAggiornaPassoAletta = Nothing
            Exit Function
        End If

        Dim mDataSet As New DataSet

        Dim mAdp As New OleDbDataAdapter("SELECT * FROM Tbl_PassiAlette WHERE GUIDPassoAletta = ?", m_database.Connessione)
        ' As for fin heights, an unknown or Nothing Guid inserts a row under a new GUID, and that
        ' new GUID is what is returned.
        mAdp.SelectCommand.Parameters.AddWithValue("?", If(Guid, ""))

        mAdp.Fill(mDataSet, "Tbl_PassiAlette")

        Dim mTab As DataTable = mDataSet.Tables("Tbl_PassiAlette")

        Dim mRow As DataRow

        If mTab.Rows.Count > 0 Then

            mRow = mTab.Rows(0)

        Else

            mRow = mTab.NewRow()
            mRow("GUIDPassoAletta") = UtilityDB.CreateGUID
            mRow("PassiAletteID") = UtilityDB.NewId(m_database.Connessione, "Tbl_PassiAlette", "PassiAletteID")
            mTab.Rows.Add(mRow)

        End If

        Dim mID As String = CType(mRow("GUIDPassoAletta"), String)

        mRow("PassoAletta") = NewValue

        ' Must exist before Update; it supplies the INSERT and UPDATE commands.
        Dim mCmb As New OleDbCommandBuilder(mAdp)

        mAdp.Update(mDataSet, "Tbl_PassiAlette")

        AggiungiAggiornaPassoAletta = mID
    End Function

End Class
