' Looks up fluid records in the fluid database and loads their property coefficients into CFluido
' and CLiquido objects. The public checks each get the database through TrovaDB with c_CategoriaDB
' and IndexDB, return False when no database or connection is available, and read only the first
' matching row. ReadParametriFreon fills the refrigerant coefficient array PtPh and the
' temperature and pressure breakpoint lists. ReadParametriFLUIDO picks either a pure liquid or a
' two-part mixture, which GetMiscela builds from rows read by GetLiquidoPuro. CreaFileFluidoCustom
' writes a custom fluid file through CREAICHEMA, and PulisciNomeFluido strips known fluid file
' extensions from a name.
Option Strict Off
Option Explicit On

Imports Common
Imports Common.Tipi
Imports Utility.CUtilityDB

Partial Public Class CDriverFluidi
    Implements Common.IDriverFluidi


#Region "Variabili"
#End Region

#Region "Funzioni generich"
    ''' <summary>
    ''' Controllo esitenza fluido
    ''' </summary>
    Public Function EsisteFluido(ByVal Filename As String) As Boolean Implements Common.IDriverFluidi.EsisteFluido
        Dim Db As CDatabaseMDB
        Dim sSQL As String
        Dim dr As OleDb.OleDbDataReader

        Db = TrovaDB(c_CategoriaDB, IndexDB, "")

        ' A missing database or connection is reported as "fluid not found" rather than raised as
        ' an error.
        If Db Is Nothing Then Return False
        If Db.Connessione Is Nothing Then Return False

        ' Four lookups run in order and the first hit wins. The name as given and then its .FGSM
        ' variant are tried in Tbl_NewFluidi_Sfluids, then the name and its .MIX variant in
        ' Tbl_NewFluidi_Fluids. Single quotes are doubled so a name such as O'X.FLD stays one SQL
        ' literal.
        sSQL = "SELECT * FROM Tbl_NewFluidi_Sfluids WHERE FileName LIKE '" & Replace(Filename, "'", "''") & "'"
        dr = UtilityDB.OpenDataReader(Db.Connessione, sSQL)
        ' The reader is closed before returning, so the connection is free for the next query.
        If dr.Read Then dr.Close() : Return True
        dr.Close()
        ' The .FLD to .FGSM swap compares case-insensitively, so "r22.fld" is searched as
        ' "r22.FGSM". A name without .FLD is simply searched unchanged a second time.
        sSQL = "SELECT * FROM Tbl_NewFluidi_Sfluids WHERE FileName LIKE '" & Replace(Replace(Filename, ".FLD", ".FGSM", , , CompareMethod.Text), "'", "''") & "'"
        dr = UtilityDB.OpenDataReader(Db.Connessione, sSQL)
        If dr.Read Then dr.Close() : Return True
        dr.Close()
        sSQL = "SELECT * FROM Tbl_NewFluidi_Fluids WHERE FileName LIKE '" & Replace(Filename, "'", "''") & "'"
        dr = UtilityDB.OpenDataReader(Db.Connessione, sSQL)
        If dr.Read Then dr.Close() : Return True
        dr.Close()
        ' Same pattern for the second table: "BLEND.FLD" is looked up as "BLEND.MIX".
        sSQL = "SELECT * FROM Tbl_NewFluidi_Fluids WHERE FileName LIKE '" & Replace(Replace(Filename, ".FLD", ".MIX", , , CompareMethod.Text), "'", "''") & "'"
        dr = UtilityDB.OpenDataReader(Db.Connessione, sSQL)
        If dr.Read Then dr.Close() : Return True
        dr.Close()

        ' Reached only when none of the four queries returned a row.
        Return False
    End Function
    ''' <summary>
    ''' Se è un fluido refprop uso gli stessi driver uniform ma accedo alal tabella legacy anzicchè sofware
    ''' </summary>
    Public Function IsFluidoRefProp(ByVal id_Fluido As Integer, ByVal id_TipoFluido As TipoFluidoConst) As Boolean
        Dim Db As CDatabaseMDB
        Dim cSql As String
        Dim dr As OleDb.OleDbDataReader

        ' The PROP8 type returns False at once, without touching the database.
        If id_TipoFluido = TipoFluidoConst.Refrigerante_PROP8 Then Return False

        Db = TrovaDB(c_CategoriaDB, IndexDB, "")

        If Db Is Nothing Then Return False
        If Db.Connessione Is Nothing Then Return False

        ' The $2 and $3 placeholders are filled by text replacement with the numeric type and id.
        ' So type 3 with id 12 ends the query with "Tipologia = 3 AND ID = 12".
        cSql = "SELECT TipoStruttura FROM Tbl_NewFluidi_SFluids WHERE Tipologia = $2 AND ID = $3"
        cSql = Replace(cSql, "$2", id_TipoFluido)
        cSql = Replace(cSql, "$3", id_Fluido)

        dr = UtilityDB.OpenDataReader(Db.Connessione, cSql)
        ' Only the first row counts. When no row matches, the function keeps its default False
        ' result.
        If dr.Read Then
            ' The result is True only when the stored TipoStruttura equals DerivatoProp8.
            IsFluidoRefProp = (dr("TipoStruttura") = TipoStruttura.DerivatoProp8)
        End If
        dr.Close()
        dr = Nothing

    End Function
    ''' <summary>
    ''' Questa funzione determina se deve leggere le informazioni sulla rimiscelabilità per il fluido
    ''' passato.
    ''' </summary>
    Public Function IsFluidoMIXSpecial(ByVal sNomeFile As String) As Boolean
        Dim cSql As String
        Dim Db As CDatabaseMDB
        Dim dr As OleDb.OleDbDataReader

        Db = TrovaDB(c_CategoriaDB, IndexDB, "")

        If Db Is Nothing Then Return False
        If Db.Connessione Is Nothing Then Return False

        ' The name passes through GetFileName before matching, and quotes are doubled as in
        ' EsisteFluido.
        cSql = "SELECT * FROM Tbl_NewFluidi_Fluids WHERE FileName LIKE '" & Replace(GetFileName(sNomeFile), "'", "''") & "'"

        dr = UtilityDB.OpenDataReader(Db.Connessione, cSql)
        If dr.Read Then
            ' The Rimiscelabile field of the first matching row becomes the result. No match
            ' leaves the default False.
            IsFluidoMIXSpecial = dr("Rimiscelabile")
        End If
        dr.Close()
        dr = Nothing

    End Function
#End Region

#Region "Funzioni pubbliche"
    ''' <summary>
    ''' Writes CUSTOMFLUID.FCHE under the fluids folder of gAppPath from the given coefficient
    ''' matrix, and reports whether the call succeeded.
    ''' </summary>
    Public Function CreaFileFluidoCustom(ByRef Coefficienti(,) As Double) As Boolean
        Dim Ind(1) As Long
        Dim ISPF As Long
        Dim sFileICHEMA As String = gAppPath & "\fluids\" & "CUSTOMFLUID" & ".FCHE"

        ' The matrix is transposed before the call. Its (0,0) element is passed along with fixed
        ' option values, the first slot of Ind, the ISPF status variable, and the path with its
        ' explicit length.
        CREAICHEMA(TrasponiMatrice(Coefficienti)(0, 0), 1, 0, 0, 0, Ind(0), ISPF, sFileICHEMA, Len(sFileICHEMA))

        ' ISPF starts at 0, so success means CREAICHEMA left it at 0 or set it to 0. Any other
        ' value is reported as failure.
        If ISPF = 0 Then
            CreaFileFluidoCustom = True
        Else
            CreaFileFluidoCustom = False
        End If
    End Function

#End Region

#Region "Funzioni Private lettura Coefficienti per fluidi puri e miscele"
    ''' <summary>
    ''' Loads the refrigerant coefficients for tmpFluido.IdFluido into PtPh, indexed as
    ''' (coefficient, parameter, IPar1 band 1 to 4). It also loads the temperature and pressure
    ''' breakpoint lists.
    ''' </summary>
    Private Sub ReadParametriFreon(ByRef tmpFluido As CFluido, ByVal cn As OleDb.OleDbConnection)
        Dim i As Integer, j As Integer
        Dim Ret As Boolean
        Dim Dt As DataTable

        ' Both flags are cleared first, so a missing table or a fluid with no coefficient rows
        ' leaves the fluid without fast properties.
        tmpFluido.m_HasPolinomialeIng = False
        tmpFluido.UseFastProp = False
        'Controlo esistenza tabella
        If UtilityDB.ControllaEsistanzaTabella("Tbl_ThermoPhisicalProperties", cn) = False Then Exit Sub

        ' Parameters 2 to 15 take seven coefficients, B0..B6, into PtPh(1..7). A missing row
        ' zeroes its slots, so values from a previously loaded fluid cannot remain.
        For j = 1 To 4
            For i = 2 To 15
                Dt = GetFilledTable("SELECT * FROM Tbl_ThermoPhisicalProperties" & " WHERE " & _
                                    " Ifreon= " & tmpFluido.IdFluido & _
                                    " AND IPar1= " & j & _
                                    " AND Ipar= " & i, cn)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    ' Ret becomes True as soon as any single row is found in either loop.
                    Ret = True
                    tmpFluido.PtPh(1, i, j) = Dt.Rows(0).Item("B0")
                    tmpFluido.PtPh(2, i, j) = Dt.Rows(0).Item("B1")
                    tmpFluido.PtPh(3, i, j) = Dt.Rows(0).Item("B2")
                    tmpFluido.PtPh(4, i, j) = Dt.Rows(0).Item("B3")
                    tmpFluido.PtPh(5, i, j) = Dt.Rows(0).Item("B4")
                    tmpFluido.PtPh(6, i, j) = Dt.Rows(0).Item("B5")
                    tmpFluido.PtPh(7, i, j) = Dt.Rows(0).Item("B6")

                Else
                    tmpFluido.PtPh(1, i, j) = 0
                    tmpFluido.PtPh(2, i, j) = 0
                    tmpFluido.PtPh(3, i, j) = 0
                    tmpFluido.PtPh(4, i, j) = 0
                    tmpFluido.PtPh(5, i, j) = 0
                    tmpFluido.PtPh(6, i, j) = 0
                    tmpFluido.PtPh(7, i, j) = 0
                End If
            Next
        Next

        ' Parameters 19 and 20 are read the same way. Slots 16, 17, 18 and 21 are not taken from
        ' this table.
        For j = 1 To 4
            For i = 19 To 20
                Dt = GetFilledTable("SELECT * FROM Tbl_ThermoPhisicalProperties" & " WHERE " & _
                                    " Ifreon= " & tmpFluido.IdFluido & _
                                    " AND IPar1= " & j & _
                                    " AND Ipar= " & i, cn)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Ret = True
                    tmpFluido.PtPh(1, i, j) = Dt.Rows(0).Item("B0")
                    tmpFluido.PtPh(2, i, j) = Dt.Rows(0).Item("B1")
                    tmpFluido.PtPh(3, i, j) = Dt.Rows(0).Item("B2")
                    tmpFluido.PtPh(4, i, j) = Dt.Rows(0).Item("B3")
                    tmpFluido.PtPh(5, i, j) = Dt.Rows(0).Item("B4")
                    tmpFluido.PtPh(6, i, j) = Dt.Rows(0).Item("B5")
                    tmpFluido.PtPh(7, i, j) = Dt.Rows(0).Item("B6")

                Else
                    tmpFluido.PtPh(1, i, j) = 0
                    tmpFluido.PtPh(2, i, j) = 0
                    tmpFluido.PtPh(3, i, j) = 0
                    tmpFluido.PtPh(4, i, j) = 0
                    tmpFluido.PtPh(5, i, j) = 0
                    tmpFluido.PtPh(6, i, j) = 0
                    tmpFluido.PtPh(7, i, j) = 0
                End If
            Next
        Next

        ' Fast properties and the polynomial flag follow Ret. The extra tables below are read only
        ' when at least one coefficient row was found.
        tmpFluido.UseFastProp = Ret
        tmpFluido.m_HasPolinomialeIng = Ret
        If Ret Then
            For j = 1 To 4
                ' Ipar 1 of the overheating/subcooling table goes into parameter slot 18, with
                ' twelve coefficients Var01..Var12 filling PtPh(1..12).
                Dt = GetFilledTable("SELECT * FROM Tbl_RefrigerantOverHeatingSubcooling" & " WHERE " & _
                                    " Ifreon= " & tmpFluido.IdFluido & _
                                    " AND IPar1= " & j & _
                                    " AND Ipar= " & 1, cn)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then

                    tmpFluido.PtPh(1, 18, j) = Dt.Rows(0).Item("Var01")
                    tmpFluido.PtPh(2, 18, j) = Dt.Rows(0).Item("Var02")
                    tmpFluido.PtPh(3, 18, j) = Dt.Rows(0).Item("Var03")
                    tmpFluido.PtPh(4, 18, j) = Dt.Rows(0).Item("Var04")
                    tmpFluido.PtPh(5, 18, j) = Dt.Rows(0).Item("Var05")
                    tmpFluido.PtPh(6, 18, j) = Dt.Rows(0).Item("Var06")
                    tmpFluido.PtPh(7, 18, j) = Dt.Rows(0).Item("Var07")
                    tmpFluido.PtPh(8, 18, j) = Dt.Rows(0).Item("Var08")
                    tmpFluido.PtPh(9, 18, j) = Dt.Rows(0).Item("Var09")
                    tmpFluido.PtPh(10, 18, j) = Dt.Rows(0).Item("Var10")
                    tmpFluido.PtPh(11, 18, j) = Dt.Rows(0).Item("Var11")
                    tmpFluido.PtPh(12, 18, j) = Dt.Rows(0).Item("Var12")

                Else
                    tmpFluido.PtPh(1, 18, j) = 0
                    tmpFluido.PtPh(2, 18, j) = 0
                    tmpFluido.PtPh(3, 18, j) = 0
                    tmpFluido.PtPh(4, 18, j) = 0
                    tmpFluido.PtPh(5, 18, j) = 0
                    tmpFluido.PtPh(6, 18, j) = 0
                    tmpFluido.PtPh(7, 18, j) = 0
                    tmpFluido.PtPh(8, 18, j) = 0
                    tmpFluido.PtPh(9, 18, j) = 0
                    tmpFluido.PtPh(10, 18, j) = 0
                    tmpFluido.PtPh(11, 18, j) = 0
                    tmpFluido.PtPh(12, 18, j) = 0
                End If
            Next

            For j = 1 To 4
                ' Ipar 2 of the same table goes into slot 17, the reverse of the numeric order.
                Dt = GetFilledTable("SELECT * FROM Tbl_RefrigerantOverHeatingSubcooling" & " WHERE " & _
                                    " Ifreon= " & tmpFluido.IdFluido & _
                                    " AND IPar1= " & j & _
                                    " AND Ipar= " & 2, cn)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then

                    tmpFluido.PtPh(1, 17, j) = Dt.Rows(0).Item("Var01")
                    tmpFluido.PtPh(2, 17, j) = Dt.Rows(0).Item("Var02")
                    tmpFluido.PtPh(3, 17, j) = Dt.Rows(0).Item("Var03")
                    tmpFluido.PtPh(4, 17, j) = Dt.Rows(0).Item("Var04")
                    tmpFluido.PtPh(5, 17, j) = Dt.Rows(0).Item("Var05")
                    tmpFluido.PtPh(6, 17, j) = Dt.Rows(0).Item("Var06")
                    tmpFluido.PtPh(7, 17, j) = Dt.Rows(0).Item("Var07")
                    tmpFluido.PtPh(8, 17, j) = Dt.Rows(0).Item("Var08")
                    tmpFluido.PtPh(9, 17, j) = Dt.Rows(0).Item("Var09")
                    tmpFluido.PtPh(10, 17, j) = Dt.Rows(0).Item("Var10")
                    tmpFluido.PtPh(11, 17, j) = Dt.Rows(0).Item("Var11")
                    tmpFluido.PtPh(12, 17, j) = Dt.Rows(0).Item("Var12")

                Else
                    tmpFluido.PtPh(1, 17, j) = 0
                    tmpFluido.PtPh(2, 17, j) = 0
                    tmpFluido.PtPh(3, 17, j) = 0
                    tmpFluido.PtPh(4, 17, j) = 0
                    tmpFluido.PtPh(5, 17, j) = 0
                    tmpFluido.PtPh(6, 17, j) = 0
                    tmpFluido.PtPh(7, 17, j) = 0
                    tmpFluido.PtPh(8, 17, j) = 0
                    tmpFluido.PtPh(9, 17, j) = 0
                    tmpFluido.PtPh(10, 17, j) = 0
                    tmpFluido.PtPh(11, 17, j) = 0
                    tmpFluido.PtPh(12, 17, j) = 0
                End If
            Next

            For j = 1 To 4
                ' Compressor outlet temperature rows with Ipar 3 fill slot 21, again with twelve
                ' coefficients or zeros.
                Dt = GetFilledTable("SELECT * FROM Tbl_RefrigerantOutletCompressorTemperature" & " WHERE " & _
                                    " Ifreon= " & tmpFluido.IdFluido & _
                                    " AND IPar1= " & j & _
                                    " AND Ipar= " & 3, cn)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then

                    tmpFluido.PtPh(1, 21, j) = Dt.Rows(0).Item("Var01")
                    tmpFluido.PtPh(2, 21, j) = Dt.Rows(0).Item("Var02")
                    tmpFluido.PtPh(3, 21, j) = Dt.Rows(0).Item("Var03")
                    tmpFluido.PtPh(4, 21, j) = Dt.Rows(0).Item("Var04")
                    tmpFluido.PtPh(5, 21, j) = Dt.Rows(0).Item("Var05")
                    tmpFluido.PtPh(6, 21, j) = Dt.Rows(0).Item("Var06")
                    tmpFluido.PtPh(7, 21, j) = Dt.Rows(0).Item("Var07")
                    tmpFluido.PtPh(8, 21, j) = Dt.Rows(0).Item("Var08")
                    tmpFluido.PtPh(9, 21, j) = Dt.Rows(0).Item("Var09")
                    tmpFluido.PtPh(10, 21, j) = Dt.Rows(0).Item("Var10")
                    tmpFluido.PtPh(11, 21, j) = Dt.Rows(0).Item("Var11")
                    tmpFluido.PtPh(12, 21, j) = Dt.Rows(0).Item("Var12")

                Else
                    tmpFluido.PtPh(1, 21, j) = 0
                    tmpFluido.PtPh(2, 21, j) = 0
                    tmpFluido.PtPh(3, 21, j) = 0
                    tmpFluido.PtPh(4, 21, j) = 0
                    tmpFluido.PtPh(5, 21, j) = 0
                    tmpFluido.PtPh(6, 21, j) = 0
                    tmpFluido.PtPh(7, 21, j) = 0
                    tmpFluido.PtPh(8, 21, j) = 0
                    tmpFluido.PtPh(9, 21, j) = 0
                    tmpFluido.PtPh(10, 21, j) = 0
                    tmpFluido.PtPh(11, 21, j) = 0
                    tmpFluido.PtPh(12, 21, j) = 0
                End If
            Next

            'Leggo le temperature 
            Dt = GetFilledTable("SELECT IPar1,Tmin,Tmax FROM Tbl_ThermoPhisicalProperties" & " WHERE " & _
             "Ifreon= " & tmpFluido.IdFluido & _
                                " AND Ipar= " & 14 & " ORDER BY Tmin", cn)
            ' Rows with Ipar 14, sorted by Tmin, become m_QTemp2 entries holding Tmin as value and
            ' IPar1 as index. For rows (Tmin -40, IPar1 2), (0, 1), (30, 3) the list is [-40→2,
            ' 0→1, 30→3] and m_NTemp2 is 3. With no rows, the previous list and count stay as they
            ' were.
            If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                tmpFluido.m_NTemp2 = Dt.Rows.Count

                ReDim tmpFluido.m_QTemp2(0 To tmpFluido.m_NTemp2 - 1)
                For j = 0 To Dt.Rows.Count - 1
                    tmpFluido.m_QTemp2(j).value = Dt.Rows(j).Item("TMin")
                    tmpFluido.m_QTemp2(j).index = Dt.Rows(j).Item("IPar1")

                Next
            End If
            'Leggo le Pressioni
            Dt = GetFilledTable("SELECT IPar1,Tmin,Tmax FROM Tbl_ThermoPhisicalProperties" & " WHERE " & _
             "Ifreon= " & tmpFluido.IdFluido & _
                                " AND Ipar= " & 15 & " ORDER BY Tmin", cn)
            ' The pressure list is built the same way from Ipar 15, and it also takes the Tmin
            ' column as the value.
            If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                tmpFluido.m_NPress2 = Dt.Rows.Count

                ReDim tmpFluido.m_QPress2(0 To tmpFluido.m_NPress2 - 1)
                For j = 0 To Dt.Rows.Count - 1
                    tmpFluido.m_QPress2(j).value = Dt.Rows(j).Item("TMin")
                    tmpFluido.m_QPress2(j).index = Dt.Rows(j).Item("IPar1")

                Next
            End If
        End If

    End Sub

    Private Sub ReadParametriFLUIDO(ByRef tmpFluido As CFluido, ByVal cn As OleDb.OleDbConnection)

        ' LiquidoMischela is cleared first, so a missing table or an IdFluido other than 0, 1 or 2
        ' leaves it Nothing.
        tmpFluido.LiquidoMischela = Nothing
        'Controlo esistenza tabella
        If UtilityDB.ControllaEsistanzaTabella("Tbl_LiquidiPuri", cn) = False Then Exit Sub
        If UtilityDB.ControllaEsistanzaTabella("Tbl_LiquidiPuri_Equazioni", cn) = False Then Exit Sub
        If UtilityDB.ControllaEsistanzaTabella("Tbl_LiquidiMiscele", cn) = False Then Exit Sub

        ' IdFluido 0 selects pure liquid 1. IdFluido 1 and 2 select mixtures of liquid 1 with
        ' liquid 3 or liquid 4, at tmpFluido.Concentrazione.
        Select Case tmpFluido.IdFluido
            Case 0 'Acqua
                tmpFluido.LiquidoMischela = GetLiquidoPuro(1, cn)
            Case 1
                tmpFluido.LiquidoMischela = GetMiscela(3, tmpFluido.Concentrazione, cn)
            Case 2
                tmpFluido.LiquidoMischela = GetMiscela(4, tmpFluido.Concentrazione, cn)
        End Select

    End Sub

    ''' <summary>
    ''' Builds a two-component liquid. Slot 1 is liquid 1 at 1 - Concentrazione/100 and slot 2 is
    ''' IdLiquido at Concentrazione/100, so 30 gives fractions 0.7 and 0.3. The return type is
    ''' undeclared, so the CLiquido comes back as Object.
    ''' </summary>
    Private Function GetMiscela(ByVal IdLiquido As Integer, ByVal Concentrazione As Double, ByVal cn As OleDb.OleDbConnection)
        Dim Liq As New CLiquido
        Liq.m_nComponenti = 2
        ' ReDim to upper bound 2 gives indices 0..2, and only 1 and 2 are used.
        ReDim Liq.m_Miscela(Liq.m_nComponenti)
        Liq.m_Miscela(1).m_Fluido = GetLiquidoPuro(1, cn)
        Liq.m_Miscela(1).m_Perc = 1 - Concentrazione / 100
        Liq.m_Miscela(2).m_Fluido = GetLiquidoPuro(IdLiquido, cn)
        Liq.m_Miscela(2).m_Perc = Concentrazione / 100
        ' m_Loaded is set even if either GetLiquidoPuro call returned Nothing.
        Liq.m_Loaded = True
        Return Liq
    End Function

    ''' <summary>
    ''' Reads one pure liquid by IdLiquido. It returns Nothing when no row exists; otherwise it
    ''' returns a CLiquido with Pm1, ten tabulated property points and, when flagged, polynomial
    ''' coefficients.
    ''' </summary>
    Private Function GetLiquidoPuro(ByVal IdLiquido As Integer, ByVal cn As OleDb.OleDbConnection) As CLiquido
        Dim i As Long, j As Long
        Dim Dt As DataTable
        Dim Dtm As DataTable
        Dim Liq As CLiquido = Nothing


        Dt = GetFilledTable("SELECT * From Tbl_LiquidiPuri WHERE " & _
                        "(IdLiquido=" & CStr(IdLiquido) & ");", cn)
        If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
            Liq = New CLiquido
            Liq.m_IdLiquido = IdLiquido
            Liq.m_Pm = Dt.Rows(0).Item("Pm1")
            ' Columns T1..T10, D1..D10, Cs1..Cs10, Vs1..Vs10 and C1..C10 fill entries 1 to 10 of
            ' m_dbPropTF.
            For i = 1 To 10
                Liq.m_dbPropTF(i).Temperatura = Dt.Rows(0).Item("T" & CStr(i))
                Liq.m_dbPropTF(i).Densita = Dt.Rows(0).Item("D" & CStr(i))
                Liq.m_dbPropTF(i).CaloreSpecifico = Dt.Rows(0).Item("Cs" & CStr(i))
                Liq.m_dbPropTF(i).Viscosita = Dt.Rows(0).Item("Vs" & CStr(i))
                Liq.m_dbPropTF(i).CondTermica = Dt.Rows(0).Item("C" & CStr(i))
            Next
            ' Polinomi is read only if the column exists. m_Loaded is set only inside this branch,
            ' so without the column the liquid is returned with m_Loaded unchanged.
            If Dt.Columns.Contains("Polinomi") Then
                Liq.m_Polinomiale = Dt.Rows(0).Item("Polinomi")

                If Liq.m_Polinomiale = True Then
                    ' TMin, TMax and five coefficients each for Dn, Cs, Vs and Ct come from the
                    ' first equations row. Column suffix 1..5 maps to array index 0..4.
                    Dtm = GetFilledTable("SELECT * From Tbl_LiquidiPuri_Equazioni WHERE " & _
                                            "(IdLiquido=" & CStr(Liq.m_IdLiquido) & ");", cn)
                    If Dtm IsNot Nothing AndAlso Dtm.Rows.Count > 0 Then
                        Liq.m_dbPropTF_Poli.Tmin = Dtm.Rows(0).Item("TMin")
                        Liq.m_dbPropTF_Poli.Tmax = Dtm.Rows(0).Item("TMax")
                        For j = 1 To 5
                            Liq.m_dbPropTF_Poli.Dn(j - 1) = Dtm.Rows(0).Item("Dn" & j)
                            Liq.m_dbPropTF_Poli.Cs(j - 1) = Dtm.Rows(0).Item("Cs" & j)
                            Liq.m_dbPropTF_Poli.Vs(j - 1) = Dtm.Rows(0).Item("Vs" & j)
                            Liq.m_dbPropTF_Poli.Ct(j - 1) = Dtm.Rows(0).Item("Ct" & j)
                        Next
                    End If
                End If
                Liq.m_Loaded = True
            End If
        End If
        Return Liq
    End Function
#End Region

    ''' <summary>
    ''' Removes every occurrence of the eight fluid extensions, anywhere in the name, with a
    ''' case-sensitive replace. So "R410A.MIX" becomes "R410A", while "r410a.mix" is returned
    ''' unchanged.
    ''' </summary>
    Public Function PulisciNomeFluido(ByVal nome As String) As String
        Return Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nome, ".FLSP", ""), ".FGSP", ""), ".FLSM", ""), ".FGSM", ""), ".FLD", ""), ".MIX", ""), ".MXL", ""), ".MXG", "")
    End Function

End Class
