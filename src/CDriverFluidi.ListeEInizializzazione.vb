' Reads and writes fluid records in an Access database found through TrovaDB with this instance's
' category and index. Two tables are used: Tbl_NewFluidi_SFluids for the four SubCritico types,
' always filtered by Tipologia, and Tbl_NewFluidi_Fluids for Refrigerante_PROP8. Each public
' method first checks for the database driver and its connection, and returns a neutral value when
' either is Nothing. ListaFluidi2Id fills parallel arrays whose IDs can be passed to
' InizializzaFluidoSecondario or InizializzaRefrigerante, which build a CFluido from one record
' and mark a slot in m_FluidiInizializzati. AggiornaFluido and SalvaFluidoSecondario write rows
' back through a data adapter, and the Get functions read single columns of one record.
Imports Common
Imports Common.Tipi
Imports Utility
Imports System.Data.OleDb
Imports System.IO

Partial Public Class CDriverFluidi
    Implements IDriverFluidi



    ''' <summary>
    ''' Returns how many rows were copied into the three parallel ByRef arrays, -1 when none
    ''' qualify, or 0 when the database or connection is missing. The arrays grow one slot per
    ''' accepted row with ReDim Preserve, so all three keep the same length; three active rows fill
    ''' indexes 0 to 2 and return 3. onlyFast wins over onlyNotFast when both are set, and iLingua
    ''' is not read.
    ''' </summary>
    Public Function ListaFluidi2Id(ByVal vTipoFluido As Common.Tipi.TipoFluidoConst, ByRef vettFluidi() As String, ByRef vettIdFluidi() As String, Optional ByVal onlyFast As Boolean = False, Optional ByVal iLingua As Integer = 1, Optional ByVal consideraAttivazione As Boolean = False, Optional ByVal attivazione As Integer = -1, Optional ByVal onlyNotFast As Boolean = False, Optional ByVal SoloAttivi As Boolean = True, Optional ByRef vettIdTradFluidi() As String = Nothing) As Integer



        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection

        Dim rs As OleDb.OleDbDataReader
        Dim sSQL As String
        Dim i As Integer = 0


        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return 0
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return 0
        End If


        ' SubCritico types share one table and are told apart by Tipologia. The
        ' LivelloAttivazioneMinimo filter is added only when consideraAttivazione is True, so
        ' attivazione has no effect otherwise.
        Select Case vTipoFluido
            Case Common.Tipi.TipoFluidoConst.SubCritico_Acqua, Common.Tipi.TipoFluidoConst.SubCritico_Freon, Common.Tipi.TipoFluidoConst.SubCritico_Miscela, Common.Tipi.TipoFluidoConst.SubCritico_Organico
                If onlyFast = True Then
                    sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(vTipoFluido) & " AND Fast<>0 " & IIf(consideraAttivazione, " AND LivelloAttivazioneMinimo<=" & CStr(attivazione) & " ", "") & "ORDER BY OrderID"
                ElseIf onlyNotFast Then
                    sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(vTipoFluido) & " AND Fast=0 " & IIf(consideraAttivazione, " AND LivelloAttivazioneMinimo<=" & CStr(attivazione) & " ", "") & "ORDER BY OrderID"
                Else
                    sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(vTipoFluido) & IIf(consideraAttivazione, " AND LivelloAttivazioneMinimo<=" & CStr(attivazione) & " ", "") & " ORDER BY OrderID"
                End If
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)
                Do While rs.Read()

                    ' Activity is filtered here in the loop, not in the SQL: with SoloAttivi True
                    ' only rows whose Attivo is nonzero are kept, with False every row passes.
                    If Not SoloAttivi Or (SoloAttivi And rs.Item("Attivo") <> 0) Then
                        ReDim Preserve vettFluidi(i)
                        ReDim Preserve vettIdFluidi(i)
                        ReDim Preserve vettIdTradFluidi(i)
                        vettFluidi(i) = rs.Item("Filename")
                        vettIdFluidi(i) = rs.Item("ID")
                        vettIdTradFluidi(i) = rs.Item("DescriptionID")

                        i = i + 1
                    End If


                Loop

                rs.Close()

            ' The refrigerant table has no Tipologia column in these queries and gets no
            ' activation filter, so consideraAttivazione and attivazione are ignored in this
            ' branch.
            Case Common.Tipi.TipoFluidoConst.Refrigerante_PROP8


                If onlyFast = True Then
                    sSQL = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Fast<>0 ORDER BY OrderID"
                ElseIf onlyNotFast Then
                    sSQL = "SELECT * From  Tbl_NewFluidi_Fluids WHERE Fast=0 ORDER BY OrderID"
                Else
                    sSQL = "SELECT * From  Tbl_NewFluidi_Fluids ORDER BY OrderID"
                End If
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)

                Do While rs.Read()

                    If Not SoloAttivi Or (SoloAttivi And rs.Item("Attivo") <> 0) Then
                        ReDim Preserve vettFluidi(i)
                        ReDim Preserve vettIdFluidi(i)
                        ReDim Preserve vettIdTradFluidi(i)
                        vettFluidi(i) = rs.Item("Filename")
                        vettIdFluidi(i) = rs.Item("ID")
                        vettIdTradFluidi(i) = rs.Item("DescriptionID")

                        i = i + 1
                    End If


                Loop

                rs.Close()


        End Select

        rs = Nothing

        ' Turning an empty result into -1 keeps it distinct from the 0 returned when no database
        ' or connection is available.
        If i = 0 Then
            i = -1
        End If

        Return i

    End Function

    ''' <summary>
    ''' Loads the one record matching type and ID into a DataSet, sets its Fast and OrderID, and
    ''' writes it back. When no row matches, nothing is modified and Update finds no changes to
    ''' send.
    ''' </summary>
    Public Sub AggiornaFluido(ByVal idTipoFluido As TipoFluidoConst, ByVal IdFluido As Integer, ByVal IsFast As Integer, ByVal idOrdine As Integer)
        Dim Adapter As OleDbDataAdapter

        Dim ds As New DataSet
        Dim Tbl As DataTable
        Dim Row As DataRow
        Dim sTabella As String

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection


        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Exit Sub
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Exit Sub
        End If

        If (idTipoFluido = DBDriverMDB.CDriverFluidi.TipoFluidoConst.Refrigerante_PROP8) Then
            Adapter = New OleDb.OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" & IdFluido & ";", cn)
            ' sTabella is only the DataSet table name shared by Fill and Update; the database
            ' table actually read and updated is the one named in the SELECT.
            sTabella = "Tbl_NewFluidi_Refr8"
        Else
            Adapter = New OleDb.OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_SFluids WHERE [Tipologia] = " & idTipoFluido & " AND ID=" & IdFluido & ";", cn)
            sTabella = "Tbl_NewFluidi_SFluids"
        End If
        Adapter.Fill(ds, sTabella)
        Tbl = ds.Tables(sTabella)
        If Tbl.Rows.Count > 0 Then
            Row = Tbl.Rows(0)
            ' IsFast is stored as given, and ListaFluidi2Id treats any nonzero value as fast and
            ' only 0 as not fast.
            Row.Item("Fast") = IsFast
            Row.Item("OrderID") = idOrdine
        End If
        ' The command builder must be attached to the adapter before Update so it can derive the
        ' UPDATE command from the SELECT; without it Update has no command for modified rows.
        Dim cmdBuilder As New OleDb.OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, sTabella)
    End Sub

    ''' <summary>
    ''' Saves a secondary fluid record with its description, file name and order, and always resets
    ''' Fast and RequiredPressure to 0. On an existing record the other columns are left as they
    ''' are.
    ''' </summary>
    Public Sub SalvaFluidoSecondario(ByVal idTipoFluido As TipoFluidoConst, ByVal IdFluido As Integer, ByVal IdDescription As Integer, ByVal FileName As String, ByVal OrderId As Integer)
        Dim Adapter As OleDbDataAdapter

        Dim ds As New DataSet
        Dim Tbl As DataTable
        Dim Row As DataRow
        Dim sTabella As String

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection

        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Exit Sub
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Exit Sub
        End If

        Adapter = New OleDb.OleDbDataAdapter("SELECT * From  Tbl_NewFluidi_SFluids WHERE [Tipologia] = " & idTipoFluido & " AND ID=" & IdFluido & ";", cn)

        sTabella = "Tbl_NewFluidi_SFluids"

        Adapter.Fill(ds, sTabella)
        Tbl = ds.Tables(sTabella)
        ' Insert-or-update: a missing record is created with a new GUID and the given Tipologia
        ' and ID as its key, active and with structure 0, so the list and the load can read it.
        If Tbl.Rows.Count > 0 Then
            Row = Tbl.Rows(0)
        Else
            Row = Tbl.NewRow()
            Row("GUIDFluido") = UtilityDB.CreateGUID()
            Row("Tipologia") = idTipoFluido
            Row("ID") = IdFluido
            Row("TipoStruttura") = 0
            Row("Attivo") = -1
            Tbl.Rows.Add(Row)
        End If

        Row("DescriptionID") = IdDescription
        Row("FileName") = FileName
        Row("OrderID") = OrderId
        Row("Fast") = 0
        Row("RequiredPressure") = 0
        ' The command builder derives INSERT or UPDATE from the row state, so the same Update call
        ' covers both the new row and the existing one.
        Dim cmdBuilder As New OleDb.OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, sTabella)
    End Sub

    ''' <summary>
    ''' Builds a CFluido for a secondary fluid from its record. It returns Nothing for IndiceFluido
    ''' -1 or a missing database. Fields are preset before the query, so an ID with no record still
    ''' yields an object carrying those defaults.
    ''' </summary>
    Public Function InizializzaFluidoSecondario(ByVal vTipoFluido As Common.Tipi.TipoFluidoConst, ByVal Lato As Integer, ByVal IndiceFluido As Integer, Optional ByVal IndicePosizione As Integer = -1, Optional ByVal bForzaInizializzazione As Boolean = False, Optional ByVal bJumpDLL_Init As Boolean = False, Optional ByVal SharkCompatibilty As Boolean = False, Optional ByVal myConc As Double = 0.0#, Optional ByVal NonUsare_DammiIndice As Boolean = False) As CFluido

        Dim indiceFluidi As Integer
        Dim sSQL As String

        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection
        Dim cf As CFluido

        If IndiceFluido = -1 Then
            Return Nothing
        End If


        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return Nothing
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return Nothing
        End If


        cf = New CFluido(NonUsare_DammiIndice)

        ' Without an explicit position, a free slot is searched in the block of ten for this side:
        ' Lato 0 searches 0 to 9 and Lato 1 searches 10 to 19. An explicit IndicePosizione is used
        ' unchanged here, whereas InizializzaRefrigerante adds 10 * Lato.
        If IndicePosizione = -1 Then
            indiceFluidi = CercaIDLibero(Lato + 1)
        Else
            indiceFluidi = IndicePosizione
        End If

        cf.Lato = Lato


        m_FluidiInizializzati(indiceFluidi) = True
        ' INDFL takes IndicePosizione, not the computed slot, so it stays -1 when the slot was
        ' searched.
        cf.INDFL = IndicePosizione
        cf.TipoFluido = vTipoFluido

        cf.IdFluido = IndiceFluido
        cf.Elaborated = False
        cf.PressioneRichiesta = False 'default...se e' presente il campo nel database verrà poi modificato nella lettura del record.
        cf.Concentrazione = myConc

        Select Case vTipoFluido

            Case Common.Tipi.TipoFluidoConst.SubCritico_Acqua, Common.Tipi.TipoFluidoConst.SubCritico_Freon, Common.Tipi.TipoFluidoConst.SubCritico_Miscela, Common.Tipi.TipoFluidoConst.SubCritico_Organico
                sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(vTipoFluido) & " AND ID=" & CStr(IndiceFluido)
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)

                If rs.Read() = True Then

                    cf.FluidName = rs.Item("FileName")
                    cf.FluidName_Completed = gAppPath & "\sfluids\" & rs.Item("FileName")
                    cf.IdDescrizione = rs.Item("DescriptionID")
                    cf.PressioneRichiesta = rs.Item("RequiredPressure")
                    cf.OrderID = rs.Item("OrderID")
                    cf.TipoDati = rs.Item("TipoStruttura")
                    cf.GUID = rs.Item("GUIDFluido")

                    ' These columns are read only if the reader exposes them, so databases without
                    ' them still load and the object keeps its own defaults.
                    If UtilityDB.ControllaEsistenzaCampo(rs, "ConcMinima") Then
                        cf.ConcentrazioneMinima = rs.Item("ConcMinima")
                    End If
                    If UtilityDB.ControllaEsistenzaCampo(rs, "ConcMassima") Then
                        cf.ConcentrazioneMassima = rs.Item("ConcMassima")
                    End If

                    If UtilityDB.ControllaEsistenzaCampo(rs, "IdCategoria") Then
                        ' Concatenating with an empty string turns a DBNull category into text, so
                        ' a null IdCategoria maps to 0 instead of failing the assignment.
                        If ("" & rs.Item("IdCategoria")) = "" Then
                            cf.IdCategoria = 0
                        Else
                            cf.IdCategoria = rs.Item("IdCategoria")
                        End If

                    End If

                End If

                rs.Close()

            ' Organico reads no record. It points at a fixed custom file and leaves name,
            ' description and order at their defaults.
            Case Common.Tipi.TipoFluidoConst.Organico
                cf.FluidName_Completed = gAppPath & "\sfluids\CUSTOMFLUID.FLSP"

        End Select
        rs = Nothing


        ' For user-defined single-property data, the first line of the fluid file carries a value
        ' between its last [ and ]. A line "ABC[xyz]" gives d = 4 and d1 = 8, so Mid takes 3
        ' characters from position 5, "xyz". That same text feeds both the maximum temperature and
        ' the maximum pressure.
        If cf.TipoDati = TipoStruttura.UserDefined_PropSingle Then
            Dim s1 As StreamReader = File.OpenText(cf.FluidName_Completed)
            'si posiziona a tempmax
            Dim tempMax As String = s1.ReadLine
            s1.Close()

            Dim d As Integer = InStrRev(tempMax, "[")
            Dim d1 As Integer = InStrRev(tempMax, "]")

            tempMax = Mid(tempMax, d + 1, d1 - d - 1)

            'Quindi leggiamo le informazioni della temperatura massima
            cf.Temp_Max_K = Get_TempMax_PROP8(tempMax)

            'Quindi leggiamo le informazioni della pressione massima
            cf.Press_Max_kPa = Get_PressMax_PROP8(tempMax)
        End If


        ' The full initialization runs only when it is forced and bJumpDLL_Init does not skip it.
        ' Otherwise the object is returned with only the database fields set.
        If bForzaInizializzazione = True And bJumpDLL_Init = False Then

            cf.InizializzaFluido(bForzaInizializzazione, True)

        End If


        'Richiamo la funzione che legge i parametri aggiuntivi che servono per sharkcompatibility

        If SharkCompatibilty = True Then
            ' Extra parameters are read on the same connection as the record, after any
            ' initialization.
            Me.ReadParametriFLUIDO(cf, dbDriver.Connessione)
        End If

        Return cf

    End Function

    ''' <summary>
    ''' Scans the ten slots of block Blocco, from (Blocco - 1) * 10 to Blocco * 10 - 1, and returns
    ''' the first one not yet marked. If all ten are marked, the loop ends without a Return and the
    ''' function yields the default 0.
    ''' </summary>
    Private Function CercaIDLibero(ByVal Blocco As Long) As Long

        Dim i As Long

        For i = (Blocco - 1) * 10 To Blocco * 10 - 1
            If m_FluidiInizializzati(i) = vbNullString Then
                Return i
            End If
        Next

    End Function

    ''' <summary>
    ''' Builds a CFluido for a refrigerant from Tbl_NewFluidi_Fluids and follows the same sequence
    ''' as InizializzaFluidoSecondario. An explicit position is offset by side here: IndicePosizione
    ''' 3 with Lato 1 marks slot 13, while INDFL still receives 3.
    ''' </summary>
    Public Function InizializzaRefrigerante(ByVal Lato As Integer, ByVal IndiceRefrigerante As Integer, Optional ByVal IndicePosizione As Integer = -1, Optional ByVal bForzaInizializzazione As Boolean = False, Optional ByVal bJumpDLL_Init As Boolean = False, Optional ByVal SharkCompatibility As Boolean = False, Optional ByVal NonUsare_DammiIndice As Boolean = False) As CFluido


        Dim indiceFluidi As Integer
        Dim sSQL As String

        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection
        Dim cf As CFluido

        If IndiceRefrigerante = -1 Then
            Return Nothing
        End If


        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return Nothing
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return Nothing
        End If


        cf = New CFluido(NonUsare_DammiIndice)

        If IndicePosizione = -1 Then
            indiceFluidi = CercaIDLibero(Lato + 1)
        Else
            indiceFluidi = IndicePosizione + 10 * Lato
        End If

        cf.Lato = Lato


        m_FluidiInizializzati(indiceFluidi) = True
        cf.INDFL = IndicePosizione
        cf.TipoFluido = Common.Tipi.TipoFluidoConst.Refrigerante_PROP8
        cf.IdFluido = IndiceRefrigerante
        cf.Elaborated = False

        sSQL = "SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" & CStr(IndiceRefrigerante)

        rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)

        If rs.Read() = True Then
            cf.FluidName = rs.Item("FileName")
            cf.IdDescrizione = rs.Item("DescriptionID")
            ' MIX selects both the folder (fluids or mixtures) and the Pure or Mix kind. With no
            ' matching record neither branch runs, and FluidName_Completed stays unset.
            If rs.Item("MIX") = False Then
                cf.FluidName_Completed = gAppPath & "\fluids\" & rs.Item("FileName")
                cf.TipoRefrigetante = CFluido.eRefrigerant.Pure
            End If

            If rs.Item("MIX") = True Then
                cf.FluidName_Completed = gAppPath & "\mixtures\" & rs.Item("FileName")
                cf.TipoRefrigetante = CFluido.eRefrigerant.Mix
            End If


            cf.OrderID = rs.Item("OrderID")
        End If
        rs.Close()
        rs = Nothing


        If bForzaInizializzazione = True And bJumpDLL_Init = False Then

            cf.InizializzaFluido(bForzaInizializzazione, True)

        End If


        'Richiamo la funzione che legge i parametri aggiuntivi che servono per sharkcompatibility

        If SharkCompatibility = True Then
            Me.ReadParametriFreon(cf, dbDriver.Connessione)
        End If

        Return cf

    End Function

    ''' <summary>
    ''' Returns the OrderID of one record: -1 when no record matches and 0 when the database is
    ''' unavailable. For a type outside both cases, vValue keeps its initial 0.
    ''' </summary>
    Public Function GetOrderID(ByVal Tipo_Fluido As Common.Tipi.TipoFluidoConst, ByVal IndiceFluido As Integer) As Long

        Dim sSQL As String
        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection
        Dim vValue As Integer

        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return 0
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return 0
        End If

        Select Case Tipo_Fluido
            Case Common.Tipi.TipoFluidoConst.SubCritico_Acqua, Common.Tipi.TipoFluidoConst.SubCritico_Freon, Common.Tipi.TipoFluidoConst.SubCritico_Miscela, Common.Tipi.TipoFluidoConst.SubCritico_Organico
                sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(Tipo_Fluido) & " AND ID=" & CStr(IndiceFluido)
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)
                If rs.Read() Then
                    vValue = rs.Item("OrderID")
                Else : vValue = -1
                End If
                rs.Close()
            Case Common.Tipi.TipoFluidoConst.Refrigerante_PROP8
                sSQL = "SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" & CStr(IndiceFluido)
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)
                If rs.Read() Then
                    vValue = rs.Item("OrderID")
                Else : vValue = -1
                End If
                rs.Close()
        End Select

        rs = Nothing


        Return vValue

    End Function

    ''' <summary>
    ''' Same lookup as GetOrderID but returns the raw Fast value, with -1 for a missing record, 0
    ''' for an unavailable database and 0 for an unhandled type.
    ''' </summary>
    Public Function GetFastState(ByVal Tipo_Fluido As Common.Tipi.TipoFluidoConst, ByVal IndiceFluido As Integer) As Long

        Dim sSQL As String
        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection
        Dim vValue As Integer

        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return 0
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return 0
        End If

        Select Case Tipo_Fluido
            Case Common.Tipi.TipoFluidoConst.SubCritico_Acqua, Common.Tipi.TipoFluidoConst.SubCritico_Freon, Common.Tipi.TipoFluidoConst.SubCritico_Miscela, Common.Tipi.TipoFluidoConst.SubCritico_Organico
                sSQL = "SELECT * From  Tbl_NewFluidi_SFluids WHERE Tipologia=" & CStr(Tipo_Fluido) & " AND ID=" & CStr(IndiceFluido)
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)
                If rs.Read() Then
                    vValue = rs.Item("Fast")
                Else : vValue = -1
                End If
                rs.Close()
            Case Common.Tipi.TipoFluidoConst.Refrigerante_PROP8
                sSQL = "SELECT * From  Tbl_NewFluidi_Fluids WHERE ID=" & CStr(IndiceFluido)
                rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)
                If rs.Read() Then
                    vValue = rs.Item("Fast")
                Else : vValue = -1
                End If
                rs.Close()
        End Select

        rs = Nothing

        Return vValue

    End Function

    ''' <summary>
    ''' sTabella is the suffix after Tbl_NewFluidi_. An empty one is replaced by the default table
    ''' for the type. Returns the FileName of the matching record, or Nothing when no record matches
    ''' or the database is unavailable.
    ''' </summary>
    Function GetFluidoDaID(ByVal sTabella As String, ByVal tipo As TipoFluidoConst, ByVal id As Integer) As String

        Dim sSQL As String
        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection

        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return Nothing
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return Nothing
        End If

        If sTabella = vbNullString Then

            Select Case tipo
                Case TipoFluidoConst.SubCritico_Acqua, TipoFluidoConst.SubCritico_Freon, TipoFluidoConst.SubCritico_Miscela, TipoFluidoConst.SubCritico_Organico
                    sTabella = "SFluids"
                Case TipoFluidoConst.Refrigerante_PROP8
                    sTabella = "fluids"
            End Select

        End If

        ' The Tipologia filter is applied to every type other than Refrigerante_PROP8, including
        ' when the caller supplies the table suffix.
        If tipo <> TipoFluidoConst.Refrigerante_PROP8 Then
            sSQL = "SELECT * From Tbl_NewFluidi_" & sTabella & " WHERE Tipologia=" & tipo & " AND ID=" & id
        Else
            sSQL = "SELECT * From Tbl_NewFluidi_" & sTabella & " WHERE ID=" & id
        End If

        rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)

        If rs.Read() Then

            GetFluidoDaID = rs.Item("FileName")

        End If

        rs.Close()

        rs = Nothing

    End Function

    ''' <summary>
    ''' Returns the Teltavel flag of a record, or False when no record matches or the database is
    ''' unavailable.
    ''' </summary>
    Function GetFluidoTeltavel(ByVal sTabella As String, ByVal tipo As TipoFluidoConst, ByVal id As Integer) As Boolean

        Dim sSQL As String
        Dim rs As OleDb.OleDbDataReader

        Dim dbDriver As CDatabaseMDB
        Dim cn As OleDb.OleDbConnection

        dbDriver = TrovaDB(Me.c_CategoriaDB, Me.IndexDB, "")

        If dbDriver Is Nothing Then
            Return False
        End If

        cn = dbDriver.Connessione

        If cn Is Nothing Then
            Return False
        End If

        ' An empty suffix is resolved to the same default tables as in GetFluidoDaID, so both
        ' functions query the same record for the same type and ID.
        If sTabella = vbNullString Then

            Select Case tipo
                Case TipoFluidoConst.SubCritico_Acqua, TipoFluidoConst.SubCritico_Freon, TipoFluidoConst.SubCritico_Miscela, TipoFluidoConst.SubCritico_Organico
                    sTabella = "SFluids"
                Case TipoFluidoConst.Refrigerante_PROP8
                    sTabella = "Fluids"
            End Select

        End If

        If tipo <> TipoFluidoConst.Refrigerante_PROP8 Then
            sSQL = "SELECT * From Tbl_NewFluidi_" & sTabella & " WHERE Tipologia=" & tipo & " AND ID=" & id
        Else
            sSQL = "SELECT * From Tbl_NewFluidi_" & sTabella & " WHERE ID=" & id
        End If

        rs = UtilityDB.OpenDataReader(dbDriver.Connessione, sSQL)

        If rs.Read() Then

            ' The Teltavel column is converted implicitly to Boolean on assignment. If no row is
            ' read, the function result keeps its default False.
            GetFluidoTeltavel = rs.Item("Teltavel")

        End If

        rs.Close()

        rs = Nothing

    End Function

End Class
