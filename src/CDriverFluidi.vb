' Maintains the fluids database and the fluid data files under the application folder. It checks
' and patches the database schema and rows, unpacks and removes packed fluid and mixture files,
' and reads or updates per-fluid settings. Each database method first asks TrovaDB for the
' Fluidi-category database at an index, and returns 0, -1, Nothing or does nothing when that
' database or its connection is missing. Liquid fluids of the four liquid types live in
' Tbl_NewFluidi_SFluids and Refrigerante_PROP8 fluids in Tbl_NewFluidi_Fluids, so the type-based
' accessors choose the table from the fluid type. gAppPath must be set, by the constructor or
' SetAppPath, before any file-based method runs.
#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports Common.Tipi
Imports System.IO
Imports Common
#End Region

Partial Public Class CDriverFluidi
    Implements IDriverFluidi

    'Per il controllobiblioteche
    Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Fluidi
    ''' <summary>
    ''' FastZip instance rebuilt by DecomprimiFile each time an archive may need unpacking; nothing
    ''' else reads it.
    ''' </summary>
    Private xzip As ICSharpCode.SharpZipLib.Zip.FastZip

#Region "Dichiarazioni DLL"
    ''' <summary>
    ''' Native entry point in TeltavelSNew.DLL. The numeric arguments go by reference, so the
    ''' routine can write results back into them, for example into Ind and IER. The name string goes
    ''' by value, with its length passed separately in the last argument.
    ''' </summary>
    Private Declare Sub CREAICHEMA Lib "TeltavelSNew.DLL" ( _
    ByRef COEFFIPARAM As Double, ByRef PM As Single, ByRef PC As Single, _
    ByRef TC As Single, ByRef TFREZ As Single, _
    ByRef Ind As Long, ByRef IER As Long, _
    ByVal HFLNMEI As String, ByVal length As Long)
    ''' <summary>
    ''' Same signature as CREAICHEMA, bound to a different routine of the same DLL.
    ''' </summary>
    Private Declare Sub CREACUSTOM Lib "TeltavelSNew.DLL" ( _
    ByRef COEFFIPARAM As Double, ByRef PM As Single, ByRef PC As Single, _
    ByRef TC As Single, ByRef TFREZ As Single, _
    ByRef Ind As Long, ByRef IER As Long, _
    ByVal HFLNMEI As String, ByVal length As Long)

#End Region

#Region "Variabili private"

    ''' <summary>
    ''' Base folder for the fluids, mixtures and sfluids paths built below. With the parameterless
    ''' constructor it stays Nothing, and concatenation then treats it as an empty string, so paths
    ''' start with a bare backslash.
    ''' </summary>
    Private gAppPath As String = Nothing

    ''' <summary>
    ''' Fixed array of 50 strings, indices 0 to 49.
    ''' </summary>
    Private m_FluidiInizializzati(49) As String

#End Region

#Region "Costruttori"

    ''' <summary>
    ''' Leaves gAppPath unset and IndexDB at 0; SetAppPath has to be called before DecomprimiFile,
    ''' EliminaFile or ControllaDatabase look for files.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' The index stored here is the one every public query and update method passes to TrovaDB.
    ''' ControllaDatabase instead takes its own index argument.
    ''' </summary>
    Sub New(ByVal Path As String, Optional ByVal bUsaServerDSN As Boolean = False, Optional ByVal index_db As Integer = 0)
        gAppPath = Path
        Me.bUsaServerDSN = bUsaServerDSN
        Me.IndexDB = index_db
    End Sub


    ''' <summary>
    ''' When true, the PROP8 limit queries compare Enabled with 1 instead of the literal True.
    ''' </summary>
    Private bUsaServerDSN As Object = False
    ''' <summary>
    ''' Database index used by the getters and setters; public, so callers may switch databases
    ''' after construction.
    ''' </summary>
    Public IndexDB As Integer = 0
#End Region

#Region "Funzioni su Database"

    ''' <summary>
    ''' Returns False only when no database or connection is found for index_db; otherwise it runs
    ''' every check and returns True. It ensures the GUIDFluido columns exist, adds TipoPercentuali
    ''' and the integer Attivo columns (default -1) when missing, then fixes and inserts rows.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, index_db, "")
        If CDati Is Nothing Then Return False
        If CDati.Connessione Is Nothing Then Return False

        ' Columns are checked before the row steps below because ControllaAggiungiNuovoFluido and
        ' ControllaAggiungiNuovoRefrigerante write GUIDFluido and Attivo into new rows.
        UtilityDB.ControllaGUID(CDati.Connessione, "Tbl_NewFluidi_Fluids", "GUIDFluido")
        UtilityDB.ControllaGUID(CDati.Connessione, "Tbl_NewFluidi_SFluids", "GUIDFluido")

        UtilityDB.ControllaEsistenzaCampo(CDati.Connessione, "Tbl_NewFluidi_SFluids", "TipoPercentuali", True, False)

        UtilityDB.ControllaEsistenzaCampo(CDati.Connessione, "Tbl_NewFluidi_Fluids", "Attivo", "int", True, -1)
        UtilityDB.ControllaEsistenzaCampo(CDati.Connessione, "Tbl_NewFluidi_SFluids", "Attivo", "int", True, -1)

        'NOTA: non aggiungere qua nuovi controlli o modifiche database.
        'implementare sempre il funzionamento del software senza il database.
        ControllaRichPressionePerDerivatirefProp(index_db)

        'Aggiunto per aggiungere nuovi fluidi
        ControllaAggiungiFluidiNuovi(index_db)
        Return True
    End Function

    ''' <summary>
    ''' Each insert is gated on a file existing under gAppPath, so a fluid only gets a database row
    ''' when its data file is installed. R407F is the exception: it is gated on UpdateFluids.ini,
    ''' not on the .MIX file itself. Repeated calls are harmless because each insert first checks
    ''' the Filename.
    ''' </summary>
    Private Sub ControllaAggiungiFluidiNuovi(ByVal index_db As Integer)

        If File.Exists(gAppPath + "\sfluids\SUGAR.FLSM") Then
            ControllaAggiungiNuovoFluido(TipoFluidoConst.LiquidoMiscela_Secondario, "SUGAR.FLSM", False, False, 0, index_db)
        End If

        If File.Exists(gAppPath + "\sfluids\SULPHURIC_ACID.FLSM") Then
            ControllaAggiungiNuovoFluido(TipoFluidoConst.LiquidoMiscela_Secondario, "SULPHURIC_ACID.FLSM", False, False, 0, index_db)
        End If


        'Aggiunto nuovo per R407F
        If File.Exists(gAppPath + "\UpdateFluids.ini") Then
            ControllaAggiungiNuovoRefrigerante("R407F.MIX", True, False, index_db)
        End If

        'Aggiunto nuovo per BEER
        If File.Exists(gAppPath + "\sfluids\BEER_WORT.FLSP") Then
            ControllaAggiungiNuovoFluido(TipoFluidoConst.LiquidoPuro_Secondario, "BEER_WORT.FLSP", False, False, 0, index_db)
        End If

        'Aggiunto Oil ISO VG 46 - NEW
        If File.Exists(gAppPath + "\sfluids\OIL ISO VG46 - NEW.FLSP") Then
            ' The two oil fluids are the only ones here added with Fast set to true; all are
            ' secondary types with RequiredPressure false and TipoStruttura 0.
            ControllaAggiungiNuovoFluido(TipoFluidoConst.LiquidoPuro_Secondario, "OIL ISO VG46 - NEW.FLSP", False, True, 0, index_db)
        End If

        'Aggiunto Oil ISO VG 22
        If File.Exists(gAppPath + "\sfluids\OIL ISO VG22.FLSP") Then
            ControllaAggiungiNuovoFluido(TipoFluidoConst.LiquidoPuro_Secondario, "OIL ISO VG22.FLSP", False, True, 0, index_db)
        End If

    End Sub

    ''' <summary>
    ''' Inserts one row into Tbl_NewFluidi_SFluids only if no row has the same Filename, so a second
    ''' call with the same name changes nothing. The adapter's SELECT also serves as the template
    ''' for the OleDbCommandBuilder, which must be created before Update so that the adapter has an
    ''' INSERT command for the new row.
    ''' </summary>
    Private Sub ControllaAggiungiNuovoFluido(ByVal idtipofluido As CDriverFluidi.TipoFluidoConst, ByVal fluid_filename As String, ByVal bReqPressure As Boolean, ByVal bFast As Boolean, ByVal mTipoStruttura As Integer, ByVal index_db As Integer)

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, index_db, "")
        If CDati Is Nothing Then Exit Sub
        If CDati.Connessione Is Nothing Then Exit Sub

        Dim ds As New DataSet()
        Dim da As New OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_SFluids WHERE [Filename] = '" & fluid_filename & "';", CDati.Connessione)
        da.Fill(ds, "Tbl_NewFluidi_SFluids")
        With ds.Tables("Tbl_NewFluidi_SFluids")
            If .Rows.Count <= 0 Then
                Dim r As DataRow = .NewRow()
                r("GUIDFluido") = UtilityDB.CreateGUID()
                r("Tipologia") = idtipofluido
                ' ID and OrderID both come from UtilityDB.NewId on their own column, so the row's
                ' order key is allocated independently of its ID.
                r("ID") = UtilityDB.NewId(CDati.Connessione, "Tbl_NewFluidi_SFluids", "ID")
                .Rows.Add(r)


                ' The row is already in the table, but its RowState stays Added, so the values set
                ' after Rows.Add are still written by the single Update call below.
                r("DescriptionID") = -1
                r("FileName") = fluid_filename
                r("OrderID") = UtilityDB.NewId(CDati.Connessione, "Tbl_NewFluidi_SFluids", "OrderID")
                r("Fast") = bFast
                r("RequiredPressure") = bReqPressure
                r("TipoStruttura") = mTipoStruttura
                r("Attivo") = -1
                Dim cmdBuilder As New OleDbCommandBuilder(da)
                da.Update(ds, "Tbl_NewFluidi_SFluids")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Refrigerant counterpart of ControllaAggiungiNuovoFluido on Tbl_NewFluidi_Fluids. It inserts
    ''' only when the Filename is absent and fills fixed defaults. The MaxTemp and MaxPress written
    ''' here are what Get_TempMax_PROP8 and Get_PressMax_PROP8 later return: for the R407F.MIX row
    ''' added by ControllaAggiungiFluidiNuovi they give 500 and 35000, while Enabled is -1.
    ''' </summary>
    Private Sub ControllaAggiungiNuovoRefrigerante(ByVal fluid_filename As String, ByVal bReqPressure As Boolean, ByVal bFast As Boolean, ByVal index_db As Integer)

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, index_db, "")
        If CDati Is Nothing Then Exit Sub
        If CDati.Connessione Is Nothing Then Exit Sub

        Dim ds As New DataSet()
        Dim da As New OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_Fluids WHERE [Filename] = '" & fluid_filename & "';", CDati.Connessione)

        da.Fill(ds, "Tbl_NewFluidi_Fluids")
        With ds.Tables("Tbl_NewFluidi_Fluids")

            If .Rows.Count <= 0 Then

                Dim r As DataRow = .NewRow()
                r("GUIDFluido") = UtilityDB.CreateGUID()
                r("ID") = UtilityDB.NewId(CDati.Connessione, "Tbl_NewFluidi_Fluids", "ID")
                .Rows.Add(r)

                r("DescriptionID") = -1
                r("FileName") = fluid_filename
                ' The match is a case-sensitive substring test. "R407F.MIX" gives Mix = -1, while
                ' a name such as "r407f.mix" would get 0.
                If fluid_filename.Contains(".MIX") Then
                    r("Mix") = -1
                Else
                    r("Mix") = 0
                End If

                r("RichiediFase") = -1
                r("Teltavel") = -1
                ' One flag sets both the liquid-phase and gas-phase pressure requirements.
                r("RichiediPressione_FL") = bReqPressure
                r("RichiediPressione_FG") = bReqPressure
                r("PortataSpecifica_Min") = 100
                r("PortataSpecifica_Max") = 400
                r("PortataSpecifica_Ok") = 200

                r("OrderID") = UtilityDB.NewId(CDati.Connessione, "Tbl_NewFluidi_Fluids", "OrderID")
                r("Fast") = bFast
                r("Rimiscelabile") = -1
                r("MaxTemp") = 500
                r("MaxPress") = 35000
                r("Enabled") = -1
                r("Attivo") = -1

                Dim cmdBuilder As New System.Data.OleDb.OleDbCommandBuilder(da)
                da.Update(ds, "Tbl_NewFluidi_Fluids")

            End If

        End With

    End Sub

    ''' <summary>
    ''' Fixes existing rows instead of inserting. It loads every TipoStruttura 3 row from
    ''' Tbl_NewFluidi_SFluids, edits them in memory, and writes them back with one Update.
    ''' </summary>
    Private Sub ControllaRichPressionePerDerivatirefProp(ByVal index_db As Integer)

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, index_db, "")
        If CDati Is Nothing Then Return
        If CDati.Connessione Is Nothing Then Return

        Dim ds As New DataSet()
        Dim da As New OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_SFluids WHERE [TipoStruttura] = 3;", CDati.Connessione)
        da.Fill(ds, "Tbl_NewFluidi_SFluids")
        With ds.Tables("Tbl_NewFluidi_SFluids")
            If .Rows.Count > 0 Then
                Dim r As DataRow
                For i As Integer = 0 To .Rows.Count - 1
                    r = .Rows(i)
                    ' Access stores a true Yes/No value as -1, so this forces RequiredPressure on
                    ' for every structure-3 fluid that comes from Teltavel and does not already
                    ' require pressure. Rows that already hold -1 are left alone.
                    If r("RequiredPressure") = 0 AndAlso r("Teltavel") = True Then
                        r("RequiredPressure") = -1
                    End If
                Next
            End If
            ' Update sends commands only for rows whose values changed. A run with nothing to fix,
            ' or with no structure-3 rows, therefore writes nothing.
            Dim cmdBuilder As New System.Data.OleDb.OleDbCommandBuilder(da)
            da.Update(ds, "Tbl_NewFluidi_SFluids")
        End With

    End Sub


#End Region


#Region "Funzioni per Decompattare Fluidi MDB"
    Public Sub SetAppPath(ByVal Path As String) Implements IDriverFluidi.SetAppPath
        gAppPath = Path
    End Sub

    ''' <summary>
    ''' Each archive is unpacked only when its marker file is missing: R22.FLD for fluids and
    ''' R407C.MIX for mixtures. With the marker present, nothing is extracted, even if other files
    ''' are missing. If the marker is missing and the zip is also absent, the target folder is still
    ''' created but left empty.
    ''' </summary>
    Public Sub DecomprimiFile() Implements IDriverFluidi.DecomprimiFile

        If Not File.Exists(gAppPath + "\fluids\R22.FLD") Then

            xzip = New ICSharpCode.SharpZipLib.Zip.FastZip

            If Not System.IO.Directory.Exists(gAppPath + "\fluids") Then
                ' Create the directory if it does not exist. 
                System.IO.Directory.CreateDirectory(gAppPath + "\fluids")
            End If

            If File.Exists(gAppPath + "\fluids.zip") Then
                ' The third argument is FastZip's file filter; ".FLD" and ".MIX" pick the files to
                ' extract from each archive.
                xzip.ExtractZip(gAppPath + "\fluids.zip", gAppPath + "\fluids\", ".FLD")
            End If
        End If

        If Not File.Exists(gAppPath + "\mixtures\R407C.MIX") Then

            xzip = New ICSharpCode.SharpZipLib.Zip.FastZip

            If Not System.IO.Directory.Exists(gAppPath + "\mixtures") Then
                ' Create the directory if it does not exist. 
                System.IO.Directory.CreateDirectory(gAppPath + "\mixtures")
            End If

            If File.Exists(gAppPath + "\mixtures.zip") Then
                xzip.ExtractZip(gAppPath + "\mixtures.zip", gAppPath + "\mixtures\", ".MIX")
            End If
        End If


    End Sub

    ''' <summary>
    ''' Reverses DecomprimiFile. It deletes from the fluids and mixtures folders every file whose
    ''' bare name is also an entry in the matching zip, so the files stay recoverable from the
    ''' archive. Files with no entry in the zip are kept. Each folder is processed only when its zip
    ''' exists.
    ''' </summary>
    Public Sub EliminaFile() Implements IDriverFluidi.EliminaFile

        Dim files() As String
        Dim x As Integer
        Dim stmp As String
        Dim zfile As ZipFile

        ' Fluidi
        If File.Exists(gAppPath + "\fluids.zip") Then

            zfile = New ZipFile(gAppPath + "\fluids.zip")
            files = System.IO.Directory.GetFiles(gAppPath + "\fluids")
            For x = 0 To files.Length - 1
                stmp = Path.GetFileName(files(x))
                ' InStr returns 0 when the text is absent, so a file is considered for deletion
                ' only when its name contains neither ".BNC" nor ".FCHE".
                If InStr(stmp, ".BNC") = 0 And InStr(stmp, ".FCHE") = 0 Then
                    ' i file .BNC sono sempre presenti
                    ' i file .FCHE sono presenti nella cartella "BACKGROUND IMAGES"
                    ' i file .FCHE inizialmente non necessitavano di essere compressi per il download dall'utente. poichè si possono modificare dall'utente. e quindi l'utente puo aggiungerli e toglierli a proprio piacimento.
                    If Not zfile.GetEntry(stmp) Is Nothing Then
                        ' elimina il file compattato dal suo posto originario.
                        ' i file non compattati rimangono nell'originario posto e vengono overwrittati dai nuovi file.
                        System.IO.File.Delete(files(x))
                    End If
                End If
            Next

        End If

        ' Miscele
        If File.Exists(gAppPath + "\mixtures.zip") Then

            zfile = New ZipFile(gAppPath + "\mixtures.zip")
            files = System.IO.Directory.GetFiles(gAppPath + "\mixtures")
            For x = 0 To files.Length - 1
                stmp = Path.GetFileName(files(x))
                ' The mixtures folder has no exclusions: any file present in mixtures.zip is
                ' deleted.
                If Not zfile.GetEntry(stmp) Is Nothing Then
                    System.IO.File.Delete(files(x))
                End If
            Next

        End If

    End Sub
#End Region

#Region "Funzioni per fluidi PROP8"
    ''' <summary>
    ''' Looks up the enabled row for Filename in Tbl_NewFluidi_Fluids and returns its MaxTemp. The
    ''' value passes through an Integer, so a fractional stored value is rounded before it is
    ''' widened to Double. Single quotes in Filename are doubled so that the name stays inside its
    ''' SQL literal.
    ''' </summary>
    Public Function Get_TempMax_PROP8(ByVal Filename As String) As Double Implements IDriverFluidi.Get_TempMax_PROP8

        Dim vTempMax As Integer

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return 0
        End If
        If CDati.Connessione Is Nothing Then
            Return 0
        End If

        Dim Sql As String
        Dim rDati As OleDbDataReader
        If Me.bUsaServerDSN Then
            ' On a server DSN the Enabled flag is compared with 1. Otherwise, concatenating the
            ' Boolean puts the literal True into the SQL text, which Access understands.
            Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Filename='" + Replace(Filename, "'", "''") + "' AND Enabled = " & 1
        Else
            Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Filename='" + Replace(Filename, "'", "''") + "' AND Enabled = " & True
        End If

        rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
        ' There are three outcomes. No database gives 0. No enabled row for this filename gives
        ' 100000, the Teltavel ceiling. Otherwise the stored MaxTemp is returned.
        If rDati.Read Then
            vTempMax = rDati("MaxTemp")
        Else
            ' Temperatura Massima utilizzabile in Teltavel = 1000°C
            vTempMax = 100000
        End If
        rDati.Close()
        rDati = Nothing
        Return vTempMax

    End Function

    ''' <summary>
    ''' Mirror of Get_TempMax_PROP8 for MaxPress: it returns 0 without a database, 100000 when no
    ''' enabled row matches, and otherwise the stored value rounded through an Integer.
    ''' </summary>
    Public Function Get_PressMax_PROP8(ByVal Filename As String) As Double Implements IDriverFluidi.Get_PressMax_PROP8

        Dim vPressMax As Integer

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return 0
        End If

        If CDati.Connessione Is Nothing Then
            Return 0
        End If

        Dim Sql As String
        Dim rDati As OleDbDataReader
        If Me.bUsaServerDSN Then
            Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Filename='" + Replace(Filename, "'", "''") + "' AND Enabled = " & 1
        Else
            Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Filename='" + Replace(Filename, "'", "''") + "' AND Enabled = " & True
        End If

        rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
        If rDati.Read Then
            vPressMax = rDati("MaxPress")
        Else
            'Pressione Massima = 1000 bar * 100 (bar in Teltavel) = 100000
            vPressMax = 100000
        End If
        rDati.Close()
        rDati = Nothing

        Return vPressMax

    End Function
#End Region

#Region "Funzioni comuni ai vari Fluidi"

    ''' <summary>
    ''' Returns the whole Tbl_NewFluidi_SFluids table, or only its custom rows, as a filled
    ''' DataTable. It returns Nothing when no database is available.
    ''' </summary>
    Public Function TabellaFluidi(SoloCustom As Boolean) As DataTable Implements IDriverFluidi.TabellaFluidi

        Dim Sql As String

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return Nothing
        End If
        If CDati.Connessione Is Nothing Then
            Return Nothing
        End If

        If SoloCustom Then

            ' Teltavel = 0 selects only fluids that did not come from Teltavel.
            Sql = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Teltavel=0"

        Else

            Sql = "SELECT * From  Tbl_NewFluidi_SFluids"

        End If

        Return UtilityDB.GetFilledTable(Sql, CDati.Connessione)

    End Function

    ''' <summary>
    ''' Returns the ID of the fluid with this Filename. For liquid types the search is limited to
    ''' rows of the same Tipologia in Tbl_NewFluidi_SFluids; for Refrigerante_PROP8 it searches
    ''' Tbl_NewFluidi_Fluids by name alone. It returns 0 with no database and -1 when no row
    ''' matches. Any other type also returns 0, because no query runs and vId keeps its default.
    ''' </summary>
    Public Function GetIdFluido(Tipo_Fluido As Common.Tipi.TipoFluidoConst, Filename As String) As Long Implements IDriverFluidi.GetIdFluido

        Dim Sql As String
        Dim vId As Integer
        Dim rDati As OleDbDataReader

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return 0
        End If
        If CDati.Connessione Is Nothing Then
            Return 0
        End If

        Select Case Tipo_Fluido
            Case TipoFluidoConst.LiquidoPuro_Primario, TipoFluidoConst.LiquidoPuro_Secondario, TipoFluidoConst.LiquidoMiscela_Primario, TipoFluidoConst.LiquidoMiscela_Secondario
                ' Tipo_Fluido is written into the SQL as its numeric enum value, matching the
                ' Tipologia stored by ControllaAggiungiNuovoFluido.
                Sql = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & Tipo_Fluido & " AND Filename='" + Replace(Filename, "'", "''") + "'"
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    vId = rDati("ID")
                Else
                    vId = -1
                End If
                rDati.Close()

            Case TipoFluidoConst.Refrigerante_PROP8
                Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Filename='" + Replace(Filename, "'", "''") + "'"
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    vId = rDati("ID")
                Else
                    vId = -1
                End If
                rDati.Close()

        End Select

        rDati = Nothing
        Return vId

    End Function

    ''' <summary>
    ''' Looks up the fluid by its ID, and for liquids also by Tipologia, and returns the row's
    ''' DescriptionID. Rows inserted by this class hold -1 there. Like GetIdFluido, it gives 0
    ''' without a database or for an unhandled type, and -1 when no row matches.
    ''' </summary>
    Public Function GetIdLingua(Tipo_Fluido As Common.Tipi.TipoFluidoConst, IndiceFluido As Integer) As Long Implements IDriverFluidi.GetIdLingua

        Dim Sql As String
        Dim vId As Integer
        Dim rDati As OleDbDataReader

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return 0
        End If
        If CDati.Connessione Is Nothing Then
            Return 0
        End If

        Select Case Tipo_Fluido
            Case CDriverFluidi.TipoFluidoConst.LiquidoPuro_Primario, TipoFluidoConst.LiquidoPuro_Secondario, TipoFluidoConst.LiquidoMiscela_Primario, TipoFluidoConst.LiquidoMiscela_Secondario
                Sql = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & Tipo_Fluido & " AND ID=" & IndiceFluido
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    vId = rDati("DescriptionID")
                Else
                    vId = -1
                End If
                rDati.Close()


            Case CDriverFluidi.TipoFluidoConst.Refrigerante_PROP8
                Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" & IndiceFluido
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    vId = rDati("DescriptionID")
                Else
                    vId = -1
                End If
                rDati.Close()


        End Select

        rDati = Nothing
        Return vId

    End Function

    ''' <summary>
    ''' Sets the Attivo column to -1 or 0 with a direct UPDATE, not through an adapter. Unhandled
    ''' fluid types leave sCommand empty, so nothing runs. An ID that matches no row is also
    ''' silently ignored by the UPDATE.
    ''' </summary>
    Public Sub SettaAttivaFluido(vTipoFluido As CDriverFluidi.TipoFluidoConst, idFluido As Integer, Attivo As Boolean)

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Exit Sub
        End If
        If CDati.Connessione Is Nothing Then
            Exit Sub
        End If

        Dim sCommand As String = ""

        Select Case vTipoFluido
            Case CDriverFluidi.TipoFluidoConst.LiquidoPuro_Primario, CDriverFluidi.TipoFluidoConst.LiquidoPuro_Secondario, CDriverFluidi.TipoFluidoConst.LiquidoMiscela_Primario, CDriverFluidi.TipoFluidoConst.LiquidoMiscela_Secondario
                ' IIf returns the Integer -1 or 0, which concatenation turns into the text "-1" or
                ' "0". This matches the -1 default used for Attivo in ControllaDatabase.
                sCommand = "UPDATE Tbl_NewFluidi_SFluids SET Attivo=" & IIf(Attivo, -1, 0) & " WHERE Tipologia=" & vTipoFluido & " AND ID=" & idFluido


            Case CDriverFluidi.TipoFluidoConst.Refrigerante_PROP8
                sCommand = "UPDATE Tbl_NewFluidi_Fluids SET Attivo=" & IIf(Attivo, -1, 0) & " WHERE ID=" & idFluido

        End Select

        If Not sCommand = "" Then

            Dim cmd As New OleDbCommand(sCommand, CDati.Connessione)
            cmd.ExecuteNonQuery()

        End If

    End Sub

    ''' <summary>
    ''' Stores LivelloAttivazioneMinimo for one fluid, using the same table choice as
    ''' SettaAttivaFluido. For an unhandled type sCommand is never assigned. A string that was never
    ''' assigned compares equal to "" in Visual Basic, so no command runs.
    ''' </summary>
    Public Sub SalvaLivelloAttivazioneFLuido(vTipoFluido As Common.Tipi.TipoFluidoConst, idFluido As Integer, LivelloAttivazione As Integer) Implements IDriverFluidi.SalvaLivelloAttivazioneFLuido
        Dim sCommand As String
        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Exit Sub
        End If
        If CDati.Connessione Is Nothing Then
            Exit Sub
        End If

        Select Case vTipoFluido
            Case TipoFluidoConst.LiquidoPuro_Primario, TipoFluidoConst.LiquidoPuro_Secondario, TipoFluidoConst.LiquidoMiscela_Primario, TipoFluidoConst.LiquidoMiscela_Secondario
                sCommand = "UPDATE Tbl_NewFluidi_SFluids SET LivelloAttivazioneMinimo=" & LivelloAttivazione & " WHERE Tipologia=" + CStr(vTipoFluido) + " AND ID=" & idFluido


            Case TipoFluidoConst.Refrigerante_PROP8
                sCommand = "UPDATE Tbl_NewFluidi_Fluids SET LivelloAttivazioneMinimo=" & LivelloAttivazione & " WHERE ID=" & idFluido

        End Select

        If sCommand <> "" Then
            Dim cmd As New OleDbCommand(sCommand, CDati.Connessione)
            cmd.ExecuteNonQuery()
        End If

    End Sub

    ''' <summary>
    ''' Reads LivelloAttivazioneMinimo back. An empty or null column gives 5; a missing row, a
    ''' missing database or an unhandled type gives 0. Prefixing "" turns a DBNull into an empty
    ''' string, so the test catches null columns before the Integer conversion.
    ''' </summary>
    Public Function GetLivelloAttivazioneFluido(vTipoFluido As Common.Tipi.TipoFluidoConst, idFluido As Integer) As Integer Implements IDriverFluidi.GetLivelloAttivazioneFluido
        Dim Sql As String
        Dim nResult As Integer
        Dim rDati As OleDbDataReader

        Dim CDati As CDatabaseMDB = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")
        If CDati Is Nothing Then
            Return 0
        End If
        If CDati.Connessione Is Nothing Then
            Return 0
        End If

        Select Case vTipoFluido
            Case TipoFluidoConst.LiquidoPuro_Primario, TipoFluidoConst.LiquidoPuro_Secondario, TipoFluidoConst.LiquidoMiscela_Primario, TipoFluidoConst.LiquidoMiscela_Secondario
                Sql = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" + CStr(vTipoFluido) + " AND ID=" & idFluido
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    If "" & rDati("LivelloAttivazioneMinimo") <> "" Then
                        nResult = rDati("LivelloAttivazioneMinimo")
                    Else
                        nResult = 5
                    End If
                End If
                rDati.Close()

            Case TipoFluidoConst.Refrigerante_PROP8
                Sql = "SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" + CStr(idFluido)
                rDati = UtilityDB.OpenDataReader(CDati.Connessione, Sql)
                If rDati.Read Then
                    If "" & rDati("LivelloAttivazioneMinimo") <> "" Then
                        nResult = rDati("LivelloAttivazioneMinimo")
                    Else
                        nResult = 5
                    End If
                End If
                rDati.Close()
        End Select

        ' For an unhandled type rDati was never opened, so only the reference is cleared here and
        ' there is nothing to close.
        rDati = Nothing
        Return nResult

    End Function
#End Region
End Class
