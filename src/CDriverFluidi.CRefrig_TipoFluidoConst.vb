' Checks, writes and reads a refrigerant mixture kept by CRefrig in the parallel arrays
' m_ListaFluidi (base fluid file names) and m_ListaPercentuali (fractions). These arrays use
' entries from index 1, and m_NFluidi holds their count. CreaFileTemporaneoMix writes them as a
' STARTCOMP/ENDCOMP text block, saves it as the .MIX file in the Support folder and passes the
' temporary copy to CREAMISCELA. CaricaFileTemporaneoMix rebuilds the arrays from that .MIX file,
' and VerificaCoerenzaDati checks them before use.
Imports Microsoft.VisualBasic
Imports Common.Tipi.FisPropClasse
Imports System.Math

Imports prosim
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class CDriverFluidi
    Implements Common.IDriverFluidi


    Partial Public Class CRefrig
        Implements Common.IDriverFluidi.IFluido

        ''' <summary>
        ''' Any failing entry jumps to ErrExit with the result still False; with m_NFluidi = 0 the
        ''' sum stays 0, so the result is also False.
        ''' </summary>
        Public Function VerificaCoerenzaDati() As Boolean
            Dim t_sum As Double
            Dim t_i As Integer

            VerificaCoerenzaDati = False

            t_sum = 0
            ' Index 0 is never checked, since entries start at 1, the same as
            ' CaricaFileTemporaneoMix fills them.
            For t_i = 1 To m_NFluidi
                If m_ListaFluidi(t_i) = vbNullString Then GoTo ErrExit
                If (m_ListaPercentuali(t_i) <= 0) Then GoTo ErrExit
                'Verifica presenza fluido base
                If Not FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\fluids\" & m_ListaFluidi(t_i)) _
                And Not FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\mixtures\" & m_ListaFluidi(t_i)) Then GoTo ErrExit

                t_sum = t_sum + m_ListaPercentuali(t_i)
            Next

            ' The sum is rounded to 6 decimals before it is compared with 1, so a rounding
            ' error such as 0.7 + 0.2 + 0.1 = 0.9999999999999999 still counts as 1.
            If Round(t_sum, 6) = 1 Then VerificaCoerenzaDati = True
ErrExit:
        End Function

        Private Function CreaFileTemporaneoMix() As Boolean
            Dim t_ret As Boolean 'Valore di ritorno della funzione
            Dim t_nomefile_tmp As String
            Dim t_nomefile As String

            Dim t_listafluidi() As String 'Righe istruzioni per creare Mix
            Dim t_i As Integer
            Dim t_nomefluido As String 'Nomi dei fluidi base
            Dim t_percentuale As Single 'Percentuale del fluido base nel Mix
            Dim t_spzstr As String 'Stringa di spazi
            Dim t_valstr As String 'Stringa che contiene la percentuale

            Dim t_textcontent As String

            t_ret = False

            t_nomefile_tmp = GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\FLUIDTEMPMIX.TMP"
            ' Replace ignores case here, so a name such as MIXA.fgsm becomes MIXA.MIX.
            t_nomefile = Replace(m_NomeFile, ".FGSM", ".MIX", , , CompareMethod.Text)

            ReDim t_listafluidi(0 To 1)
            t_listafluidi(0) = m_Descrizione
            t_listafluidi(1) = "STARTCOMP"

            'Scrittura dei fluidi e delle percentuali che lo compongono
            For t_i = 1 To UBound(m_ListaFluidi)
                ' Each line is the name padded to 30 characters, then the percentage right-aligned
                ' in 10; a longer name or value text gives Space a negative count, which raises an
                ' error.
                ReDim Preserve t_listafluidi(0 To 1 + t_i)
                t_nomefluido = m_ListaFluidi(t_i)
                t_percentuale = m_ListaPercentuali(t_i)
                'Uso l'ottava colonna per esprimere la percentuale
                t_spzstr = Space(10 - Len(CStr(t_percentuale)))
                t_valstr = t_percentuale
                t_valstr = Replace(t_valstr, Format(0, ","), ".")

                t_listafluidi(1 + t_i) = t_nomefluido & Space(30 - Len(t_nomefluido)) & t_spzstr & t_valstr

            Next
            ReDim Preserve t_listafluidi(0 To 1 + t_i)
            t_listafluidi(1 + t_i) = "ENDCOMP"

            For t_i = LBound(t_listafluidi) To UBound(t_listafluidi)
                t_textcontent = t_textcontent & t_listafluidi(t_i) & vbCrLf
            Next

            WriteTextFileContents(t_textcontent, t_nomefile_tmp, False, False)
            ' The old .MIX is deleted before FileCopy; CaricaFileTemporaneoMix reads this copy,
            ' not the temporary file.
            If FileExists(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & t_nomefile) Then Kill(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & t_nomefile)
            FileCopy(t_nomefile_tmp, GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & t_nomefile)

            'Creazione optfrz.dll
            Call CREAMISCELA(t_nomefile_tmp, Len(t_nomefile_tmp))

            Return t_ret

        End Function

        ''' <summary>
        ''' Only lines strictly between STARTCOMP and ENDCOMP are parsed, because the ENDCOMP test
        ''' runs before the parse and the STARTCOMP test after it; blank lines are skipped.
        ''' </summary>
        Private Function CaricaFileTemporaneoMix() As Boolean
            Dim t_nomefile As String

            Dim t_list() As String
            Dim t_i As Integer
            Dim t_fluidipadre() As String
            Dim t_ok As Boolean


            t_nomefile = Replace(m_NomeFile, ".FGSM", ".MIX", , , CompareMethod.Text)

            t_list = Split(ReadTextFileContents(GestoreCorrente.CartellaFluidi(IndexDB) & "\Support\" & t_nomefile), vbCrLf)

            m_NFluidi = 0
            t_ok = False
            For t_i = 0 To UBound(t_list)
                If t_list(t_i) <> vbNullString Then
                    If Trim(UCase(t_list(t_i))) = "ENDCOMP" Then t_ok = False
                    If t_ok = True Then
                        t_list(t_i) = UCase(t_list(t_i))
                        ' A line such as "A.FLD      0.25" splits into the name A, to which .FLD
                        ' is added back, and the text 0.25.
                        t_fluidipadre = Split(t_list(t_i), ".FLD", 2, CompareMethod.Binary)

                        m_NFluidi = m_NFluidi + 1
                        ReDim Preserve m_ListaFluidi(0 To m_NFluidi)
                        ReDim Preserve m_ListaPercentuali(0 To m_NFluidi)

                        ' A line without .FLD has no index 1, so the error is skipped and that
                        ' percentage keeps its default 0, which VerificaCoerenzaDati then rejects.
                        On Error Resume Next
                        m_ListaFluidi(m_NFluidi) = Trim(t_fluidipadre(0)) & ".FLD"
                        m_ListaPercentuali(m_NFluidi) = Vals(Trim(t_fluidipadre(1)))

                    End If

                    If Trim(UCase(t_list(t_i))) = "STARTCOMP" Then t_ok = True
                End If

            Next


        End Function

    End Class


    ''' <summary>
    ''' Some names are aliases sharing one value, e.g. SubCritico_Acqua and c_FT_LIQ_VAP are both 1,
    ''' and each _Secondario code is its primary code plus 10.
    ''' </summary>
    Public Enum TipoFluidoConst
        tfNonImpostata = 0
        LiquidoPuro = 1
        LiquidoMiscela = 2
        GasPuro = 3
        GasMiscela = 4
        RefrigLiq = 5 'Da non usare questo tipo
        RefrigGas = 6
        RefrigBifase = 7 'Da non usare
        Vapore = 8
        RefrigPuro = 9
        LiquidoPuro_Secondario = 11
        LiquidoMiscela_Secondario = 12
        GasPuro_Secondario = 13
        GasMiscela_Secondario = 14
        Refrigerante_PROP8 = 18
        Fluido_Personalizzato = 99
        LiquidoPuro_Primario = LiquidoPuro
        LiquidoMiscela_Primario = LiquidoMiscela
        SubCritico_Acqua = LiquidoPuro_Primario
        SubCritico_Freon = LiquidoPuro_Secondario
        SubCritico_Miscela = LiquidoMiscela_Primario
        SubCritico_Organico = LiquidoMiscela_Secondario
        c_FT_LIQ_VAP = LiquidoPuro
        c_FT_VAPOUR = GasPuro
    End Enum


End Class
