' Reads and writes material records kept in one or more OLE DB databases of the materials
' category, which ModGenerale.TrovaDB hands out by index starting at 0. The listing methods query
' Tbl_Materiali, filtered either through Tbl_Materiale_Tipologia or through a Boolean column, and
' fill a CUniList or a DataTable. An index of -1 makes them call themselves for index 0, 1, 2… and
' merge the results until a call returns Nothing. InizializzaMateriale, SalvaMateriale and
' EliminaMateriale each work on one material by GUID, and first search for its database when given
' -1. A per-database flag array, filled in the constructor and rebuilt by ControllaDatabase, tells
' InizializzaMateriale whether Tbl_Coeff_CondTermica can be read, so a database found after
' construction gets a flag only once ControllaDatabase runs.
Imports Common
Imports Utility
Imports System.Data.OleDb

''' <summary>
''' ComClass exposes this class to COM under the three identifiers declared below.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass(CDriverMateriali.ClassId, CDriverMateriali.InterfaceId, CDriverMateriali.EventsId)>
Public Class CDriverMateriali
    Implements Common.IDriverMateriali

#Region "GUIDs"
    ''' <summary>
    ''' COM identifiers that the ComClass attribute uses for the class, its interface and its
    ''' events.
    ''' </summary>
    Public Const ClassId As String = "91f83d6f-68f9-425c-8164-54f0b8ed4b9f"
    Public Const InterfaceId As String = "82403e4b-2c18-4e07-82ea-2e1b6a250e41"
    Public Const EventsId As String = "8d04d58d-a8b1-4c7c-8a10-999789bf12ad"
#End Region

    '-----dichiarazione delle varibili interne alla classe---------

    Private mbUsa_Tbl_Coeff_CondTermica() As Boolean

#Region "Costanti comuni a tutte le classi"
    ''' <summary>
    ''' Category passed to every TrovaDB call, so an index always means the n-th materials database.
    ''' </summary>
    Const c_CategoriaDB As Common.Tipi.CategorieDiDatabase = Common.Tipi.CategorieDiDatabase.Materiali
#End Region

    Public Sub New()
        ' Fills the flag array before any material is read, because InizializzaMateriale indexes
        ' it by database index.
        Controlla_bUsa_Tbl_Coeff_CondTermica()
    End Sub
    'funzione per verificare se ogni DB ha la tabella Tbl_Coeff_CondTermica
    Public Sub Controlla_bUsa_Tbl_Coeff_CondTermica()
        Dim c As Integer
        Dim db As CDatabaseMDB
        c = 0
        ' Walks indices 0, 1, 2… until TrovaDB returns Nothing, testing each database for the
        ' conductivity coefficient table.
        db = ModGenerale.TrovaDB(c_CategoriaDB, c, "")
        Do While Not db Is Nothing
            ' ReDim Preserve resizes the array to c+1 slots and keeps the earlier flags, so slot c
            ' always matches database c. On a rerun it also shrinks to the current count. With no
            ' databases the ReDim never runs and the field stays Nothing.
            ReDim Preserve mbUsa_Tbl_Coeff_CondTermica(c)
            mbUsa_Tbl_Coeff_CondTermica(c) = UtilityDB.ControllaEsistanzaTabella("Tbl_Coeff_CondTermica", db.Connessione)
            c += 1
            db = ModGenerale.TrovaDB(c_CategoriaDB, c, "")
        Loop
    End Sub

    ''' <summary>
    ''' Returns materials as a DataTable with Description, IdTraduzione, MaterialUID, Codice and
    ''' ThermalConductivity columns. Specializzazione -1 reads all of Tbl_Materiali. Any other value
    ''' keeps only the materials linked to that IndiceEnum in Tbl_Materiale_Tipologia, sorted by
    ''' Ordine. For a real index it returns Nothing when the database or its connection is missing,
    ''' and that Nothing is what ends the merge loop of the -1 branch.
    ''' </summary>
    Public Function CaricaMateriali_DT(ByVal index_db As Integer, Optional ByVal Specializzazione As Tipi.TipologiaMateriale = Tipi.TipologiaMateriale.Scambiatore_Circoli) As DataTable
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim dt As DataTable
        Dim t As DataTable
        Dim row As DataRow

        list = New CUniList
        dt = New DataTable
        dt.Columns.Add("Description", GetType(String))
        dt.Columns.Add("IdTraduzione", GetType(Integer))
        dt.Columns.Add("MaterialUID", GetType(String))
        dt.Columns.Add("Codice", GetType(String))
        dt.Columns.Add("ThermalConductivity", GetType(Double))
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            If Specializzazione = -1 Then
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione, Codice, ThermalConductivity From  Tbl_Materiali")
            Else
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Tbl_Materiali.Description, " _
                                            & " Tbl_Materiali.IdTraduzione," _
                                            & "Tbl_Materiali.MaterialID, " _
                                            & "Tbl_Materiali.MaterialUID, " _
                                            & "Tbl_Materiali.Codice, Tbl_Materiali.ThermalConductivity From Tbl_Materiale_Tipologia INNER JOIN Tbl_Materiali" _
                                            & " ON Tbl_Materiale_Tipologia.MaterialUID = Tbl_Materiali.MaterialUID WHERE [Tbl_Materiale_Tipologia.IndiceEnum] =" _
                                            & CStr(Specializzazione) & " ORDER BY Ordine;")
            End If
            Do While RS.Read
                ' Values go in column order. The IdTraduzione text is converted by the DataTable
                ' to the Integer column type, and Codice and ThermalConductivity are passed as
                ' read.
                dt.Rows.Add(New Object() {RS.Item("Description").ToString, RS.Item("IdTraduzione").ToString, RS.Item("MaterialUID").ToString, RS.Item("Codice"), RS.Item("ThermalConductivity")})
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            ' Recursion with real indices 0, 1, 2…. The first index with no database or no
            ' connection returns Nothing and stops the merge, so databases after it are not read.
            ' Example: with three databases there are three passes, and a fourth call returning
            ' Nothing ends the loop.
            t = CaricaMateriali_DT(c, Specializzazione)
            Do While Not t Is Nothing
                For Each row In t.Rows
                    ' ImportRow copies the row's values, because a row owned by table t cannot be
                    ' added to dt directly.
                    dt.ImportRow(row)
                Next
                c += 1
                t = CaricaMateriali_DT(c, Specializzazione)
            Loop
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Carica i materiali aventi determinate specializzazioni.
    ''' </summary>
    ''' <param name="index_db">Indice del database utente</param>
    ''' <param name="Specializzazione">Specializzazione specifica oppure se -1 nessuna specializzazione</param>
    ''' <returns>UniList dei materiali</returns>
    Public Function CaricaMateriali(ByVal index_db As Integer, Optional ByVal Specializzazione As Tipi.TipologiaMateriale = Tipi.TipologiaMateriale.Scambiatore_Circoli) As CUniList Implements IDriverMateriali.CaricaMateriali
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim l As CUniList
        Dim i As Integer
        Dim item As CUniListItem

        list = New CUniList
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            ' -1 reads the whole table with no ordering. A specialization joins on MaterialUID, so
            ' a material linked twice to the same IndiceEnum would appear twice.
            If Specializzazione = -1 Then
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione, Codice From  Tbl_Materiali")
            Else
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Tbl_Materiali.Description, " _
                                            & " Tbl_Materiali.IdTraduzione," _
                                            & "Tbl_Materiali.MaterialID, " _
                                            & "Tbl_Materiali.MaterialUID, " _
                                            & "Tbl_Materiali.Codice From Tbl_Materiale_Tipologia INNER JOIN Tbl_Materiali" _
                                            & " ON Tbl_Materiale_Tipologia.MaterialUID = Tbl_Materiali.MaterialUID WHERE [Tbl_Materiale_Tipologia.IndiceEnum] =" _
                                            & CStr(Specializzazione) & " ORDER BY Ordine;")
            End If
            Do While RS.Read
                ' Each item holds Description as text, IdTraduzione as ID, MaterialUID as GUID and
                ' Codice as Obj. The merge branch below copies these four fields unchanged.
                list.AddItem(RS.Item("Description").ToString, RS.Item("IdTraduzione").ToString, RS.Item("MaterialUID").ToString, RS.Item("Codice"))
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            ' Same stop rule as the DataTable version: merging ends at the first index for which
            ' the call returns Nothing.
            l = CaricaMateriali(c, Specializzazione)
            Do While Not l Is Nothing
                For i = 0 To l.Count - 1
                    item = l.Item(i)
                    list.AddItem(item.Text, item.ID, item.GUID, item.Obj)
                Next
                c += 1
                l = CaricaMateriali(c, Specializzazione)
            Loop
        End If

        Return list
    End Function

    ''' <summary>
    ''' Same queries as the enum overload of CaricaMateriali, except that item ID is MaterialID
    ''' instead of IdTraduzione. When a language table L is supplied, the displayed text can be
    ''' translated.
    ''' </summary>
    Public Function CaricaMaterialiByID2(ByVal index_db As Integer, Optional ByVal Specializzazione As Tipi.TipologiaMateriale = Tipi.TipologiaMateriale.Scambiatore_Circoli, Optional ByVal L As Common.CTabelleLinguaProgramma = Nothing) As CUniList
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim lst As CUniList
        Dim i As Integer
        Dim item As CUniListItem
        Dim txt As String

        list = New CUniList
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            If Specializzazione = -1 Then
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione, Codice From  Tbl_Materiali")
            Else
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Tbl_Materiali.Description, " _
                                            & " Tbl_Materiali.IdTraduzione," _
                                            & "Tbl_Materiali.MaterialID, " _
                                            & "Tbl_Materiali.MaterialUID, " _
                                            & "Tbl_Materiali.Codice From Tbl_Materiale_Tipologia INNER JOIN Tbl_Materiali" _
                                            & " ON Tbl_Materiale_Tipologia.MaterialUID = Tbl_Materiali.MaterialUID WHERE [Tbl_Materiale_Tipologia.IndiceEnum] =" _
                                            & CStr(Specializzazione) & " ORDER BY Ordine;")
            End If
            Do While RS.Read
                ' Rows with IdTraduzione -1 keep their stored Description. SalvaMateriale always
                ' writes -1, so materials saved through this class are shown as typed. Otherwise
                ' L.Traduzione receives the id together with the Description. With And both sides
                ' are evaluated even when L is Nothing.
                If (Not L Is Nothing) And (RS.Item("IdTraduzione") <> -1) Then
                    txt = L.Traduzione(RS.Item("IdTraduzione"), RS.Item("Description").ToString, -1, False)
                Else
                    txt = RS.Item("Description").ToString
                End If
                list.AddItem(txt, RS.Item("MaterialID").ToString, RS.Item("MaterialUID").ToString, RS.Item("Codice"))
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            ' L is passed to every recursive call, so items from all databases are translated the
            ' same way.
            lst = CaricaMaterialiByID2(c, Specializzazione, L)
            Do While Not lst Is Nothing
                For i = 0 To lst.Count - 1
                    item = lst.Item(i)
                    list.AddItem(item.Text, item.ID, item.GUID, item.Obj)
                Next
                c += 1
                lst = CaricaMaterialiByID2(c, Specializzazione, L)
            Loop
        End If

        Return list
    End Function

    ''' <summary>
    ''' Carica i materiali aventi determinate specializzazioni.
    ''' </summary>
    ''' <param name="index_db">Indice del database utente</param>
    ''' <param name="Specializzazione">Campo di specializzazione oppure stringa vuota per nessuna specializzazione</param>
    ''' <returns>UniList dei materiali</returns>
    Public Function CaricaMateriali(ByVal index_db As Integer, ByVal Specializzazione As String) As CUniList
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim l As CUniList
        Dim i As Integer
        Dim item As CUniListItem
        Dim cmd As String

        list = New CUniList
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            ' An empty string reads every material. Any other value names a Yes/No column of
            ' Tbl_Materiali, and only rows where that column is -1, the stored form of True, are
            ' kept.
            If Specializzazione = "" Then
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione From  Tbl_Materiali")
            Else
                ' NomeCampoMateriali checks the name against the table schema and throws
                ' ArgumentException when the name is absent. Only an existing, bracketed column
                ' name therefore reaches the SQL text.
                cmd = "SELECT * From Tbl_Materiali WHERE " & NomeCampoMateriali(db.Connessione, Specializzazione) & " = -1;"
                RS = UtilityDB.OpenDataReader(db.Connessione, cmd)
            End If
            Do While RS.Read
                ' No Codice is read in this overload. The item ID is IdTraduzione and the GUID is
                ' MaterialUID.
                list.AddItem(RS.Item("Description").ToString, RS.Item("IdTraduzione").ToString, RS.Item("MaterialUID").ToString)
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            l = CaricaMateriali(c, Specializzazione)
            Do While Not l Is Nothing
                For i = 0 To l.Count - 1
                    item = l.Item(i)
                    list.AddItem(item.Text, item.ID, item.GUID)
                Next
                c += 1
                l = CaricaMateriali(c, Specializzazione)
            Loop
        End If

        Return list
    End Function

    ''' <summary>
    ''' Like the string overload of CaricaMateriali, but each item is built only from Description as
    ''' text and MaterialID as ID.
    ''' </summary>
    Public Function CaricaMaterialiById(ByVal index_db As Integer, ByVal Specializzazione As String) As CUniList
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim l As CUniList
        Dim i As Integer
        Dim item As CUniListItem
        Dim cmd As String

        list = New CUniList
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            If Specializzazione = "" Then
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione From  Tbl_Materiali")
            Else
                cmd = "SELECT * From Tbl_Materiali WHERE " & NomeCampoMateriali(db.Connessione, Specializzazione) & " = -1;"
                RS = UtilityDB.OpenDataReader(db.Connessione, cmd)
            End If
            Do While RS.Read
                ' Only text and ID are passed here, while the merge branch below also copies each
                ' item's guid field.
                list.AddItem(RS.Item("Description").ToString, RS.Item("MaterialID").ToString)
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            l = CaricaMaterialiById(c, Specializzazione)
            Do While Not l Is Nothing
                For i = 0 To l.Count - 1
                    item = l.item(i)
                    list.AddItem(item.text, item.ID, item.guid)
                Next
                c += 1
                l = CaricaMaterialiById(c, Specializzazione)
            Loop
        End If

        Return list
    End Function

    ''' <summary>
    ''' Returns the materials whose MaterialID equals idMateriale, optionally also requiring the
    ''' named Boolean column to be -1. With index_db -1 every database is searched, so the result
    ''' can hold one match per database that has that MaterialID.
    ''' </summary>
    Public Function CaricaMaterialeById(ByVal index_db As Integer, ByVal idMateriale As Integer, ByVal Specializzazione As String) As CUniList
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim c As Integer
        Dim l As CUniList
        Dim i As Integer
        Dim item As CUniListItem
        Dim cmd As String

        list = New CUniList
        If index_db <> -1 Then
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return Nothing
            If db.Connessione Is Nothing Then Return Nothing

            If Specializzazione = "" Then
                ' idMateriale is an Integer, so CStr can only produce digits and a possible minus
                ' sign in the WHERE clause.
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT Description, MaterialID, MaterialUID, IdTraduzione From  Tbl_Materiali WHERE MaterialID=" & CStr(idMateriale))
            Else
                cmd = "SELECT * From Tbl_Materiali WHERE " & NomeCampoMateriali(db.Connessione, Specializzazione) & " = -1 AND MaterialID=" & CStr(idMateriale) & ";"
                RS = UtilityDB.OpenDataReader(db.Connessione, cmd)
            End If
            Do While RS.Read
                list.AddItem(RS.Item("Description").ToString, RS.Item("MaterialID").ToString)
            Loop
            RS.Close()
            RS = Nothing
        Else
            c = 0
            l = CaricaMaterialeById(c, idMateriale, Specializzazione)
            Do While Not l Is Nothing
                For i = 0 To l.Count - 1
                    item = l.item(i)
                    list.AddItem(item.text, item.ID, item.guid)
                Next
                c += 1
                l = CaricaMaterialeById(c, idMateriale, Specializzazione)
            Loop
        End If

        Return list
    End Function
    ''' <summary>
    ''' Funzione che carica la tabella di specializzazione dei materiali
    ''' </summary>
    ''' <param name="index_db">Indice del database utente.</param>
    ''' <returns>UniList degli enumeratori</returns>
    Public Function ListaSpeclializzazioni(ByVal index_db As Integer) As CUniList
        Dim list As CUniList
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader

        ' No -1 merging here, because the index goes straight to TrovaDB. Items pair Descrizione
        ' text with IndiceEnum as ID in ORDERID order, and these IndiceEnum values are the ones
        ' the enum filters of the listing methods compare against.
        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        list = New CUniList
        RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Tipologie ORDER BY ORDERID")
        Do While RS.Read
            list.AddItem(RS.Item("Descrizione").ToString, RS.Item("IndiceEnum").ToString)
        Loop
        RS.Close()
        RS = Nothing

        Return list
    End Function

    '''<summary>
    ''' Funzione per Controllare un database.
    ''' Ritorna False se il database non è disponibile, altrimenti aggiorna i campi delle tabelle dei materiali e ritorna True
    ''' </summary>
    ''' <param name="index_db">indice del database nella collezione Database</param>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverMateriali.ControllaDatabase
        Dim db As CDatabaseMDB

        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return False
        If db.Connessione Is Nothing Then Return False
        ' Updates the schema before use: MaterialUID values of Tbl_Materiali are checked, then the
        ' Codice and Ordine fields are ensured. Ordine matters because the filtered lists sort by
        ' it and SalvaMateriale writes it.
        UtilityDB.ControllaGUID(db.Connessione, "Tbl_Materiali", "MaterialUID")
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Materiali", "Codice", True, False)
        UtilityDB.ControllaEsistenzaCampo(db.Connessione, "Tbl_Materiale_Tipologia", "Ordine", "INT", True, 0)
        ' Rescans every database, not only index_db, so the flag array also gets slots for
        ' databases added after construction.
        Controlla_bUsa_Tbl_Coeff_CondTermica()
        Return True
    End Function

    ''' <summary>
    ''' Returns the first index from 0 whose Tbl_Materiali holds the GUID. It returns -1 when no
    ''' database does, or when a database without a connection is reached first. No return type is
    ''' declared, so callers receive an Object holding an Integer.
    ''' </summary>
    Private Function GetIndexdb_byGUID(ByVal Guid As String)
        Dim index_db As Integer
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        index_db = 0
        Do
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return -1
            If db.Connessione Is Nothing Then Return -1

            ' Single quotes are doubled so the GUID stays inside the SQL string literal.
            RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Materiali WHERE [MaterialUID] ='" & Replace(Guid, "'", "''") & "';")
            If RS.Read Then
                RS.Close()
                RS = Nothing
                Return index_db
            End If
            RS.Close()
            RS = Nothing
            index_db += 1
        Loop

    End Function
    ''' <summary>
    ''' Same scan as GetIndexdb_byGUID but matched on MaterialID. It returns -1 at the first missing
    ''' database or connection.
    ''' </summary>
    Private Function GetIndexdb_byID(ByVal id As Integer)
        Dim index_db As Integer
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        index_db = 0
        Do
            db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
            If db Is Nothing Then Return -1
            If db.Connessione Is Nothing Then Return -1

            RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Materiali WHERE [MaterialID] =" & CStr(id) & ";")
            If RS.Read Then
                RS.Close()
                RS = Nothing
                Return index_db
            End If
            RS.Close()
            RS = Nothing
            index_db += 1
        Loop

    End Function

    ''' <summary>
    ''' Builds a CMateriale from the Tbl_Materiali row with the given MaterialID, or returns Nothing
    ''' when no row matches. ID arrives as a String and is converted with CInt, so non-numeric text
    ''' throws. Unlike InizializzaMateriale, specializations and Coeff_A/B/C are not read.
    ''' </summary>
    Public Function InizializzaMaterialeByID(ByVal index_db As Integer, ByVal ID As String) As Common.CMateriale
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim mat As Common.CMateriale = Nothing

        If index_db = -1 Then
            ' ID is converted to Integer implicitly for the search. A -1 result is passed on to
            ' TrovaDB unchanged.
            index_db = GetIndexdb_byID(ID)
        End If

        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing
        RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Materiali WHERE [MaterialID] = " & CStr(CInt(ID)) & "")
        If RS.Read Then
            mat = New Common.CMateriale
            With mat
                ' Values go through the unit-tagged setters, so the table holds conductivity in
                ' W/(m K) and density in kg/m³. SalvaMateriale writes them back in the same units.
                .ConducibilitaTermica.ValD("W/(m K)") = RS.Item("ThermalConductivity")
                .Densita.ValD("kg/m³") = RS.Item("density")
                .IDDescrizione = RS.Item("IdTraduzione")
                .Costo = RS.Item("Price")
                .Descrizione(-1) = RS.Item("Description").ToString
                .Codice = Trim(RS.Item("Codice").ToString)
                .IdMateriale = RS.Item("MaterialID")
                .GUID = RS.Item("MaterialUID")
            End With
        End If
        RS.Close()
        RS = Nothing
        Return mat
    End Function

    ''' <summary>
    ''' Funzione per leggere e Inizializzare un materiale all'interno del database.
    ''' </summary>
    ''' <param name="index_db">indice del database contenente la tabella</param>
    ''' <param name="Guid">Identificativo del materiale da leggere</param>
    ''' <returns>Il materiale inizializzato all'interno del database richiesto
    ''' Nothing se non vi sono riuscito
    ''' </returns>
    Public Function InizializzaMateriale(ByVal index_db As Integer, ByVal Guid As String) As Common.CMateriale Implements IDriverMateriali.InizializzaMateriale
        Dim db As CDatabaseMDB
        Dim RS As OleDbDataReader
        Dim mat As Common.CMateriale = Nothing

        ' With -1 the first database holding the GUID is used. The resulting index_db is also the
        ' slot read from the flag array further down.
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(Guid)
        End If
        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Materiali WHERE [MaterialUID] = '" & Replace(Guid, "'", "''") & "'")
        If RS.Read Then
            mat = New Common.CMateriale
            mat.GUID = RS.Item("MaterialUID")
            With mat
                .ConducibilitaTermica.ValD("W/(m K)") = RS.Item("ThermalConductivity")
                .Densita.ValD("kg/m³") = RS.Item("density")
                .IDDescrizione = RS.Item("IdTraduzione")
                .Costo = RS.Item("Price")
                ' The GUID read from the row above is replaced here by the Guid argument.
                .GUID = Guid
                .Descrizione(-1) = RS.Item("Description").ToString
                .Codice = Trim(RS.Item("Codice").ToString)
                .IdMateriale = RS.Item("MaterialID")
            End With
        End If
        RS.Close()
        RS = Nothing
        If Not mat Is Nothing Then
            Dim v As Integer
            ' Every flag from 0 to ScambiatoreRotido is cleared first, so only rows found in
            ' Tbl_Materiale_Tipologia switch a specialization on.
            For v = 0 To Common.Tipi.TipologiaMateriale.ScambiatoreRotido
                mat.Specializza(v) = False
            Next

            RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Materiale_Tipologia WHERE [MaterialUID] = '" & Replace(Guid, "'", "''") & "'")
            Do While RS.Read
                ' Rows whose IndiceEnum is 7 or more are skipped, and those indices stay False.
                If RS.Item("IndiceEnum") < 7 Then
                    mat.Specializza(RS.Item("IndiceEnum")) = True
                End If
            Loop
            RS.Close()

        End If
        'L'ho messo qui perché se il database non ha effettivamente tabelle con questo nome, mi viene dato errore, quindi ho aggiunto il on error
On Error GoTo fine
        ' Runtime errors in this block also jump to fine. This includes an index_db beyond the
        ' flag array's last slot or an array never allocated, so the material is still returned,
        ' with Coeff_A/B/C left unset.
        If Not mat Is Nothing Then
            'Per leggere eventuali coefficienti del polinomio che serve a calcolare il coefficiente di conducibilità termica a seconda della temeperatura
            If mbUsa_Tbl_Coeff_CondTermica(index_db) Then   'Controlla se in quel database devo leggere quella tabella
                RS = UtilityDB.OpenDataReader(db.Connessione, "SELECT * From  Tbl_Coeff_CondTermica WHERE [GUIDMateriale] = '" & Replace(Guid, "'", "''") & "'")
                ' Only the first coefficient row for the GUID is used. The three columns are
                ' assigned as read, with no conversion.
                If RS.Read Then
                    mat.Coeff_A = RS.Item("CoeffA")
                    mat.Coeff_B = RS.Item("CoeffB")
                    mat.Coeff_C = RS.Item("CoeffC")
                End If
                RS.Close()
            End If
        End If
fine:
        Return mat

    End Function
    ''' <summary>
    ''' Funzione che inizializza un materiale da datatable ricevuti da chiamate ai servizi web
    ''' </summary>
    Public Function InizializzaMateriale_By_DT(ByVal dt As DataTable) As Common.CMateriale
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If

        Dim RS As DataRow
        Dim mat As Common.CMateriale = Nothing


        ' Only the first row is read. The GUID comes from a GUIDMateriale column, not MaterialUID,
        ' and neither specializations nor coefficients are set.
        RS = dt.Rows(0)
        mat = New Common.CMateriale

        With mat
            .ConducibilitaTermica.ValD("W/(m K)") = RS.Item("ThermalConductivity")
            .Densita.ValD("kg/m³") = RS.Item("density")
            .IDDescrizione = RS.Item("IdTraduzione")
            .Costo = RS.Item("Price")
            .GUID = RS.Item("GUIDMateriale")
            .Descrizione(-1) = RS.Item("Description").ToString
            .Codice = Trim(RS.Item("Codice").ToString)
            .IdMateriale = RS.Item("MaterialID")
        End With

        Return mat

    End Function
    ''' <summary>
    ''' Funzione che serve a inserire o sovrascrivere un materiale all'interno del database
    ''' </summary>
    ''' <param name="index_db">indice del database contenente la tabella</param>
    ''' <param name="Mat">materiale da salvare all'interno del database</param>
    ''' <returns>GUID del materiale all'intero del database. Nothing se non vi sono riuscito
    ''' </returns>
    Public Function SalvaMateriale(ByVal index_db As Integer, ByVal Mat As Common.CMateriale) As String Implements IDriverMateriali.SalvaMateriale
        Dim cmd As String
        Dim ds As DataSet
        Dim da As OleDbDataAdapter
        Dim dt As DataTable
        Dim row As DataRow
        Dim GuidMat As String
        Dim tipoMat As Integer
        Dim db As CDatabaseMDB

        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(Mat.GUID)
        End If
        ' With -1, GetIndexdb_byGUID has already searched every database for Mat.GUID before the
        ' database is looked up here.
        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        ds = New DataSet
        'Tabella Tbl_Materiali
        da = New OleDbDataAdapter("SELECT * From  Tbl_Materiali WHERE [MaterialUID] = '" & Replace(Mat.GUID, "'", "''") & "'", db.Connessione)
        da.Fill(ds, "Tbl_Materiali")
        dt = ds.Tables("Tbl_Materiali")
        ' If no row matches, a new row gets a fresh GUID from CreateGUID and the next MaterialID
        ' from NewId. Example: saving a material whose GUID is not in Tbl_Materiali inserts a row,
        ' and Mat.GUID is replaced by the generated value.
        If dt.Rows.Count > 0 Then
            row = dt.Rows(0)
        Else
            row = dt.NewRow
            row.Item("MaterialUID") = UtilityDB.CreateGUID
            row.Item("MaterialID") = UtilityDB.NewId(db.Connessione, "Tbl_Materiali", "MaterialID")
            dt.Rows.Add(row)
        End If
        GuidMat = row.Item("MaterialUID")
        ' The stored GUID is written back to Mat, so the links below and the caller both use the
        ' GUID that is actually in the table.
        Mat.GUID = row.Item("MaterialUID")
        row.Item("Description") = Mat.Descrizione(-1)
        ' IdTraduzione is forced to -1, so CaricaMaterialiByID2 shows the saved Description
        ' without translation.
        row.Item("IdTraduzione") = -1
        row.Item("ThermalConductivity") = Mat.ConducibilitaTermica.ValD("W/(m K)")
        row.Item("Density") = Mat.Densita.ValD("kg/m³")
        row.Item("Price") = Mat.Costo
        row.Item("Codice") = Mat.Codice
        ' The command builder derives INSERT and UPDATE commands from the adapter's SELECT. It
        ' must exist before Update sends the new or changed row.
        Dim builderMateriali As New OleDbCommandBuilder(da)
        da.Update(ds, "Tbl_Materiali")

        'Tabella Tbl_Materiale_Tipologia
        cmd = "DELETE From Tbl_Materiale_Tipologia WHERE [MaterialUID] = '" & Replace(Mat.GUID, "'", "''") & "'"
        ' Old links are deleted in the database before the table is filled, so the filled
        ' DataTable holds no rows for this GUID and only the current specializations are added
        ' back.
        Call New OleDbCommand(cmd, db.Connessione).ExecuteNonQuery()
        da = New OleDbDataAdapter("SELECT * From Tbl_Materiale_Tipologia", db.Connessione)
        da.Fill(ds, "Tbl_Materiale_Tipologia")
        dt = ds.Tables("Tbl_Materiale_Tipologia")
        ' One link row is added for each index from 0 to ScambiatoreRotido whose Specializza flag
        ' is True.
        For tipoMat = 0 To Common.Tipi.TipologiaMateriale.ScambiatoreRotido
            If Mat.Specializza(tipoMat) Then
                row = dt.NewRow
                row.Item("IndiceEnum") = tipoMat
                row.Item("MaterialUID") = Mat.GUID
                ' Every saved link gets Ordine 0, so materials saved here share one sort key in
                ' the filtered lists.
                row.Item("Ordine") = 0
                dt.Rows.Add(row)
            End If
        Next
        ' A new builder is bound to the second adapter, whose SELECT covers the whole
        ' Tbl_Materiale_Tipologia, so Update inserts only the rows added above.
        Dim builderTipologia As New OleDbCommandBuilder(da)
        da.Update(ds, "Tbl_Materiale_Tipologia")

        ' Returns the GUID of the stored row, which equals Mat.GUID after the save.
        Return GuidMat
    End Function


    ''' <summary>
    ''' Deletes the material row and its specialization links by GUID. With -1 the first database
    ''' holding the GUID is used. Does nothing when the database or its connection is missing. Rows
    ''' in Tbl_Coeff_CondTermica are not deleted.
    ''' </summary>
    Public Sub EliminaMateriale(ByVal index_db As Integer, ByVal Guid As String) Implements IDriverMateriali.EliminaMateriale
        Dim db As CDatabaseMDB
        Dim cmd As String
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(Guid)
        End If

        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        cmd = "DELETE From  Tbl_Materiali WHERE [MaterialUID] = '" & Replace(Guid, "'", "''") & "'"
        Call New OleDbCommand(cmd, db.Connessione).ExecuteNonQuery()
        cmd = "DELETE From  Tbl_Materiale_Tipologia WHERE [MaterialUID] = '" & Replace(Guid, "'", "''") & "'"
        Call New OleDbCommand(cmd, db.Connessione).ExecuteNonQuery()
    End Sub

    'Restituisce il nome del campo di Tbl_Materiali, racchiuso tra parentesi quadre, se il campo esiste nella tabella
    Private Function NomeCampoMateriali(ByVal conn As OleDbConnection, ByVal campo As String) As String
        Dim schema As DataTable
        ' The restriction array is catalog, schema, table and column. A row comes back only if
        ' Tbl_Materiali has a column matching campo.
        schema = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, "Tbl_Materiali", campo})
        If schema Is Nothing OrElse schema.Rows.Count = 0 Then
            Throw New ArgumentException("Campo non presente in Tbl_Materiali: " & campo, "Specializzazione")
        End If
        ' The name is taken from the schema row rather than from campo, and the brackets let names
        ' with spaces or reserved words sit in a WHERE clause.
        Return "[" & schema.Rows(0).Item("COLUMN_NAME").ToString & "]"
    End Function

    ''' <summary>
    ''' Returns the connection of the materials database at index_db typed as Object. It returns
    ''' Nothing when TrovaDB finds no database, and also when that database has no connection.
    ''' </summary>
    Public Function GetConnection(ByVal index_db As Integer) As Object
        Dim db As CDatabaseMDB

        db = ModGenerale.TrovaDB(c_CategoriaDB, index_db, "")
        If db Is Nothing Then Return Nothing

        Return db.Connessione
    End Function

End Class
