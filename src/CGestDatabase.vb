' Keeps a registry of database files grouped into 25 category lists, turns each entry's path type,
' folder and password type into a file location and password, and opens or closes the OleDb
' connection stored on each entry. Entries come from AggiungiDatabase, InizializzaSingoloDB,
' CaricaDaFile or MergeDaFile. The program and user folders should be set before any connect call,
' because RisolviPercorso builds every path from them. ConnettiDatabaseTutti first lets
' AggiornaDatabase swap in a pending ".Update" file, so the connection opens the new file. Only
' one instance may exist at a time, tracked through GestoreCorrente, and DisconnettiDatabaseTutti
' and Reset undo the connections and the registry.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.ControlChars
Imports System.IO
Imports Common
Imports Utility

''' <summary>
''' Classe Principale di Gestione dei Database
''' </summary>
''' <remarks></remarks> 
<ComClass(CGestDatabase.ClassId, CGestDatabase.InterfaceId, CGestDatabase.EventsId)> _
Public Class CGestDatabase

    ' The highlighted GUIDs are used by COM to identify the component. They were generated during
    ' the creation of this project but can be changed if desired.
    Public Const ClassId As String = "6fab8b75-7456-40d9-b4d2-5387ce1cc852"
    Public Const InterfaceId As String = "7e260031-ea76-435b-8b56-0c42e2bdae1a"
    Public Const EventsId As String = "56ab86a8-8296-482a-9fb4-e3c6295379f8"

#Region "Sezione Costruttore/Inizializzazione"

    ''' <summary>
    ''' The first instance registers itself in GestoreCorrente. Any later construction raises error
    ''' 9991 while GestoreCorrente is still set, and since Err.Raise throws, the category lists of
    ''' that second object are never built.
    ''' </summary>
    Public Sub New()
        If Not (GestoreCorrente Is Nothing) Then
            Err.Raise(9991, , "Non è possibile generare più di una CGestDatabase alla volta. Utilizzare quella già creata.")
        Else
            GestoreCorrente = Me
        End If

        'Inizializza la lista dei database in memoria
        For c As Integer = 0 To 24
            'Inizializza le varie categorie nella lista dei database
            m_ListaDatabase(c) = New CUniList()
        Next

    End Sub

#End Region

#Region "Gestione Connessioni A Database"

    ''' <summary>
    ''' Connection kept only by this property. None of the connect or disconnect methods in this
    ''' class read or close it, so closing it is left to the code that assigns it.
    ''' </summary>
    Private m_ConnectionDB As OleDbConnection = Nothing

    Property Cst_ConnectionDB As OleDbConnection
        Get
            Cst_ConnectionDB = m_ConnectionDB
        End Get
        Set(value As OleDbConnection)
            'Registra nella sua proprietà l'informazione della connessione al database
            m_ConnectionDB = value
        End Set
    End Property

#End Region

#Region "Cartelle"

#Region "Cartelle DB"

#Region "Cartelle Programma Standard"

    ''' <summary>
    ''' One CUniList per category, indices 0 to 24, and each item's Obj is read as a CDatabaseMDB
    ''' whose Connessione carries the open connection. The loops in this class read Count on every
    ''' slot without a null check, so the constructor and CaricaDaFile fill all 25 slots.
    ''' </summary>
    Private m_ListaDatabase(24) As CUniList
    Private m_CartellaProgramma As String
    Private m_CartellaUtente As String
    ''' <summary>
    ''' Three optional fluid folders, indexed 0 to 2.
    ''' </summary>
    Private m_CartellaFluidi(2) As String

    ''' <summary>
    ''' An empty or unset folder for the index falls back to the program folder. An index outside 0
    ''' to 2 raises IndexOutOfRangeException from the array access.
    ''' </summary>
    Property CartellaFluidi(index_db As Integer) As String
        Get
            If m_CartellaFluidi(index_db) <> "" Then
                CartellaFluidi = m_CartellaFluidi(index_db)
            Else
                CartellaFluidi = m_CartellaProgramma
            End If
        End Get
        Set(Value As String)
            m_CartellaFluidi(index_db) = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, but RisolviPercorso rewrites it in place through PulisciPercorso whenever a
    ''' path is resolved. Reading it afterwards can therefore return a value without a leading
    ''' backslash and with a trailing one.
    ''' </summary>
    Property CartellaProgramma() As String
        Get
            CartellaProgramma = m_CartellaProgramma
        End Get
        Set(Value As String)
            m_CartellaProgramma = Value
        End Set
    End Property
    Property CartellaUtente() As String
        Get
            CartellaUtente = m_CartellaUtente
        End Get
        Set(Value As String)
            m_CartellaUtente = Value
        End Set
    End Property

#End Region

#Region "Cartelle Utente (Debug)"

    ''' <summary>
    ''' When non-empty, RisolviPercorso looks for "_Cst.mdb" files under its "Comune" subfolder and
    ''' uses that folder if the file exists there.
    ''' </summary>
    Public CartellaUtenteDebug As String

#End Region

    ''' <summary>
    ''' Returns Nothing for categories outside 0 to 24 instead of throwing, so callers must check
    ''' the result.
    ''' </summary>
    Public ReadOnly Property ListaDatabase(idx As Tipi.CategorieDiDatabase) As CUniList
        Get
            If idx >= 0 AndAlso idx < 25 Then
                Return m_ListaDatabase(idx)
            End If
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Imposta Connessione su database come un certo file
    ''' </summary>
    ''' <param name="isReadOnly">true se il database deve essere aperto con permessi di "lettura", false altrimenti</param>
    ''' <remarks></remarks>
    Public Sub ConnettiDatabaseTutti(Optional bServerDSN As Boolean = False, Optional sqlServerParameters As List(Of String) = Nothing, Optional isReadOnly As Boolean = False)
        ' For every category and every registered entry, it applies any pending update file first
        ' and then connects, so the connection opens the updated file.
        For idxCat = 0 To 24
            For idxDb As Integer = 0 To m_ListaDatabase(idxCat).Count - 1
                Dim myCon As OleDb.OleDbConnection
                Dim myDB As CDatabaseMDB = m_ListaDatabase(idxCat).Item(idxDb).Obj

                'Controlla se e' stato effettuato un AGGIORNAMENTO DEL FILE e in caso ese positivo lo esegue
                AggiornaDatabase(myDB, idxCat)
                'Effettua la connessione ai database
                myCon = Utility.CUtilityDB.ConnettiDatabase(RisolviPercorso(myDB) & myDB.NomeFile, RisolviPassword(myDB.TipoDiPassword, myDB.Password), bServerDSN, sqlServerParameters)
                ' Only a non-null result is stored, so a failed attempt keeps the entry's previous
                ' Connessione, while a successful one replaces whatever Connessione held.
                If (Not myCon Is Nothing) Then
                    'Sovrascrive, lo lascia aperto a noi la responsabilita' della DISPOSE dell'oggetto connesso nella variabile esterna
                    myDB.Connessione = myCon

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Distrugge tutte le connessioni "tracciate" a database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisconnettiDatabaseTutti()
        ' Closes each stored connection and clears the reference. A second run finds nothing to
        ' close, and a later ConnettiDatabaseSpecifico sees the entry as disconnected.
        For idxCat As Integer = 0 To 24 'For Ciclo sulle categorie
            For idxDb As Integer = 0 To m_ListaDatabase(idxCat).Count - 1 'For ciclo sui database
                Dim myDB As CDatabaseMDB = m_ListaDatabase(idxCat).Item(idxDb).Obj

                If Not myDB.Connessione Is Nothing Then
                    myDB.Connessione.Close()
                    myDB.Connessione = Nothing
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Looks up the entry through TrovaDB and opens a fresh connection. Unlike
    ''' ConnettiDatabaseSpecifico, it does not check for an existing Connessione and replaces it.
    ''' Returns False when the entry is not found or no connection comes back, and True otherwise.
    ''' </summary>
    Public Function RiConnettiDatabaseSpecifico(categoria As Tipi.CategorieDiDatabase, id As Integer, Optional in_conn As String = "", Optional bServerDSN As Boolean = False, Optional isReadOnly As Boolean = False, Optional sqlServerParameters As List(Of String) = Nothing) As Boolean


        Dim myDB As CDatabaseMDB = TrovaDB(categoria, id, in_conn)
        If myDB Is Nothing Then
            Return False
        End If
        Dim myConn = Utility.CUtilityDB.ConnettiDatabase(RisolviPercorso(myDB) & myDB.NomeFile, RisolviPassword(myDB.TipoDiPassword, myDB.Password), bServerDSN, sqlServerParameters)
        If (myConn Is Nothing) Then
            Return False
        End If
        myDB.Connessione = myConn
        Return True

    End Function

    ''' <summary>
    ''' Returns True only when the entry exists, had no connection, and a new connection was
    ''' obtained. An entry that is already connected also yields False, so callers cannot tell that
    ''' case from a failure by the return value alone.
    ''' </summary>
    Public Function ConnettiDatabaseSpecifico(categoria As Tipi.CategorieDiDatabase, id As Integer, Optional in_conn As String = "", Optional bServerDSN As Boolean = False, Optional isReadOnly As Boolean = False, Optional sqlServerParameters As List(Of String) = Nothing) As Boolean
        Dim myDB As CDatabaseMDB = TrovaDB(categoria, id, in_conn)
        If myDB Is Nothing Then
            Return False
        End If

        If Not myDB.Connessione Is Nothing Then
            'Gia' connesso!
            Return False
        Else
            Dim myConn = Utility.CUtilityDB.ConnettiDatabase(RisolviPercorso(myDB) & myDB.NomeFile, RisolviPassword(myDB.TipoDiPassword, myDB.Password), bServerDSN, sqlServerParameters)
            If Not myConn Is Nothing Then
                'Success
                myDB.Connessione = myConn
                Return True
            Else
                'Si e' obbligati ad uscire cosi' per garantire TUTTI i return FUNZIONE-COMPLETA)
                Return False
            End If

        End If
    End Function

    ''' <summary>
    ''' True only when an open connection was closed and cleared. False for a missing entry or for
    ''' one with nothing to close.
    ''' </summary>
    Public Function DisconnettiDatabaseSpecifico(categoria As Tipi.CategorieDiDatabase, id As Integer) As Boolean
        Dim myDB As CDatabaseMDB = TrovaDB(categoria, id)
        If myDB Is Nothing Then
            Return False
        End If
        If myDB.Connessione Is Nothing Then
            'Nessuna connessione da rimuovere
            Return False
        Else
            myDB.Connessione.Close()
            myDB.Connessione = Nothing
            Return True
        End If
    End Function

#End Region

#Region "Inizializzazione"

    ''' <summary>
    ''' Ripristina tutte le connessioni ai default.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        ' Connections are closed before the entries are dropped, since after Clear nothing would
        ' still reference them to close.
        DisconnettiDatabaseTutti()

        For c As Integer = 0 To 24
            For idxDb As Integer = 0 To m_ListaDatabase(c).Count - 1
                ' Each Obj reference is cleared before the list is emptied. The 25 lists
                ' themselves stay allocated, so new registrations can follow.
                m_ListaDatabase(c).Item(idxDb).Obj = Nothing
            Next
            m_ListaDatabase(c).Clear()
        Next

    End Sub

#Region "Gestione database virtuale"

    ''' <summary>
    ''' Passes the file name as text and the category's current count as the ID. The first entry of
    ''' an empty category gets ID 0, and a category already holding two entries gives the new one ID
    ''' 2. Returns AddItem's result, or -1 for a category outside 0 to 24.
    ''' </summary>
    Public Function AggiungiDatabase(categoria As Tipi.CategorieDiDatabase, ByRef dbInfo As CDatabaseMDB) As Integer
        If categoria >= 0 AndAlso categoria < 25 Then
            With m_ListaDatabase(categoria)
                Return .AddItem(dbInfo.NomeFile, .Count, categoria, dbInfo)
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The ID goes straight to CUniList.Remove. True means only that the category was in range, not
    ''' that an entry was removed.
    ''' </summary>
    Public Function RimuoviDatabase(categoria As Tipi.CategorieDiDatabase, id As Integer) As Boolean
        If categoria >= 0 AndAlso categoria < 25 Then
            m_ListaDatabase(categoria).Remove(id)
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Inizializza un singolo database utilizzato
    ''' </summary>
    ''' <param name="categoriaDB">Categoria da inserire</param>
    ''' <param name="pathDB">Percorso del database</param>
    ''' <param name="tipoPassword">Tipo di password utilizzato</param>
    ''' <param name="password">Password, ininfluente nel caso tipoPassword non sia "Personalizzata"</param>
    ''' <remarks></remarks>
    Public Sub InizializzaSingoloDB(categoriaDB As Tipi.CategorieDiDatabase, pathDB As String, tipoPassword As CDatabaseMDB.ETipoDiPassword, Optional password As String = "")

        ' Only file name, password and password type are set. Path type and folder are left as the
        ' new object holds them.
        Dim dbInfo As New CDatabaseMDB
        dbInfo.NomeFile = pathDB
        dbInfo.Password = password
        dbInfo.TipoDiPassword = tipoPassword
        AggiungiDatabase(categoriaDB, dbInfo)
        ' Connects ID 0 of the category, which is the entry just added only when the category was
        ' empty beforehand. The connect result is discarded.
        ConnettiDatabaseSpecifico(categoriaDB, 0)
    End Sub

#End Region

#Region "Gestione Generale"

    ''' <summary>
    ''' Display name for each category. ScambiatoreCalore is shown as "Fascio Tubiero", and an
    ''' unlisted value gives Nothing.
    ''' </summary>
    Public Function ListaCategorieDB(Categoria As Tipi.CategorieDiDatabase) As String
        Select Case Categoria
            Case Tipi.CategorieDiDatabase.AirElements
                Return "Air Elements"

            Case Tipi.CategorieDiDatabase.Batterie
                Return "Batterie"

            Case Tipi.CategorieDiDatabase.Compressori
                Return "Compressori"

            Case Tipi.CategorieDiDatabase.ScambiatoreCalore
                Return "Fascio Tubiero"

            Case Tipi.CategorieDiDatabase.Idraulico
                Return "Idraulico"

            Case Tipi.CategorieDiDatabase.Materiali
                Return "Materiali"

            Case Tipi.CategorieDiDatabase.NonImpostata
                Return "Non Impostato"

            Case Tipi.CategorieDiDatabase.Piastre
                Return "Piastre"

            Case Tipi.CategorieDiDatabase.Pompa
                Return "Pompe"

            Case Tipi.CategorieDiDatabase.ScambiatoreUniversale
                Return "Scambiatore Universale"

            Case Tipi.CategorieDiDatabase.Tubi
                Return "Tubi"

            Case Tipi.CategorieDiDatabase.TubiInTubo
                Return "Tubo in tubo"

            Case Tipi.CategorieDiDatabase.Ventilatori
                Return "Ventilatori"

            Case Tipi.CategorieDiDatabase.FascioTubieroElettrico
                Return "Fascio Tubiero Elettrico"

            Case Tipi.CategorieDiDatabase.HeatPipe
                Return "Heat Pipe"

            Case Tipi.CategorieDiDatabase.Drawings
                Return "Drawings"

            Case Tipi.CategorieDiDatabase.Clienti
                Return "Clienti"

            Case Tipi.CategorieDiDatabase.Fluidi
                Return "Fluidi"

            Case Tipi.CategorieDiDatabase.Connessioni
                Return "Connessioni"

            Case Tipi.CategorieDiDatabase.HeatPipeWA
                Return "HeatPipeWA"

            Case Tipi.CategorieDiDatabase.Coax
                Return "Coax"

            Case Tipi.CategorieDiDatabase.TTnew
                Return "TTnew"

            Case Tipi.CategorieDiDatabase.BatterieElettriche
                Return "Batterie Elettriche"

            Case Tipi.CategorieDiDatabase.BatterieSmoothElettriche
                Return "Batterie Smooth Elettriche"

            Case Tipi.CategorieDiDatabase.VaporizzatoriElettrici
                Return "Vaporizzatori Elettrici"

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Display label per path type, or Nothing for values not listed.
    ''' </summary>
    Public Function ListaTipoPercorso(TipoPercorso As CDatabaseMDB.ETipoDiPercorso) As String
        Select Case TipoPercorso
            Case CDatabaseMDB.ETipoDiPercorso.Assoluto
                Return "Assoluto"

            Case CDatabaseMDB.ETipoDiPercorso.NonImpostato
                Return "Non impostato"

            Case CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma
                Return "Relativo Cartella Programma"

            Case CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaUtente
                Return "Relativo Cartella Utente"

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Display label per password type, or Nothing for values not listed.
    ''' </summary>
    Public Function ListaTipoPassword(TipoPassword As CDatabaseMDB.ETipoDiPassword) As String
        Select Case TipoPassword
            Case CDatabaseMDB.ETipoDiPassword.NonImpostata
                Return "Non Impostata"

            Case CDatabaseMDB.ETipoDiPassword.Personalizzata
                Return "Personalizzata"

            Case CDatabaseMDB.ETipoDiPassword.Teltavel_C
                Return "Teltavel - Legacy"

            Case CDatabaseMDB.ETipoDiPassword.Teltavel_U6
                Return "Teltavel - v2006"

            Case CDatabaseMDB.ETipoDiPassword.Teltavel_U8
                Return "Teltavel - v2008"

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns Object because NonImpostata yields a string while the other arrangements yield
    ''' integer codes 7000 to 7003. Callers must handle both types and Nothing.
    ''' </summary>
    Public Function ListaTipoDisposizioneTubi(TipoDisposizione As CFascioTubieroElettrico.EDisposizione) As Object
        Select Case TipoDisposizione
            Case CFascioTubieroElettrico.EDisposizione.Triangolare30
                Return 7000

            Case CFascioTubieroElettrico.EDisposizione.NonImpostata
                Return "Non Impostato"

            Case CFascioTubieroElettrico.EDisposizione.Quadrata45
                Return 7001

            Case CFascioTubieroElettrico.EDisposizione.Quadrata90
                Return 7002

            Case CFascioTubieroElettrico.EDisposizione.Triangolare60
                Return 7003

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Same mixed result as ListaTipoDisposizioneTubi: codes 7004 to 7006 for the shapes, a string
    ''' for NonImpostato, and Nothing otherwise. With no declared type, the function returns Object.
    ''' </summary>
    Public Function ListaTipoSetto(TipoSetto As CFascioTubieroElettrico.ETipoSetto)
        Select Case TipoSetto
            Case CFascioTubieroElettrico.ETipoSetto.Circolare
                Return 7004
            Case CFascioTubieroElettrico.ETipoSetto.Rettangolare
                Return 7005
            Case CFascioTubieroElettrico.ETipoSetto.NonImpostato
                Return "Non Impostato"
            Case CFascioTubieroElettrico.ETipoSetto.Triangolare
                Return 7006
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region "Salvataggio/Caricamento database"

    ''' <summary>
    ''' Serializable wrapper, so the whole category array travels through the XML driver as a single
    ''' object. CaricaDaFile and MergeDaFile cast the loaded object back to it.
    ''' </summary>
    <Serializable()> _
    Private Class Capsula
        Inherits CUniObject
        Public ListaDatabase As CUniList()
    End Class

    ''' <summary>
    ''' Salva soltanto la registrazione di database dell'oggetto database, non le connessioni aperte.
    ''' </summary>
    ''' <param name="sNomeFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SalvaSuFile(sNomeFile As String, ByRef tErr As CErrorObj) As Boolean
        ' The array itself is handed to the driver, so the file holds whatever the 25 lists and
        ' their CDatabaseMDB objects contain at call time. The driver's Boolean is returned
        ' unchanged, and tErr is passed through by reference.
        Dim myDriver As New XmlDriver_Soap.CDriver
        Dim myContenitore As Capsula
        myContenitore = New Capsula
        myContenitore.ListaDatabase = m_ListaDatabase
        Dim myRet As Boolean
        myRet = myDriver.SalvaFileXML(myContenitore, sNomeFile, tErr)
        myContenitore = Nothing
        Return myRet
    End Function

    Public Function CaricaDaFile(sNomeFile As String, ByRef tErr As CErrorObj, Optional bCompatibileVB6 As Boolean = False) As Boolean
        Dim myDriver As New XmlDriver_Soap.CDriver
        Dim myVal = myDriver.CaricaFileXML(sNomeFile, tErr, bCompatibileVB6)

        ' Nothing from the driver ends the load with False and leaves the current registry
        ' untouched.
        If myVal Is Nothing Then
            Return False
        End If
        Dim myCapsula As Capsula = CType(myVal, Capsula)
        ' The loaded array replaces the registry outright, so nothing already registered is kept.
        m_ListaDatabase = myCapsula.ListaDatabase
        myCapsula = Nothing

        ' Forces exactly 25 slots. An older file with fewer categories is padded and one with more
        ' is cut back, keeping indices 0 to 24 valid for every loop.
        ReDim Preserve m_ListaDatabase(24)

        ' Slots left empty by the file or by the padding get fresh lists, because the other
        ' methods read Count on each slot without a null check.
        For idxCat As Integer = 0 To m_ListaDatabase.Length - 1
            If m_ListaDatabase(idxCat) Is Nothing Then
                m_ListaDatabase(idxCat) = New CUniList
            End If
        Next

        Return True
    End Function

    Public Function MergeDaFile(sNomeFile As String, ByRef tErr As CErrorObj, Optional bCompatibileVB6 As Boolean = False) As Boolean
        Dim myDriver As New XmlDriver_Soap.CDriver
        Dim myVal = myDriver.CaricaFileXML(sNomeFile, tErr, bCompatibileVB6)

        If myVal Is Nothing Then
            Return False
        End If
        Dim myCapsula As Capsula = CType(myVal, Capsula)
        ' Same load path as CaricaDaFile, but the file's lists are appended to the existing ones
        ' instead of replacing them.
        Dim NewDB() = myCapsula.ListaDatabase
        myCapsula = Nothing
        ' Padding to 25 slots lets NewDB be indexed by every category of the current registry,
        ' even when the file has fewer.
        ReDim Preserve NewDB(24)

        For idxCat As Integer = 0 To m_ListaDatabase.Length - 1
            'Solo se esiste una categoria specifica carica i database
            If Not NewDB(idxCat) Is Nothing Then
                ' Entries keep the text, ID, GUID and Obj they had in the file, so IDs may repeat
                ' those already present, and merging the same file twice adds each entry twice.
                For i As Integer = 0 To NewDB(idxCat).Count - 1
                    'Eliminato il controllo che preveniva le doppie aggiunte di dbInfo per evitare problemi sulla localization.
                    m_ListaDatabase(idxCat).AddItem(NewDB(idxCat).Item(i).Text, NewDB(idxCat).Item(i).ID, NewDB(idxCat).Item(i).GUID, NewDB(idxCat).Item(i).Obj)
                Next
            End If
        Next

        NewDB = Nothing
        Return True
    End Function

#End Region

#Region "Util Interni"

    ''' <summary>
    ''' Normalizes a folder string by dropping a single leading backslash while keeping a UNC "\\"
    ''' prefix, and by ensuring a trailing backslash. For example "\Data" becomes "Data\" and
    ''' "\\srv\share" becomes "\\srv\share\". Strings of length 0 or 1 come back unchanged.
    ''' </summary>
    Friend Function PulisciPercorso(sInput As String) As String

        If Len(sInput) > 1 Then
            If Left(sInput, 1) = "\" AndAlso Left(sInput, 2) <> "\\" Then
                sInput = Mid(sInput, 2)
            End If

            If Right(sInput, 1) <> "\" Then sInput = sInput & "\"

            Return sInput
        End If
        Return sInput
    End Function

    ''' <summary>
    ''' Both folder fields are normalized in place on every call, so plain concatenation needs no
    ''' extra separator. With program folder "C:\App" and percorso "\Db", a
    ''' Relativo_CartellaProgramma entry resolves to "C:\App\Db\". NonImpostato or any unlisted type
    ''' returns Nothing and skips the ForzaCliente step.
    ''' </summary>
    Friend Function RisolviPercorso(TipoPercorso As CDatabaseMDB.ETipoDiPercorso, percorso As String, Optional ForzaCliente As String = "") As String
        Dim myTipo As CDatabaseMDB.ETipoDiPercorso = TipoPercorso

        m_CartellaProgramma = PulisciPercorso(m_CartellaProgramma)
        m_CartellaUtente = PulisciPercorso(m_CartellaUtente)
        percorso = PulisciPercorso(percorso)
        Select Case (myTipo)
            Case CDatabaseMDB.ETipoDiPercorso.Assoluto
                RisolviPercorso = PulisciPercorso(percorso)
            Case CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaProgramma
                RisolviPercorso = m_CartellaProgramma & percorso
            Case CDatabaseMDB.ETipoDiPercorso.Relativo_CartellaUtente
                RisolviPercorso = m_CartellaUtente & percorso
            Case Else
                Return Nothing
        End Select

        ' A client subfolder is appended only if it exists on disk under the resolved folder.
        ' Otherwise the base folder is kept without notice.
        If ForzaCliente <> "" Then
            'Sovrascrive la DirectoryDB con la propria
            If Directory.Exists(RisolviPercorso & ForzaCliente) Then
                RisolviPercorso = RisolviPercorso & ForzaCliente & "\"
            End If
        End If

    End Function

    ''' <summary>
    ''' Analizza il percorso del database e lo restituisce
    ''' </summary>
    ''' <param name="myDB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function RisolviPercorso(ByRef myDB As CDatabaseMDB, Optional ForzaCliente As String = "") As String
        ' Resolves the entry's own path type and folder, then checks two overrides in order: the
        ' debug folder, only for file names containing "_Cst.mdb", and then the user folder for
        ' any file. Each override swaps the program-folder prefix for the override's "Comune"
        ' subfolder and is used only when that folder and the file both exist.
        Dim myTipo As CDatabaseMDB.ETipoDiPercorso = myDB.TipoDiPercorso
        Dim myPercorso As String = myDB.Percorso

        RisolviPercorso = RisolviPercorso(myTipo, myPercorso)

        'Controllo se ci sono Override sugli utenti
        'Controllo l'utente sviluppatore
        If CartellaUtenteDebug <> "" Then
            ' CartellaUtenteDebug is not normalized, so "\Comune\" supplies the separator here.
            Dim myPercorsoDebug As String = Replace(RisolviPercorso, m_CartellaProgramma, CartellaUtenteDebug & "\Comune\")
            If Directory.Exists(myPercorsoDebug) Then
                If InStr(myDB.NomeFile, "_Cst.mdb") > 0 Then
                    If FileExists(myPercorsoDebug & "\" & myDB.NomeFile) Then
                        RisolviPercorso = myPercorsoDebug
                    End If
                End If
            End If
        End If
        If m_CartellaUtente <> "" Then
            ' Runs on the path as left by the debug step. m_CartellaUtente already ends with a
            ' backslash after normalization, hence "Comune\" without a leading one. For program
            ' folder "C:\App\", resolved path "C:\App\Db\" and user folder "D:\Usr\", the
            ' candidate is "D:\Usr\Comune\Db\".
            Dim myPercorsoUtente As String = Replace(RisolviPercorso, m_CartellaProgramma, m_CartellaUtente & "Comune\")

            If Directory.Exists(myPercorsoUtente) Then
                If FileExists(myPercorsoUtente & "\" & myDB.NomeFile) Then
                    RisolviPercorso = myPercorsoUtente
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps the password type to the value handed to ConnettiDatabase. Each Teltavel type has its
    ''' own fixed value, Personalizzata uses the entry's stored password, and NonImpostata or an
    ''' unlisted type gives Nothing.
    ''' </summary>
    Private Function RisolviPassword(TipoPassword As CDatabaseMDB.ETipoDiPassword, password As String) As String

        Select Case TipoPassword
            Case CDatabaseMDB.ETipoDiPassword.NonImpostata
                Return Nothing
            Case CDatabaseMDB.ETipoDiPassword.Teltavel_C
                Return "<DB_PASSWORD_LEGACY>"
            Case CDatabaseMDB.ETipoDiPassword.Teltavel_U6
                Return "<DB_PASSWORD_V2006>"
            Case CDatabaseMDB.ETipoDiPassword.Teltavel_U8
                Return "<DB_PASSWORD_V2008>"
            Case CDatabaseMDB.ETipoDiPassword.Personalizzata
                Return password
            Case Else
                Return Nothing

        End Select

    End Function

#End Region

#Region "Gestione Automatismi Database"

    ''' <summary>
    ''' Aggiorna il file incriminato, se necessario.
    ''' </summary>
    ''' <param name="myDB"></param>
    ''' <param name="Categoria"></param>
    ''' <remarks></remarks>
    Public Sub AggiornaDatabase(ByRef myDB As CDatabaseMDB, Categoria As Tipi.CategorieDiDatabase)
        ' Nothing happens unless a file named like the database plus ".Update" sits in the
        ' resolved folder.
        If Not FileExists(RisolviPercorso(myDB) & myDB.NomeFile & ".Update") Then
            Exit Sub
        End If

        Dim OldFile As String = myDB.NomeFile & ".Old"
        Dim NewFile As String = myDB.NomeFile & ".Update"
        Dim myDir As String = RisolviPercorso(myDB)
        ' The backup name is the first free one among ".Old", ".Old_1", ".Old_2" and so on. With
        ' "X.mdb.Old" and "X.mdb.Old_1" present, the loop stops at idxFile 2 and picks
        ' "X.mdb.Old_2", so no existing backup name is reused.
        Dim idxFile As Long = 0


        'Crea un nome file nuovo e non esistente
        Do While File.Exists(myDir & OldFile) = True
            idxFile = idxFile + 1
            OldFile = myDB.NomeFile & ".Old_" & idxFile
        Loop

        'Rinomina le copie dei file
        Call RinominaFile(myDir & myDB.NomeFile, OldFile)
        Call RinominaFile(myDir & NewFile, myDB.NomeFile)

        ' Only the Fluidi category has a post-update step, and it receives the backup name so it
        ' can read the old rows from it.
        Select Case Categoria
            Case Tipi.CategorieDiDatabase.Fluidi
                'RISINCRONIZZA gli ID del database nuovo con quelli del vecchio
                SincronizzaDatabase_Fluidi(myDB, OldFile)
        End Select
    End Sub

    ''' <summary>
    ''' Sincronizzatore specifico per la correzione di errore del 2009
    ''' </summary>
    ''' <param name="myDB"></param>
    ''' <param name="OldFile"></param>
    ''' <remarks></remarks>
    Public Sub SincronizzaDatabase_Fluidi(ByRef myDB As CDatabaseMDB, OldFile As String)
        ' Copies into the freshly installed fluids database every Tbl_NewFluidi_SFluids row that
        ' exists only in the backup, matching rows by GUIDFluido. Both files are opened with the
        ' entry's password, so the backup is expected to use the same password type as the new
        ' file.
        Dim myNewFile As String
        Dim myDir As String
        Dim oldCon As OleDbConnection
        Dim newCon As OleDbConnection
        Dim myAdapter As OleDbDataAdapter
        Dim mySet As DataSet
        Dim reader As OleDbDataReader
        Dim myTuple As DataRow
        Dim myTable As DataTable
        Dim sListaGUID As String = ""

        'Costruisce il nome completo del file e la directory
        myNewFile = myDB.NomeFile
        myDir = RisolviPercorso(myDB)

        'Apre la connessione al nuovo e vecchio Database
        oldCon = Utility.CUtilityDB.ConnettiDatabase(myDir & OldFile, RisolviPassword(myDB.TipoDiPassword, myDB.Password))
        newCon = Utility.CUtilityDB.ConnettiDatabase(myDir & myDB.NomeFile, RisolviPassword(myDB.TipoDiPassword, myDB.Password))
        mySet = New DataSet

        myAdapter = New OleDbDataAdapter("SELECT * FROM Tbl_NewFluidi_SFluids;", newCon)
        myAdapter.Fill(mySet, "Tbl_NewFluidi_SFluids")
        myTable = mySet.Tables("Tbl_NewFluidi_SFluids")

        ' Builds a comma-separated SQL list of quoted GUIDs, doubling any apostrophe. GUIDs A and
        ' B'C give "'A','B''C'".
        For numRow As Integer = 0 To myTable.Rows.Count - 1
            myTuple = myTable.Rows(numRow)

            'Identifica la Sk che attualmente hanno i database
            If numRow = 0 Then
                sListaGUID = "'" & Replace(myTuple("GUIDFluido").ToString(), "'", "''") & "'"
            Else
                sListaGUID = sListaGUID & ",'" & Replace(myTuple("GUIDFluido").ToString(), "'", "''") & "'"
            End If
        Next

        'Apertura connessione DataReader per prendere in considerazione tutte le Sk mancanti
        reader = ModGenerale.UtilityDB.OpenDataReader(oldCon, "SELECT * FROM Tbl_NewFluidi_SFluids WHERE GUIDFluido NOT IN (" & sListaGUID & ");")

        'Scorrimento e selezione delle Sk da inserire nel database vecchio
        While reader.Read()
            ' Rows carrying this one fixed GUID are skipped. Every other missing row has its ten
            ' columns, ID included, copied into a new row of the loaded table.
            If reader("GUIDFluido") <> "20404AF4-787F-4D9D-B6F5-D1A46506E8A1" Then
                myTuple = myTable.NewRow
                myTuple("ID") = reader("ID")
                myTuple("Tipologia") = reader("Tipologia")
                myTuple("FileName") = reader("FileName")
                myTuple("DescriptionID") = reader("DescriptionID")
                myTuple("OrderID") = reader("OrderID")
                myTuple("RequiredPressure") = reader("RequiredPressure")
                myTuple("Fast") = reader("Fast")
                myTuple("GUIDFluido") = reader("GUIDFluido")
                myTuple("TipoStruttura") = reader("TipoStruttura")
                myTuple("Teltavel") = reader("Teltavel")
                myTable.Rows.Add(myTuple)
            End If
        End While
        reader.Close()

        ' The command builder derives the INSERT from the SELECT, and without it Update could not
        ' write the added rows. Update then sends the rows added above to the new file through
        ' newCon.
        Dim OleDbCmdBuilder As New OleDbCommandBuilder(myAdapter)
        myAdapter.Update(mySet, "Tbl_NewFluidi_SFluids")

        'Chiusura connessione
        oldCon.Close()
        newCon.Close()
    End Sub
#End Region

#Region "Compattazione Database"

    ''' <summary>
    ''' Thin public wrapper handing path and password to CompattaDatabase.
    ''' </summary>
    Public Sub CompattaDB(pathDB As String, password As String)
        CompattaDatabase(pathDB, password)
    End Sub

#End Region
End Class
