' Reads and writes tube definitions and their lookup data in the tube-category databases:
' typologies, subtypes, tube rows, thicknesses, porosity data, tube layouts, and the materials and
' application modes linked to a tube. Each method first finds a database with TrovaDB by index. It
' stops with Nothing, 0 or -1 when there is no database or no connection, and otherwise runs OleDb
' readers, commands or adapters on that connection. For tube rows, Tabella maps a subtype id to
' the table to use; an empty name ends the call, and the tube type passed with it selects which
' columns are read or written. An index of -1 means either scanning databases 0, 1, 2… until one
' is missing, or first finding the database that holds a given TubeUID.
Imports Common
Imports Common.Tipi
Imports System.Data.OleDb
Imports Utility

<ComClass(CDriverTubi.ClassId, CDriverTubi.InterfaceId, CDriverTubi.EventsId)> _
<TeltavelObject("Driver Tubi 'All In One'", 1000, Revisori.Nessuno)> _
Partial Public Class CDriverTubi
    Implements IDriverTubi

    ''' <summary>
    ''' COM clients bind to these three identifiers through the ComClass attribute above, so they
    ''' must not change while registered clients exist.
    ''' </summary>
    Public Const ClassId As String = "3d8a9cc0-fc45-4602-bb71-517d1294e388"
    Public Const InterfaceId As String = "bcabc4d4-f360-4591-9c16-5d6decfb6d46"
    Public Const EventsId As String = "c3942b77-8e67-4ab5-83dd-784431ce0c80"

    ''' <summary>
    ''' Every TrovaDB call in this class passes this category, so all index_db values count among
    ''' the tube databases only.
    ''' </summary>
    Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Tubi
    ''' <summary>
    ''' InizializzaTubo uses this to build materials from their UIDs, reading from the material
    ''' database index_db_mat rather than from the tube database.
    ''' </summary>
    Friend m_LoaderMateriali As New CDriverMateriali

#Region "IDriver - Tipologie"

    ''' <summary>
    ''' Returns the enabled typologies (Abilitato = -1 is the Access True value) as items with
    ''' Descrizione as text, IdTraduzione as ID and IdTipologia in the GUID slot. Tutte and Nessuna
    ''' take every row, while Shell, Coassiali and TubeInTube keep only rows whose column lists
    ''' id_modo. Batterie, Piastre and any other value add nothing, so the list comes back empty.
    ''' The method returns Nothing, not an empty list, when the database or its connection is
    ''' missing.
    ''' </summary>
    Public Function CaricaTipologieTubi(ByVal index_db As Integer, ByVal id_app As CategorieApplicazione, ByVal id_modo As Integer) As CUniList Implements IDriverTubi.CaricaTipologieTubi
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_Tipologie WHERE Abilitato = -1")
        While mRs.Read
            Select Case id_app
                Case CategorieApplicazione.Shell
                    ' This searches ";<id_modo>;" in ";" & SHELL, so only whole entries match.
                    ' With SHELL = "3;12;", id_modo 3 and 12 match and 2 does not.
                    ' id_modo = -1 keeps every enabled row.
                    If InStr(";" & mRs.Item("SHELL"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IdTipologia"))
                    End If
                Case CategorieApplicazione.Tutte, CategorieApplicazione.Nessuna
                    mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IdTipologia"))
                Case CategorieApplicazione.Coassiali
                    ' Same whole-entry match as the Shell case, checked against the COAX column;
                    ' TubeInTube below uses the TTnew column.
                    If InStr(";" & mRs.Item("COAX"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IdTipologia"))
                    End If
                Case CategorieApplicazione.TubeInTube
                    If InStr(";" & mRs.Item("TTnew"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IdTipologia"))
                    End If
                ' These two branches are empty, so the whole result stays empty for these
                ' applications.
                Case CategorieApplicazione.Batterie
                Case CategorieApplicazione.Piastre
            End Select
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    ''' <summary>
    ''' Works like CaricaTipologieTubi but for the subtypes of one typology, in OrderID order, with
    ''' IDSottotipologia in the GUID slot. IdTipologia is an Integer, so joining it into the SQL
    ''' text can only produce a number.
    ''' </summary>
    Public Function CaricaSottoTipologieTubi(ByVal index_db As Integer, ByVal IdTipologia As Integer, ByVal id_app As CategorieApplicazione, ByVal id_modo As Integer) As CUniList Implements IDriverTubi.CaricaSottoTipologieTubi
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_SottoTipologie WHERE IdTipologia=" & IdTipologia & " AND Abilitato = -1 ORDER BY OrderID")
        While mRs.Read
            Select Case id_app
                Case CategorieApplicazione.Shell
                    If InStr(";" & mRs.Item("SHELL"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IDSottotipologia"))
                    End If
                Case CategorieApplicazione.Tutte, CategorieApplicazione.Nessuna
                    mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IDSottotipologia"))
                Case CategorieApplicazione.Coassiali
                    If InStr(";" & mRs.Item("COAX"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IDSottotipologia"))
                    End If
                Case CategorieApplicazione.TubeInTube
                    If InStr(";" & mRs.Item("TTnew"), ";" & id_modo & ";") > 0 Or id_modo = -1 Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IDSottotipologia"))
                    End If
                Case CategorieApplicazione.Batterie
                Case CategorieApplicazione.Piastre
            End Select
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

#End Region

#Region "IDriver - Tubi"

    ''' <summary>
    ''' Lists the tubes of one subtype as items holding Descrizione, IdTuboLiscio, TubeUID and, in
    ''' the Obj slot, the database index they came from. If iApp is given, a tube is kept only when
    ''' Tbl_Applicazioni_Modalita_Tubo has at least one row for that application and its TubeUID.
    ''' With index_db = -1, the results of every database from 0 upward are merged.
    ''' </summary>
    Public Function CaricaListaTubi(ByVal index_db As Integer, ByVal Id_SottoTipologia As Integer, Optional ByVal iApp As CategorieApplicazione = CategorieApplicazione.Nessuna) As CUniList
        Dim mDB As CDatabaseMDB
        Dim mRs As OleDbDataReader
        Dim mTab As String
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer
        Dim mCxList As New CUniList

        If index_db <> -1 Then

            mDB = TrovaDB(c_CategoriaDB, index_db, "")
            If mDB Is Nothing Then Return Nothing
            If mDB.Connessione Is Nothing Then Return Nothing

            mTab = Tabella(Id_SottoTipologia, mType, mIdTipologia)
            ' A subtype with no table gives an empty list, not Nothing, so the -1 scan below
            ' carries on past it.
            If mTab <> "" Then
                mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  " & mTab & " ORDER BY IdTuboLiscio")
                While mRs.Read
                    If iApp = CategorieApplicazione.Nessuna Then
                        mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTuboLiscio"), mRs.Item("TubeUID"), index_db)
                    Else
                        ' One COUNT query runs per tube while the outer reader is still open; the
                        ' enum iApp goes into the SQL as its number, and the GUID goes as a
                        ' parameter.
                        Dim mRsCount As OleDbDataReader = ApriDataReader(mDB.Connessione, "SELECT COUNT(IdIndiceCalcolo) AS C FROM Tbl_Applicazioni_Modalita_Tubo WHERE IdApplicazione = " & iApp & " AND GUIDTubo = ?", "" & mRs.Item("TubeUID"))
                        mRsCount.Read()
                        If mRsCount.Item("C") > 0 Then
                            mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTuboLiscio"), mRs.Item("TubeUID"), index_db)
                        End If
                        mRsCount.Close()
                    End If
                End While
                mRs.Close()
                mRs = Nothing
            End If

        Else
            ' The scan calls itself for 0, 1, 2… and stops at the first index that returns
            ' Nothing, which is a missing database or connection. With databases 0 and 1 present,
            ' it calls 0, 1 and 2 and merges the first two. A gap in the indices ends the scan
            ' there.
            Dim mIndexDB As Integer = 0
            Dim mSubList As CUniList = CaricaListaTubi(mIndexDB, Id_SottoTipologia, iApp)

            While Not (mSubList Is Nothing)
                For j = 0 To mSubList.Count - 1
                    Dim mItem As CUniListItem = mSubList.Item(j)

                    ' Obj carries the database index set by the inner call, so the merged list
                    ' still tells which database each tube belongs to.
                    mCxList.AddItem(mItem.Text, mItem.ID, mItem.GUID, mItem.Obj)
                Next
                mIndexDB = mIndexDB + 1
                mSubList = CaricaListaTubi(mIndexDB, Id_SottoTipologia, iApp)
            End While
        End If

        Return mCxList
    End Function

    ''' <summary>
    ''' Returns the first database index, counting from 0, whose subtype table has a row with this
    ''' TubeUID; for a tube only in database 1 it returns 1. It returns -1 when the subtype has no
    ''' table or when it reaches an index with no database before finding the row. The result is an
    ''' Integer boxed in Object, which callers assign back into an Integer index.
    ''' </summary>
    Public Function GetIndexdb_byGUID(ByVal TubeGUID As String, ByVal id_sottotipologia As Integer) As Object
        Dim mDB As CDatabaseMDB
        Dim mIndexDB As Integer = 0
        Dim mTab As String
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer

        mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
        If mTab = "" Then Return -1

        ' The loop leaves only through a Return: either on a match or on the first missing
        ' database.
        While (True)
            mDB = TrovaDB(c_CategoriaDB, mIndexDB, "")
            If mDB Is Nothing Then Return -1
            If mDB.Connessione Is Nothing Then Return -1

            Dim mRS As OleDbDataReader = ApriDataReader(mDB.Connessione, "SELECT * From  " & mTab & " WHERE TubeUID=?;", TubeGUID)
            If mRS.Read = True Then
                mRS.Close()
                mRS = Nothing
                Return mIndexDB
            Else
                mRS.Close()
                mRS = Nothing
            End If
            mIndexDB += 1
        End While
    End Function

    ''' <summary>
    ''' Returns the outside diameter of one tube, or 0 when the database, table or row is missing.
    ''' For finned (Alettati) tubes it uses the diameter under the fin, DiamEstSottoAletta, because
    ''' those rows are read by that column rather than by DiametroEst in InizializzaTubo.
    ''' </summary>
    Public Function GetDiametroEsterno(ByVal index_db As Integer, ByVal GUID As String, ByVal id_sottotipologia As Integer) As Double
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(GUID, id_sottotipologia)
        End If

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        Dim mTab As String
        Dim mRs As OleDbDataReader
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer

        If mDB Is Nothing Then Return 0
        If mDB.Connessione Is Nothing Then Return 0

        mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
        If mTab = "" Then Return 0

        Dim mDiametro As Double
        mRs = ApriDataReader(mDB.Connessione, "SELECT * From " & mTab & " WHERE TubeUID = ?", GUID)
        mDiametro = 0
        If mRs.Read Then
            If mType = ETipoTubo.Alettati Then
                mDiametro = mRs.Item("DiamEstSottoAletta")
            Else
                mDiametro = mRs.Item("DiametroEst")
            End If
        End If
        mRs.Close()
        mRs = Nothing

        Return mDiametro
    End Function

    ''' <summary>
    ''' This builds a CTubo from the row with TubeUID = GUID, or returns Nothing when the database,
    ''' the table or the row is missing. Only nRigati, Porosi, Alettati and Grooved fill their own
    ''' fields; other types get only the common fields. Materials are read from the material database
    ''' index_db_mat, not from index_db.
    ''' </summary>
    Public Function InizializzaTubo(ByVal index_db As Integer, ByVal index_db_mat As Integer, ByVal GUID As String, ByVal id_sottotipologia As Integer) As Object Implements IDriverTubi.InizializzaTubo
        ' -1 means the caller does not know which database holds the tube, so it is looked up by
        ' GUID first.
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(GUID, id_sottotipologia)
        End If

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        Dim mTubo As CTubo
        Dim mTab As String
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer

        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
        If mTab = "" Then Return Nothing

        Dim mRs As OleDbDataReader = ApriDataReader(mDB.Connessione, "SELECT * From " & mTab & " WHERE TubeUID = ?", GUID)
        If mRs IsNot Nothing AndAlso mRs.Read Then
            mTubo = New CTubo
            With mTubo
                .Tipo = mType
                .IdTipologia = mIdTipologia
                .IdSottoTipologia = id_sottotipologia
                .GUID = mRs.Item("TubeUID").ToString
                .Descrizione = mRs.Item("Descrizione").ToString
                ' RapR1 and RapR2 are assigned straight from the row, without the "0" & guard used
                ' for the type-specific fields.
                .RapR1 = mRs.Item("RapR1")
                .RapR2 = mRs.Item("RapR2")

                Select Case mType
                    Case ETipoTubo.nRigati
                        ' Prefixing "0" turns a null column into "0", and so into 0, while a value
                        ' keeps its meaning: 2.5 becomes "02.5", which converts back to 2.5.
                        .DiametroEsterno.ValD("mm") = "0" & mRs.Item("DiametroEst")
                        .SpessoreInterno.ValD("mm") = "0" & mRs.Item("SpessoreMat1")
                        .SpessoreEsterno.ValD("mm") = "0" & mRs.Item("SpessoreMat2")
                        ' The inner diameter is not stored; it is derived after the three reads
                        ' above. Example: DiametroEst 20, SpessoreMat1 0.5 and SpessoreMat2 0.3
                        ' give 20 − (1 + 0.6) = 18.4, and SpessoreTubo = 0.8.
                        .DiametroInterno.ValD("mm") = .DiametroEsterno.ValD("mm") - (2 * .SpessoreInterno.ValD("mm") + 2 * .SpessoreEsterno.ValD("mm"))
                        .SpessoreTubo.ValD("mm") = .SpessoreInterno.ValD("mm") + .SpessoreEsterno.ValD("mm")
                        ' MaterialeTubo and MaterialeInterno both come from Material1UID through
                        ' two separate calls; SalvaTubo writes Material1UID back from
                        ' MaterialeInterno only. The "" & turns a null UID into an empty string.
                        .MaterialeTubo = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("Material1UID"))
                        .MaterialeInterno = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("Material1UID"))
                        .MaterialeEsterno = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("Material2UID"))
                        .CorrugFactor = "0" & mRs.Item("CorrugFactor")
                        ' SpessoreUID and ForoSetto are optional columns; when a table lacks them,
                        ' the new CTubo keeps its own values. A blank SpessoreUID is replaced by
                        ' the fixed key "#12#".
                        If UtilityDB.ControllaEsistenzaCampo(mRs, "SpessoreUID") Then
                            If Trim("" & mRs.Item("SpessoreUID")) <> "" Then
                                .SpessoreUID = Trim(mRs.Item("SpessoreUID"))
                            Else
                                .SpessoreUID = "#12#"
                            End If
                        End If
                        If UtilityDB.ControllaEsistenzaCampo(mRs, "ForoSetto") Then
                            ' The & "" turns a null ForoSetto into an empty string, so the else
                            ' branch sets 0.
                            If mRs.Item("ForoSetto") & "" <> "" Then
                                .ForoSetto.ValD("mm") = "0" & mRs.Item("ForoSetto")
                            Else
                                .ForoSetto.ValD("mm") = 0
                            End If
                        End If
                        .Code = "" & mRs.Item("Code")
                        .SurfaceFactor = "0" & mRs.Item("SurfaceFactor")

                    ' Porous tubes store both diameters directly, so nothing is derived.
                    ' IdTipoPorosity holds the IdPorosity key of Tbl_Dati_Porosity, the table read
                    ' by GetPorosityDataList and SetPorosityData.
                    Case ETipoTubo.Porosi
                        .DiametroInterno.ValD("mm") = "0" & mRs.Item("DiametroInt")
                        .DiametroEsterno.ValD("mm") = "0" & mRs.Item("DiametroEst")
                        .MaterialeTubo = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("MaterialUID"))
                        .SpessoreStrutturaPorosa.ValD("mm") = "0" & mRs.Item("SpessoreStrutturaPorosa")
                        .RaggioEffettivo.ValD("mm") = "0" & mRs.Item("RaggioEffettivo")
                        .IdTipoPorosity = "0" & mRs.Item("IdPorosity")

                    Case ETipoTubo.Alettati
                        .DiametroEsternoZonaPiana.ValD("mm") = "0" & mRs.Item("DEstZonaPiana")
                        .DiametroEsternoSottoAletta.ValD("mm") = "0" & mRs.Item("DiamEstSottoAletta")
                        .SpessoreSottoAletta.ValD("mm") = "0" & mRs.Item("SpessoreSottoAletta")
                        .AltezzaAletta.ValD("mm") = "0" & mRs.Item("AltezzaAletta")
                        .SpessoreAletta.ValD("mm") = "0" & mRs.Item("SpessoreAletta")
                        ' The fin count per metre is read from the column RapAletteMetro, and
                        ' SalvaTubo writes it back to the same column.
                        .NAletteMetro = "0" & mRs.Item("RapAletteMetro")
                        .MaterialeTubo = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("MaterialUID"))
                        .SupScambio_mq_m = "0" & mRs.Item("SupScambio_mq_m")
                        .RapR3 = "0" & mRs.Item("RapR3")
                        .SurfaceFactor = "0" & mRs.Item("SurfaceFactor")
                        .GlobalFactor = "0" & mRs.Item("GlobalFactor")
                        .Code = "" & mRs.Item("Code")
                        .ParteLisciaEsterna.ValD("mm") = "0" & mRs.Item("ParteLisciaEsterna")
                        .ParteLisciaInterna.ValD("mm") = "0" & mRs.Item("ParteLisciaInterna")

                    Case ETipoTubo.Grooved
                        .DiametroEsterno.ValD("mm") = "0" & mRs.Item("DiametroEst")
                        .SpessoreInterno.ValD("mm") = "0" & mRs.Item("SpessoreMat1")
                        .DiametroInterno.ValD("mm") = .DiametroEsterno.ValD("mm") - (2 * .SpessoreInterno.ValD("mm") + 2 * .SpessoreEsterno.ValD("mm"))
                        .SpessoreTubo.ValD("mm") = .SpessoreInterno.ValD("mm") + .SpessoreEsterno.ValD("mm")
                        .MaterialeTubo = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("Material1UID"))
                        .MaterialeInterno = m_LoaderMateriali.InizializzaMateriale(index_db_mat, "" & mRs.Item("Material1UID"))
                        .CorrugFactor = "0" & mRs.Item("CorrugFactor")
                        If UtilityDB.ControllaEsistenzaCampo(mRs, "SpessoreUID") Then
                            If Trim("" & mRs.Item("SpessoreUID")) <> "" Then
                                .SpessoreUID = Trim(mRs.Item("SpessoreUID"))
                            Else
                                .SpessoreUID = "#12#"
                            End If
                        End If
                        If UtilityDB.ControllaEsistenzaCampo(mRs, "ForoSetto") Then
                            If mRs.Item("ForoSetto") & "" <> "" Then
                                .ForoSetto.ValD("mm") = "0" & mRs.Item("ForoSetto")
                            Else
                                .ForoSetto.ValD("mm") = 0
                            End If
                        End If
                        .Code = "" & mRs.Item("Code")
                        .GroovesNumber = "0" & mRs.Item("GroovesNumber")
                        .FinHeight = "0" & mRs.Item("FinHeight")
                        .SpiralAngle = "0" & mRs.Item("SpiralAngle")
                        .ApexAngle = "0" & mRs.Item("ApexAngle")
                        .SurfaceFactor = "0" & mRs.Item("SurfaceFactor")
                End Select
            End With
            mRs.Close()
            mRs = Nothing
            Return mTubo
        Else
            mRs.Close()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes the row whose TubeUID equals the tube's GUID from its subtype table. It does nothing
    ''' when the database, connection or table is missing. A null GUID is sent as an empty string.
    ''' Rows for this GUID in Tbl_Materials_Comp and Tbl_Applications_Comp are not touched here.
    ''' </summary>
    Public Sub EliminaTubo(ByVal index_db As Integer, ByVal myTubo As CTubo, ByVal id_sottotipologia As Integer) Implements IDriverTubi.EliminaTubo
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(myTubo.GUID, id_sottotipologia)
        End If

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        Dim mTab As String
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer

        If mDB IsNot Nothing AndAlso mDB.Connessione IsNot Nothing Then
            mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
            If mTab <> "" Then
                Dim CmdTxt As String = "DELETE From  " & mTab & " WHERE [TubeUID] = ?"
                Dim Cmd As New OleDbCommand(CmdTxt, mDB.Connessione)
                ' OleDb binds parameters by position to the ? marks, so the name "@TubeUID" only
                ' labels the value.
                Cmd.Parameters.AddWithValue("@TubeUID", If(myTubo.GUID, ""))
                Cmd.ExecuteNonQuery()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts or updates one tube and returns its TubeUID; it returns Nothing when the database,
    ''' connection or table is missing. If no row matches myTubo.GUID, a new row gets a fresh GUID
    ''' and IdTuboLiscio, and the GUID is written back into myTubo so the caller holds the stored
    ''' key. The common fields and the type's own columns are then copied, and the adapter writes
    ''' the change.
    ''' </summary>
    Public Function SalvaTubo(ByVal index_db As Integer, ByVal myTubo As CTubo, ByVal id_sottotipologia As Integer) As String Implements IDriverTubi.SalvaTubo
        If index_db = -1 Then
            index_db = GetIndexdb_byGUID(myTubo.GUID, id_sottotipologia)
        End If

        Dim mDB As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")
        Dim mTab As String
        Dim mType As ETipoTubo
        Dim mIdTipologia As Integer

        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mTab = Tabella(id_sottotipologia, mType, mIdTipologia)
        If mTab = "" Then Return Nothing

        Dim mDS As New DataSet
        Dim mAdp As New OleDbDataAdapter("SELECT * From  " & mTab & " WHERE [TubeUID] = ?", mDB.Connessione)
        mAdp.SelectCommand.Parameters.AddWithValue("@TubeUID", If(myTubo.GUID, ""))
        ' The DataTable is named after mTab, and the Update call below must use that same name to
        ' find it.
        mAdp.Fill(mDS, mTab)
        Dim mTable As DataTable = mDS.Tables(mTab)
        Dim mRow As DataRow
        Dim mGuid As String

        If mTable.Rows.Count > 0 Then
            mRow = mTable.Rows(0)
        Else
            ' The new row is added to the table before its fields are set; nothing reaches the
            ' database until Update runs.
            mRow = mTable.NewRow
            mRow.Item("TubeUID") = UtilityDB.CreateGUID()
            mRow.Item("IdTuboLiscio") = UtilityDB.NewId(mDB.Connessione, mTab, "IdTuboLiscio")
            mTable.Rows.Add(mRow)
            myTubo.GUID = mRow.Item("TubeUID")
        End If
        mGuid = mRow.Item("TubeUID")

        mRow.Item("Descrizione") = myTubo.Descrizione
        mRow.Item("RapR1") = myTubo.RapR1
        mRow.Item("RapR2") = myTubo.RapR2

        With myTubo
            Select Case .Tipo
                Case ETipoTubo.nRigati
                    mRow.Item("DiametroEst") = myTubo.DiametroEsterno.ValD("mm")
                    mRow.Item("SpessoreMat1") = .SpessoreInterno.ValD("mm")
                    mRow.Item("SpessoreMat2") = .SpessoreEsterno.ValD("mm")
                    mRow.Item("CorrugFactor") = myTubo.CorrugFactor
                    ' Each material UID is cleared before it is assigned, so a missing material,
                    ' or one with an empty Descrizione, erases the stored link instead of leaving
                    ' the old one.
                    mRow.Item("Material1UID") = ""
                    If .MaterialeInterno IsNot Nothing AndAlso .MaterialeInterno.Descrizione <> "" Then
                        mRow.Item("Material1UID") = .MaterialeInterno.GUID
                    End If
                    ' The column checks mirror InizializzaTubo, so tables without these optional
                    ' columns can still be saved.
                    If UtilityDB.ControllaEsistenzaCampo(mRow, "SpessoreUID") Then
                        mRow.Item("SpessoreUID") = .SpessoreUID
                    End If
                    If UtilityDB.ControllaEsistenzaCampo(mRow, "ForoSetto") Then
                        mRow.Item("ForoSetto") = .ForoSetto.ValD("mm")
                    End If
                    mRow.Item("Material2UID") = ""
                    If .MaterialeEsterno IsNot Nothing AndAlso .MaterialeEsterno.Descrizione <> "" Then
                        mRow.Item("Material2UID") = .MaterialeEsterno.GUID
                    End If
                    mRow.Item("Code") = .Code
                    mRow.Item("SurfaceFactor") = myTubo.SurfaceFactor

                Case ETipoTubo.Porosi
                    ' Only for porous tubes is DiametroInterno stored; for nRigati and Grooved it
                    ' is derived again on load from the diameter and thicknesses.
                    mRow.Item("DiametroInt") = myTubo.DiametroInterno.ValD("mm")
                    mRow.Item("DiametroEst") = .DiametroEsterno.ValD("mm")
                    mRow.Item("MaterialUID") = ""
                    If .MaterialeTubo IsNot Nothing AndAlso .MaterialeTubo.Descrizione <> "" Then
                        mRow.Item("MaterialUID") = .MaterialeTubo.GUID
                    End If
                    mRow.Item("SpessoreStrutturaPorosa") = .SpessoreStrutturaPorosa.ValD("mm")
                    mRow.Item("RaggioEffettivo") = .RaggioEffettivo.ValD("mm")
                    mRow.Item("IdPorosity") = .IdTipoPorosity

                Case ETipoTubo.Alettati
                    mRow.Item("DEstZonaPiana") = .DiametroEsternoZonaPiana.ValD("mm")
                    mRow.Item("DiamEstSottoAletta") = .DiametroEsternoSottoAletta.ValD("mm")
                    mRow.Item("SpessoreSottoAletta") = .SpessoreSottoAletta.ValD("mm")
                    mRow.Item("AltezzaAletta") = .AltezzaAletta.ValD("mm")
                    mRow.Item("SpessoreAletta") = .SpessoreAletta.ValD("mm")
                    mRow.Item("RapAletteMetro") = .NAletteMetro
                    mRow.Item("MaterialUID") = ""
                    If .MaterialeTubo IsNot Nothing AndAlso .MaterialeTubo.Descrizione <> "" Then
                        mRow.Item("MaterialUID") = .MaterialeTubo.GUID
                    End If
                    mRow.Item("SupScambio_mq_m") = .SupScambio_mq_m
                    mRow.Item("RapR3") = .RapR3
                    mRow.Item("SurfaceFactor") = .SurfaceFactor
                    mRow.Item("GlobalFactor") = .GlobalFactor
                    mRow.Item("Code") = .Code
                    mRow.Item("ParteLisciaEsterna") = .ParteLisciaEsterna.ValD("mm")
                    mRow.Item("ParteLisciaInterna") = .ParteLisciaInterna.ValD("mm")

                Case ETipoTubo.Grooved
                    ' Grooved rows store one thickness (SpessoreMat1) and one material
                    ' (Material1UID, from MaterialeInterno), with no SpessoreMat2 or Material2UID.
                    mRow.Item("DiametroEst") = myTubo.DiametroEsterno.ValD("mm")
                    mRow.Item("SpessoreMat1") = .SpessoreInterno.ValD("mm")
                    mRow.Item("CorrugFactor") = myTubo.CorrugFactor
                    mRow.Item("SurfaceFactor") = myTubo.SurfaceFactor
                    mRow.Item("Material1UID") = ""
                    If .MaterialeInterno IsNot Nothing AndAlso .MaterialeInterno.Descrizione <> "" Then
                        mRow.Item("Material1UID") = .MaterialeInterno.GUID
                    End If
                    If UtilityDB.ControllaEsistenzaCampo(mRow, "SpessoreUID") Then
                        mRow.Item("SpessoreUID") = .SpessoreUID
                    End If
                    If UtilityDB.ControllaEsistenzaCampo(mRow, "ForoSetto") Then
                        mRow.Item("ForoSetto") = .ForoSetto.ValD("mm")
                    End If
                    mRow.Item("Code") = .Code
                    mRow.Item("GroovesNumber") = .GroovesNumber
                    mRow.Item("FinHeight") = .FinHeight
                    mRow.Item("SpiralAngle") = .SpiralAngle
                    mRow.Item("ApexAngle") = .ApexAngle
            End Select
        End With

        ' Creating the builder attaches generated INSERT and UPDATE commands to the adapter from
        ' its SELECT. The variable itself is never read, but without it Update cannot write. The
        ' builder needs the SELECT to return a key column.
        Dim mCom As New OleDbCommandBuilder(mAdp)
        mAdp.Update(mDS, mTab)

        Return mGuid
    End Function

#End Region

#Region "IDriver - Spessori"

    ''' <summary>
    ''' Lists every row of Tbl_Spessori, with SpessoreTubo as text, IdSpessore as ID and SpessoreUID
    ''' in the GUID slot. There is no ORDER BY, so the order is whatever the database returns.
    ''' </summary>
    Public Function CaricaSpessoriTubi(ByVal index_db As Integer) As CUniList Implements IDriverTubi.CaricaSpessoriTubi
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As CUniList

        '
        ' Carica gli spessori disponibili nel database
        ' 
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        '
        ' Carica gli spessori
        mRS = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_Spessori")
        mCxList = New CUniList
        While mRS.Read
            mCxList.AddItem(mRS.Item("SpessoreTubo").ToString, mRS.Item("IdSpessore"), mRS.Item("SpessoreUID"))
        End While
        mRS.Close()
        mRS = Nothing
        Return mCxList
    End Function

    ''' <summary>
    ''' IDSpessore fills both the ID and the GUID slot of each item.
    ''' </summary>
    Public Function CaricaTipiSpessoriTubi(index_db As Integer) As CUniList Implements IDriverTubi.CaricaTipiSpessoriTubi
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As CUniList

        '
        ' Carica i tipi di spessore disponibili nel database
        ' 
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        '
        ' Carica i tipi di spessore
        mRS = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_TipiSpessori ORDER BY IDSpessore")
        mCxList = New CUniList
        While mRS.Read
            mCxList.AddItem(mRS.Item("Descrizione"), mRS.Item("IDSpessore"), mRS.Item("IDSpessore"))
        End While
        mRS.Close()
        mRS = Nothing
        Return mCxList
    End Function

    ''' <summary>
    ''' Unlike CaricaSpessoriTubi, this filters by Tipo, shows Descrizione as text and sorts by
    ''' Spessore from largest to smallest.
    ''' </summary>
    Public Function CaricaSpessoriTubiByTipo(ByVal index_db As Integer, ByVal TipoSpessore As String) As CUniList Implements IDriverTubi.CaricaSpessoriTubiByTipo
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRS = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Spessori WHERE Tipo=? ORDER BY Spessore DESC", TipoSpessore)
        mCxList = New CUniList
        While mRS.Read
            mCxList.AddItem(mRS.Item("Descrizione"), mRS.Item("IdSpessore"), mRS.Item("SpessoreUID"))
        End While
        mRS.Close()
        mRS = Nothing
        Return mCxList
    End Function

    ''' <summary>
    ''' Returns 0, the Double default, when the database is missing or no row has this SpessoreUID.
    ''' If several rows share the UID, the DESC order makes the largest Spessore win.
    ''' </summary>
    Public Function GetSpessoreValore(ByVal index_db As Integer, ByVal guid_spessore As String) As Double Implements IDriverTubi.GetSpessoreValore
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mValore As Double

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return 0
        If mDB.Connessione Is Nothing Then Return 0

        mRS = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Spessori WHERE SpessoreUID=? ORDER BY Spessore DESC", guid_spessore)
        If mRS.Read Then
            mValore = mRS.Item("Spessore")
        End If
        mRS.Close()
        mRS = Nothing
        Return mValore
    End Function

    ''' <summary>
    ''' Returns Nothing when the database or connection is missing, but "" when the UID has no row,
    ''' so callers see two different empty results.
    ''' </summary>
    Public Function GetTipoSpessoreByUID(ByVal index_db As Integer, ByVal guid_spessore As String) As String Implements IDriverTubi.GetTipoSpessoreByUID
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mTipo As String

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRS = ApriDataReader(mDB.Connessione, "SELECT Tipo FROM Tbl_Spessori WHERE SpessoreUID=?", guid_spessore)
        If mRS.Read Then
            mTipo = mRS.Item("Tipo").ToString
        Else
            mRS.Close()
            Return ""
        End If
        mRS.Close()
        mRS = Nothing
        Return mTipo
    End Function

    ''' <summary>
    ''' Always reads database 0. It returns True when that database or its connection is missing. It
    ''' returns SensibileSpessori for the subtype's row, or False when there is no row, because the
    ''' implicit return value was never set.
    ''' </summary>
    Public Function TipologiaSpessori(id_sottotipologia As Integer) As Boolean
        Dim mRS As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, 0, "")
        If mDB Is Nothing Then Return True
        If mDB.Connessione Is Nothing Then Return True


        mRS = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From Tbl_Sottotipologie WHERE IDSottotipologia=" & id_sottotipologia & ";")

        If mRS.Read Then
            ' Assigning to the function name sets its return value; the Return on the next line
            ' then hands it back.
            TipologiaSpessori = mRS.Item("SensibileSpessori")
            mRS.Close()
            Return TipologiaSpessori
        Else
            mRS.Close()
            mRS = Nothing
        End If
    End Function

#End Region

#Region "Data - Material"

    ''' <summary>
    ''' Returns the material GUIDs linked to a tube in Tbl_Materials_Comp, each item holding the
    ''' GUID as both text and GUID, with ID -1. With index_db = -1, it merges databases 0, 1, 2…
    ''' until one is missing, like CaricaListaTubi. The database index is not kept here, and a GUID
    ''' found in two databases appears twice.
    ''' </summary>
    Public Function CaricaCompMat(ByVal index_db As Integer, ByVal tube_guid As String) As CUniList

        Dim mDB As CDatabaseMDB
        Dim mRS As OleDbDataReader
        Dim mCxList As CUniList

        ' Carica i tubi disponibili nel database
        mCxList = New CUniList

        If index_db <> -1 Then

            ' Carica i materiali
            mDB = TrovaDB(c_CategoriaDB, index_db, "")
            If mDB Is Nothing Then Return Nothing
            If mDB.Connessione Is Nothing Then Return Nothing
            mRS = ApriDataReader(mDB.Connessione, "SELECT * From Tbl_Materials_Comp WHERE GuidTube=?", tube_guid)
            While mRS.Read
                mCxList.AddItem(mRS.Item("GuidMaterial"), -1, mRS.Item("GuidMaterial"))
            End While
            mRS.Close()
            mRS = Nothing

        Else
            Dim mIndexDB As Integer = 0
            Dim mSubList As CUniList = CaricaCompMat(mIndexDB, tube_guid)

            While Not (mSubList Is Nothing)
                For j = 0 To mSubList.Count - 1
                    Dim mItem As CUniListItem = mSubList.Item(j)

                    mCxList.AddItem(mItem.Text, mItem.ID, mItem.GUID)
                Next
                mIndexDB = mIndexDB + 1
                mSubList = CaricaCompMat(mIndexDB, tube_guid)
            End While
        End If

        Return mCxList

    End Function

    ''' <summary>
    ''' Replaces the tube's material links: it deletes every row for tube_guid and then adds one row
    ''' per distinct GUID in lst. Example: lst A, B, A stores A and B. The DELETE is executed at
    ''' once, before Update, so a failure while adding leaves the tube with no links. It returns
    ''' True, or Nothing when the database or connection is missing.
    ''' </summary>
    Public Function SalvaCompMat(ByVal index_db As Integer, tube_guid As String, lst As CUniList) As Object

        Dim mDB As CDatabaseMDB
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim mDS As New DataSet
        Dim mAd As OleDb.OleDbDataAdapter
        Dim mDT As DataTable
        Dim mNewRow As DataRow

        Dim CmdTxt = "DELETE * FROM Tbl_Materials_Comp WHERE GuidTube = ?"
        Dim Cmd As New OleDbCommand(CmdTxt, mDB.Connessione)
        Cmd.Parameters.AddWithValue("@GuidTube", If(tube_guid, ""))
        Cmd.ExecuteNonQuery()

        Dim bIsIn As Boolean
        ' After the delete, this SELECT returns no rows, but it gives the table schema for NewRow
        ' and the query the command builder needs.
        mAd = New OleDbDataAdapter("SELECT * From Tbl_Materials_Comp WHERE [GuidTube] = ?", mDB.Connessione)
        mAd.SelectCommand.Parameters.AddWithValue("@GuidTube", If(tube_guid, ""))
        mAd.Fill(mDS, "Tbl_Materials_Comp")
        mDT = mDS.Tables("Tbl_Materials_Comp")
        ' The inner scan also sees rows added earlier in this loop, which is what skips duplicates
        ' inside lst.
        For i = 0 To lst.Count - 1
            bIsIn = False
            ' Vedo se è già presente
            For l = 0 To mDT.Rows.Count - 1
                mNewRow = mDT.Rows(l)
                If (mNewRow.Item("GuidMaterial") = lst.Item(i).GUID) Then
                    bIsIn = True
                    Exit For
                End If
            Next
            If Not bIsIn Then   ' Se non trovo l'indice cercato -> NUOVA RIGA
                mNewRow = mDT.NewRow()
                mNewRow.Item("GuidTube") = tube_guid
                mNewRow.Item("GuidMaterial") = lst.Item(i).GUID
                mDT.Rows.Add(mNewRow)
            End If
        Next
        Dim mCom As New OleDbCommandBuilder(mAd)
        mAd.Update(mDS, "Tbl_Materials_Comp")

        Return True

    End Function

    ''' <summary>
    ''' Replaces the tube's application/mode links in Tbl_Applications_Comp with one row per row of
    ''' lst, reading its AppID, ModeID and MultiCalc columns, the shape CaricaCompAppMode returns.
    ''' Unlike SalvaCompMat, it does not skip duplicate rows. The DELETE runs before the inserts are
    ''' written.
    ''' </summary>
    Public Function SalvaCompAppMode(ByVal index_db As Integer, ByVal tube_guid As String, lst As DataTable) As Object

        Dim mDB As CDatabaseMDB
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim mDS As New DataSet
        Dim mAd As OleDb.OleDbDataAdapter
        Dim mDT As DataTable
        Dim mNewRow As DataRow

        Dim CmdTxt = "DELETE * FROM Tbl_Applications_Comp WHERE GuidTube = ?"
        Dim Cmd As New OleDbCommand(CmdTxt, mDB.Connessione)
        Cmd.Parameters.AddWithValue("@GuidTube", If(tube_guid, ""))
        Cmd.ExecuteNonQuery()

        mAd = New OleDbDataAdapter("SELECT * From Tbl_Applications_Comp WHERE [GuidTube] = ?", mDB.Connessione)
        mAd.SelectCommand.Parameters.AddWithValue("@GuidTube", If(tube_guid, ""))
        mAd.Fill(mDS, "Tbl_Applications_Comp")
        mDT = mDS.Tables("Tbl_Applications_Comp")
        For i = 0 To lst.Rows.Count - 1

            mNewRow = mDT.NewRow()
            mNewRow.Item("IdApplicazione") = lst.Rows(i).Item("AppID")
            mNewRow.Item("IdModalita") = lst.Rows(i).Item("ModeID")
            mNewRow.Item("GUIDTube") = tube_guid
            ' MultiCalc is stored as 0 for False and -1, the Access True value, for anything else.
            mNewRow.Item("MultiCalc") = IIf(lst.Rows(i).Item("MultiCalc") = False, 0, -1)
            mDT.Rows.Add(mNewRow)

        Next
        Dim mCom As New OleDbCommandBuilder(mAd)
        mAd.Update(mDS, "Tbl_Applications_Comp")

        Return True

    End Function

    ''' <summary>
    ''' Loads the application/mode links of one tube into a new DataTable with columns AppID,
    ''' ModeID, GUIDTube and MultiCalc. These columns are added without a type and so hold strings.
    ''' It returns Nothing when the database or connection is missing, and an empty table with the
    ''' columns when the tube has no links.
    ''' </summary>
    Public Function CaricaCompAppMode(ByVal index_db As Integer, tube_guid As String) As System.Data.DataTable

        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim lst As New System.Data.DataTable

        lst.Columns.Add("AppID")
        lst.Columns.Add("ModeID")
        lst.Columns.Add("GUIDTube")
        lst.Columns.Add("MultiCalc")

        ' Carica i tubi disponibili nel database
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        ' Carica le applicazioni
        mRs = ApriDataReader(mDB.Connessione, "SELECT * From Tbl_Applications_Comp WHERE GuidTube=?", tube_guid)
        While mRs.Read
            ' A stored MultiCalc of 0 becomes False and any other value True, the reverse of the
            ' mapping in SalvaCompAppMode.
            lst.Rows.Add(mRs.Item("IdApplicazione"), mRs.Item("IdModalita"), mRs.Item("GUIDTube"), IIf(mRs.Item("MultiCalc") = 0, False, True))
        End While
        mRs.Close()
        mRs = Nothing

        Return lst

    End Function

#End Region

#Region "Data - Porosity"

    ''' <summary>
    ''' Items carry Descrizione as text and IdPorosity, converted to a string, as the ID; the other
    ''' slots are not set.
    ''' </summary>
    Public Function GetPorosityDataList(ByVal index_db As Integer) As CUniList
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As CUniList
        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * FROM Tbl_Dati_Porosity")
        mCxList = New CUniList

        While mRs.Read
            mCxList.AddItem(mRs.Item("Descrizione").ToString, mRs.Item("IdPorosity").ToString)
        End While
        mRs.Close()
        mRs = Nothing


        Return mCxList

    End Function

    ''' <summary>
    ''' Looks up one porosity record by its description and fills the four ByRef outputs. When the
    ''' database is missing or no row matches, the outputs keep the values the caller passed in, so
    ''' callers should preset them.
    ''' </summary>
    Public Sub SetPorosityData(ByVal index_db As Integer, ByVal DescPor As String, ByRef Id As Integer, ByRef Porosity As Double, ByRef PoreRadius As Double, ByRef Permeability As Double)
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Exit Sub
        If mDB.Connessione Is Nothing Then Exit Sub

        mRs = ApriDataReader(mDB.Connessione, "SELECT * FROM Tbl_Dati_Porosity WHERE Descrizione=?", DescPor)

        If mRs.Read Then
            Id = mRs.Item("IdPorosity")
            Porosity = mRs.Item("Porosity")
            PoreRadius = mRs.Item("PoreRadius")
            Permeability = mRs.Item("Permeability")
        End If
        mRs.Close()
        mRs = Nothing
    End Sub


#End Region

#Region "Data - Disposizione Tubi"

    ''' <summary>
    ''' Items hold Descrizione as text, IdTraduzione as ID and IdDisposizione in the GUID slot, in
    ''' database order.
    ''' </summary>
    Public Function CaricaDisposizioniTubi(ByVal index_db As Integer) As CUniList Implements IDriverTubi.CaricaDisposizioniTubi
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB
        Dim mCxList As New CUniList

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From  Tbl_DisposizioneTubi")
        While mRs.Read
            mCxList.AddItem(mRs.Item("Descrizione"), mRs.Item("IdTraduzione"), mRs.Item("IdDisposizione"))
        End While
        mRs.Close()
        mRs = Nothing

        Return mCxList
    End Function

    ''' <summary>
    ''' The guid argument is an Integer matched against IdDisposizione. The loop keeps the
    ''' Descrizione of the last matching row, and Ret stays Nothing when none matches.
    ''' </summary>
    Public Function GetDisposizioneTuboByGUID(ByVal index_db As Integer, ByVal guid As Integer) As String
        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim Ret As String
        mRs = UtilityDB.OpenDataReader(mDB.Connessione, "SELECT * From Tbl_DisposizioneTubi WHERE IdDisposizione=" & guid)
        While mRs.Read
            Ret = mRs.Item("Descrizione")
        End While
        mRs.Close()
        mRs = Nothing

        Return Ret
    End Function

    ''' <summary>
    ''' The reverse lookup: returns the IdDisposizione of the last row with this description,
    ''' converted to a string, or Nothing when none matches.
    ''' </summary>
    Public Function GetDisposizioneTuboByDescr(ByVal index_db As Integer, ByVal descr As String) As String

        Dim mRs As OleDbDataReader
        Dim mDB As CDatabaseMDB

        mDB = TrovaDB(c_CategoriaDB, index_db, "")
        If mDB Is Nothing Then Return Nothing
        If mDB.Connessione Is Nothing Then Return Nothing

        Dim Ret As String
        mRs = ApriDataReader(mDB.Connessione, "SELECT * From Tbl_DisposizioneTubi WHERE Descrizione=?", descr)
        While mRs.Read
            Ret = mRs.Item("IdDisposizione")
        End While
        mRs.Close()
        mRs = Nothing

        Return Ret

    End Function


#End Region

    ''' <summary>
    ''' Binds one positional parameter per value, in the order of the ? marks in sql, so the number
    ''' and order of values must match the marks. Nothing is sent as "", so a missing GUID matches
    ''' only empty stored values. The caller owns the returned reader and must close it.
    ''' </summary>
    Private Function ApriDataReader(ByVal connessione As OleDbConnection, ByVal sql As String, ByVal ParamArray valori() As Object) As OleDbDataReader
        Dim mCmd As New OleDbCommand(sql, connessione)
        For Each mValore As Object In valori
            mCmd.Parameters.AddWithValue("?", If(mValore, ""))
        Next
        Return mCmd.ExecuteReader()
    End Function

End Class
