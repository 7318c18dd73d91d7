Imports System.IO
Imports Common
Imports DBDriverMDB

''' <summary>
''' Does the host program's part: creates the registry, sets the program folder from its argument,
''' registers each (Category).mdb found there under that category and prints what it registered.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim gestore As New CGestDatabase
        gestore.CartellaProgramma = args(0)

        For Each nome As String In [Enum].GetNames(GetType(Tipi.CategorieDiDatabase))
            If File.Exists(Path.Combine(args(0), nome & ".mdb")) Then
                Dim db As New CDatabaseMDB
                db.NomeFile = nome & ".mdb"
                db.Percorso = ""
                db.TipoDiPercorso = CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma
                gestore.AggiungiDatabase([Enum].Parse(GetType(Tipi.CategorieDiDatabase), nome), db)
            End If
        Next

        For categoria As Integer = 0 To 24
            For i As Integer = 0 To gestore.ListaDatabase(categoria).Count - 1
                Dim db As CDatabaseMDB = gestore.ListaDatabase(categoria).Item(i).Obj
                Console.WriteLine(gestore.ListaCategorieDB(categoria) & ": " & db.NomeFile)
            Next
        Next
    End Sub

End Module
