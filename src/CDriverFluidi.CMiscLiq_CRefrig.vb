' Two fluid classes nested in CDriverFluidi, CMiscLiq and CRefrig, both implement IFluido and keep
' a mixture's component names and percentages in parallel arrays. Data is filled from slot 1 up to
' m_NFluidi. Carica finds the fluid's database by category and IndexDB, reads the row whose
' FileName matches m_NomeFile, then rebuilds the component arrays from a text file on disk. That
' file is either a .MIX file in Support, with components between STARTCOMP and ENDCOMP, or a
' fixed-width file in sfluids that ends with FINE. Writing runs the other way: the arrays are
' formatted into text, written, and then a .FLSP file is produced from a template.
Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports Common

Partial Public Class CDriverFluidi

#Region "Sottoclassi Nascoste"

    Partial Public Class CMiscLiq
        Implements Common.IDriverFluidi.IFluido

#Region "Variabili locali"

#End Region

#Region " Variabili membro "

#End Region

#Region " Metodi "

        ''' <summary>
        ''' Returns False (the default) when no database or connection is found, and also when no
        ''' row matches. The TipoStruttura read from the row decides which file, if any, refills the
        ''' component arrays. PerPunti and PerCoefficienti load no components.
        ''' </summary>
        Public Function Carica() As Boolean Implements Common.IDriverFluidi.IFluido.Carica
            Dim dtrFluidi As OleDb.OleDbDataReader
            Dim DB As CDatabaseMDB

            DB = TrovaDB(Me.c_CategoriaDB, IndexDB, "")
            If DB Is Nothing Then Exit Function
            If DB.Connessione Is Nothing Then Exit Function
            ' Single quotes in the name are doubled so that it stays inside the SQL literal, for
            ' example O'X becomes O''X.
            dtrFluidi = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_NewFluidi_SFluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'")
            ' No matching row: the reader is closed here because the normal close further down is
            ' never reached.
            If Not dtrFluidi.Read() Then dtrFluidi.Close() : Return False
            m_IdFluido = dtrFluidi("ID")
            m_IdDescrizione = dtrFluidi("DescriptionID")
            m_Descrizione = GetFileBaseName(m_NomeFile, False)
            m_FluidoFast = dtrFluidi("Fast")
            m_Descrizione = GetFileBaseName(m_NomeFile, False)
            m_TipoDati = CType(dtrFluidi("TipoStruttura"), TipoStruttura)
            ' Concatenating with "" turns a DBNull into an empty string, and VB compares a String
            ' with Nothing as if it were "". A missing or empty TipoPercentuali therefore leaves
            ' m_TipoPercentuali unchanged.
            If UtilityDB.ControllaEsistenzaCampo(dtrFluidi, "TipoPercentuali") AndAlso "" & dtrFluidi("TipoPercentuali") <> Nothing Then
                ' Values below 1 are raised to 1, so "0" becomes PercPeso and "2" stays
                ' PercVolume.
                m_TipoPercentuali = CType(CInt(Math.Max(Vals("" & dtrFluidi("TipoPercentuali")), 1)), TipoPercentuale)
            End If
            ' A TipoDati of 0 (never set) is treated like DerivatoProp8, and the components come
            ' from the Support .MIX file.
            If m_TipoDati = TipoStruttura.DerivatoProp8 Or m_TipoDati = 0 Then CaricaFileTemporaneoMix()
            If m_TipoDati = TipoStruttura.MiscelaClassica Then CaricaFileClassicMix()
            dtrFluidi.Close()
            dtrFluidi = Nothing
            Return True
        End Function

#Region " Miscele "
        ''' <summary>
        ''' ReDim discards the old contents. For 3 the arrays get indices 0..3, and only 1..3 are
        ''' used. Values below 1 leave the arrays and the count untouched.
        ''' </summary>
        Public Sub ImpostaNrFluidi(ByVal iNrFluidi As Integer)
            If iNrFluidi >= 1 Then
                ReDim m_ListaFluidi(iNrFluidi)
                ReDim m_ListaPercentuali(iNrFluidi)
                m_NFluidi = iNrFluidi
            End If
        End Sub

        ''' <summary>
        ''' Turns the component arrays into a .MIX text file: a description line, STARTCOMP, one
        ''' line per component from index 1, then ENDCOMP. The text goes to a temporary file and is
        ''' copied over the Support .MIX that CaricaFileTemporaneoMix reads back. It is then passed
        ''' to a mixture routine, and the SFluids .FLSP is rebuilt.
        ''' </summary>
        Private Function CreaFileTemporaneoMix() As Boolean
            Dim NomeTmp As String = GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\FLUIDTEMPMIX.TMP"
            ' The match is case-insensitive, so "a.f8sm" becomes "a.MIX". A name without .F8SM is
            ' used unchanged.
            Dim NomeMix As String = Replace(m_NomeFile, ".F8SM", ".MIX", , , CompareMethod.Text)
            Dim Righe(1) As String
            Righe(0) = m_Descrizione
            Righe(1) = "STARTCOMP"
            Dim Fluido As String
            Dim Perc As Single
            Dim sPerc As String
            Dim i As Integer
            Dim Testo As String
            For i = 1 To UBound(m_ListaFluidi)
                ReDim Preserve Righe(1 + i)
                Fluido = m_ListaFluidi(i)
                Perc = m_ListaPercentuali(i)
                ' Right-aligns the percentage in 10 characters and uses a dot as the separator.
                ' With a comma culture, 12.5 gives CStr "12,5" (length 4), so the result is 6
                ' spaces followed by "12.5".
                sPerc = Space(10 - Len(CStr(Perc))) & Replace(Perc & "", ",", ".")
                ' The component name is padded to 30 characters, so the percentage column always
                ' starts at position 31.
                Righe(1 + i) = Fluido & Space(30 - Len(Fluido)) & sPerc
            Next
            ' After the loop i is UBound+1, so ENDCOMP lands just after the last component. With 3
            ' components, i ends at 4, the components sit in Righe(2..4) and ENDCOMP goes in
            ' Righe(5).
            ReDim Preserve Righe(1 + i)
            Righe(1 + i) = "ENDCOMP"
            For i = LBound(Righe) To UBound(Righe)
                Testo = Testo & Righe(i) & vbCrLf
            Next
            WriteTextFileContents(Testo, NomeTmp, False, False)
            ' The existing Support .MIX is removed so that the copy below leaves exactly the newly
            ' written text under that name.
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & NomeMix) Then Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & NomeMix)
            FileCopy(NomeTmp, GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & NomeMix)
            ' Only the presence of oldmix.ini in the fluid folder matters here: it selects
            ' CREAMISCELA, and otherwise CREAMISCELANEW gets the percentage type as well.
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\oldmix.ini") Then
                CREAMISCELA(NomeTmp, Len(NomeTmp))
            Else
                ' The percentage type is raised to at least 1, the same floor that Carica applies.
                CREAMISCELANEW(Math.Max(CInt(m_TipoPercentuali), 1), NomeTmp, Len(NomeTmp))
            End If
            ' The SFluids .FLSP is regenerated to point at the .MIX name and this fluid's ID,
            ' typed as a secondary gas mixture.
            CompilaFileFSPxMIX(GestoreCorrente.CartellaFluidi(IndexDB) & "\SFluids\" & m_NomeFile, NomeMix, m_IdFluido, CDriverFluidi.TipoFluidoConst.GasMiscela_Secondario)
        End Function

        ''' <summary>
        ''' Rebuilds the arrays from the Support .MIX file and resets the count first. The ENDCOMP
        ''' test runs before parsing and the STARTCOMP test after, so neither marker line, nor the
        ''' description line before STARTCOMP, is ever taken as a component.
        ''' </summary>
        Private Function CaricaFileTemporaneoMix() As Boolean
            Dim NomeMix As String = Replace(m_NomeFile, ".F8SM", ".MIX", , , CompareMethod.Text)
            ' Splitting on CrLf leaves an empty last element after the final line break. The ""
            ' test below skips it.
            Dim Righe() As String = Split(ReadTextFileContents(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & NomeMix), vbCrLf)
            m_NFluidi = 0
            Dim Componenti As Boolean = False
            Dim i As Integer
            Dim Campi() As String
            Dim IsMix As Boolean
            For i = 0 To UBound(Righe)
                If Righe(i) <> "" Then
                    If Trim(UCase(Righe(i))) = "ENDCOMP" Then Componenti = False
                    If Componenti Then
                        ' Upper-casing means names come back in upper case whatever case they were
                        ' written in.
                        Righe(i) = UCase(Righe(i))
                        If InStr(Righe(i), ".FLD", CompareMethod.Text) > 0 Then
                            ' Splits only at the first extension. "R32.FLD      50.0" gives "R32"
                            ' and "      50.0", and the extension is added back below, producing
                            ' "R32.FLD" with percentage 50.
                            Campi = Split(Righe(i), ".FLD", 2)
                            IsMix = False
                        ElseIf InStr(Righe(i), ".MIX", CompareMethod.Text) > 0 Then
                            Campi = Split(Righe(i), ".MIX", 2)
                            IsMix = True
                        End If
                        m_NFluidi += 1
                        ' The arrays grow by one slot per component, so after loading they hold
                        ' exactly m_NFluidi+1 slots, with slot 0 left empty.
                        ReDim Preserve m_ListaFluidi(m_NFluidi)
                        ReDim Preserve m_ListaPercentuali(m_NFluidi)
                        On Error Resume Next
                        m_ListaFluidi(m_NFluidi) = Trim(Campi(0)) & IIf(IsMix, ".MIX", ".FLD")
                        m_ListaPercentuali(m_NFluidi) = Vals(Replace(Trim(Campi(1)), ".", ","))
                    End If
                    If Trim(UCase(Righe(i))) = "STARTCOMP" Then Componenti = True
                End If
            Next
        End Function

        ''' <summary>
        ''' Writes the classic format straight into the sfluids file. Each non-empty name becomes
        ''' "[name]" padded to 50 characters, followed by its percentage padded to 10, and the list
        ''' ends with FINE. Slot 0 is scanned too but only written if it holds a name.
        ''' </summary>
        Private Function CreaFileClassicMix() As Boolean
            Dim NomeFileFluido As String = GestoreCorrente.CartellaFluidi(IndexDB) & "\sfluids\" & m_NomeFile
            Dim Fluido, Nome, sPerc As String
            Dim i As Integer
            Dim n As Integer = 0
            ' n counts the lines written so far. After the loop, one more slot is added for FINE,
            ' so with no components the file contains only FINE.
            Dim Righe(n) As String
            Dim Testo As String
            For i = 0 To UBound(m_ListaFluidi)
                If m_ListaFluidi(i) <> "" Then
                    ReDim Preserve Righe(n)
                    Fluido = m_ListaFluidi(i)
                    Nome = "[" & Fluido & "]" & Space(50 - Len("[" & Fluido & "]"))
                    sPerc = Replace(CSng(m_ListaPercentuali(i)) & "", ",", ".")
                    ' A whole number gets a trailing dot, so 40 is written as "40." while 12.5
                    ' stays "12.5".
                    If InStr(sPerc, ".") = 0 Then sPerc &= "."
                    ' The padding is measured after the dot is added, so the percentage field
                    ' stays 10 characters wide.
                    sPerc = Replace(sPerc & "", ",", ".") & Space(10 - Len(sPerc))
                    Righe(n) = Nome & sPerc
                    n += 1
                End If
            Next
            ReDim Preserve Righe(n)
            Righe(n) = "FINE"
            Testo = ""
            For i = LBound(Righe) To UBound(Righe)
                Testo = Testo & Righe(i) & vbCrLf
            Next
            WriteTextFileContents(Testo, NomeFileFluido, False, False)
            Return True
        End Function

        ''' <summary>
        ''' Reads the classic sfluids file. There is no start marker, so every non-empty line before
        ''' FINE counts as a component. For example, "[WATER.FLSP]" padded to 50 characters followed
        ''' by "40." gives the name "WATER.FLSP" and a percentage of 40.
        ''' </summary>
        Private Function CaricaFileClassicMix() As Boolean
            Dim Righe() As String = Split(ReadTextFileContents(GestoreCorrente.CartellaFluidi(IndexDB) & "\sfluids\" & m_NomeFile), vbCrLf)
            m_NFluidi = 0
            Dim Fluido As String
            Dim Perc As Single
            Dim sPerc As String
            Dim Componenti As Boolean = True
            Dim i As Integer
            For i = 0 To UBound(Righe)
                If Righe(i) <> "" Then
                    If Trim(UCase(Righe(i))) = "FINE" Then Componenti = False
                    If Componenti Then
                        Righe(i) = UCase(Righe(i))
                        If InStr(Righe(i), ".FLSP", CompareMethod.Text) > 0 Then
                            ' The name is the first 50 characters with the brackets removed, which
                            ' matches the width written by CreaFileClassicMix.
                            Fluido = Trim(Mid(Righe(i), 1, 50))
                            Fluido = Replace(Fluido, "[", "")
                            Fluido = Replace(Fluido, "]", "")
                        End If
                        ' The percentage text starts at column 51, right after the 50-character
                        ' name field.
                        If InStr(Righe(i), ".FLSP", CompareMethod.Text) > 0 Then sPerc = Mid(Righe(i), 51)
                        m_NFluidi += 1
                        ReDim Preserve m_ListaFluidi(m_NFluidi)
                        ReDim Preserve m_ListaPercentuali(m_NFluidi)
                        On Error Resume Next
                        m_ListaFluidi(m_NFluidi) = Fluido
                        ' Dots become commas before conversion; this is the reverse of the dot
                        ' formatting used when writing.
                        Perc = Vals(Replace(sPerc, ".", ","))
                        m_ListaPercentuali(m_NFluidi) = Perc
                    End If
                End If
            Next
        End Function

        ''' <summary>
        ''' Replaces the target with a copy of Support\Neutro_MIX.FLSP and then fills in every
        ''' placeholder. {****} becomes {-1}, [$$$] becomes the ID in brackets and [MIXFLD] becomes
        ''' the mix name in brackets. With ID 57 and "A.MIX" the results are "[57]" and "[A.MIX]".
        ''' </summary>
        Private Function CompilaFileFSPxMIX(ByVal PercorsoFile As String, ByVal NomeFileMix As String, ByVal IdFluido As Integer, ByVal Tipo_Fluido As CDriverFluidi.TipoFluidoConst) As Boolean
            If FileExists(PercorsoFile) Then Kill(PercorsoFile)
            FileCopy(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\Neutro_MIX.FLSP", PercorsoFile)
            WriteTextFileContents(Replace(Replace(Replace(ReadTextFileContents(PercorsoFile), "{****}", "{-1}"), "[$$$]", "[" & IdFluido & "]"), "[MIXFLD]", "[" & NomeFileMix & "]"), PercorsoFile, False, False)
        End Function
#End Region

#Region " Proprieta "

        ''' <summary>
        ''' Tfreeze, Tmin and Tmax simply store and return their backing fields, with no range
        ''' check.
        ''' </summary>
        Public Property Tfreeze() As Double
            Get
                Tfreeze = m_Tfreeze
            End Get
            Set(ByVal Value As Double)
                m_Tfreeze = Value
            End Set
        End Property

        Public Property Tmin() As Double
            Get
                Tmin = m_Tmin
            End Get
            Set(ByVal Value As Double)
                m_Tmin = Value
            End Set
        End Property

        Public Property Tmax() As Double
            Get
                Tmax = m_Tmax
            End Get
            Set(ByVal Value As Double)
                m_Tmax = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Returns True only if every component from 1 to m_NFluidi has a name and a positive
        ''' percentage. For DerivatoProp8, each name must also exist in the fluids or mixtures
        ''' folder. For DerivatoProp8 and MiscelaClassica the percentages must add up to exactly 100
        ''' after rounding.
        ''' </summary>
        Public Function VerificaCoerenzaDati() As Boolean
            Dim Somma As Double = 0
            Dim i As Integer
            For i = 1 To m_NFluidi
                If m_ListaFluidi(i) = "" OrElse m_ListaPercentuali(i) <= 0 OrElse (m_TipoDati = TipoStruttura.DerivatoProp8 AndAlso (Not FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\fluids\" & m_ListaFluidi(i)) And Not FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & m_ListaFluidi(i)))) Then Exit Function
                ' Each term is rounded to 6 decimals before summing, so 60 plus 39.9999999 rounds
                ' to 60 plus 40 and passes the check against 100.
                Somma += Math.Round(m_ListaPercentuali(i), 6)
            Next
            ' With no components the sum is 0, which fails for the two mixture types. The other
            ' types skip the sum check and return True.
            If m_TipoDati = TipoStruttura.DerivatoProp8 AndAlso Math.Round(Somma, 6) <> 100 Then Exit Function
            If m_TipoDati = TipoStruttura.MiscelaClassica AndAlso Math.Round(Somma, 6) <> 100 Then Exit Function
            VerificaCoerenzaDati = True
        End Function

        ''' <summary>
        ''' Indexed access to m_IND; the getter converts the stored element with CInt.
        ''' </summary>
        Public Property IND(ByVal Index As Integer) As Integer
            Get
                IND = CInt(m_IND(Index))
            End Get
            Set(ByVal Value As Integer)
                m_IND(Index) = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Carica never stores a value below 1 here, so PercPeso is the floor.
        ''' </summary>
        Public Enum TipoPercentuale As Integer
            PercPeso = 1
            PercVolume = 2
        End Enum

        ''' <summary>
        ''' Carica uses DerivatoProp8 (and 0) and MiscelaClassica to choose which component file to
        ''' read.
        ''' </summary>
        Public Enum TipoStruttura As Integer
            PerPunti = 1
            PerCoefficienti = 2
            DerivatoProp8 = 3
            MiscelaClassica = 4
        End Enum

    End Class

    Partial Public Class CRefrig
        Implements Common.IDriverFluidi.IFluido 'Ocio

#Region "Variabili locali"

        ''' <summary>
        ''' Set by the constructor to the Fluidi category. TrovaDB uses it together with IndexDB to
        ''' find the database.
        ''' </summary>
        Friend c_CategoriaDB As CategorieDiDatabase
#End Region

        ''' <summary>
        ''' Chooses both the database passed to TrovaDB and the fluid folder returned by
        ''' CartellaFluidi.
        ''' </summary>
        Friend IndexDB As Integer

        Sub New(ByVal index_id As Integer)
            c_CategoriaDB = Common.Tipi.CategorieDiDatabase.Fluidi
            IndexDB = index_id
        End Sub

#Region " Variabili membro "

        Private m_Descrizione As String
        Private m_FluidoFast As Boolean
        Private m_IdDescrizione As Integer
        Private m_IdFluido As Integer
        Private m_NomeFile As String
        Private m_TipoFluido As Common.Tipi.TipoFluidoConst

        ''' <summary>
        ''' Parallel arrays that share the same indices. Slot 0 is left unused by ImpostaNrFluidi
        ''' and by the loaders.
        ''' </summary>
        Private m_ListaFluidi As String()
        Private m_ListaPercentuali As Double()
        Private m_NFluidi As Integer
#End Region

#Region " Proprieta "

        ''' <summary>
        ''' Indices outside the array bounds return Nothing on read and are ignored on write.
        ''' </summary>
        Default Public Property ListaFluidi(ByVal id As Integer) As String Implements Common.IDriverFluidi.IFluido.ListaFluidi
            Get
                If (id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi)) Then
                    ListaFluidi = m_ListaFluidi(id)
                Else
                    ListaFluidi = Nothing
                End If
            End Get
            Set(ByVal Value As String)
                If (id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi)) Then
                    m_ListaFluidi(id) = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' An out-of-range read returns 0, the Double default, and an out-of-range write is
        ''' ignored.
        ''' </summary>
        Public Property ListaPercentuali(ByVal id As Integer) As Double 'Gas Classica
            Get
                If (id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali)) Then
                    ListaPercentuali = m_ListaPercentuali(id)
                End If
            End Get
            Set(ByVal Value As Double)
                If (id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali)) Then
                    m_ListaPercentuali(id) = Value
                End If
            End Set
        End Property

        Public ReadOnly Property NFluidi() As Integer Implements Common.IDriverFluidi.IFluido.NFluidi
            Get
                NFluidi = m_NFluidi
            End Get
        End Property

        Public Property NomeFile() As String Implements Common.IDriverFluidi.IFluido.NomeFile
            Get
                NomeFile = m_NomeFile
            End Get
            Set(ByVal Value As String)
                m_NomeFile = Value
            End Set
        End Property
        Public Property IdFluido() As Integer Implements Common.IDriverFluidi.IFluido.IdFluido
            Get
                IdFluido = m_IdFluido
            End Get
            Set(ByVal Value As Integer)
                m_IdFluido = Value
            End Set
        End Property

        Public Property IdDescrizione() As Integer Implements Common.IDriverFluidi.IFluido.IdDescrizione
            Get
                IdDescrizione = m_IdDescrizione
            End Get
            Set(ByVal Value As Integer)
                m_IdDescrizione = Value
            End Set
        End Property
        Public Property FluidoFast() As Boolean Implements Common.IDriverFluidi.IFluido.FluidoFast
            Get
                FluidoFast = m_FluidoFast
            End Get
            Set(ByVal Value As Boolean)
                m_FluidoFast = Value
            End Set
        End Property
        Public Property Descrizione() As String Implements Common.IDriverFluidi.IFluido.Descrizione
            Get
                Descrizione = m_Descrizione
            End Get
            Set(ByVal Value As String)
                m_Descrizione = Value
            End Set
        End Property

        Public Property TipoFluido As Common.Tipi.TipoFluidoConst
            Get
                TipoFluido = m_TipoFluido
            End Get
            Set(value As Common.Tipi.TipoFluidoConst)
                m_TipoFluido = value
            End Set
        End Property
        ''' <summary>
        ''' Compares the last four characters case-insensitively, so "x.mix" counts as a mixture.
        ''' </summary>
        Public ReadOnly Property IsMiscela() As Boolean
            Get
                IsMiscela = (UCase(Right(m_NomeFile, 4)) = ".MIX")
            End Get
        End Property

#End Region

#Region " Metodi "

#Region " Transazione "

        ''' <summary>
        ''' With On Error Resume Next, every step runs even if an earlier one fails. The result is
        ''' True only when no error is pending at the end, and Err.Clear then resets the error
        ''' state.
        ''' </summary>
        Public Function Elimina() As Boolean Implements Common.IDriverFluidi.IFluido.Elimina
            Dim DB As CDatabaseMDB
            Dim dsFluidi As DataSet
            Dim daFluidi As OleDb.OleDbDataAdapter
            Dim dtFluidi As DataTable
            Dim cbFluidi As OleDb.OleDbCommandBuilder
            Dim nome As String
            DB = TrovaDB(Me.c_CategoriaDB, IndexDB, "")
            If DB Is Nothing Then Exit Function
            If DB.Connessione Is Nothing Then Exit Function
            dsFluidi = New DataSet
            On Error Resume Next
            ' The file name is passed as a positional OleDb parameter, so no quoting is needed.
            ' The filled DataTable is named Tbl_NewFluidi_SFluids even though the query reads
            ' Tbl_NewFluidi_Fluids.
            daFluidi = New OleDb.OleDbDataAdapter("SELECT * From Tbl_NewFluidi_Fluids WHERE FileName=?", DB.Connessione)
            daFluidi.SelectCommand.Parameters.AddWithValue("FileName", "" & m_NomeFile)
            daFluidi.Fill(dsFluidi, "Tbl_NewFluidi_SFluids")
            dtFluidi = dsFluidi.Tables("Tbl_NewFluidi_SFluids")
            ' Only the first matching row is marked for deletion.
            If dtFluidi.Rows.Count > 0 Then dtFluidi.Rows(0).Delete()
            ' The command builder must exist before Update so that the adapter can produce the
            ' DELETE statement from its SELECT.
            cbFluidi = New OleDb.OleDbCommandBuilder(daFluidi) 'Genera eventuali comandi DeleteCommand
            daFluidi.Update(dsFluidi, "Tbl_NewFluidi_SFluids")
            nome = m_NomeFile
            ' After the database row, the files with the same name in Support and in mixtures are
            ' removed too.
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & nome) Then Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & nome)
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & nome) Then Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & nome)
            If Err.Number = 0 Then Elimina = True
            Err.Clear()
        End Function

        ''' <summary>
        ''' Inserts a new row for m_NomeFile, or updates the existing one, in Tbl_NewFluidi_Fluids.
        ''' For .MIX names it then writes the mixture files.
        ''' </summary>
        Public Function Salva() As Boolean Implements Common.IDriverFluidi.IFluido.Salva
            Dim DB As CDatabaseMDB
            Dim dsFluidi As DataSet
            Dim daFluidi As OleDb.OleDbDataAdapter
            Dim dtFluidi As DataTable
            Dim drwFluidi As DataRow
            Dim dtrT As OleDb.OleDbDataReader
            Dim cbFluidi As OleDb.OleDbCommandBuilder
            Dim id As Integer

            DB = TrovaDB(Me.c_CategoriaDB, IndexDB, "")
            If DB Is Nothing Then Exit Function
            If DB.Connessione Is Nothing Then Exit Function
            dsFluidi = New DataSet

            dtrT = UtilityDB.OpenDataReader(DB.Connessione, "SELECT MAX(ID) AS M From Tbl_NewFluidi_Fluids")
            dtrT.Read()
            ' On an empty table MAX returns DBNull, which becomes "" after concatenation. id then
            ' starts at 0 and becomes 1.
            If "" & dtrT("M") = "" Then
                id = 0
            Else
                id = dtrT("M")
            End If
            dtrT.Close()
            ' The next ID is MAX(ID)+1. It is only used if no row for this file name exists yet.
            id += 1

            daFluidi = New OleDb.OleDbDataAdapter("SELECT * From Tbl_NewFluidi_Fluids WHERE FileName=?", DB.Connessione)
            daFluidi.SelectCommand.Parameters.AddWithValue("FileName", "" & m_NomeFile)
            daFluidi.Fill(dsFluidi, "Tbl_NewFluidi_Fluids")
            dtFluidi = dsFluidi.Tables("Tbl_NewFluidi_Fluids")
            If dtFluidi.Rows.Count > 0 Then
                drwFluidi = dtFluidi.Rows(0)
            Else
                ' A new row gets default values and the computed ID, and m_IdFluido is updated to
                ' match. An existing row keeps its ID.
                drwFluidi = dtFluidi.NewRow
                drwFluidi("ID") = id
                drwFluidi("OrderID") = id
                drwFluidi("FileName") = m_NomeFile
                drwFluidi("RichiediFase") = True
                drwFluidi("RichiediPressione_FL") = True
                drwFluidi("RichiediPressione_FG") = True
                drwFluidi("PortataSpecifica_Min") = 100
                drwFluidi("PortataSpecifica_Max") = 400
                drwFluidi("PortataSpecifica_Ok") = 200
                drwFluidi("Teltavel") = False
                m_IdFluido = id
                dtFluidi.Rows.Add(drwFluidi)
            End If
            drwFluidi("Fast") = m_FluidoFast
            drwFluidi("DescriptionID") = m_IdDescrizione
            If UCase(Right(m_NomeFile, 4)) = ".MIX" Then
                drwFluidi("Mix") = True
            Else
                drwFluidi("Mix") = False
            End If
            ' -1 is the integer form of True in VB. The column is set only where the table has it.
            If drwFluidi.Table.Columns.Contains("Attivo") Then drwFluidi("Attivo") = -1
            cbFluidi = New OleDb.OleDbCommandBuilder(daFluidi)
            daFluidi.Update(dsFluidi, "Tbl_NewFluidi_Fluids")
            ' The mixture files are written only after the database update, so the ID used by the
            ' .FLSP is the one just stored.
            If UCase(Right(m_NomeFile, 4)) = ".MIX" Then CreaFileTemporaneoMix()
            Salva = True
        End Function

        ''' <summary>
        ''' Returns False when no row matches and the default False when the database or connection
        ''' is missing. Components are reloaded only if a file with that name exists in the support
        ''' folder.
        ''' </summary>
        Public Function Carica() As Boolean Implements Common.IDriverFluidi.IFluido.Carica
            Dim dtrFluidi As OleDb.OleDbDataReader
            Dim DB As CDatabaseMDB

            DB = TrovaDB(Me.c_CategoriaDB, IndexDB, "")
            If DB Is Nothing Then Exit Function
            If DB.Connessione Is Nothing Then Exit Function
            dtrFluidi = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_NewFluidi_Fluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'")
            If dtrFluidi.Read() = True Then
                m_FluidoFast = dtrFluidi("Fast")
                m_IdDescrizione = dtrFluidi("DescriptionID")
                m_IdFluido = dtrFluidi("ID")
                m_Descrizione = GetFileBaseName(m_NomeFile, False)
                ' GetFileName is applied to m_NomeFile before it is appended to the support folder
                ' path.
                If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\support\" & GetFileName(m_NomeFile)) = True Then CaricaFileTemporaneoMix()
                Carica = True
            Else
                Carica = False
            End If
            dtrFluidi.Close()
        End Function

#End Region

#Region " Miscele "
        ''' <summary>
        ''' Behaves the same as the CMiscLiq version: sizes both arrays to indices 0..n and ignores
        ''' values below 1.
        ''' </summary>
        Public Sub ImpostaNrFluidi(ByVal iNrFluidi As Integer)
            If iNrFluidi >= 1 Then
                ReDim m_ListaFluidi(iNrFluidi)
                ReDim m_ListaPercentuali(iNrFluidi)
                m_NFluidi = iNrFluidi
            End If
        End Sub
#End Region

#End Region

    End Class

#End Region
End Class
