Imports Common
Imports System.Data.OleDb
Imports Utility
Imports System.Runtime.InteropServices

Partial Public Class CDriverFasciTubieri
    Implements IDriverFasciTubieri

#Region "Dichiarazioni"
#Region "Enumerati privati"
    ''' <summary>
    ''' Tipi di oggetto
    ''' </summary>
    Enum eTipoOggetto
        etoPiastra = 2
        etoScambiatore = 3
        etoSerie = 4
    End Enum
#End Region

#End Region

#Region "Funzioni Private"
    ''' <summary>
    ''' Salva i dati correlati al fascio tubiero.
    ''' </summary>
    ''' <param name="index_db">indice del database</param>
    ''' <param name="scambiatore">fascio da salvare</param>
    ''' <returns>GUID dell'oggetto se il salvataggio è andato a buon fine
    ''' stringa vuota o nulla in caso di errore</returns>
    ''' <remarks></remarks>
    Private Function SalvaScambiatore_VE(ByVal index_db As Integer, ByVal scambiatore As CFascioTubiero) As String
        Dim database As CDatabaseMDB, sGuid As String, cn As OleDbConnection
        Dim ds As New DataSet, rst As DataRow, dt As DataTable, sSQL As String
        Dim ad As OleDbDataAdapter


        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing
        cn = database.Connessione

        '------------------------------------------------
        'cerco se l'oggetto da salvare esiste già
        '------------------------------------------------
        sSQL = "SELECT * From  Tbl_Exch_Cond_Steam_est " & _
                "WHERE ExchangerUID = '" & Replace(scambiatore.GUID, "'", "''") & "'"


        ad = New OleDbDataAdapter(sSQL, cn)
        ad.Fill(ds, "Tbl_Exch_Cond_Steam_est")
        dt = ds.Tables("Tbl_Exch_Cond_Steam_est")
        If dt.Rows.Count > 0 Then
            rst = dt.Rows(0)
        Else
            rst = dt.NewRow

            'creo una nuova chiave nella tabella
            rst("ExchangerUID") = UtilityDB.CreateGUID
            ' ExchangerID comes from UtilityDB.NewId on the same table and column. It is set
            ' before the row is added, so it is part of the INSERT.
            rst("ExchangerID") = UtilityDB.NewId(database.Connessione, "Tbl_Exch_Cond_Steam_est", "ExchangerID")
            dt.Rows.Add(rst)

        End If

        'ritorno il guid dell'oggetto
        sGuid = CStr(rst.Item("ExchangerUID"))

        '--------------------------------------------------
        'setto i valori di tutti gli attributi
        '--------------------------------------------------
        With scambiatore
            rst.Item("Description") = .Descrizione

            ' All lengths are stored in millimetres, whatever unit the object holds.
            rst.Item("TubesLength") = .LunghezzaTubi.ValD("mm")
            rst.Item("BafflesDistance") = .DistanzaSetti.ValD("mm")
            rst.Item("BafflesCut") = .TaglioSetti
            rst.Item("SealingStripNo") = .NumeroSealingStrip
            rst.Item("BafflesNumber") = .NumeroSetti
            rst.Item("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            rst.Item("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' When Tubo is Nothing, none of the tube columns are written. An existing row keeps
            ' its old tube values and a new row keeps the column defaults.
            If Not .Tubo Is Nothing Then rst.Item("IdTipoTubo") = .Tubo.IdTipologia
            If Not .Tubo Is Nothing Then rst.Item("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
            If Not .Tubo Is Nothing Then rst.Item("TubeUID") = .Tubo.GUID
            If Not .Tubo Is Nothing Then rst.Item("TuboIdThickness") = .Tubo.IdTipoSpessore
            If Not .Tubo Is Nothing Then rst.Item("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
            ' This also needs Tubo.MaterialeTubo to be set whenever Tubo is set.
            If Not .Tubo Is Nothing Then rst.Item("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID

            rst.Item("FattoreGlobale") = .FattoreResa
            rst.Item("SurfaceFactor") = .FattoreSuperficie
            rst.Item("RatioR1TubeSide") = .FattoreResaLatoTubi
            rst.Item("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            rst.Item("RatioR1ShellSide") = .FattoreResaLatoShell
            rst.Item("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' A connection that is Nothing leaves its column unchanged, as for the tube columns.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then rst.Item("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            If Not .ConnessioneUscitaLatoTubi Is Nothing Then rst.Item("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            If Not .ConnessioneIngressoLatoShell Is Nothing Then rst.Item("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            If Not .ConnessioneUscitaLatoShell Is Nothing Then rst.Item("BocchUID4") = .ConnessioneUscitaLatoShell.GUID

            'piastra
            rst.Item("PlateGUID") = .PiastraTubiera.GUID

            rst.Item("IdSerie") = .IdSerie
            rst.Item("SerieGUID") = .SerieGUID
            'ordine
            rst.Item("OrderID") = .OrderID

            rst.Item("FrontEnd_TEMA") = .FrontEndTemaType
            rst.Item("Shell_TEMA") = .ShellTemaType
            rst.Item("RearEnd_TEMA") = .RearEndtemaType
            rst.Item("Baffle_Type") = .BafflesType
            rst.Item("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            rst.Item("Mani_Pos") = .PosizioneAttacchi
            rst.Item("IdModoPiastra") = .ModalitaPiastra
        End With

        '-----------------------------------------------------
        ' Aggiorna il database
        '-----------------------------------------------------
        Dim cm As New OleDbCommandBuilder(ad)
        ' This inserts the new row or updates the existing one in a single call.
        ad.Update(ds, "Tbl_Exch_Cond_Steam_est")

        'restituisco il GUID dell'oggetto
        Return sGuid

    End Function
#End Region

#Region "Implementazione di IDriverFasciTubieri"

    ''' <summary>
    ''' Carica la lista delle tipologie di piastre fisse (Descrizione, Codice piastra, GUID)
    ''' </summary>
    ''' <param name="index_db">Database su cui lavorare</param>
    ''' <param name="NPassaggi">Numero di passaggi per filtrare le piastre</param>
    ''' <returns>lista</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaConfigPiastre(ByVal index_db As Integer, ByVal NPassaggi As Integer) As CUniList Implements IDriverFasciTubieri.CaricaListaConfigPiastre
        Dim ls As New CUniList, rst As OleDbDataReader, database As CDatabaseMDB, Ok As Boolean

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'estrae le tipologie di piastre
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From Tbl_PlateConfig ORDER BY OrderID")
        While rst.Read
            'controllo se la configurazione piastra ha un numero di passaggi compatibile con quelli richiesti
            'dall'utente.
            Ok = True
            ' -1 turns the filter off. Both limits are inclusive: with NPassaggiMin 2 and
            ' NPassaggiMax 4, a value of 4 is kept and 5 is dropped.
            If NPassaggi <> -1 Then
                If NPassaggi < rst("NPassaggiMin") Or NPassaggi > rst("NPassaggiMax") Then
                    Ok = False
                End If
            End If
            ' Items hold the description, the translation id and the enumerated index used as key.
            If Ok Then ls.AddItem(rst("Descrizione"), rst("IdTraduzione"), rst("IndiceEnumerato"), Nothing)
        End While
        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing
        Return ls

    End Function

    ''' <summary>
    ''' Carica la lista delle tipologie di piastre impostate (Descrizione, Codice piastra, GUID)
    ''' </summary>
    ''' <param name="index_db">Database su cui lavorare</param>
    ''' <returns>lista</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaModiPiastre(ByVal index_db As Integer) As CUniList Implements IDriverFasciTubieri.CaricaListaModiPiastre
        Dim ls As New CUniList, rst As OleDbDataReader, database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'estrae le tipologie di piastre
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From Tbl_PlateModes ORDER BY OrderID")
        While rst.Read
            ' IndiceEnumerato serves as both the id and the key of each item.
            ls.AddItem(rst("Descrizione"), rst("IndiceEnumerato"), rst("IndiceEnumerato"), Nothing)
        End While
        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing
        Return ls

    End Function

    ''' <summary>
    ''' Carica la lista delle tipologie di tubi disponibili in base al tipo di scambiatore passato per parametro
    ''' </summary>
    ''' <param name="index_db">Database su cui lavorare</param>
    ''' <returns>lista</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaTipologieTubiDisponibili(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio) As CUniList Implements IDriverFasciTubieri.CaricaListaTipologieTubiDisponibili
        Dim ls As New CUniList, rst As OleDbDataReader, database As CDatabaseMDB
        Dim tipo_fascio As String

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'estrae le tipologie di piastre
        Select Case tipo_scambiatore
            Case fTipoFascio.FF
                tipo_fascio = "FF"
            Case fTipoFascio.EV
                tipo_fascio = "EV"
            Case fTipoFascio.CI
                tipo_fascio = "CI"
            Case fTipoFascio.CE
                tipo_fascio = "CE"
            Case fTipoFascio.EA
                tipo_fascio = "EA"
            Case fTipoFascio.CD
                ' CD reads the CI column, so CD and CI bundles are offered the same tube types.
                tipo_fascio = "CI"
            Case fTipoFascio.VE
                tipo_fascio = "VE"
            Case Else
                ' A type with no column here returns Nothing rather than an empty list.
                Return Nothing
        End Select

        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From Tbl_Tubi_Modalita")
        While rst.Read
            ' Each bundle type has its own boolean column. A tube type is listed only where that
            ' column is True.
            If rst(tipo_fascio) = True Then ls.AddItem(rst("Descrizione"), rst("IdTraduzione"), rst("IndiceEnumerato"), Nothing)
        End While
        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing
        Return ls

    End Function

    ''' <summary>
    ''' Restituisce il GUID della serie dato il tipo di scambiatore e l'id della serie
    ''' </summary>
    ''' <param name="index_db">Database su cui lavorare</param>
    ''' <param name="tipo_scambiatore">tipo di scambiatore</param>
    ''' <param name="id_serie">id della serie</param>
    ''' <returns>GUID della serie, stringa vuota se non trovata</returns>
    ''' <remarks></remarks>
    Public Function GetSerieGUID(ByVal index_db As Integer, ByVal tipo_scambiatore As fTipoFascio, ByVal id_serie As Integer) As String Implements IDriverFasciTubieri.GetSerieGUID
        Dim rst As OleDbDataReader, database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, index_db, "")
        ' Nothing means the database or connection is missing. An empty string means no series
        ' matched.
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'cerca la serie
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From  Tbl_Series WHERE IdTipoScambiatore=" & tipo_scambiatore & " AND IdSerie=" & id_serie)
        If rst.Read Then
            GetSerieGUID = CStr(rst("SerieGUID"))
            rst.Close()
            rst = Nothing
            Return GetSerieGUID
        Else
            rst.Close()
            rst = Nothing
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Carica la lista degli elementi TEMA del tipo richiesto
    ''' </summary>
    ''' <param name="tipo_elemento">tipo di elemento TEMA</param>
    ''' <returns>lista</returns>
    ''' <remarks></remarks>
    Public Function CaricaListaElementiTEMA(ByVal tipo_elemento As Integer) As CUniList Implements IDriverFasciTubieri.CaricaListaElementiTEMA
        Dim ls As CUniList, rst As OleDbDataReader, database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, 0, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'estrae gli elementi
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From  Tbl_TEMA_Designation WHERE ElementType=" & tipo_elemento & " ORDER BY OrderID")
        ls = New CUniList
        While rst.Read
            ' Letter_Type is the key. It is the letter that GetTEMAElement_Filename expects.
            ls.AddItem(rst("Type_Description"), rst("Id_Type_Description"), rst("Letter_Type"), Nothing)
        End While
        'elimina l'oggetto recordset
        rst.Close()
        rst = Nothing
        Return ls

    End Function

    ''' <summary>
    ''' Restituisce il nome del file associato all'elemento TEMA
    ''' </summary>
    ''' <param name="tipo_elemento">tipo di elemento TEMA</param>
    ''' <param name="letter">lettera dell'elemento</param>
    ''' <returns>nome del file, stringa vuota se non trovato</returns>
    ''' <remarks></remarks>
    Public Function GetTEMAElement_Filename(ByVal tipo_elemento As Integer, ByVal letter As String) As String Implements IDriverFasciTubieri.GetTEMAElement_Filename
        Dim rst As OleDbDataReader, database As CDatabaseMDB

        'carica il database e la connessione correspondente
        database = TrovaDB(CategorieDiDatabase.ScambiatoreCalore, 0, "")
        If database Is Nothing Then Return Nothing
        If database.Connessione Is Nothing Then Return Nothing

        'cerca l'elemento
        rst = UtilityDB.OpenDataReader(database.Connessione, "SELECT * From  Tbl_TEMA_Designation WHERE ElementType=" & tipo_elemento & " AND Letter_Type='" & Replace(letter, "'", "''") & "'")
        If rst.Read Then
            ' Only the first row with this element type and letter is used.
            GetTEMAElement_Filename = CStr(rst("Filename"))
            rst.Close()
            rst = Nothing
            Return GetTEMAElement_Filename
        Else
            rst.Close()
            rst = Nothing
            Return ""
        End If

    End Function

#End Region

#Region "Helper Functions"
    Private Sub CaricaMaterialeDefaultTubo(ByVal tubeDefMatGUID As String, ByRef Tubo As CTubo)
        ' Both an empty string and Nothing compare equal to "" in VB, so either one leaves the
        ' current material unchanged.
        If Not tubeDefMatGUID = "" Then
            'carica il materiale del tubo
            Tubo.MaterialeTubo = m_LoaderMateriali.InizializzaMateriale(-1, tubeDefMatGUID)
        End If
    End Sub
#End Region

End Class
