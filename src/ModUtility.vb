' Helpers for the fluid code: whole-file text reading and writing that turn exceptions into
' Nothing or False, tag substitution in a text file built on those two, file name parsing, a
' database query that flags fluids of one structure type and marks their display name, and a 2D
' array transpose. The fluid query locates its database through TrovaDB with c_CategoriaDB and
' index 0.
Imports Common.CGestioneMisure
Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Module ModUtility

    ''' <summary>
    ''' IsFluidoRefProp uses this category to find its database.
    ''' </summary>
    Friend c_CategoriaDB As Common.Tipi.CategorieDiDatabase = Common.Tipi.CategorieDiDatabase.Fluidi


    Public mUniM As New Common.CGestioneMisure

    Public Function GetDescrFluido(FileName As String) As String

        Return Nothing

    End Function

    Public Function ReadTextFileContents(FileName As String) As String
        Try
            Return File.ReadAllText(FileName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True, or False on any failure; Unicode selects UTF-16 encoding.
    ''' </summary>
    Public Function WriteTextFileContents(Text As String, FileName As String,
                                          Optional AppendMode As Boolean = False,
                                          Optional Unicode As Boolean = False)
        Try
            If Unicode Then
                If AppendMode Then File.AppendAllText(FileName, Text, Encoding.Unicode) Else File.WriteAllText(FileName, Text, Encoding.Unicode)
            Else
                ' UTF-8, as ReadTextFileContents reads it back.
                If AppendMode Then File.AppendAllText(FileName, Text) Else File.WriteAllText(FileName, Text)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    Public Function FileExists(sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    ''' <summary>
    ''' CDbl follows the current culture and throws on input it cannot convert.
    ''' </summary>
    Public Function Vals(pInput As Object) As Double
        Return CDbl(pInput)
    End Function

    Function GetFileName(sPath As String) As String
        Return System.IO.Path.GetFileName(sPath)
    End Function


    ''' <summary>
    ''' Scans backwards: the last dot ends the base name, and the first ':' or '\' met stops the
    ''' scan, with the name starting after it. For C:\a\b.txt this gives b; with IncludePath the
    ''' first dot from the end returns everything before it, C:\a\b.
    ''' </summary>
    Function GetFileBaseName(Filename As String, Optional IncludePath As Boolean = False) As String

        Dim NameStartIndex As Long
        Dim CharIndex As Long, ExtensionStartIndex As Long

        ' trova i punti che separano indicano l'estensione nel nome file
        ExtensionStartIndex = 0
        NameStartIndex = 1
        For CharIndex = Len(Filename) To 1 Step -1
            Select Case Mid$(Filename, CharIndex, 1)
                Case "."
                    If IncludePath Then
                        GetFileBaseName = Left$(Filename, CharIndex - 1)
                        Exit Function
                    End If

                    ' Only the last dot counts, so file.tar.gz gives file.tar.
                    If ExtensionStartIndex = 0 Then
                        ExtensionStartIndex = CharIndex - 1
                    End If
                Case ":", "\"
                    If Not IncludePath Then
                        NameStartIndex = CharIndex + 1
                    End If
                    ' With IncludePath and no dot after the last separator, the full path is
                    ' returned.
                    GoTo label_exit_for
            End Select
        Next
label_exit_for:
        If ExtensionStartIndex = 0 Then
            GetFileBaseName = Mid$(Filename, NameStartIndex)
        Else
            GetFileBaseName = Mid$(Filename, NameStartIndex, ExtensionStartIndex - NameStartIndex + 1)
        End If

    End Function


    Public Sub SovrascriviInfoFile(ByVal sFile As String, ByRef arrayTag() As String, ByRef arrayData() As String)

        Dim strAll As String

        strAll = ReadTextFileContents(sFile)

        ' Each tag is replaced by the data at the same index, in array order, so arrayData must
        ' cover the index range of arrayTag.
        For i = LBound(arrayTag) To UBound(arrayTag)
            strAll = Replace(strAll, arrayTag(i), arrayData(i))

        Next i

        WriteTextFileContents(strAll, sFile)

    End Sub

    Public Function IsFluidoRefProp(ByVal id_Fluido As Integer, ByVal id_TipoFluido As Common.Tipi.TipoFluidoConst) As Boolean

        Dim strSql As String
        Dim drd As OleDbDataReader
        '2. Lettura dati da db
        If id_TipoFluido = Common.Tipi.TipoFluidoConst.Umido Then Return False

        ' Umido fluids have already returned False; a missing database or connection also gives
        ' False.
        Dim dbCtrl = TrovaDB(c_CategoriaDB, 0)
        If dbCtrl Is Nothing Then Return False
        If dbCtrl.Connessione Is Nothing Then Return False

        strSql = "SELECT TipoStruttura FROM Tbl_NewFluidi_SFluids WHERE Tipologia = $2 AND ID = $3"
        strSql = Replace(strSql, "$2", id_TipoFluido)
        strSql = Replace(strSql, "$3", id_Fluido)

        drd = UtilityDB.OpenDataReader(dbCtrl.Connessione, strSql)
        ' Only the first row is read; with no row the result stays False.
        If drd.Read = True Then
            IsFluidoRefProp = (drd("TipoStruttura") = Common.Tipi.TipoStruttura.DerivatoProp8)
        End If
        drd.Close()
        drd = Nothing
    End Function


    Public Function InfoFluido(ByVal sNome As String, ByVal id_Fluido As Integer, ByVal id_TipoFluido As Common.Tipi.TipoFluidoConst) As String

        ' A flagged fluid named X becomes "X *"; other names are returned unchanged.
        InfoFluido = sNome & IIf(IsFluidoRefProp(id_Fluido, id_TipoFluido), " *", "")

    End Function
    ''' <summary>
    ''' Builds a new array from the upper bounds, assuming zero lower bounds: a 2x3 input (bounds 1,
    ''' 2) becomes 3x2 (bounds 2, 1), with tmp(c, r) = arr(r, c).
    ''' </summary>
    Public Function TrasponiMatrice(ByRef arr(,) As Double) As Double(,)
        Dim maxRighe As Integer
        Dim maxColonne As Integer
        Dim i, c, r As Integer
        Dim tmp(1, 1) As Double

        maxRighe = arr.GetUpperBound(0)
        maxColonne = arr.GetUpperBound(1)

        ReDim tmp(maxColonne, maxRighe)

        For r = 0 To maxRighe
            For c = 0 To maxColonne
                tmp(c, r) = arr(r, c)
            Next
        Next


        Return tmp

    End Function
    Public Function isDebugMode() As Boolean

    End Function
    Private Function myCheck(ByRef bValue As Boolean) As Boolean
        bValue = True
    End Function
End Module
