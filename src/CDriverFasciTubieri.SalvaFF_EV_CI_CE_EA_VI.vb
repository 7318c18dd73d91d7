' Persists a heat-exchanger bundle object (Common.CFascioTubiero) as one row of a database table,
' with one save function per exchanger kind that differs mainly in the target table. Each function
' finds the heat-exchanger database by index through TrovaDB and loads the row whose ExchangerUID
' equals the object's GUID into a DataSet. It then either edits that row or creates a new one with
' a fresh UID and ExchangerID. The object's geometry, tube, factor, nozzle, plate, series and TEMA
' fields are copied into the row, and an OleDbCommandBuilder generates the INSERT or UPDATE that
' Adapter.Update runs. The UID of the saved row is returned, or Nothing when the database entry or
' its connection is not available.
Imports XMLDriver_SOAP
Imports Common
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports Utility

Partial Public Class CDriverFasciTubieri

#Region " Save "

#Region " FF "
    ''' <summary>
    ''' Saves the bundle into Tbl_Exch_FluidFluid and returns the ExchangerUID of the row written.
    ''' Example: with scambiatore.GUID "A1" and no matching row, a new row gets a freshly created
    ''' UID (say "B2") and the next ExchangerID, Update inserts it, and "B2" is returned. This
    ''' function does not change scambiatore.GUID, so the returned value is how the caller learns
    ''' the stored key. With a matching row, that row is updated and "A1" comes back.
    ''' </summary>
    Private Function SalvaScambiatore_FF(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        ' Both guards return Nothing before any query runs, so a caller must read a Nothing result
        ' as nothing saved, not as an empty key. TrovaDB is called again for each later use of the
        ' connection rather than kept in a local.
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        ' The OleDb provider binds parameters by position, so the single ? placeholder takes the
        ' one parameter added next, and the name @ExchangerUID is only a label. SELECT * brings
        ' every column into the DataTable, which lets the command builder produce commands that
        ' cover all the fields assigned below.
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_FluidFluid WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        ' A GUID of Nothing is coalesced to an empty string, so the parameter always carries a
        ' string value.
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        ' Fill opens the connection for the query if it is closed and puts it back in its previous
        ' state afterwards, so this function does no explicit open or close.
        Adapter.Fill(ds, "Tbl_Exch_FluidFluid")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_FluidFluid")

        ' Only the first matching row is edited. If several rows share the same ExchangerUID, the
        ' others are left untouched. Edits make the row Modified, which Update turns into an
        ' UPDATE statement.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            ' No row exists for this GUID, so a new row is built from the schema that Fill loaded.
            ' Its UID comes from UtilityDB.CreateGUID, not from scambiatore.GUID. Its ExchangerID
            ' comes from UtilityDB.NewId, which queries the same connection for this table and
            ' column.
            row_fascio_tubiero = dt.NewRow
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_FluidFluid", "ExchangerID")
            ' Adding the row marks it Added, so Update issues an INSERT for it. Any column not
            ' assigned below keeps the value the new row was created with.
            dt.Rows.Add(row_fascio_tubiero)
        End If

        ' The key is read before the field copy. ExchangerUID is not assigned afterwards, so this
        ' is the key of whichever row, existing or new, gets written. The Object-to-String
        ' assignment relies on implicit conversion.
        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            ' Length-type properties are written through ValD("mm"), so every length column in the
            ' row is requested in the same unit. This covers tube length, baffle spacing, first
            ' and last baffle distance and Delta_LastBaffle_Connection.
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' Tube columns are written only when a tube is attached. Without one, an existing row
            ' keeps its stored tube data and a new row keeps its initial values, so removing the
            ' tube from the object does not clear these columns.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            ' The six factor properties are copied with no conversion. The overall and surface
            ' factors come first, then one pair for the tube side and one for the shell side, each
            ' mapped as RatioR1 then RatioR2.
            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' The four nozzle GUIDs map in a fixed order: BocchUID1 is the tube-side inlet,
            ' BocchUID2 the tube-side outlet, BocchUID3 the shell-side inlet and BocchUID4 the
            ' shell-side outlet. Each is set only when its connection object exists. For example,
            ' a shell-side outlet removed after an earlier save leaves its old GUID in BocchUID4.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            ' Like the nozzles, PlateGUID is written only when a tube plate is attached; otherwise
            ' the stored value is kept.
            If .PiastraTubiera IsNot Nothing Then
                row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID
            End If

            ' Series identifiers go in both as a numeric id and as a GUID, next to OrderID, all
            ' copied without checks.
            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            ' The TEMA front-end, shell and rear-end types, the baffle type and the attachment
            ' position are copied directly, with no mapping or validation in this code.
            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi
            ' Of the six save functions, only this one writes Tubo_IndiceCalcolo.
            row_fascio_tubiero("Tubo_IndiceCalcolo") = .Tubo_Indice_Calcolo

        End With

        ' The builder is never referenced again, but it must be created before Update.
        ' Constructing it attaches it to the adapter, which then derives INSERT and UPDATE
        ' commands from the SELECT. That derivation needs the SELECT to return a primary key or
        ' unique column, otherwise updating an existing row fails.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        ' Sends the single pending row to the database. Any provider error propagates out
        ' unhandled, so no UID is returned in that case and nothing from this call is saved.
        Adapter.Update(ds, "Tbl_Exch_FluidFluid")

        Return FascioTubieroUID

    End Function
#End Region


#Region " EV "
    ''' <summary>
    ''' Performs the same upsert as the fluid-fluid save, aimed at Tbl_Exch_Evap_refr_int. It
    ''' returns the saved row's ExchangerUID, or Nothing when the heat-exchanger database entry or
    ''' its connection cannot be found.
    ''' </summary>
    Private Function SalvaScambiatore_EV(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        ' The table name appears in the SELECT, in Fill, in NewId, in the DataTable lookup and in
        ' Update. All of these must name the same table, because Update works on the DataTable
        ' that Fill stored under that name.
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Evap_refr_int WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        Adapter.Fill(ds, "Tbl_Exch_Evap_refr_int")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_Evap_refr_int")

        ' The existing row is reused so that repeated saves of the same object update one record
        ' instead of inserting duplicates.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            row_fascio_tubiero = dt.NewRow
            ' A new record gets its own generated UID, and the object's GUID is not written into
            ' the row here.
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_Evap_refr_int", "ExchangerID")
            dt.Rows.Add(row_fascio_tubiero)
        End If

        ' This is the value returned at the end, fixed before any object field is copied.
        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' None of the six tube columns is assigned when Tubo is Nothing.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' Each nozzle column keeps its previous value whenever the matching connection object
            ' is absent.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID

            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            ' Delta_LastBaffle_Connection is the last length written in millimetres, following the
            ' same ValD("mm") pattern as the geometry block above.
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi

        End With

        ' Creating the builder before Update gives the adapter generated commands: an INSERT for a
        ' newly added row, an UPDATE for the reused one.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, "Tbl_Exch_Evap_refr_int")

        ' Returns the generated UID for a new row or the looked-up UID for an existing one.
        Return FascioTubieroUID

    End Function
#End Region

#Region " CI "
    ''' <summary>
    ''' Saves into Tbl_Exch_Cond_refr_int with the same lookup, create-or-reuse and copy steps. It
    ''' returns Nothing only from the two guards at the top; otherwise it returns the ExchangerUID
    ''' of the row passed to Update.
    ''' </summary>
    Private Function SalvaScambiatore_CI(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        ' A database entry with no connection object is treated the same as a missing entry, and
        ' both give Nothing.
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Cond_refr_int WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        ' Nothing is coalesced to an empty string for the parameter value.
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        Adapter.Fill(ds, "Tbl_Exch_Cond_refr_int")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_Cond_refr_int")

        ' When the query finds no row, Rows.Count is zero and a new row is built. Otherwise row 0
        ' is taken.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            row_fascio_tubiero = dt.NewRow
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            ' NewId runs against the connection while the row is being built, so the ExchangerID
            ' is chosen here and not when Update runs.
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_Cond_refr_int", "ExchangerID")
            dt.Rows.Add(row_fascio_tubiero)
        End If

        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            ' Lengths are stored through ValD("mm"), like every other length column in this row.
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' Tube data is written only with a tube present. Otherwise the tube columns are left
            ' as they were.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' A nozzle absent on the object keeps whatever GUID the column already held.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID

            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            ' Mani_Pos takes PosizioneAttacchi unchanged.
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi

        End With

        ' The unused-looking builder is what supplies the adapter's INSERT and UPDATE commands, so
        ' removing it breaks Update.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, "Tbl_Exch_Cond_refr_int")

        ' Returns the key captured before the field copy.
        Return FascioTubieroUID

    End Function
#End Region

#Region " CE "
    ''' <summary>
    ''' Saves into Tbl_Exch_Cond_refr_est and returns the ExchangerUID written, or Nothing when the
    ''' database entry or its connection is missing.
    ''' </summary>
    Private Function SalvaScambiatore_CE(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        ' The single positional ? is filled by the one parameter added next.
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Cond_refr_est WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        Adapter.Fill(ds, "Tbl_Exch_Cond_refr_est")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_Cond_refr_est")

        ' An existing row is edited in place; otherwise a new row with a generated UID and
        ' ExchangerID is added.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            row_fascio_tubiero = dt.NewRow
            ' The new row's UID is generated and does not come from scambiatore.GUID.
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_Cond_refr_est", "ExchangerID")
            dt.Rows.Add(row_fascio_tubiero)
        End If

        ' This key stays valid for the return because nothing below reassigns ExchangerUID.
        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' The tube block is skipped as a whole when Tubo is Nothing.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' The BocchUID1 to BocchUID4 order is tube inlet, tube outlet, shell inlet, shell
            ' outlet; each is written only if present.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID

            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi

        End With

        ' The builder must be attached before Update runs.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, "Tbl_Exch_Cond_refr_est")

        ' Returns the UID of the row just written.
        Return FascioTubieroUID

    End Function
#End Region

#Region " EA "
    ''' <summary>
    ''' Saves into Tbl_Exch_Evap_Flooded with the same steps as the other save functions, returning
    ''' the saved ExchangerUID or Nothing from the guards.
    ''' </summary>
    Private Function SalvaScambiatore_EA(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        ' The SELECT filters on ExchangerUID, so at most the rows for this one exchanger are
        ' loaded into the DataSet.
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_Evap_Flooded WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        Adapter.Fill(ds, "Tbl_Exch_Evap_Flooded")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_Evap_Flooded")

        ' A GUID with no stored row leads to a new record, and the caller receives the new UID
        ' rather than its own GUID.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            row_fascio_tubiero = dt.NewRow
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            ' ExchangerID is taken from UtilityDB.NewId on this table before insertion.
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_Evap_Flooded", "ExchangerID")
            dt.Rows.Add(row_fascio_tubiero)
        End If

        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' Tube columns are untouched when no tube is attached.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            ' A missing connection object leaves its BocchUID column unchanged rather than
            ' cleared.
            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID

            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            ' Delta_LastBaffle_Connection is requested in millimetres like the other lengths.
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi


        End With

        ' Update runs an INSERT for an added row or an UPDATE for the reused row, using the
        ' commands the builder derived. Errors propagate to the caller.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, "Tbl_Exch_Evap_Flooded")

        Return FascioTubieroUID

    End Function
#End Region

#Region " VI "
    ''' <summary>
    ''' Saves into Tbl_Exch_cond_steam_int following the same upsert pattern, returning the written
    ''' ExchangerUID, or Nothing when the database entry or its connection is absent.
    ''' </summary>
    Private Function SalvaScambiatore_VI(ByVal index_db As Integer, ByVal scambiatore As Common.CFascioTubiero) As String


        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db) Is Nothing Then Return Nothing
        If TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione Is Nothing Then Return Nothing

        Dim ds As New DataSet
        ' The table name here must match the one used in Fill, NewId, the DataTable lookup and
        ' Update.
        Dim Adapter As New OleDbDataAdapter("SELECT * From  Tbl_Exch_cond_steam_int WHERE ExchangerUID = ?", TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione)
        Adapter.SelectCommand.Parameters.AddWithValue("@ExchangerUID", If(scambiatore.GUID, ""))
        Adapter.Fill(ds, "Tbl_Exch_cond_steam_int")

        Dim row_fascio_tubiero As DataRow

        Dim dt As DataTable = ds.Tables("Tbl_Exch_cond_steam_int")

        ' Reuses the first row found for the UID, or builds a new one when none is found.
        If dt.Rows.Count > 0 Then
            row_fascio_tubiero = dt.Rows(0)
        Else
            row_fascio_tubiero = dt.NewRow
            ' A fresh UID is generated for the new row, independent of scambiatore.GUID.
            row_fascio_tubiero("ExchangerUID") = UtilityDB.CreateGUID()
            row_fascio_tubiero("ExchangerID") = UtilityDB.NewId(TrovaDB(Tipi.CategorieDiDatabase.ScambiatoreCalore, index_db).Connessione, "Tbl_Exch_cond_steam_int", "ExchangerID")
            dt.Rows.Add(row_fascio_tubiero)
        End If

        Dim FascioTubieroUID As String = row_fascio_tubiero("ExchangerUID")

        With scambiatore

            row_fascio_tubiero("Description") = .Descrizione
            row_fascio_tubiero("TubesLength") = .LunghezzaTubi.ValD("mm")
            row_fascio_tubiero("BafflesDistance") = .DistanzaSetti.ValD("mm")
            row_fascio_tubiero("BafflesCut") = .TaglioSetti
            row_fascio_tubiero("SealingStripNo") = .NumeroSealingStrip
            row_fascio_tubiero("BafflesNumber") = .NumeroSetti
            row_fascio_tubiero("FirstBaffleDistance") = .DistanzaPrimoSetto.ValD("mm")
            row_fascio_tubiero("LastBaffleDistance") = .DistanzaUltimoSetto.ValD("mm")

            ' Tube fields are written only when Tubo is set.
            If Not .Tubo Is Nothing Then
                row_fascio_tubiero("IdTipoTubo") = .Tubo.IdTipologia
                row_fascio_tubiero("IdSottoTipoTubo") = .Tubo.IdSottoTipologia
                row_fascio_tubiero("TubeUID") = .Tubo.GUID
                row_fascio_tubiero("TuboIdThickness") = .Tubo.IdTipoSpessore
                row_fascio_tubiero("TuboGUIDThickness") = .Tubo.GuidSottoTipoSpessore
                row_fascio_tubiero("TubeMatDefaultGUID") = .Tubo.MaterialeTubo.GUID
            End If

            row_fascio_tubiero("FattoreGlobale") = .FattoreResa
            row_fascio_tubiero("SurfaceFactor") = .FattoreSuperficie
            row_fascio_tubiero("RatioR1TubeSide") = .FattoreResaLatoTubi
            row_fascio_tubiero("RatioR2TubeSide") = .FattorePerditeCaricoLatoTubi
            row_fascio_tubiero("RatioR1ShellSide") = .FattoreResaLatoShell
            row_fascio_tubiero("RatioR2ShellSide") = .FattorePerditeCaricoLatoShell

            If Not .ConnessioneIngressoLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID1") = .ConnessioneIngressoLatoTubi.GUID
            End If

            If Not .ConnessioneUscitaLatoTubi Is Nothing Then
                row_fascio_tubiero("BocchUID2") = .ConnessioneUscitaLatoTubi.GUID
            End If

            If Not .ConnessioneIngressoLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID3") = .ConnessioneIngressoLatoShell.GUID
            End If

            ' The shell-side outlet goes to BocchUID4, and only when present.
            If Not .ConnessioneUscitaLatoShell Is Nothing Then
                row_fascio_tubiero("BocchUID4") = .ConnessioneUscitaLatoShell.GUID
            End If

            row_fascio_tubiero("PlateGUID") = .PiastraTubiera.GUID

            row_fascio_tubiero("IdSerie") = .IdSerie
            row_fascio_tubiero("SerieGUID") = .SerieGUID
            row_fascio_tubiero("OrderID") = .OrderID

            row_fascio_tubiero("FrontEnd_TEMA") = .FrontEndTemaType
            row_fascio_tubiero("Shell_TEMA") = .ShellTemaType
            row_fascio_tubiero("RearEnd_TEMA") = .RearEndtemaType
            row_fascio_tubiero("Baffle_Type") = .BafflesType
            ' Stored in millimetres through ValD("mm").
            row_fascio_tubiero("Delta_LastBaffle_Connection") = .DeltaTraUltimoSettoeUltimoBocchello.ValD("mm")
            row_fascio_tubiero("Mani_Pos") = .PosizioneAttacchi

        End With

        ' Constructing the builder gives the adapter its INSERT and UPDATE commands before Update
        ' sends the row.
        Dim Builder As New OleDbCommandBuilder(Adapter)
        Adapter.Update(ds, "Tbl_Exch_cond_steam_int")

        ' Returns the UID of the saved row, whether new or reused.
        Return FascioTubieroUID

    End Function
#End Region


#End Region


End Class
