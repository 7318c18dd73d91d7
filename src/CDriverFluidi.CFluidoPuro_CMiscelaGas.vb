' Saves and deletes pure-fluid and gas-mixture records, each as a row in Tbl_NewFluidi_SFluids
' plus its files under the fluids folder picked by IndexDB. Every method first resolves the
' database with TrovaDB(c_CategoriaDB, IndexDB) and gives up with False when it or its connection
' is missing. Rows are found by FileName; a missing row is created with ID and OrderID set to
' MAX(ID)+1 and written back through an OleDbCommandBuilder. A pure fluid's file starts as a copy
' of a template from Support, is filled by native routines or by placeholder substitution, and is
' then copied back into Support. Both classes rewrite m_NomeFile in place, so later calls on the
' same object see the normalised name.
Imports Common
Imports System.Data.OleDb
Imports Utility

Partial Public Class CDriverFluidi
    Implements common.IDriverFluidi

    Partial Public Class CFluidoPuro
        Implements common.IDriverFluidi.IFluido


        Public Function Salva() As Boolean Implements common.IDriverFluidi.IFluido.Salva
            ' Returns False, or exits with the Boolean default of False, on every failure path;
            ' True only after the row has been written.
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, IndexDB, "")
            Dim ds As New DataSet
            Dim dt As DataTable
            Dim dr As DataRow
            Dim sTabella As String
            Dim MaxID As Integer
            Dim Status As Integer
            Dim PathNeutro As String
            Dim PathFluido As String


            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False


            ' Picks the template by structure type. Classica and ConDescrizioneFissa always start
            ' from NEUTRO.FLSP, even for gases, while DerivatoProp8 uses NEUTRO_P8 with the
            ' extension of the fluid kind. Any other type returns Nothing, which a Boolean
            ' function turns into False, before any file is touched.
            If m_TipoDati = common.TipoStruttura.Classica _
                Or m_TipoDati = common.TipoStruttura.ConDescrizioneFissa Then
                PathNeutro = GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\NEUTRO.FLSP"


            ElseIf m_TipoDati = common.TipoStruttura.DerivatoProp8 Then
                If m_TipoFluidoPuro = common.TipoFluidoConst.LiquidoPuro Then
                    PathNeutro = GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\NEUTRO_P8.FLSP"
                ElseIf m_TipoFluidoPuro = common.TipoFluidoConst.GasPuro Then
                    PathNeutro = GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\NEUTRO_P8.FGSP"
                End If


            Else
                Return Nothing
            End If

            '**** copio il file neutro	
            If InStr(1, m_NomeFile, ".") > 0 Then
                m_NomeFile = Mid(m_NomeFile, 1, InStrRev(m_NomeFile, ".") - 1)
            End If

            If m_TipoFluidoPuro = common.TipoFluidoConst.LiquidoPuro Then
                m_NomeFile = m_NomeFile & ".FLSP"
            ElseIf m_TipoFluidoPuro = common.TipoFluidoConst.GasPuro Then
                m_NomeFile = m_NomeFile & ".FGSP"
            End If

            ' With a UNC path, the "\\" to "\" replace would also collapse the leading "\\", so
            ' one "\" is added back. For example, "\\host\share\\Support\NEUTRO.FLSP" becomes
            ' "\host\share\Support\NEUTRO.FLSP", then "\\host\share\Support\NEUTRO.FLSP". Local
            ' paths are instead made absolute with GetFullPath.
            If PathNeutro.Chars(0) = "\"c And PathNeutro.Chars(1) = "\"c Then
                PathNeutro = "\" & Replace(PathNeutro, "\\", "\")
                PathFluido = "\" & Replace(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile, "\\", "\")
            Else
                '**** sostituisco backslash doppi se esistenti con uno solo...
                PathNeutro = IO.Path.GetFullPath(Replace(PathNeutro, "\\", "\"))
                PathFluido = IO.Path.GetFullPath(Replace(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile, "\\", "\"))
            End If

            '****cancello il vecchio se esiste.
            If FileExists(PathFluido) Then
                Kill(PathFluido)
            End If
            FileCopy(PathNeutro, PathFluido)

            '*** non clono ID ma prendo max correlato alla copia
            Dim readerMaxID As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT MAX(ID) AS M From Tbl_NewFluidi_SFluids")
            readerMaxID.Read()
            If "" & readerMaxID("M") = "" Then
                MaxID = 0
            Else
                MaxID = readerMaxID("M")
            End If
            readerMaxID.Close()
            MaxID = MaxID + 1


            ' The native routines take the path string together with its length in characters.
            Dim l As Integer = Len(PathFluido)
            ' Each case writes the file first and the database row second. Any other structure
            ' type falls out of the Select and returns False, with the template copy already in
            ' SFluids.
            Select Case m_TipoDati
                '****file sfluids
                Case common.TipoStruttura.Classica
                    ' The native routine receives the first element of the array, so the data must
                    ' be in the transposed layout at this point. The transposition goes into a copy,
                    ' so the field keeps its layout.
                    Dim Tabella(,) As Double = TrasponiMatrice(m_Punti)
                    ' A file name longer than 28 characters ends the save with False and writes no
                    ' row. The template copied to SFluids above stays in place.
                    If Len(GetFileName(PathFluido)) > 28 Then
                        Exit Function
                    End If
                    If m_TipoFluidoPuro = common.TipoFluidoConst.LiquidoPuro Then
                        ' Only liquid and gas are handled. The routine reports its outcome in
                        ' Status, and m_PM is passed only in this point-table layout.
                        CREAFLUIDOPUROT(Tabella(0, 0), m_PM, m_Tmin, m_Tmax, m_Tfreeze, IND(0), Status, PathFluido, l)
                    End If
                    If m_TipoFluidoPuro = common.TipoFluidoConst.GasPuro Then
                        CREAGASPUROT(Tabella(0, 0), m_PM, m_Tmin, m_Tmax, m_Tfreeze, IND(0), Status, PathFluido, l)
                    End If
                    ' Any nonzero Status counts as failure: the function exits with False and
                    ' neither copies to Support nor writes a row.
                    If Status Then
                        Exit Function
                    End If
                    ' The copy into Support happens only after the native routine has filled the
                    ' file. The replace ignores case, so "\SFluids\" matches "\sfluids\"; the separators that
                    ' GetFullPath gives on Linux are turned back into "\" first.
                    FileCopy(PathFluido, Replace(Replace(PathFluido, "/", "\"), "\sfluids\", "\support\", , , CompareMethod.Text))
                    ' Runs after the copy to Support, so the file name is patched into the SFluids
                    ' file only.
                    CompilaFileTabellaPunti(PathFluido)
                    ' OleDb parameters are positional, so the "FileName" name is only a label.
                    ' If() passes an empty string in place of a Nothing name.
                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    ' An existing row with this FileName is updated in place and keeps its ID,
                    ' GUID and OrderID; m_IdFluido then keeps whatever value it had. Only a new
                    ' row takes MaxID as both ID and OrderID.
                    If dt.Rows.Count > 0 Then
                        dr = dt.Rows(0)
                    Else
                        dr = dt.NewRow
                        dr("GUIDFluido") = UtilityDB.CreateGUID()
                        m_IdFluido = MaxID
                        dr("ID") = m_IdFluido
                        dr("OrderID") = MaxID
                        dr("FileName") = m_NomeFile
                        dr("Attivo") = True
                        ' Description and SoloExpert are optional columns, filled only when the
                        ' loaded schema has them.
                        If dt.Columns.Contains("Description") Then
                            dr("Description") = m_Descrizione
                        End If
                        If dt.Columns.Contains("SoloExpert") Then
                            dr("SoloExpert") = True
                        End If
                        dt.Rows.Add(dr)
                    End If
                    ' These fields are overwritten on every save, for new and existing rows alike.
                    dr("TipoStruttura") = common.TipoStruttura.Classica
                    dr("Fast") = m_FluidoFast
                    dr("Tipologia") = m_TipoFluidoPuro
                    dr("DescriptionID") = m_IdDescrizione
                    dr("RequiredPressure") = m_PressioneRichiesta
                    ' The minimum activation level is set to 5 only when the helper reports that
                    ' this column exists in the table.
                    If UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_NewFluidi_SFluids", "LivelloAttivazioneMinimo", True, False) Then
                        dr("LivelloAttivazioneMinimo") = 5
                    End If
                    ' The builder creates the INSERT, UPDATE and DELETE commands for the adapter
                    ' from its SELECT, so it must exist before Update is called. Keeping it in a
                    ' local variable is enough.
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)
                    Return True

                Case common.TipoStruttura.ConDescrizioneFissa
                    ' Same flow as Classica, but fed by the polynomial coefficients in
                    ' m_CoeffiPolt rather than the point table. No molar mass is passed, and the
                    ' file header is not patched afterwards.
                    Dim Coefficienti(,) As Double = TrasponiMatrice(m_CoeffiPolt)
                    If Len(GetFileName(PathFluido)) > 28 Then
                        Exit Function
                    End If
                    If m_TipoFluidoPuro = common.TipoFluidoConst.LiquidoPuro Then
                        CREAFLUIDOPURO(Coefficienti(0, 0), m_Tmin, m_Tmax, m_Tfreeze, IND(0), Status, PathFluido, l)
                    End If
                    If m_TipoFluidoPuro = common.TipoFluidoConst.GasPuro Then
                        CREAGASPURO(Coefficienti(0, 0), m_Tmin, m_Tmax, m_Tfreeze, IND(0), Status, PathFluido, l)
                    End If
                    If Status Then
                        Exit Function
                    End If
                    FileCopy(PathFluido, Replace(Replace(PathFluido, "/", "\"), "\sfluids\", "\support\", , , CompareMethod.Text))
                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    If dt.Rows.Count > 0 Then
                        dr = dt.Rows(0)
                    Else
                        dr = dt.NewRow
                        dr("GUIDFluido") = UtilityDB.CreateGUID()
                        m_IdFluido = MaxID
                        dr("ID") = m_IdFluido
                        dr("OrderID") = MaxID
                        dr("FileName") = m_NomeFile
                        dr("Attivo") = True
                        If dt.Columns.Contains("Description") Then
                            dr("Description") = m_Descrizione
                        End If
                        If dt.Columns.Contains("SoloExpert") Then
                            dr("SoloExpert") = True
                        End If
                        m_IdFluido = MaxID
                        dt.Rows.Add(dr)
                    End If

                    dr("TipoStruttura") = common.TipoStruttura.ConDescrizioneFissa
                    dr("Fast") = m_FluidoFast
                    dr("Tipologia") = m_TipoFluidoPuro
                    dr("DescriptionID") = m_IdDescrizione
                    dr("RequiredPressure") = m_PressioneRichiesta
                    If UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_NewFluidi_SFluids", "LivelloAttivazioneMinimo", True, False) Then
                        dr("LivelloAttivazioneMinimo") = 5
                    End If
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)
                    Return True


                    '****file prop8

                Case common.TipoStruttura.DerivatoProp8
                    ' The Prop8 case runs no native routine and makes no Support copy; the SFluids
                    ' file is only the template with its placeholders filled. A Prop8 file name
                    ' longer than 50 characters ends the save with False, with no row written.
                    If Len(m_NomefileProp8) > 50 Then
                        Exit Function
                    End If

                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    If dt.Rows.Count > 0 Then
                        dr = dt.Rows(0)
                    Else
                        ' New Prop8 rows, unlike the other two layouts, get no Description or
                        ' SoloExpert value.
                        dr = dt.NewRow
                        dr("GUIDFluido") = UtilityDB.CreateGUID()
                        m_IdFluido = MaxID
                        dr("ID") = m_IdFluido
                        dr("OrderID") = MaxID
                        dr("FileName") = m_NomeFile
                        dr("Attivo") = True
                        dt.Rows.Add(dr)
                    End If
                    ' After the row lookup, so that $2$ receives the ID of a new row.
                    CompilaFilePuntatoreRefProp8(PathFluido)
                    dr("TipoStruttura") = common.TipoStruttura.DerivatoProp8
                    dr("Fast") = m_FluidoFast
                    dr("Tipologia") = m_TipoFluidoPuro
                    dr("DescriptionID") = m_IdDescrizione
                    dr("RequiredPressure") = m_PressioneRichiesta
                    If UtilityDB.ControllaEsistenzaCampo(DB.Connessione, "Tbl_NewFluidi_SFluids", "LivelloAttivazioneMinimo", True, False) Then
                        dr("LivelloAttivazioneMinimo") = 5
                    End If
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)
                    Return True
                Case Else
            End Select

        End Function

        ''' <summary>
        ''' Writes the file's own name into the line that holds the first "}". The text from just
        ''' after "}" up to the next CRLF is overwritten with " (name)" and padded with spaces. The
        ''' Mid statement keeps the string length unchanged, so the rest of the file keeps its
        ''' offsets. For example, a 20-character gap and "ABC.FLSP" give " (ABC.FLSP)", which is 11
        ''' characters, plus 9 spaces.
        ''' </summary>
        Private Sub CompilaFileTabellaPunti(ByVal FileDestination As String)
            Dim MyStr As String
            Dim IndiceA As Integer
            Dim IndiceB As Integer
            Dim MaxLen As Integer
            Dim RigaBase As String

            MyStr = ReadTextFileContents(FileDestination)
            IndiceA = InStr(1, MyStr, "}")
            IndiceB = InStr(IndiceA, MyStr, vbCrLf)
            ' When there is no "}" or no line end after it, a message is shown and the file is
            ' left as the native routine wrote it.
            If IndiceA = 0 Or IndiceB = 0 Then
                MsgBox("Errore salvataggio TELTAVEL")
                Exit Sub
            End If

            MaxLen = IndiceB - IndiceA - 1
            RigaBase = " (" & GetFileName(FileDestination) & ")"
            Mid(MyStr, IndiceA + 1, MaxLen) = RigaBase & Space(MaxLen - Len(RigaBase))

            WriteTextFileContents(MyStr, FileDestination, False, False)

        End Sub
        ''' <summary>
        ''' Pairs each placeholder $1$ to $6$ with its value by array index and passes both arrays
        ''' to SovrascriviInfoFile. The arrays must stay the same length and in the same order.
        ''' </summary>
        Private Sub CompilaFilePuntatoreRefProp8(ByVal FileDestination As String)
            Dim KeyWord(5) As String
            Dim NewInfo(5) As String

            KeyWord(0) = "$1$"  '********* file slpr
            KeyWord(1) = "$2$"  '********* indice fluido
            KeyWord(2) = "$3$"  '********* indice descrizione
            KeyWord(3) = "$4$"  '********* Tfreeze
            KeyWord(4) = "$5$"  '********* Tmin
            KeyWord(5) = "$6$"  '********* Tmax


            NewInfo(0) = m_NomefileProp8
            ' The ID is the one Salva settled on just before this call: MaxID for a new row, or
            ' the earlier value for an existing one.
            NewInfo(1) = m_IdFluido
            NewInfo(2) = m_IdDescrizione

            '******  temperature con il punto come separatore decimale (per importare file sprops)
            NewInfo(3) = m_Tfreeze.ToString(Globalization.CultureInfo.InvariantCulture)
            ' With the invariant culture, 12.5 is written as "12.5" even where the current culture
            ' would give "12,5".
            NewInfo(4) = m_Tmin.ToString(Globalization.CultureInfo.InvariantCulture)
            NewInfo(5) = m_Tmax.ToString(Globalization.CultureInfo.InvariantCulture)


            SovrascriviInfoFile(FileDestination, KeyWord, NewInfo)

        End Sub

        ''' <summary>
        ''' Normalises m_NomeFile the same way Salva does, then deletes the SFluids file before the
        ''' row. Kill raises an error when the file is absent, and Rows(0) needs a matching row, so
        ''' both must exist before the call. Only the file in SFluids is removed here.
        ''' </summary>
        Public Function Elimina() As Boolean Implements common.IDriverFluidi.IFluido.Elimina
            Dim ds As New DataSet
            Dim dt As DataTable
            Dim sTabella As String
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, IndexDB, "")

            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            If InStr(1, m_NomeFile, ".") > 0 Then
                m_NomeFile = Mid(m_NomeFile, 1, InStrRev(m_NomeFile, ".") - 1)
            End If
            If m_TipoFluidoPuro = common.TipoFluidoConst.LiquidoPuro Then
                m_NomeFile = m_NomeFile & ".FLSP"
            ElseIf m_TipoFluidoPuro = common.TipoFluidoConst.GasPuro Then
                m_NomeFile = m_NomeFile & ".FGSP"
            End If
            Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile)

            '**** cancello 
            Select Case m_TipoDati
                ' The three cases run the same statements. Any other structure type deletes no
                ' row, yet the function still returns True once the file is gone.
                Case common.TipoStruttura.Classica
                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    dt.Rows(0).Delete()
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)

                Case common.TipoStruttura.ConDescrizioneFissa
                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    dt.Rows(0).Delete()
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)

                Case common.TipoStruttura.DerivatoProp8

                    Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
                    da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
                    sTabella = "Tbl_NewFluidi_SFluids"
                    da.Fill(ds, sTabella)
                    dt = ds.Tables(sTabella)
                    dt.Rows(0).Delete()
                    Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
                    da.Update(ds, sTabella)
            End Select
            Return True

        End Function
    End Class

    Partial Public Class CMiscelaGas
        Implements common.IDriverFluidi.IFluido

        ''' <summary>
        ''' IndexDB selects both the database passed to TrovaDB and the fluids folder used for the
        ''' files.
        ''' </summary>
        Public Sub New(ByVal index_id As Integer)
            MyBase.New()
            Me.IndexDB = index_id
        End Sub
        ''' <summary>
        ''' Category passed to TrovaDB to find the fluids database.
        ''' </summary>
        Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Fluidi
        Private m_Descrizione As String
        Private m_FluidoFast As Boolean
        Private m_IdDescrizione As Integer
        Private m_IdFluido As Integer
        Private m_NomeFile As String
        ''' <summary>
        ''' Component names and their percentages, kept in parallel arrays that share the same
        ''' indices.
        ''' </summary>
        Private m_ListaFluidi() As String
        Private m_ListaPercentuali() As Double
        Private m_NFluidi As Integer
        Private m_TipoDati As TipoStruttura
        Private m_TipoPercentuali As TipoPercentuale
        Friend IndexDB As Integer

        ''' <summary>
        ''' Default indexed property. An index outside the array's bounds reads as vbNullString, and
        ''' a write to it is ignored.
        ''' </summary>
        Default Public Property ListaFluidi(ByVal id As Integer) As String Implements common.IDriverFluidi.IFluido.ListaFluidi
            Get
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then
                    ListaFluidi = m_ListaFluidi(id)
                Else
                    ListaFluidi = vbNullString
                End If
            End Get
            Set(ByVal Value As String)
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then
                    m_ListaFluidi(id) = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' An out-of-range index reads as 0, the default Double value, and a write to it is
        ''' ignored.
        ''' </summary>
        Public Property ListaPercentuali(ByVal id As Integer) As Double
            Get
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then
                    ListaPercentuali = m_ListaPercentuali(id)
                End If

            End Get
            Set(ByVal Value As Double)
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then
                    m_ListaPercentuali(id) = Value
                End If
            End Set
        End Property

        Public Property TipoDati() As TipoStruttura
            Get
                TipoDati = m_TipoDati
            End Get
            Set(ByVal Value As TipoStruttura)
                m_TipoDati = Value
            End Set
        End Property


        Public Property TipoPercentuali() As TipoPercentuale
            Get
                TipoPercentuali = m_TipoPercentuali
            End Get
            Set(ByVal Value As TipoPercentuale)
                m_TipoPercentuali = Value
            End Set
        End Property

        Public ReadOnly Property NFluidi() As Integer Implements common.IDriverFluidi.IFluido.NFluidi
            Get
                NFluidi = m_NFluidi
            End Get
        End Property

        Public Property NomeFile() As String Implements common.IDriverFluidi.IFluido.NomeFile
            Get
                NomeFile = m_NomeFile
            End Get
            Set(ByVal Value As String)
                m_NomeFile = Value
            End Set
        End Property

        Public Property IdFluido() As Integer Implements common.IDriverFluidi.IFluido.IdFluido
            Get
                IdFluido = m_IdFluido
            End Get
            Set(ByVal Value As Integer)
                m_IdFluido = Value
            End Set
        End Property

        Public Property IdDescrizione() As Integer Implements common.IDriverFluidi.IFluido.IdDescrizione
            Get
                IdDescrizione = m_IdDescrizione
            End Get
            Set(ByVal Value As Integer)
                m_IdDescrizione = Value
            End Set
        End Property

        Public Property FluidoFast() As Boolean Implements common.IDriverFluidi.IFluido.FluidoFast
            Get
                FluidoFast = m_FluidoFast
            End Get
            Set(ByVal Value As Boolean)
                m_FluidoFast = Value
            End Set
        End Property

        Public Property Descrizione() As String Implements common.IDriverFluidi.IFluido.Descrizione
            Get
                Descrizione = m_Descrizione
            End Get
            Set(ByVal Value As String)
                m_Descrizione = Value
            End Set
        End Property
        ''' <summary>
        ''' Deletes the row and every file of the mixture, with its steps wrapped in On Error Resume
        ''' Next.
        ''' </summary>
        Public Function Elimina() As Boolean Implements common.IDriverFluidi.IFluido.Elimina
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, IndexDB, "")
            Dim ds As New DataSet
            Dim dt As DataTable
            Dim sTabella As String
            Dim FileMixture As String


            '********* controllo db
            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            ' From here on, a failing step does not stop the later ones. The result is True only
            ' when Err.Number is still 0 after the last deletion, and Err.Clear resets it before
            ' returning.
            On Error Resume Next
            Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
            da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
            sTabella = "Tbl_NewFluidi_SFluids"
            da.Fill(ds, sTabella)
            dt = ds.Tables(sTabella)
            ' Unlike the pure-fluid version, a missing row is tolerated.
            If dt.Rows.Count > 0 Then
                dt.Rows(0).Delete()
            End If
            Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
            da.Update(ds, sTabella)

            ' The replace ignores case, so "ARIA.fgsm" gives "ARIA.MIX". A name without ".FGSM" is
            ' used as it stands.
            FileMixture = Replace(m_NomeFile, ".FGSM", ".MIX", , , CompareMethod.Text)

            ' Each file is deleted only if it exists, so a missing file does not raise an error
            ' and set Err.
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & FileMixture) Then
                Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & FileMixture)
            End If

            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & FileMixture) Then
                Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & FileMixture)
            End If

            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile) Then
                Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile)
            End If

            If Err.Number = 0 Then
                Elimina = True
            End If
            '********* gestione errori
            Err.Clear()


        End Function


        ''' <summary>
        ''' Writes the mixture row and then creates its files. The ID is worked out the same way as
        ''' for pure fluids: MAX(ID)+1, used only when no row with this FileName exists.
        ''' </summary>
        Public Function Salva() As Boolean Implements common.IDriverFluidi.IFluido.Salva
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, IndexDB, "")
            Dim ds As New DataSet
            Dim dt As DataTable
            Dim dr As DataRow
            Dim sTabella As String
            Dim MaxID As Integer

            '********* controllo db
            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            'mi salvo il max
            Dim readerMaxID As OleDbDataReader = UtilityDB.OpenDataReader(DB.Connessione, "SELECT MAX(ID) AS M From Tbl_NewFluidi_SFluids")
            readerMaxID.Read()
            If "" & readerMaxID("M") = "" Then
                MaxID = 0
            Else
                MaxID = readerMaxID("M")
            End If
            readerMaxID.Close()
            MaxID = MaxID + 1

            ' For classic mixtures the stored name swaps ".FGSM" for ".MXG", this time
            ' case-sensitively: "ARIA.FGSM" becomes "ARIA.MXG", while "aria.fgsm" is left
            ' unchanged. The new name is kept in m_NomeFile and is used for the row lookup.
            If m_TipoDati = TipoStruttura.MiscelaClassica Then
                m_NomeFile = Replace(m_NomeFile, ".FGSM", ".MXG")
            End If

            Dim da As New OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName=?", DB.Connessione)
            da.SelectCommand.Parameters.AddWithValue("FileName", If(m_NomeFile, ""))
            sTabella = "Tbl_NewFluidi_SFluids"
            da.Fill(ds, sTabella)
            dt = ds.Tables(sTabella)
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
            Else
                dr = dt.NewRow
                dr("GUIDFluido") = UtilityDB.CreateGUID()
                m_IdFluido = MaxID
                dr("ID") = m_IdFluido
                dr("OrderID") = MaxID
                dr("FileName") = m_NomeFile
                dr("Attivo") = True
                dt.Rows.Add(dr)
            End If

            ' Every save overwrites these fields. Mixtures always get Tipologia
            ' GasMiscela_Secondario and RequiredPressure 0, and the percentage type is stored as
            ' its integer value.
            dr("TipoStruttura") = m_TipoDati
            dr("Fast") = m_FluidoFast
            dr("Tipologia") = TipoFluidoConst.GasMiscela_Secondario
            dr("DescriptionID") = m_IdDescrizione
            dr("RequiredPressure") = 0
            dr("TipoPercentuali") = CInt(m_TipoPercentuali)
            Dim com As OleDbCommandBuilder = New OleDbCommandBuilder(da)
            da.Update(ds, sTabella)

            dr = Nothing
            dt = Nothing
            ds = Nothing

            ' The files are created only after da.Update has returned, and only for the Prop8 and
            ' classic types; any other type saves just the row.
            If m_TipoDati = TipoStruttura.DerivatoProp8 Then
                '********** ho appena dato la conferma della creazione file temporaneo per tutti i file derivati con prop8
                CreaFileTemporaneoMix()
            End If
            If m_TipoDati = TipoStruttura.MiscelaClassica Then
                '********** ho appena dato la conferma della creazione file  per tutti i file derivati con mixprop, mixcalc o simili 
                CreaFileClassicMix()
            End If
            Return True
        End Function
    End Class
End Class
