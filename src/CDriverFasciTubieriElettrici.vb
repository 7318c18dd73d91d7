Imports Common
Imports System.Data.OleDb
Imports Utility
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUIDs below identify the COM class, interface and events. Changing them breaks clients
''' registered against the current values.
''' </summary>
<ComClass(CDriverFasciTubieriElettrici.ClassId, CDriverFasciTubieriElettrici.InterfaceId, CDriverFasciTubieriElettrici.EventsId)> _
Public Class CDriverFasciTubieriElettrici
    Implements IDriverFasciTubieriElettrici


    ' Valori convenzionali relativi a questa classe
    Public Const ClassId As String = "80f949f9-2043-44bc-91b1-fe5433def6ba"
    Public Const InterfaceId As String = "6b3481c5-f949-4f00-bc44-2f393bb7c11f"
    Public Const EventsId As String = "321dea1e-fe26-4c3d-a4df-c188f8bc9ff2"

#Region "Dichiarazioni"
    ''' <summary>
    ''' Every method in this class opens databases of this category only.
    ''' </summary>
    Const c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.FascioTubieroElettrico
#End Region

    ' Una classe COM creabile deve avere un costruttore pubblico senza parametri
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Controlla se le chiavi di ogni tabella del database sono ancora nella forma standard
    ''' </summary>
    ''' <param name="index_db">indice del database</param>
    ''' <returns>True se il database è a posto</returns>
    ''' <remarks></remarks>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverFasciTubieriElettrici.ControllaDatabase
        Dim database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(c_CategoriaDB, index_db, "")
        If database Is Nothing Then Return False
        If database.Connessione Is Nothing Then Return False

        '----------------------------------------------------------
        'Fascio Tubiero
        '----------------------------------------------------------
        'controllo la chiave della tabella
        UtilityDB.ControllaGUID(database.Connessione, "GeometrieFasciotubiero", "GeometryUID")

        Return True
    End Function

    ''' <summary>
    ''' Carica la lista delle Geometrie dal database.
    ''' </summary>
    ''' <param name="index_db">indice del database da cui caricare la lista</param>
    ''' <returns>lista delle geometrie</returns>
    ''' <remarks></remarks>
    Public Function CaricaGeometrie(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieriElettrici.CaricaGeometrie
        Dim rst As OleDbDataReader, database As CDatabaseMDB
        Dim ls As New CUniList, i As Integer

        'carica il database e la connessione correspondente
        database = TrovaDB(c_CategoriaDB, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing


        'estrae le tipologie
        i = 0
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From  GeometrieFasciotubiero")
        While rst.Read
            ' CodiceFascioTubiero must hold an integer. A NULL becomes an empty string and CInt
            ' throws. GeometryUID is the item key used by InizializzaGeometria and
            ' EliminaGeometria.
            ls.AddItem(rst("Descrizione").ToString, CInt(rst("CodiceFascioTubiero").ToString), rst("GeometryUID").ToString, Nothing)
            i = i + 1
        End While

        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing

        Return ls

    End Function

    ''' <summary>
    ''' Inizializza l'oggetto CGeometriaFascioTubieroElettrico
    ''' </summary>
    ''' <param name="index_db">indice del database su cui lavorare</param>
    ''' <param name="Guid">Guid dell'oggetto da caricare</param>
    ''' <returns>oggetto inizializzato</returns>
    ''' <remarks></remarks>
    Public Function InizializzaGeometria(ByVal index_db As Integer, ByVal Guid As String) As CGeometriaFascioTubieroElettrico Implements IDriverFasciTubieriElettrici.InizializzaGeometria
        Dim Geom As CGeometriaFascioTubieroElettrico
        Dim rst As OleDbDataReader
        Dim database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(c_CategoriaDB, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'estrae il record della geometria
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From  GeometrieFasciotubiero WHERE GeometryUID = '" & Replace(Guid, "'", "''") & "'")

        ' An unknown GUID returns Nothing rather than an empty geometry.
        If Not rst.Read Then
            Geom = Nothing
        Else
            'costruisce la geometria
            Geom = New CGeometriaFascioTubieroElettrico With {.GUID = rst("GeometryUID").ToString, .Descrizione = rst("Descrizione").ToString}
            ' The diameters are read in millimetres, matching the unit SalvaGeometria writes. A
            ' NULL column fails the conversion.
            Geom.DiametroEsterno.ValD("mm") = rst("DiamEster")
            Geom.DiametroForo.ValD("mm") = rst("DiamForo")
            Geom.FattoreCorrettivoCoefficiente = rst("FattoreCorrCoeff")
            Geom.FattoreCorrettivoAttrito = rst("FattoreCorrAttr")

        End If

        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing

        Return Geom

    End Function

    ''' <summary>
    ''' Elimina un oggetto dal database
    ''' </summary>
    ''' <param name="index_db">indice del database su cui lavorare</param>
    ''' <param name="Guid">oggetto da eliminare</param>
    ''' <remarks></remarks>
    Public Sub EliminaGeometria(ByVal index_db As Integer, ByVal Guid As String) Implements IDriverFasciTubieriElettrici.EliminaGeometria
        Dim database As CDatabaseMDB, sSQL As String, cmd As OleDbCommand

        'carica il database e la connessione correspondente
        database = TrovaDB(c_CategoriaDB, index_db, "")
        If database Is Nothing Then Exit Sub
        If database.Connessione Is Nothing Then Exit Sub

        'crea il comando
        sSQL = "DELETE FROM GeometrieFasciotubiero WHERE GeometryUID = '" & Replace(Guid, "'", "''") & "'"

        'crea l'oggetto comando
        cmd = New OleDbCommand(sSQL, database.Connessione)

        'lancia la query
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Salva un oggetto CGeometriaFascioTubieroElettrico nel database.
    ''' </summary>
    ''' <param name="index_db">indice del database su cui lavorare</param>
    ''' <param name="Geom">geometria da salvare</param>
    ''' <returns>GUID dell'oggetto salvato</returns>
    ''' <remarks></remarks>
    Public Function SalvaGeometria(ByVal index_db As Integer, ByVal Geom As CGeometriaFascioTubieroElettrico) As String Implements IDriverFasciTubieriElettrici.SalvaGeometria
        Dim database As CDatabaseMDB, ad As OleDbDataAdapter
        Dim rst As DataRow, Guid As String
        Dim ds As DataSet, dt As DataTable, sSQL As String

        database = TrovaDB(c_CategoriaDB, index_db, "")

        'carica il database
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        '------------------------------------------------
        'cerco se l'oggetto da salvare esiste già
        '------------------------------------------------
        sSQL = "SELECT * From  GeometrieFasciotubiero " & _
                "WHERE GeometryUID = '" & Replace(Geom.GUID, "'", "''") & "'"


        ad = New OleDbDataAdapter(sSQL, database.Connessione)
        ds = New DataSet
        ad.Fill(ds, "GeometrieFasciotubiero")
        dt = ds.Tables("GeometrieFasciotubiero")
        If dt.Rows.Count > 0 Then
            rst = dt.Rows(0)
        Else
            rst = dt.NewRow

            'carica sempre il nuovo guid
            rst("GeometryUID") = UtilityDB.CreateGUID
            dt.Rows.Add(rst)

        End If

        ' ritorna la chiave dell'oggetto
        Guid = CStr(rst.Item("GeometryUID"))

        With Geom
            '----------------------------------------------------------
            'carica i parametri locali
            '----------------------------------------------------------
            rst.Item("Descrizione") = .Descrizione
            ' Diameters are stored in millimetres so InizializzaGeometria reads them back in the
            ' same unit.
            rst.Item("DiamEster") = .DiametroEsterno.ValD("mm")
            rst.Item("DiamForo") = .DiametroForo.ValD("mm")
            rst.Item("FattoreCorrCoeff") = .FattoreCorrettivoCoefficiente
            rst.Item("FattoreCorrAttr") = .FattoreCorrettivoAttrito

        End With

        '-----------------------------------------------------
        ' Aggiorna il database
        '-----------------------------------------------------
        Dim cm As New OleDbCommandBuilder(ad)
        ad.Update(ds, "GeometrieFasciotubiero")

        'restituisco il GUID dell'oggetto
        Return Guid

    End Function


End Class
