' Looks up fluid records by file name through an OleDb connection. The first lookup reads every
' row of Tbl_NewFluidi_fluids and Tbl_NewFluidi_sfluids into a per-instance array, tagging each
' entry with the table it came from. Later lookups search that array without touching the
' database. A miss against an array loaded by an earlier call causes one reload and a second
' search. GetIdLingua_FluidoFile and GetDescrFluido are built on this lookup.
Imports System.Data.OleDb
Imports Common
Imports TeltavelEncryption
Imports XmlDriver_Soap.ModXml
Imports Utility
Imports Utility.ModUtility
Imports TeltavelStructures
Imports TeltavelGDPR_DotNet


Public Class CSupportFluidi


    Private m_Conn As OleDbConnection

    ''' <summary>
    ''' Only the reference is stored. The same connection is used for every later load and is never
    ''' closed here.
    ''' </summary>
    Public Sub New(ByRef DB_Conn As OleDbConnection)
        m_Conn = DB_Conn
    End Sub


    Public Structure NewDatiFluido
        Public ID As Integer
        Public Filename As String
        Public DescriptionID As Integer
        Public Key As String

        ''' <summary>
        ''' These three flags are read only for rows from the fluids table. For sfluids entries they
        ''' keep their default of False.
        ''' </summary>
        Public RichiediFase As Boolean
        Public RichiediPressione_FL As Boolean
        Public RichiediPressione_FG As Boolean
    End Structure

    ''' <summary>
    ''' Cache state per instance: arrFluidi is Nothing until the first load, and blnReadFluidi marks
    ''' it as filled.
    ''' </summary>
    Dim blnReadFluidi As Boolean
    Dim arrFluidi() As NewDatiFluido

    Public Function GetDescrFluido(ByVal sNomeFile As String) As String
        Dim idLingua As Integer
        idLingua = Me.GetIdLingua_FluidoFile(sNomeFile)

        ' Both branches return the base name of sNomeFile. The lookup above still runs, and it may
        ' load the cache.
        If idLingua > 0 Then

            GetDescrFluido = GetFileBaseName(sNomeFile)

        Else

            GetDescrFluido = GetFileBaseName(sNomeFile)

        End If


    End Function

    Public Function GetIdLingua_FluidoFile(ByVal Filename As String) As Long
        Dim myDatiFluido As CSupportFluidi.NewDatiFluido

        If GetDatiFluido_ByFileName(ModUtility.GetFileName(Filename), myDatiFluido) Then
            GetIdLingua_FluidoFile = myDatiFluido.DescriptionID
        Else
            ' -1 signals no match. A found DescriptionID is widened from Integer to the Long
            ' return type.
            GetIdLingua_FluidoFile = -1  'Non trovato il fluido
        End If

    End Function


    '	Function :				GetDatiFluido_ByFileNam()
    '	Description:			Restituisce le informazioni del fluido passatogli il filename
    '							Restituisce false se non permessi oppure se non esiste il file
    Public Function GetDatiFluido_ByFileName(sFileName As String, ByRef myDatiFluido As CSupportFluidi.NewDatiFluido) As Boolean

        Dim blnRicaricato As Boolean = False

        ' Only backslashes trigger stripping, so a name with forward slashes is compared whole.
        If InStr(1, sFileName, "\") > 0 Then sFileName = GetFileName(sFileName)

        ' The loop body runs at most twice. It takes one pass if the cache loads on this call or
        ' the name is found, and two passes when a stale cache misses and is reloaded.
        Do While True

            If blnReadFluidi = False Then

                Dim i As Integer
                Dim arrTabelle() As String = {"fluids", "sfluids"}
                Dim myRec As OleDbDataReader
                Dim j As Integer = 0

                'Carica il fluido
                For i = LBound(arrTabelle) To UBound(arrTabelle)

                    myRec = ModGenerale.UtilityDB.OpenDataReader(m_Conn, "SELECT * From Tbl_NewFluidi_" & arrTabelle(i))

                    Do While myRec.Read()

                        ' The array grows by one element per row, across both tables. Index j
                        ' keeps counting from the first table into the second.
                        ReDim Preserve arrFluidi(0 To j)

                        arrFluidi(j).ID = myRec("ID")
                        arrFluidi(j).Filename = myRec("FileName")
                        arrFluidi(j).DescriptionID = myRec("DescriptionID")

                        ' Key records the source table name and decides later whether the flag
                        ' fields apply.
                        arrFluidi(j).Key = arrTabelle(i)

                        If arrFluidi(j).Key <> "sfluids" Then

                            arrFluidi(j).RichiediFase = myRec("RichiediFase")
                            arrFluidi(j).RichiediPressione_FL = myRec("RichiediPressione_FL")
                            arrFluidi(j).RichiediPressione_FG = myRec("RichiediPressione_FG")

                        End If

                        j = j + 1
                    Loop

                    myRec.Close()
                Next i

                myRec = Nothing
                ' Both flags are set only after both tables have been read. If a read fails
                ' partway, the next call tries the load again.
                blnReadFluidi = True
                blnRicaricato = True

            End If

            Dim z As Integer

            For z = LBound(arrFluidi) To UBound(arrFluidi)

                ' The comparison ignores case and the first match wins. For example, "WATER.FLD"
                ' matches a stored "water.fld".
                If LCase(arrFluidi(z).Filename) = LCase(sFileName) Then

                    myDatiFluido.ID = arrFluidi(z).ID
                    myDatiFluido.Filename = arrFluidi(z).Filename
                    myDatiFluido.DescriptionID = arrFluidi(z).DescriptionID
                    myDatiFluido.Key = arrFluidi(z).Key

                    ' For an sfluids match the caller's three flag fields are left as they were,
                    ' so callers should reset them before the call.
                    If arrFluidi(z).Key <> "sfluids" Then
                        myDatiFluido.RichiediFase = arrFluidi(z).RichiediFase
                        myDatiFluido.RichiediPressione_FL = arrFluidi(z).RichiediPressione_FL
                        myDatiFluido.RichiediPressione_FG = arrFluidi(z).RichiediPressione_FG
                    End If


                    GetDatiFluido_ByFileName = True

                    Exit For
                End If

            Next z

            ' The function result stays False unless a match assigned True above.
            If GetDatiFluido_ByFileName = True Then
                Exit Do
            ElseIf blnRicaricato Then
                Exit Do
            Else

                ' Clearing the flag forces a reload on the next pass. That pass sets
                ' blnRicaricato, so a second miss exits with False.
                blnReadFluidi = False
            End If

        Loop

    End Function

End Class
