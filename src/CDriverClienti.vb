' Manages customer records in the Tbl_Clienti table of every database in the Clienti category.
' Stored values are encrypted through a single shared CUniGDPR instance, so reads decrypt and
' writes encrypt. The constructor initializes that instance once per reachable database. Each data
' method then asks it for a valid login before finding the database by index with TrovaDB and
' running its query. Reads go through DecryptDT, which turns the table back into readable text
' before it is sorted or mapped.
Imports Common
Imports Common.Tipi
Imports Utility
Imports System.Data.OleDb
Imports UnilabGDPR_DotNet

Public Class CDriverClienti
    Implements IDriverClienti

    ''' <summary>
    ''' Created lazily by InizializzaGDPRAuth and shared by every method, so calls that reach it
    ''' before any database with a connection was found will find it Nothing.
    ''' </summary>
    Private tGDPR As CUniGDPR
    ''' <summary>
    ''' Passed to every TrovaDB call, so the index arguments of all methods count within this
    ''' category only.
    ''' </summary>
    Friend c_CategoriaDB As CategorieDiDatabase = CategorieDiDatabase.Clienti

    Public Property OrdineElementi As String = "" Implements IDriverClienti.OrdineElementi

    Public Sub New()
        CriptaPerGDPR()
    End Sub

    Public Sub CriptaPerGDPR()


        Dim ind_db As Integer = 0
        ' Indices are probed from 0 upward until TrovaDB returns Nothing; entries without a
        ' connection are skipped but do not end the walk.
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, ind_db, "")

        While db IsNot Nothing
            If db IsNot Nothing AndAlso db.Connessione IsNot Nothing Then
                InizializzaGDPRAuth(db.Connessione, "Tbl_Clienti", CUniGDPR.ELang.Ita, bypassLogin)
            End If

            'prossimo database
            ind_db += 1
            db = TrovaDB(c_CategoriaDB, ind_db, "")
        End While
    End Sub

    Private Sub InizializzaGDPRAuth(ByVal connDB As OleDbConnection, ByVal customerTableName As String, ByVal lingua As CUniGDPR.ELang, bypassLogin As Boolean)
        If tGDPR Is Nothing Then
            tGDPR = New CUniGDPR()
        End If
        Try
            ' AndAlso short-circuits, so once a login is active, later databases in the loop do
            ' not call InitGDPR again.
            If Not tGDPR.IsLoggedIn AndAlso Not tGDPR.InitGDPR(connDB, customerTableName, lingua, bypassLogin) Then
                MsgBox("Init Failed")
            End If
        Catch ex As Exception
            MsgBox("Init Failed: " & ex.Message)
        End Try
    End Sub

    Public Sub SettaLinguaGDPR(ByVal lingua As CUniGDPR.ELang)
        ' Requires tGDPR to exist, which happens only after the constructor found at least one
        ' database with a connection.
        tGDPR.SetLanguage(lingua)
    End Sub

    Public Function IsLoginValid() As Boolean
        If tGDPR IsNot Nothing Then
            Try
                ' Login is asked on every call, and each data method calls this first; a failure
                ' or exception shows a message box and yields False.
                If tGDPR.Login() Then
                    Return True
                End If
                MsgBox("Login failed Login")
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
        Return False
    End Function

    Public Function CaricaListaClienti(ByVal index_db As Integer) As CUniList Implements IDriverClienti.CaricaListaClienti
        If Not IsLoginValid() Then
            Return Nothing
        End If
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dt = CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Clienti", db.Connessione)
        ' Sorting happens after decryption, so the list follows the readable names rather than the
        ' stored ciphertext.
        DecryptDT(dt, "NomeAzienda, Attenzione")
        Dim ul As New CUniList
        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Concatenating with "" turns DBNull into empty text, so null and empty Attenzione
                ' both take the name-only branch; otherwise "Rossi" and "Mario" give "Rossi -
                ' Mario".
                If "" & dt.Rows(i)("Attenzione") = "" Then
                    ul.AddItem(dt.Rows(i)("NomeAzienda"), dt.Rows(i)("IdCliente"), dt.Rows(i)("GUID"), Nothing)
                Else
                    ul.AddItem(dt.Rows(i)("NomeAzienda") & " - " & dt.Rows(i)("Attenzione"), dt.Rows(i)("IdCliente"), dt.Rows(i)("GUID"), Nothing)
                End If
            Next
        End If
        Return ul
    End Function

    ''' <summary>
    ''' ByRef lets the sorted copy replace the caller's table, because DefaultView.ToTable builds a
    ''' new DataTable rather than reordering the rows in place.
    ''' </summary>
    Private Sub DecryptDT(ByRef dt As DataTable, Optional ByVal sortFields As String = "")
        If dt Is Nothing Then
            Exit Sub
        End If
        For idxR As Integer = 0 To dt.Rows.Count - 1
            For idxC = 0 To dt.Columns.Count - 1
                ' Every String column is decrypted, not only the sort fields; columns of other
                ' types are left as read.
                If dt.Columns(idxC).DataType Is GetType(String) Then
                    dt.Rows(idxR)(idxC) = tGDPR.Decrypt(dt.Rows(idxR)(idxC))
                End If
            Next
        Next

        If dt IsNot Nothing AndAlso sortFields <> "" Then
            dt.DefaultView.Sort = sortFields
            dt = dt.DefaultView.ToTable()
        End If
    End Sub

    Public Function ListaClientiDT(ByVal index_db As Integer) As DataTable Implements IDriverClienti.ListaClientiDT
        If Not IsLoginValid() Then
            Return Nothing
        End If
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing

        Dim dt = CUtilityDB.GetFilledTable("SELECT * FROM Tbl_Clienti", db.Connessione)
        ' Sorted on IdCliente after decryption, so the rows come back in order of that column.
        DecryptDT(dt, "IdCliente")
        Return dt
    End Function

    ''' <summary>
    ''' Checks only that the database exists and has a connection object; unlike the other public
    ''' methods it does not require a login.
    ''' </summary>
    Public Function ControllaDatabase(ByVal index_db As Integer) As Boolean Implements IDriverClienti.ControllaDatabase
        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return False
        If db.Connessione Is Nothing Then Return False
        Return True
    End Function

    Public Function InizializzaCliente(ByVal index_db As Integer, ByVal Guid As String) As CCliente Implements IDriverClienti.InizializzaCliente

        If Not IsLoginValid() Then
            Return Nothing
        End If

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing
        ' The WHERE clause compares the stored value with a freshly encrypted Guid, so a match
        ' depends on Encrypt giving the same output for the same input; apostrophes are doubled
        ' for the SQL literal.
        Dim dt = CUtilityDB.GetFilledTable("SELECT * From  Tbl_Clienti WHERE [GUID] = '" & Replace(tGDPR.Encrypt(Guid), "'", "''") & "'", db.Connessione)
        DecryptDT(dt, "")

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' Only the first matching row is mapped, and some column names differ from the
            ' property names: Notazioni becomes Note, SitoInternet becomes SitoWeb and Tel becomes
            ' Telefono.
            Return New CCliente With {
                .Attenzione = dt.Rows(0)("Attenzione").ToString(),
                .Riferimento = dt.Rows(0)("Riferimento").ToString(),
                .Note = dt.Rows(0)("Notazioni").ToString(),
                .EMail = dt.Rows(0)("E-Mail").ToString(),
                .Fax = dt.Rows(0)("Fax").ToString(),
                .GUID = dt.Rows(0)("GUID").ToString(),
                .ID = CLng(dt.Rows(0)("IdCliente")),
                .Indirizzo = dt.Rows(0)("Indirizzo").ToString(),
                .NomeAzienda = dt.Rows(0)("NomeAzienda").ToString(),
                .CAP = dt.Rows(0)("CAP").ToString(),
                .Citta = dt.Rows(0)("Citta").ToString(),
                .Paese = dt.Rows(0)("Paese").ToString(),
                .Provincia = dt.Rows(0)("Provincia").ToString(),
                .SitoWeb = dt.Rows(0)("SitoInternet").ToString(),
                .Telefono = dt.Rows(0)("Tel").ToString()
            }
        End If
        Return Nothing

    End Function

    Public Function GetGuidbyID(ByVal index_db As Integer, ByVal IdCliente As Integer) As String Implements IDriverClienti.GetGuidbyID

        If Not IsLoginValid() Then
            Return ""
        End If

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        ' Only the GUID column is fetched, so it is decrypted directly here instead of through
        ' DecryptDT.
        Dim dt = CUtilityDB.GetFilledTable("SELECT [GUID] From  Tbl_Clienti WHERE [IdCliente] = " & IdCliente, db.Connessione)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return tGDPR.Decrypt(dt.Rows(0)("GUID"))
        End If
        Return ""

    End Function

    Public Function SalvaCliente(ByVal index_db As Integer, ByVal Cliente As CCliente) As String Implements IDriverClienti.SalvaCliente

        If Not IsLoginValid() Then
            Return Nothing
        End If

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Return Nothing
        If db.Connessione Is Nothing Then Return Nothing


        Dim ds As New DataSet
        Dim da As New OleDbDataAdapter("SELECT * From  Tbl_Clienti WHERE [GUID] = '" & Replace(tGDPR.Encrypt(Cliente.GUID), "'", "''") & "'", db.Connessione)
        da.Fill(ds, "Tbl_Clienti")

        Dim dt = ds.Tables("Tbl_Clienti")


        Dim dr As DataRow
        ' An existing row keeps its IdCliente and GUID; a new row gets the next id from NewId and
        ' a freshly created GUID, stored encrypted like every other field.
        If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
        Else
            dr = dt.NewRow
            dr("IdCliente") = UtilityDB.NewId(db.Connessione, "Tbl_Clienti", "IdCliente")
            dr("GUID") = tGDPR.Encrypt(UtilityDB.CreateGUID())
            dt.Rows.Add(dr)
        End If
        ' The plaintext GUID is returned so that, after an insert, the caller learns the key it
        ' must pass to later lookups.
        Dim NuoviDatiGuid As String = tGDPR.Decrypt(dr("GUID"))
        With Cliente
            dr("NomeAzienda") = tGDPR.Encrypt(.NomeAzienda)
            dr("Indirizzo") = tGDPR.Encrypt(.Indirizzo)
            dr("Tel") = tGDPR.Encrypt(.Telefono)
            dr("Fax") = tGDPR.Encrypt(.Fax)
            dr("SitoInternet") = tGDPR.Encrypt(.SitoWeb)
            dr("E-Mail") = tGDPR.Encrypt(.EMail)
            dr("CAP") = tGDPR.Encrypt(.CAP)
            dr("Citta") = tGDPR.Encrypt(.Citta)
            dr("Paese") = tGDPR.Encrypt(.Paese)
            dr("Provincia") = tGDPR.Encrypt(.Provincia)
            dr("Attenzione") = tGDPR.Encrypt(.Attenzione)
            dr("Riferimento") = tGDPR.Encrypt(.Riferimento)
            dr("Notazioni") = tGDPR.Encrypt(.Note)
        End With
        ' The command builder derives the INSERT and UPDATE commands from the adapter's SELECT;
        ' the bracket quoting lets column names such as E-Mail, which contain a hyphen, be
        ' written.
        Dim cb As Object = New OleDb.OleDbCommandBuilder(da)
        cb.QuotePrefix = "["
        cb.QuoteSuffix = "]"
        da.Update(ds, "Tbl_Clienti")

        Return NuoviDatiGuid

    End Function


    Public Sub EliminaCliente(ByVal index_db As Integer, ByVal Guid As String) Implements IDriverClienti.EliminaCliente

        If Not IsLoginValid() Then
            Exit Sub
        End If

        Dim db As CDatabaseMDB = TrovaDB(c_CategoriaDB, index_db, "")

        If db Is Nothing Then Exit Sub
        If db.Connessione Is Nothing Then Exit Sub

        Dim sqlQUERY As String

        sqlQUERY = "DELETE From  Tbl_Clienti WHERE [GUID] = ?"

        Dim c As New OleDbCommand(sqlQUERY, db.Connessione)
        ' OleDb binds ? placeholders by position, so the parameter name is ignored; the value is
        ' encrypted to match the stored form.
        c.Parameters.AddWithValue("@GUID", tGDPR.Encrypt(Guid))
        c.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Starts as False, and the constructor's CriptaPerGDPR run happens before this property can be
    ''' set, so the first initialization always receives False.
    ''' </summary>
    Private bypassLogin As Boolean
    Public WriteOnly Property LoginBypass As Boolean Implements IDriverClienti.LoginBypass
        Set(value As Boolean)
            ' SetBypassLogin is called only on a real change, once the sign-in exists. The stored value
            ' is also passed to later CriptaPerGDPR runs.
            Dim changed As Boolean = bypassLogin <> value
            bypassLogin = value
            If changed AndAlso tGDPR IsNot Nothing Then
                tGDPR.SetBypassLogin(bypassLogin)
            End If
        End Set
    End Property
End Class
