' Loads, checks, saves and deletes fluid mixtures. Each mixture is a row of Tbl_NewFluidi_SFluids,
' keyed by file name, plus composition text files under the fluids folder of the database chosen
' by IndexDB. Loading reads the row first. It then fills the fluid-name and percentage arrays from
' index 1, using either a STARTCOMP/ENDCOMP .MIX file in Support or a FINE-terminated file in
' SFluids, as the stored structure type selects. Saving stores the row first, then rewrites the
' composition file from the arrays; for the .MIX form it also rebuilds the SFluids descriptor from
' the Neutro_MIX.FGSP template. The arrays must be sized, by ImpostaNrFluidi or a load, before the
' indexed properties are used, and m_NFluidi sets how many entries the check walks.
Imports Common
Imports Common.Tipi

Imports System.Data.Common
Imports System.Data.OleDb

Partial Public Class CDriverFluidi
    Implements Common.IDriverFluidi

    Partial Class CMiscelaGas
        Implements Common.IDriverFluidi.IFluido

        ''' <summary>
        ''' Stored in the TipoStruttura column. Carica treats DerivatoProp8, and an unset 0, as the
        ''' .MIX format and MiscelaClassica as the classic SFluids file; PerPunti and
        ''' PerCoefficienti load no composition in this code.
        ''' </summary>
        Public Enum TipoStruttura
            PerPunti = 1
            PerCoefficienti = 2
            DerivatoProp8 = 3
            MiscelaClassica = 4
        End Enum
        ''' <summary>
        ''' Stored in the TipoPercentuali column; loading clamps it to at least 1, so a stored 0
        ''' reads back as PercPeso.
        ''' </summary>
        Public Enum TipoPercentuale
            PercPeso = 1
            PercVolume = 2
        End Enum

        'Variabili locali per conservare i valori delle proprietà

        Public Function Carica() As Boolean Implements Common.IDriverFluidi.IFluido.Carica
            ' Looks up the fluids-category database for this IndexDB; with no database or no open
            ' connection, loading returns False before anything is read.
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, Me.IndexDB, "")
            Dim Rs As OleDbDataReader

            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            ' The file name is the lookup key; doubling single quotes keeps a name containing an
            ' apostrophe inside the SQL literal.
            Rs = UtilityDB.OpenDataReader(DB.Connessione, "SELECT * From Tbl_NewFluidi_SFluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'")

            ' In a single-line If, both the Close and the Return run only when no row matches.
            If Not Rs.Read() Then Rs.Close() : Return False

            m_IdFluido = Rs("ID")
            m_IdDescrizione = Rs("DescriptionID")
            ' The description is taken from the file name, not from the row, so renaming the file
            ' changes it.
            m_Descrizione = GetFileBaseName(m_NomeFile, False)
            m_FluidoFast = Rs("Fast")
            m_Descrizione = GetFileBaseName(m_NomeFile, False)


            m_TipoDati = Rs("TipoStruttura")
            ' The column is checked for first, so a table without TipoPercentuali leaves
            ' m_TipoPercentuali as it was; an empty value is also skipped, while "0" becomes 1 and
            ' "2" stays 2.
            If UtilityDB.ControllaEsistenzaCampo(Rs, "TipoPercentuali") Then
                If "" & Rs("TipoPercentuali") <> Nothing Then
                    m_TipoPercentuali = Math.Max(Vals("" & Rs("TipoPercentuali")), 1)
                End If
            End If

            ' An unset TipoStruttura of 0 is handled like DerivatoProp8, reading
            ' Support\<name>.MIX; once the row is read Carica returns True whatever the loader
            ' finds.
            If m_TipoDati = TipoStruttura.DerivatoProp8 Or m_TipoDati = 0 Then
                CaricaFileTemporaneoMix()
            End If
            If m_TipoDati = TipoStruttura.MiscelaClassica Then
                CaricaFileClassicMix()
            End If
            Rs.Close()
            Rs = Nothing
            Return True


        End Function

        ''' <summary>
        ''' Zero or negative counts are ignored, leaving the arrays and count unchanged.
        ''' </summary>
        Public Sub ImpostaNrFluidi(ByVal iNrFluidi As Integer)

            If iNrFluidi < 1 Then Exit Sub

            ' ReDim without Preserve discards earlier names and percentages; the upper bound
            ' equals the count, so 3 gives indices 0..3 with entries used from 1.
            ReDim m_ListaFluidi(iNrFluidi)
            ReDim m_ListaPercentuali(iNrFluidi)

            m_NFluidi = iNrFluidi


        End Sub

        ''' <summary>
        ''' The function result defaults to False, so every Exit Function before the final Return
        ''' reports the data as inconsistent at the first bad entry.
        ''' </summary>
        Public Function VerificaCoerenzaDati() As Boolean
            Dim i As Integer
            Dim TotaleComposizione As Double


            TotaleComposizione = 0
            For i = 1 To m_NFluidi


                ' Comparing a String with Nothing is also true for "", so blank names fail as
                ' well.
                If m_ListaFluidi(i) = Nothing Then Exit Function
                If m_ListaPercentuali(i) <= 0 Then Exit Function
                If m_TipoDati = TipoStruttura.DerivatoProp8 Then
                    ' Only DerivatoProp8 mixtures require each component file to exist under
                    ' fluids or mixtures in this database's fluids folder.
                    If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\fluids\" & m_ListaFluidi(i)) = False And FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\mixtures\" & m_ListaFluidi(i)) = False Then Exit Function
                End If

                ' Each share is rounded to 6 decimals before adding, so 33.3333333 and 66.6666667
                ' add up as 33.333333 + 66.666667 = 100 and pass.
                TotaleComposizione = TotaleComposizione + Math.Round(m_ListaPercentuali(i), 6)
            Next i

            ' An exact total of 100 is demanded only for DerivatoProp8 and MiscelaClassica; other
            ' structure types pass with any total of positive shares.
            If m_TipoDati = TipoStruttura.DerivatoProp8 Then
                If Math.Round(TotaleComposizione, 6) <> 100 Then Exit Function
            End If
            If m_TipoDati = TipoStruttura.MiscelaClassica Then
                If Math.Round(TotaleComposizione, 6) <> 100 Then Exit Function
            End If

            Return True

        End Function

        '**************************************************************************************
        'Funzione per la creazione del file temporaneo contenente la composizione della miscela
        '   Input:
        'Output: Esito operazione
        '**************************************************************************************
        Private Function CreaFileTemporaneoMix() As Boolean
            Dim FileNameTMP As String       'Variabile contenente il nome completo del file temporaneo
            Dim NomeFileMIX As String       'Varaibile contenente il nome completo del file .Mix
            Dim LineeContenenti() As String    'Variabile contenente l'array con i dati da salvare sul file TMP
            Dim FluidoCorrente As String    'Variabile utilizzata per leggere l'i-esimo fluido dell'array
            Dim PercCorrente As Single      'Variabile utilizzata per leggere, dall'array delle percentuali, il dato i-esimo
            Dim StrPercentuale As String    'Variabile utilizzata per l'allineamento del codice percentuale
            Dim i As Integer                'Numero d'ordine per l'array e/o i cicli
            Dim StrFileContenuti As String  'Varaibile utilizzata per la scrittura dell'array su file

            ' A fixed temp name in Support, overwritten on every save.
            FileNameTMP = GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & "FLUIDTEMPMIX.TMP"
            ' The .MIX name is the mixture name with .FGSM replaced case-insensitively, e.g.
            ' GAS1.fgsm becomes GAS1.MIX; a name without that extension is used unchanged.
            NomeFileMIX = Replace(m_NomeFile, ".FGSM", ".MIX", 1, -1, CompareMethod.Text)

            ReDim LineeContenenti(1)
            LineeContenenti(0) = m_Descrizione
            LineeContenenti(1) = "STARTCOMP"
            ' Loops to the array bound rather than m_NFluidi, so every allocated slot from 1
            ' upward becomes a line.
            For i = 1 To UBound(m_ListaFluidi)
                ReDim Preserve LineeContenenti(1 + i + 1)

                FluidoCorrente = m_ListaFluidi(i)
                PercCorrente = m_ListaPercentuali(i)
                ' The percentage is right-aligned in 10 columns with a dot as decimal mark: 12,5
                ' becomes six spaces then 12.5. Names must fit in 30 columns and percentages in
                ' 10, because Space raises an error for a negative count.
                StrPercentuale = Space(10 - Len(CStr(PercCorrente))) & Replace(PercCorrente, ",", ".")

                LineeContenenti(1 + i) = FluidoCorrente & Space(30 - Len(FluidoCorrente)) & StrPercentuale
            Next i
            ' After the loop i is one past the bound; with two fluids, indices 0 and 1 hold the
            ' description and STARTCOMP, 2 and 3 the fluids, 4 gets ENDCOMP and 5 stays Nothing,
            ' which adds one empty trailing line.
            ReDim Preserve LineeContenenti(1 + i + 1)
            LineeContenenti(1 + i) = "ENDCOMP"

            StrFileContenuti = Nothing
            For i = LBound(LineeContenenti) To UBound(LineeContenenti)
                StrFileContenuti = StrFileContenuti & LineeContenenti(i) & vbCrLf
            Next i

            'Scrivo l'array sul file temporaneo
            WriteTextFileContents(StrFileContenuti, FileNameTMP, False, False)

            'Aggiorno nella cartella support la miscela generata
            If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & NomeFileMIX) = True Then Kill(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & NomeFileMIX)
            ' The fresh temp file replaces Support\<name>.MIX, the same file
            ' CaricaFileTemporaneoMix reads back.
            FileCopy(FileNameTMP, GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & NomeFileMIX)

            ' The presence of oldmix.ini in the fluids folder selects CREAMISCELA; otherwise
            ' CREAMISCELANEW is called and also receives the percentage type, clamped to at least
            ' 1.
            If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\oldmix.ini") = True Then
                CREAMISCELA(FileNameTMP, Len(FileNameTMP))
            Else

                CREAMISCELANEW(Math.Max(CInt(m_TipoPercentuali), 1), FileNameTMP, Len(FileNameTMP))
            End If

            ' Rebuilds the SFluids descriptor so that it points at the .MIX name and this
            ' mixture's ID.
            CompilaFileFSPxMIX(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\SFluids\" & m_NomeFile, NomeFileMIX, m_IdFluido, TipoFluidoConst.GasMiscela_Secondario)

        End Function

        '*********************************************************************
        'Routine per leggere il file temporaneo di composizione della miscela
        '   Input: Elenco dei fluidi costituenti la miscela
        'Output: Esito operazione
        '*********************************************************************
        Private Function CaricaFileTemporaneoMix() As Boolean
            Dim NomeFileMIX As String       'Varaibile contenente il nome completo del file .Mix
            Dim StrFileContenuti As String  'Varaibile utilizzata per la scrittura dell'array su file
            Dim LineeContenenti() As String    'Variabile contenente l'array con i dati da salvare sul file TMP
            Dim i As Integer                'Numero d'ordine per l'array e/o i cicli
            Dim StrEstratta() As String
            Dim FluidoCorrente As String
            Dim PercCorrente As Double

            ' Same .FGSM to .MIX mapping as CreaFileTemporaneoMix, so the file written there is
            ' the one read here.
            NomeFileMIX = Replace(m_NomeFile, ".FGSM", ".MIX", 1, -1, CompareMethod.Text)
            StrFileContenuti = ReadTextFileContents(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & NomeFileMIX)

            LineeContenenti = Split(StrFileContenuti, vbCrLf)

            Dim IsMix As Boolean

            ' The count restarts at 0; the ReDim Preserve calls below trim or grow the arrays to
            ' the number of lines read.
            m_NFluidi = 0

            Dim reading As Boolean = False
            ' Only lines strictly between STARTCOMP and ENDCOMP are parsed: ENDCOMP is tested
            ' before parsing and STARTCOMP after it, so neither marker becomes an entry.
            For i = 0 To UBound(LineeContenenti)
                ' Blank lines, including the one after the final CRLF, are skipped because "" =
                ' Nothing is true.
                If LineeContenenti(i) = Nothing Then Continue For '20091111 -> prevent errors on none existing lines
                'controllo se è una linea da leggere
                If Trim(UCase(LineeContenenti(i))) = "ENDCOMP" Then
                    reading = False
                End If
                If reading = True Then
                    LineeContenenti(i) = UCase(LineeContenenti(i))
                    ' Lines are uppercased, so names come back in upper case; splitting at the
                    ' first .FLD or .MIX keeps the extension out of both parts, e.g. "A.FLD
                    ' 50.5" gives name A.FLD and text 50.5.
                    If InStr(LineeContenenti(i), ".FLD", CompareMethod.Text) > 0 Then
                        StrEstratta = Split(LineeContenenti(i), ".FLD", 2)
                        IsMix = False
                    ElseIf InStr(LineeContenenti(i), ".MIX", CompareMethod.Text) > 0 Then
                        StrEstratta = Split(LineeContenenti(i), ".MIX", 2)
                        IsMix = True
                    End If
                    ' Every line in the block counts as one fluid; a line with neither extension
                    ' reuses the previous split.
                    m_NFluidi = m_NFluidi + 1
                    ReDim Preserve m_ListaFluidi(m_NFluidi)
                    ReDim Preserve m_ListaPercentuali(m_NFluidi)

                    ' Once executed, On Error Resume Next stays in effect for the rest of the
                    ' function, so later parse errors are passed over.
                    On Error Resume Next
                    m_ListaFluidi(m_NFluidi) = Trim(StrEstratta(0)) & IIf(IsMix, ".MIX", ".FLD")
                    ' The dot is turned back into a comma before Vals, reversing the comma-to-dot
                    ' swap made when writing.
                    m_ListaPercentuali(m_NFluidi) = Vals(Replace(Trim(StrEstratta(1)), ".", ","))
                End If

                If Trim(UCase(LineeContenenti(i))) = "STARTCOMP" Then
                    reading = True
                End If
            Next
        End Function

        Private Function CreaFileClassicMix() As Boolean
            Dim NomeFilePath As String
            Dim LineeContenenti() As String    'Variabile contenente l'array con i dati da salvare sul file TMP
            Dim FluidoCorrente As String    'Variabile utilizzata per leggere l'i-esimo fluido dell'array
            Dim PercCorrente As Single      'Variabile utilizzata per leggere, dall'array delle percentuali, il dato i-esimo
            Dim StrPercentuale As String    'Variabile utilizzata per l'allineamento del codice percentuale

            ' Classic mixtures are stored as the SFluids file itself, under the mixture's own
            ' name.
            NomeFilePath = GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\sfluids\" & m_NomeFile

            ReDim LineeContenenti(0)
            Dim i = 0
            ' Starts at index 0 and skips blank names, so only filled slots become lines, numbered
            ' without gaps.
            For j = 0 To UBound(m_ListaFluidi)
                If m_ListaFluidi(j) <> "" Then
                    ReDim Preserve LineeContenenti(0 To i)
                    FluidoCorrente = m_ListaFluidi(j)
                    ' The name is wrapped in brackets and padded to column 50, the position
                    ' CaricaFileClassicMix cuts at; a bracketed name longer than 50 makes Space
                    ' fail.
                    FluidoCorrente = "[" & FluidoCorrente & "]" & Space(50 - Len("[" & FluidoCorrente & "]"))
                    PercCorrente = m_ListaPercentuali(j)

                    StrPercentuale = Replace(PercCorrente, ",", ".")
                    ' Whole numbers get a trailing dot, so 40 becomes "40." and 12,5 becomes
                    ' "12.5"; the text is then padded on the right to 10 columns.
                    If InStr(StrPercentuale, ".") = 0 Then StrPercentuale = StrPercentuale & "."

                    StrPercentuale = Replace(StrPercentuale, ",", ".") & Space(10 - Len(StrPercentuale))

                    LineeContenenti(i) = FluidoCorrente & StrPercentuale
                    i = i + 1
                End If
            Next j
            ' One extra slot receives FINE, which ends reading; with no fluids the file holds only
            ' FINE.
            ReDim Preserve LineeContenenti(0 To i)
            LineeContenenti(i) = "FINE"

            Dim StrFileContenuti = ""
            For i = LBound(LineeContenenti) To UBound(LineeContenenti)
                StrFileContenuti = StrFileContenuti & LineeContenenti(i) & vbCrLf
            Next i

            WriteTextFileContents(StrFileContenuti, NomeFilePath, False, False)

            Return True
        End Function


        Private Function CaricaFileClassicMix() As Boolean
            Dim NomeFilePath As String
            Dim StrEstratta(1) As String
            Dim FluidoCorrente As String
            Dim StrPercentuale As String
            Dim PercCorrente As Single
            Dim StrFileContenuti As String  'Varaibile utilizzata per la scrittura dell'array su file
            Dim LineeContenenti() As String    'Variabile contenente l'array con i dati da salvare sul file TMP
            Dim i As Integer                'Numero d'ordine per l'array e/o i cicli

            NomeFilePath = GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\sfluids\" & m_NomeFile
            StrFileContenuti = ReadTextFileContents(NomeFilePath)
            LineeContenenti = Split(StrFileContenuti, vbCrLf)

            m_NFluidi = 0

            ' Unlike the .MIX reader there is no start marker: every non-blank line up to FINE is
            ' parsed.
            Dim reading As Boolean = True
            For i = 0 To UBound(LineeContenenti)
                If LineeContenenti(i) = Nothing Then Continue For '20091111 -> prevent errors on none existing lines
                'controllo se è una linea da leggere
                If Trim(UCase(LineeContenenti(i))) = "FINE" Then
                    reading = False
                End If
                If reading Then
                    LineeContenenti(i) = UCase(LineeContenenti(i))
                    ' Only lines naming a .FGSP file set the name and percentage: the name is the
                    ' first 50 columns without brackets, the percentage everything from column 51
                    ' on.
                    If InStr(LineeContenenti(i), ".FGSP", CompareMethod.Text) > 0 Then
                        FluidoCorrente = Trim(Mid$(LineeContenenti(i), 1, 50))
                        FluidoCorrente = Replace(FluidoCorrente, "[", "")
                        FluidoCorrente = Replace(FluidoCorrente, "]", "")
                    End If
                    If InStr(LineeContenenti(i), ".FGSP", CompareMethod.Text) > 0 Then StrPercentuale = Mid$(LineeContenenti(i), 51)
                    ' The count grows for every line before FINE, so a line without .FGSP adds an
                    ' entry repeating the previous name and percentage.
                    m_NFluidi = m_NFluidi + 1
                    ReDim Preserve m_ListaFluidi(m_NFluidi)
                    ReDim Preserve m_ListaPercentuali(m_NFluidi)

                    On Error Resume Next
                    m_ListaFluidi(m_NFluidi) = FluidoCorrente
                    ' Dots become commas before Vals; the value passes through a Single, so it
                    ' keeps only Single precision in the Double array.
                    PercCorrente = Vals(Replace(StrPercentuale, ".", ","))
                    m_ListaPercentuali(m_NFluidi) = PercCorrente
                End If
            Next
        End Function

        '***********************************************************************************
        'Funzione per la compilazione dell'FSPX prendendolo come base dall'FSPX in support
        '   Input:  Nome completo dell'FSPx da generare o in cui cercare l'ID_Fluido o l'ID_LIQUID
        '           Nome del file MIX da associare al fluido
        '           ID_Fluido o ID_Liquid
        '           Tipo del fluido (per riconoscere un 1110 da un 1111)
        'Output: Esito operazione
        '***********************************************************************************
        Private Function CompilaFileFSPxMIX(ByVal Nomefile As String, ByVal NomeFileMix As String, ByVal IdFluido As Integer, ByVal Tipo_Fluido As CDriverFluidi.TipoFluidoConst) As Boolean
            Dim ContenutoFspx As String
            ' The descriptor is always rebuilt from the template, never edited in place.
            If FileExists(Nomefile) = True Then Kill(Nomefile)

            FileCopy(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\Neutro_MIX.FGSP", Nomefile)

            ContenutoFspx = ReadTextFileContents(Nomefile)
            ' The template placeholders are filled: {****} becomes {-1}, [$$$] the numeric ID and
            ' [MIXFLD] the .MIX name, so ID 12 gives [12].
            ContenutoFspx = Replace(ContenutoFspx, "{****}", "{-1}")
            ContenutoFspx = Replace(ContenutoFspx, "[$$$]", "[" & IdFluido & "]")
            ContenutoFspx = Replace(ContenutoFspx, "[MIXFLD]", "[" & NomeFileMix & "]")

            WriteTextFileContents(ContenutoFspx, Nomefile, False, False)

        End Function

    End Class


    Partial Class CMiscLiq
        Implements Common.IDriverFluidi.IFluido


        ''' <summary>
        ''' Category passed to TrovaDB by Elimina and Salva.
        ''' </summary>
        Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Fluidi

        'Variabili locali per conservare i valori delle proprietà
        Private m_Descrizione As String
        Private m_FluidoFast As Boolean
        Private m_IdDescrizione As Integer
        Private m_IdFluido As Integer
        Private m_NomeFile As String
        Private m_TipoFluido As TipoFluidoConst

        'Liste
        Private m_ListaFluidi() As String
        Private m_ListaPercentuali() As Double
        Private m_NFluidi As Integer
        Private m_TipoDati As TipoStruttura
        Private m_Tmax As Double
        Private m_Tmin As Double
        Private m_Tfreeze As Double
        Private m_IND(1) As Long
        Private m_TipoPercentuali As TipoPercentuale
        Friend IndexDB As Integer


        ''' <summary>
        ''' The index selects both the database (TrovaDB) and the fluids folder (CartellaFluidi), so
        ''' one instance works on one database only.
        ''' </summary>
        Public Sub New(ByVal index_id As Integer)
            Me.IndexDB = index_id
        End Sub

        Property TipoPercentuali() As TipoPercentuale

            Get
                TipoPercentuali = m_TipoPercentuali
            End Get
            Set(ByVal Value As TipoPercentuale)
                m_TipoPercentuali = Value
            End Set
        End Property

        ''' <summary>
        ''' Out-of-range ids read as Nothing and writes to them are dropped; the array must already
        ''' be allocated, since LBound on an unallocated array raises an error.
        ''' </summary>
        Default Property ListaFluidi(ByVal id As Integer) As String Implements IDriverFluidi.IFluido.ListaFluidi

            Get
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then ListaFluidi = m_ListaFluidi(id)

            End Get
            Set(ByVal Value As String)
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then m_ListaFluidi(id) = Value

            End Set
        End Property

        ''' <summary>
        ''' Same bounds rule as ListaFluidi; an out-of-range read gives 0.
        ''' </summary>
        Property ListaPercentuali(ByVal id As Integer) As Double
            Get
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then ListaPercentuali = m_ListaPercentuali(id)

            End Get
            Set(ByVal Value As Double)
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then m_ListaPercentuali(id) = Value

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


        ''' <summary>
        ''' Read-only; it changes only through sizing or loading.
        ''' </summary>
        Public ReadOnly Property NFluidi() As Integer Implements IDriverFluidi.IFluido.NFluidi
            Get
                NFluidi = m_NFluidi
            End Get
        End Property


        Property NomeFile() As String Implements IDriverFluidi.IFluido.NomeFile
            Get
                NomeFile = m_NomeFile
            End Get

            Set(ByVal Value As String)
                m_NomeFile = Value
            End Set
        End Property


#Region "Interface CDriverFluidi.IFluido"

        ''' <summary>
        ''' Identificativo del file fluido
        ''' </summary>
        Public Property IdFluido() As Integer Implements IDriverFluidi.IFluido.IdFluido

            Get
                IdFluido = m_IdFluido

            End Get
            Set(ByVal Value As Integer)
                m_IdFluido = Value
            End Set
        End Property

        ''' <summary>
        ''' Identificativo della descrizione del fluido, utilizzato per cercare la descrizione 
        ''' del fluido nella tabella BT_ComboDescriptions. La descrizione viene pescata direttamente
        ''' dalla tabella a seconda della lingua impostata dall'utente.
        ''' </summary>
        Public Property IdDescrizione() As Integer Implements IDriverFluidi.IFluido.IdDescrizione

            Get
                IdDescrizione = m_IdDescrizione
            End Get
            Set(ByVal Value As Integer)
                m_IdDescrizione = Value
            End Set
        End Property

        ''' <summary>
        ''' Stato del fluido secondo fi File Fast all'interno del file SFluids
        ''' </summary>
        Public Property FluidoFast() As Boolean Implements IDriverFluidi.IFluido.FluidoFast
            Get
                FluidoFast = m_FluidoFast
            End Get
            Set(ByVal Value As Boolean)
                m_FluidoFast = Value
            End Set
        End Property

        ''' <summary>
        ''' Descrizione IN INGLESE del flluido, potrebbe andare sovrascritta dai sorgenti client
        ''' </summary>
        Public Property Descrizione() As String Implements IDriverFluidi.IFluido.Descrizione
            Get
                Descrizione = m_Descrizione
            End Get
            Set(ByVal Value As String)
                m_Descrizione = Value
            End Set
        End Property

        ''' <summary>
        ''' Cosatnti che definisce il tipo di fluido
        ''' </summary>
        Public Property TipoFluido() As TipoFluidoConst
            Get
                TipoFluido = m_TipoFluido
            End Get
            Set(ByVal Value As TipoFluidoConst)
                m_TipoFluido = Value
            End Set
        End Property

        ''' <summary>
        ''' Cancella il file SFluids corrente.
        ''' </summary>
        Public Function Elimina() As Boolean Implements IDriverFluidi.IFluido.Elimina
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, Me.IndexDB, "")
            Dim DS As New DataSet
            Dim DT As DataTable
            Dim DR As DataRow
            Dim StrNomefile As String

            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            ' From here errors do not stop the method: every later step still runs, and the result
            ' is True only if Err.Number is still 0 at the end.
            On Error Resume Next
            Dim DA As New OleDb.OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'", DB.Connessione)
            Dim TTable As String = "Tbl_NewFluidi_SFluids"
            DA.Fill(DS, TTable)

            DT = DS.Tables(TTable)

            ' Only the first row with this file name is marked deleted; the command builder below
            ' supplies the DELETE that Update sends.
            If DT.Rows.Count > 0 Then
                DT.Rows(0).Delete()
            End If

            Dim oBuilder As New OleDb.OleDbCommandBuilder(DA)

            DA.Update(DS, TTable)

            'cancello i file
            StrNomefile = Replace(m_NomeFile, ".F8SM", ".MIX", 1, -1, CompareMethod.Text)
            If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & StrNomefile) = True Then FileSystem.Kill(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\Support\" & StrNomefile)
            If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\mixtures\" & StrNomefile) = True Then FileSystem.Kill(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\mixtures\" & StrNomefile)
            If FileExists(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\SFluids\" & m_NomeFile) = True Then FileSystem.Kill(GestoreCorrente.CartellaFluidi(Me.IndexDB) & "\SFluids\" & m_NomeFile)

            ' Clearing Err keeps the swallowed error from reaching the caller.
            If Err.Number = 0 Then Elimina = True

            Err.Clear()

        End Function

        ''' <summary>
        ''' Salva il descrittore del fluido.
        ''' ATTENZIONE PROPRIETA' DA GESTIRE NEI SORGENTI CLIENT!!!: ID e OrderID e Mostra
        ''' </summary>
        Public Function Salva() As Boolean Implements IDriverFluidi.IFluido.Salva
            Dim DB As CDatabaseMDB = TrovaDB(c_CategoriaDB, Me.IndexDB, "")
            Dim Rs As OleDbDataReader
            Dim DS As New DataSet
            Dim DR As DataRow
            Dim IdNewFld As Integer
            Dim DT As DataTable
            Dim strTTable As String
            If DB Is Nothing Then Return False
            If DB.Connessione Is Nothing Then Return False

            ' New IDs are one past the current maximum; an empty table gives NULL, read as 0, so
            ' the first ID is 1.
            Rs = UtilityDB.OpenDataReader(DB.Connessione, "SELECT MAX(ID) AS M From Tbl_NewFluidi_SFluids")
            Rs.Read()

            If ("" & Rs("M")) = "" Then
                IdNewFld = 0
            Else
                IdNewFld = Rs("M")
            End If
            Rs.Close()
            IdNewFld = IdNewFld + 1

            ' The extension is fixed before the lookup, so the row is searched and stored under
            ' the new name: A.FLSM becomes A.MXL or A.F8SM. The binary compare leaves a lowercase
            ' .flsm unchanged.
            If m_TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.MiscelaClassica Then
                m_NomeFile = Replace(m_NomeFile, ".FLSM", ".MXL", 1, -1, CompareMethod.Binary)
            End If
            If m_TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.DerivatoProp8 Then
                m_NomeFile = Replace(m_NomeFile, ".FLSM", ".F8SM", 1, -1, CompareMethod.Binary)
            End If

            Dim DA As New OleDb.OleDbDataAdapter("SELECT * From Tbl_NewFluidi_SFluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'", DB.Connessione)

            strTTable = "Tbl_NewFluidi_SFluids"

            DA.Fill(DS, strTTable)
            DT = DS.Tables(strTTable)
            Dim oBuilder As OleDb.OleDbCommandBuilder

            ' An existing row keeps its ID, GUID, OrderID and Attivo; only a new row takes the
            ' computed number, as both ID and OrderID, and copies it to m_IdFluido.
            If DT.Rows.Count > 0 Then
                DR = DT.Rows(0)
            Else
                DR = DT.NewRow


                DR("GUIDFluido") = (UtilityDB.CreateGUID())
                m_IdFluido = IdNewFld
                DR("ID") = m_IdFluido 'ID Assoluto in anagrafico
                DR("OrderID") = IdNewFld
                DR("FileName") = m_NomeFile
                DR("Attivo") = True

                DT.Rows.Add(DR)
            End If
            ' These columns are rewritten on insert and update alike; Tipologia is always
            ' LiquidoMiscela_Secondario and RequiredPressure is always 0.
            DR("TipoStruttura") = m_TipoDati
            DR("Fast") = m_FluidoFast
            DR("Tipologia") = CDriverFluidi.TipoFluidoConst.LiquidoMiscela_Secondario
            DR("DescriptionID") = m_IdDescrizione
            DR("RequiredPressure") = 0
            DR("TipoPercentuali") = CInt(m_TipoPercentuali)

            ' The builder must exist over DA before Update so the adapter can generate the INSERT
            ' or UPDATE; it attaches itself to the adapter, so clearing the local variable does
            ' not detach it.
            oBuilder = New OleDb.OleDbCommandBuilder(DA)

            oBuilder = Nothing
            DA.Update(DS, strTTable)


            DR = Nothing
            DT = Nothing
            DS = Nothing

            ' The composition file is written only after the row is stored, and its result does
            ' not change the True that Salva returns.
            If m_TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.DerivatoProp8 Then
                CreaFileTemporaneoMix()
            End If
            If m_TipoDati = CDriverFluidi.CMiscLiq.TipoStruttura.MiscelaClassica Then
                CreaFileClassicMix()
            End If
            Return True

        End Function

#End Region

    End Class

End Class
