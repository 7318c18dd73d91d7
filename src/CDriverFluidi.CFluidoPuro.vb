' Holds the data of one fluid, filled in two stages by Carica. First it reads the row of
' Tbl_NewFluidi_SFluids whose FileName matches NomeFile. Then InizializzaDati parses the fluid's
' text file from the "sfluids" subfolder. Every parse reads general values by keyword, then fills
' the point table, the polynomial coefficients or a linked file name, according to TipoDati.
' NomeFile must be set before Carica, and TipoFluidoPuro is read from the row before the file is
' parsed because GetPunti branches on it. ImpostaNrFluidi must run before the ListaFluidi and
' ListaPercentuali accessors, since it allocates their arrays.
Imports Common
Imports Common.Tipi

Partial Public Class CDriverFluidi
    Implements Common.IDriverFluidi

    Partial Public Class CFluidoPuro
        Implements Common.IDriverFluidi.IFluido


        '** FLUIDI SFLUIDS
        Friend c_CategoriaDB As Tipi.CategorieDiDatabase = CategorieDiDatabase.FLUIDI

        ''' <summary>
        ''' Filled from the ID column of the matching row in Carica.
        ''' </summary>
        Private m_IdFluido As Integer

        Private m_FluidoFast As Boolean
        Private m_IdDescrizione As Integer
        Private m_Descrizione As String
        Private m_NomeFile As String

        Private m_Tmax As Double
        Private m_Tmin As Double
        Private m_Tfreeze As Double

        Private m_TipoDati As TipoStruttura
        Private m_TipoFluidoPuro As TipoFluidoConst

        ''' <summary>
        ''' GetPunti stores T, V1, V2, DH1 and DH2 in rows 0 to 4, one point per column, so at most
        ''' 13 points (columns 0 to 12) fit.
        ''' </summary>
        Private m_Punti(4, 12) As Double '5x13
        ''' <summary>
        ''' Counts only the loaded points whose five values do not add up to zero; reset to 0 at the
        ''' start of each GetPunti.
        ''' </summary>
        Private m_NPunti As Integer

        Private m_CoeffiPolt(3, 4) As Double
        Private m_IND(1) As Long

        Private m_PressioneRichiesta As Boolean
        Private m_NomefileProp8 As String
        Private m_PM As Double

        Private m_ListaFluidi() As String
        Private m_ListaPercentuali() As Double
        Private m_NFluidi As Integer

        ''' <summary>
        ''' Picks both the database passed to TrovaDB and the fluid folder given by
        ''' GestoreCorrente.CartellaFluidi; set only by the constructor.
        ''' </summary>
        Friend IndexDB As Integer


        Public Sub New(ByVal index_id As Integer)
            IndexDB = index_id
        End Sub

        ''' <summary>
        ''' Indices outside the array bounds give Nothing on read, and writes to them are ignored.
        ''' After ImpostaNrFluidi(n) the valid indices are 0 to n.
        ''' </summary>
        Default Public Property ListaFluidi(ByVal id As Integer) As String Implements Common.IDriverFluidi.IFluido.ListaFluidi
            Get
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then
                    Return m_ListaFluidi(id)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As String)
                If id >= LBound(m_ListaFluidi) And id <= UBound(m_ListaFluidi) Then
                    m_ListaFluidi(id) = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Out of range, the getter ends without a Return, so it yields 0.0, the Double default.
        ''' Out-of-range writes are dropped.
        ''' </summary>
        Public Property ListaPercentuali(ByVal id As Integer) As Double
            Get
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then
                    Return m_ListaPercentuali(id)
                End If
            End Get
            Set(ByVal Value As Double)
                If id >= LBound(m_ListaPercentuali) And id <= UBound(m_ListaPercentuali) Then
                    m_ListaPercentuali(id) = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Equals the n passed to ImpostaNrFluidi, while the arrays hold n + 1 slots. For example n
        ''' = 3 leaves indices 0 to 3 usable.
        ''' </summary>
        Public ReadOnly Property NFluidi() As Integer Implements Common.IDriverFluidi.IFluido.NFluidi
            Get
                Return m_NFluidi
            End Get
        End Property

        Public Property PM() As Double
            Get
                Return m_PM
            End Get
            Set(ByVal Value As Double)
                m_PM = Value
            End Set
        End Property
        Public Property NomefileProp8() As String
            Get
                Return m_NomefileProp8
            End Get
            Set(ByVal Value As String)
                m_NomefileProp8 = Value
            End Set
        End Property

        Public Property PressioneRichiesta() As Boolean
            Get
                Return m_PressioneRichiesta
            End Get
            Set(ByVal Value As Boolean)
                m_PressioneRichiesta = Value
            End Set
        End Property

        Public ReadOnly Property NPunti() As Integer
            Get
                Return m_NPunti
            End Get
        End Property
        ''' <summary>
        ''' No bounds check here: indices past (4, 12) raise IndexOutOfRangeException.
        ''' </summary>
        Public Property Punti(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
            Get
                Return m_Punti(Index1, Index2)
            End Get
            Set(ByVal Value As Double)
                m_Punti(Index1, Index2) = Value
            End Set
        End Property
        Public Property CoeffiPolt(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
            Get
                Return m_CoeffiPolt(Index1, Index2)
            End Get
            Set(ByVal Value As Double)
                m_CoeffiPolt(Index1, Index2) = Value
            End Set
        End Property

        Public Property IND(ByVal Index As Integer) As Integer
            Get
                Return m_IND(Index)
            End Get
            Set(ByVal Value As Integer)
                m_IND(Index) = Value
            End Set
        End Property

        Public Property TipoFluidoPuro() As TipoFluidoConst
            Get
                Return m_TipoFluidoPuro
            End Get
            Set(ByVal Value As TipoFluidoConst)
                m_TipoFluidoPuro = Value
            End Set
        End Property

        ''' <summary>
        ''' Values below 1 are ignored, and the previous arrays and count are kept. ReDim without
        ''' Preserve discards any names and percentages already stored.
        ''' </summary>
        Public Sub ImpostaNrFluidi(ByVal iNrFluidi As Integer)
            If iNrFluidi >= 1 Then
                ReDim m_ListaFluidi(iNrFluidi)
                ReDim m_ListaPercentuali(iNrFluidi)
                m_NFluidi = iNrFluidi
            End If
        End Sub

        Public Property TipoDati() As TipoStruttura
            Get
                Return m_TipoDati
            End Get
            Set(ByVal Value As TipoStruttura)
                m_TipoDati = Value
            End Set
        End Property

        Public Property Tfreeze() As Double
            Get
                Return m_Tfreeze
            End Get
            Set(ByVal Value As Double)
                m_Tfreeze = Value
            End Set
        End Property

        Public Property Tmin() As Double
            Get
                Return m_Tmin
            End Get
            Set(ByVal Value As Double)
                m_Tmin = Value
            End Set
        End Property

        Public Property Tmax() As Double
            Get
                Return m_Tmax
            End Get
            Set(ByVal Value As Double)
                m_Tmax = Value
            End Set
        End Property

        Public Property NomeFile() As String Implements Common.IDriverFluidi.IFluido.NomeFile
            Get
                Return m_NomeFile
            End Get
            Set(ByVal Value As String)
                m_NomeFile = Value
            End Set
        End Property

        Public Property Descrizione() As String Implements Common.IDriverFluidi.IFluido.Descrizione
            Get
                Return m_Descrizione
            End Get
            Set(ByVal Value As String)
                m_Descrizione = Value
            End Set
        End Property

        Public Property IdDescrizione() As Integer Implements Common.IDriverFluidi.IFluido.IdDescrizione
            Get
                Return m_IdDescrizione
            End Get
            Set(ByVal Value As Integer)
                m_IdDescrizione = Value
            End Set
        End Property


        Public Property FluidoFast() As Boolean Implements Common.IDriverFluidi.IFluido.FluidoFast
            Get
                Return m_FluidoFast
            End Get
            Set(ByVal Value As Boolean)
                m_FluidoFast = Value
            End Set
        End Property


        Public Property IdFluido() As Integer Implements Common.IDriverFluidi.IFluido.IdFluido
            Get
                Return m_IdFluido
            End Get
            Set(ByVal Value As Integer)
                m_IdFluido = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns True only when a matching row is found and the file parse completes. With no row
        ''' the result stays False and every field keeps its old value.
        ''' </summary>
        Public Function Carica() As Boolean Implements Common.IDriverFluidi.IFluido.Carica

            Dim dbC As CDatabaseMDB = TrovaDB(c_CategoriaDB, IndexDB, "")
            If dbC Is Nothing Then Return False
            If dbC.Connessione Is Nothing Then Return False

            Dim rs As OleDb.OleDbDataReader
            Dim sSQL As String
            ' Apostrophes are doubled so the name stays one SQL literal, for example O'X becomes
            ' O''X.
            sSQL = "SELECT * From Tbl_NewFluidi_SFluids WHERE FileName='" & Replace(m_NomeFile, "'", "''") & "'"
            rs = UtilityDB.OpenDataReader(dbC.Connessione, sSQL)

            ' Only the first matching row is used.
            If rs.Read Then
                m_TipoDati = rs("TipoStruttura")
                ' Must be set before InizializzaDati, because GetPunti picks its column layout
                ' from this value.
                m_TipoFluidoPuro = CInt(rs("Tipologia"))
                m_IdFluido = rs("ID")
                m_IdDescrizione = CInt(rs("DescriptionID"))
                m_PressioneRichiesta = CBool(rs("RequiredPressure"))
                m_Descrizione = GetDescrFluido(m_NomeFile)
                m_FluidoFast = CBool(rs("Fast"))
                ' Overwrites the value assigned two lines above, so Descrizione ends up as the
                ' result of GetFileBaseName.
                m_Descrizione = GetFileBaseName(m_NomeFile, False)

                'scarica dei dati dal file       
                InizializzaDati()
                Carica = True
            End If
            rs.Close()
            rs = Nothing

        End Function

        Private Sub InizializzaDati()
            Dim vstr() As String

            ' Lines are split on CR+LF only, so a file with bare LF endings arrives as a single
            ' element.
            vstr = Split(ReadTextFileContents(GestoreCorrente.CartellaFluidi(IndexDB) & "\sfluids\" & m_NomeFile), vbCrLf)

            '***************************************
            'Carica i dati generali
            m_Tmin = GetTMIN(vstr)
            ' Tmin and Tmax come from the XMIN and XMAX lines of the file.
            m_Tmax = GetTMAX(vstr)
            m_Tfreeze = GetTFREEZE(vstr)
            m_PM = GetPM(vstr)

            '*************************************
            'Carica le particolarità del tipo di struttura
            Select Case TipoDati
                ' Only these three structure types load extra data. Any other TipoDati leaves
                ' points, coefficients and the linked file name untouched.
                Case Tipi.TipoStruttura.Classica
                    GetPunti(vstr)

                Case Tipi.TipoStruttura.ConDescrizioneFissa
                    'Carica i coefficenti dei polinomi
                    GetCoeffPolti(vstr)

                Case Tipi.TipoStruttura.DerivatoProp8
                    'Cerca se esiste l'altro file .FLD o .MIX
                    m_NomefileProp8 = GetNomefileProp8(vstr)

            End Select
        End Sub

        ''' <summary>
        ''' Uses the first line that holds "[" and ends a bracket with ".FLD]" or ".MIX]", and
        ''' returns the text between its last "[" and last "]". For "[ABC.FLD]", lInizio = 1 and the
        ''' length is 9 - 1 - 1 = 7, so the result is "ABC.FLD". With no such line the result is
        ''' Nothing.
        ''' </summary>
        Private Function GetNomefileProp8(ByRef vstr() As String) As String
            Dim nI As Long
            Dim lInizio As Long, lLunghezza As Long

            For nI = 0 To UBound(vstr)
                If (InStr(1, vstr(nI), "[") > 0 And InStr(1, vstr(nI), ".FLD]") > 0) Or (InStr(1, vstr(nI), "[") > 0 And InStr(1, vstr(nI), ".MIX]") > 0) Then
                    lInizio = InStrRev(vstr(nI), "[")
                    lLunghezza = InStrRev(vstr(nI), "]") - lInizio - 1
                    Return Mid(vstr(nI), lInizio + 1, lLunghezza)
                End If
            Next
        End Function

        ''' <summary>
        ''' Takes the first line containing the keyword, removes every occurrence of it, trims the
        ''' rest and converts it with mUniM.ValS. "TFREEZE  -10.5" gives -10.5. When no line
        ''' matches, the result is 0.
        ''' </summary>
        Private Function GetTFREEZE(ByRef vstr() As String) As Double
            Dim nI As Long
            Dim dX As Double = Nothing

            For nI = 0 To UBound(vstr)
                If InStr(1, vstr(nI), "TFREEZE") > 0 Then
                    dX = mUniM.ValS(Trim(Replace(vstr(nI), "TFREEZE", "")))
                    Exit For
                End If
            Next

            Return dX
        End Function

        ''' <summary>
        ''' Same keyword scan as GetTFREEZE, using the PMOLARE line. Missing keyword gives 0.
        ''' </summary>
        Private Function GetPM(ByRef vstr() As String) As Double
            Dim nI As Long
            Dim dX As Double = Nothing

            For nI = 0 To UBound(vstr)
                If InStr(1, vstr(nI), "PMOLARE") > 0 Then
                    dX = mUniM.ValS(Trim(Replace(vstr(nI), "PMOLARE", "")))
                    Exit For
                End If
            Next

            Return dX
        End Function

        ''' <summary>
        ''' Same keyword scan, on the XMIN line.
        ''' </summary>
        Private Function GetTMIN(ByRef vstr() As String) As Double
            Dim nI As Long
            Dim dX As Double = Nothing

            For nI = 0 To UBound(vstr)
                If InStr(1, vstr(nI), "XMIN") > 0 Then
                    dX = mUniM.ValS(Trim(Replace(vstr(nI), "XMIN", "")))
                    Exit For
                End If
            Next

            Return dX
        End Function

        ''' <summary>
        ''' Same keyword scan, on the XMAX line.
        ''' </summary>
        Private Function GetTMAX(ByRef vstr() As String) As Double
            Dim nI As Long
            Dim dX As Double = Nothing

            For nI = 0 To UBound(vstr)
                If InStr(1, vstr(nI), "XMAX") > 0 Then
                    dX = mUniM.ValS(Trim(Replace(vstr(nI), "XMAX", "")))
                    Exit For
                End If
            Next

            Return dX
        End Function

        Private Function GetCoeffPolti(ByRef vstr() As String) As String
            Dim nI As Long 'righe
            Dim InxNr As Long
            Dim dA As Double
            Dim dB As Double
            Dim dC As Double
            Dim dD As Double

            For nI = 5 To 9
                InxNr = CLng((Mid(vstr(nI), 1, 10)))
                ' Turning "-." into "-0." lets a value written as "-.5" convert as -0.5.
                dA = mUniM.ValS(Replace(Mid(vstr(nI), 11, 17), "-.", "-0."))
                dB = mUniM.ValS(Replace(Mid(vstr(nI), 29, 17), "-.", "-0."))
                dC = mUniM.ValS(Replace(Mid(vstr(nI), 47, 17), "-.", "-0."))
                dD = mUniM.ValS(Replace(Mid(vstr(nI), 65, 17), "-.", "-0."))

                Me.m_CoeffiPolt(0, nI - 5) = dA
                Me.m_CoeffiPolt(1, nI - 5) = dB
                Me.m_CoeffiPolt(2, nI - 5) = dC
                Me.m_CoeffiPolt(3, nI - 5) = dD
            Next

        End Function

        Private Function GetPunti(ByRef vstr() As String) As String
            Dim nI As Long 'righe
            Dim InxNr As Long
            Dim dT As Double
            Dim dV1 As Double, dV2 As Double
            Dim dDH1 As Double, dDH2 As Double, bEseguito As Boolean

            m_NPunti = 0 'Nr punti caricati!...
            bEseguito = True
            nI = 6
            Do While bEseguito 'Loop come con il file Cond_Exch
                InxNr = CLng(Mid(vstr(nI), 1, 10))
                dT = mUniM.ValS(Replace(Mid(vstr(nI), 11, 17), "-.", "-0."))
                ' LIQ_VAP lines carry five fields. VAPOUR lines carry four, and V1 is forced to 0
                ' with the others shifted one field left. For any other type neither branch runs,
                ' so V1 to DH2 keep the previous line's values, or 0 on the first line.
                If m_TipoFluidoPuro = TipoFluidoConst.c_FT_LIQ_VAP Then
                    dV1 = mUniM.ValS(Replace(Mid(vstr(nI), 29, 17), "-.", "-0."))
                    dV2 = mUniM.ValS(Replace(Mid(vstr(nI), 47, 17), "-.", "-0."))
                    dDH1 = mUniM.ValS(Replace(Mid(vstr(nI), 65, 17), "-.", "-0."))
                    dDH2 = mUniM.ValS(Replace(Mid(vstr(nI), 83, 17), "-.", "-0."))
                End If
                If m_TipoFluidoPuro = TipoFluidoConst.c_FT_VAPOUR Then
                    dV1 = 0.0#
                    dV2 = mUniM.ValS(Replace(Mid(vstr(nI), 29, 17), "-.", "-0."))
                    dDH1 = mUniM.ValS(Replace(Mid(vstr(nI), 47, 17), "-.", "-0."))
                    dDH2 = mUniM.ValS(Replace(Mid(vstr(nI), 65, 17), "-.", "-0."))
                End If
                'Verifica se è stato caricato un punto
                Me.m_Punti(0, nI - 6) = dT
                Me.m_Punti(1, nI - 6) = dV1
                Me.m_Punti(2, nI - 6) = dV2
                Me.m_Punti(3, nI - 6) = dDH1
                Me.m_Punti(4, nI - 6) = dDH2
                ' Values are stored even when the point is not counted. A row that is all zeros,
                ' or one whose values cancel out, such as T = -1 and V2 = 1, is not counted in
                ' NPunti.
                If (dT + dV1 + dV2 + dDH1 + dDH2) <> 0 Then m_NPunti = m_NPunti + 1

                nI = nI + 1
                ' The check runs before the next line is read, so reaching the last index ends the
                ' loop without parsing that line.
                If nI >= UBound(vstr) Then
                    bEseguito = False
                End If
                ' VB compares Nothing with a string as the empty string, so a blank or
                ' whitespace-only line ends the loop.
                If Trim(vstr(nI)) = Nothing Then
                    bEseguito = False
                End If
                ' CompareMethod.Text ignores case, so "end section" also stops the loop.
                If InStr(1, vstr(nI), "END SECTION", CompareMethod.Text) > 0 Then
                    bEseguito = False
                End If
            Loop
        End Function

    End Class

End Class
