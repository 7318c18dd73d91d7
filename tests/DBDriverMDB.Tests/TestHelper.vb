Imports System.IO
Imports Common
Imports DBDriverMDB
Imports Mono.Data.Sqlite
Imports Xunit

' CGestDatabase allows one instance per process (error 9991): the tests share one and run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelper

    Private m_Gestore As CGestDatabase

    ''' <summary>
    ''' The process's registry, emptied, with its program folder set to a new temporary folder.
    ''' </summary>
    Function Gestore() As CGestDatabase
        If m_Gestore Is Nothing Then m_Gestore = New CGestDatabase
        m_Gestore.Reset()
        m_Gestore.CartellaProgramma = NuovaCartella()
        m_Gestore.CartellaUtente = Nothing
        m_Gestore.CartellaUtenteDebug = Nothing
        For i As Integer = 0 To 2
            m_Gestore.CartellaFluidi(i) = Nothing
        Next
        Return m_Gestore
    End Function

    Function NuovaCartella() As String
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "dbdrivermdb_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartella)
        Return cartella
    End Function

    ''' <summary>
    ''' Makes a database file from src/Database/(schema).sql, as sqlite3 (file) &lt; (schema).sql does.
    ''' </summary>
    Function CreaDatabase(ByVal schema As String, ByVal file As String) As String
        Dim script As String = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", schema & ".sql"))
        Using conn As New SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd As New SqliteCommand(script, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Runs one statement on a database file, outside the stand-in, to set up or check its rows.
    ''' </summary>
    Function Esegui(ByVal file As String, ByVal sql As String) As Object
        Using conn As New SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The list's texts, joined by "|".
    ''' </summary>
    Function Testi(ByVal lista As CUniList) As String
        Return String.Join("|", From i In Enumerable.Range(0, lista.Count) Select lista.Item(i).Text)
    End Function

    ''' <summary>
    ''' The list's items as Text=ID/GUID, joined by "|".
    ''' </summary>
    Function Voci(ByVal lista As CUniList) As String
        Return String.Join("|", From i In Enumerable.Range(0, lista.Count) Select lista.Item(i).Text & "=" & lista.Item(i).ID & "/" & lista.Item(i).GUID)
    End Function

    ''' <summary>
    ''' Registers a database file of the program folder under the category and returns its entry.
    ''' </summary>
    Function Registra(ByVal categoria As Tipi.CategorieDiDatabase, ByVal nomeFile As String) As CDatabaseMDB
        Dim db As New CDatabaseMDB
        db.NomeFile = nomeFile
        db.Percorso = ""
        db.TipoDiPercorso = CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma
        m_Gestore.AggiungiDatabase(categoria, db)
        Return db
    End Function

End Module
