' Reads heat-pipe data from the database that ModGenerale.TrovaDB finds for the HeatPipe category,
' which the constructor stores in the inherited c_CategoriaDB. CaricaMesh lists the wick meshes of
' Tbl_Dati_Porosity, and InizializzaMesh loads one of them by IdPorosity into a CMeshHeatPipe.
' InizializzaControlloDati returns the Tbl_ControllaDati rows for one IO value as a numeric
' matrix. Each method returns Nothing when the database or its connection is missing.
Imports Common
Imports Common.Tipi
Imports System.Data.OleDb

Imports Utility.DBUtil
Imports Microsoft.VisualBasic

Public Class CDriverHeatPipe
    Inherits CDriverBatterie

    ''' <summary>
    ''' Returns Nothing without a database but an empty list when the table has no rows; each item
    ''' shows Descrizione and carries IdPorosity.
    ''' </summary>
    Public Function CaricaMesh() As CUniList

        Dim lista As CUniList = New CUniList
        Dim t_db As CDatabaseMDB = ModGenerale.TrovaDB(Me.c_CategoriaDB, 0, "")

        If t_db Is Nothing Then Return Nothing
        If t_db.Connessione Is Nothing Then Return Nothing
        Dim myReader As OleDbDataReader
        myReader = ModGenerale.UtilityDB.OpenDataReader(t_db.Connessione, "SELECT * From Tbl_Dati_Porosity")
        While myReader.Read


            lista.AddItem(myReader("Descrizione").ToString, _
                          -1, _
                          myReader("IdPorosity").ToString, _
                          Nothing)

        End While

        myReader.Close()
        myReader = Nothing
        Return lista

    End Function

    Public Function InizializzaMesh(ByVal id As String) As CMeshHeatPipe
        Dim t_db As CDatabaseMDB = ModGenerale.TrovaDB(Me.c_CategoriaDB, 0, "")
        If t_db Is Nothing Then Return Nothing
        If t_db.Connessione Is Nothing Then Return Nothing
        Dim myReader As OleDbDataReader
        Dim temp_mesh As CMeshHeatPipe = Nothing

        Dim t_id As Long
        ' Parsing as Long means only numeric text reaches the SQL string; non-numeric input
        ' returns Nothing before any query.
        If Not Long.TryParse(id, t_id) Then Return Nothing

        myReader = ModGenerale.UtilityDB.OpenDataReader(t_db.Connessione, "SELECT * From Tbl_Dati_Porosity WHERE [IdPorosity] = " & t_id.ToString())
        ' With no matching row temp_mesh stays Nothing; pore radius and permeability are stored in
        ' mm and mm², so they are set through those units.
        If myReader.Read Then
            temp_mesh = New CMeshHeatPipe
            temp_mesh.ID = CDbl(myReader("IdPorosity"))
            temp_mesh.Description = CStr(myReader("Descrizione"))
            temp_mesh.Porosita = CDbl(myReader("Porosity"))

            With temp_mesh
                .Wick_Raggio.ValD("mm") = CDbl(myReader("PoreRadius"))
                .Permeabilita.ValD("mm²") = CDbl(myReader("Permeability"))
            End With

        End If

        myReader.Close()
        myReader = Nothing
        Return temp_mesh

    End Function


    Public Function InizializzaControlloDati(ByVal tipo_io As Integer, ByRef n_ctrls As Integer) As Double(,)

        Dim t_db As CDatabaseMDB = ModGenerale.TrovaDB(Me.c_CategoriaDB, 0, "")

        If t_db Is Nothing Then Return Nothing
        If t_db.Connessione Is Nothing Then Return Nothing
        Dim myReader As OleDbDataReader
        myReader = ModGenerale.UtilityDB.OpenDataReader(t_db.Connessione, _
                    "SELECT * From Tbl_ControllaDati WHERE IO=" & tipo_io & _
                    " ORDER BY IDDati")

        Dim i As Integer
        Dim t_array As Double(,)
        While myReader.Read
            ' ReDim Preserve can grow only the last dimension, so each record is a column: three
            ' rows give an 8 x 3 array and n_ctrls = 3, while no rows leave the array Nothing and
            ' n_ctrls 0.
            ReDim Preserve t_array(0 To 7, 0 To i)
            t_array(0, i) = CDbl(myReader("IDdati"))
            t_array(1, i) = CDbl(myReader("IO"))

            t_array(2, i) = CDbl(myReader("IndiceControllato"))
            t_array(3, i) = CDbl(myReader("IndiceControllore"))

            t_array(4, i) = CDbl(myReader("IndiceIO"))
            t_array(5, i) = CDbl(myReader("IndiceConfronto"))
            t_array(6, i) = CDbl(myReader("Value"))
            t_array(7, i) = CDbl(myReader("IndiceDLL"))

            i = i + 1

        End While

        myReader.Close()
        myReader = Nothing
        n_ctrls = i

        Return t_array

    End Function


    Public Sub New()
        MyBase.New()
        ' Every method finds its database through c_CategoriaDB, so this category must be set
        ' before any of them runs.
        Me.c_CategoriaDB = Tipi.CategorieDiDatabase.HeatPipe
    End Sub
End Class
