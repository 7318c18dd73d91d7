' Holds the settings for an MDB database: the file name, the folder, how the folder is to be read,
' the password and how the password is chosen. It also keeps an OleDb connection that only code in
' the same assembly can reach. The class only stores these values. It never opens connections,
' builds paths or checks its fields, so callers must combine them. The connection field is left
' out of serialization, so a deserialized instance carries the settings but no connection.
Imports Common
Imports Utility.Encryption

<Serializable()> _
<ComClass(CDatabaseMDB.ClassId, CDatabaseMDB.InterfaceId, CDatabaseMDB.EventsId)> _
<TeltavelObject("Rappresenta un database MDB", 1000, Tipi.Revisori.Nessuno)> _
Public Class CDatabaseMDB

    ''' <summary>
    ''' These three GUIDs are passed to ComClass as the class, interface and events identities.
    ''' Changing any of them changes the COM identity that registered clients use.
    ''' </summary>
    Public Const ClassId As String = "a464c0a9-77cc-444b-a58d-dc89256152bf"
    Public Const InterfaceId As String = "c17892df-a9f2-4bf4-b04f-1b1dfcea51b7"
    Public Const EventsId As String = "000b4cd7-41d4-46ff-9ead-b7f622ce53fe"

    ''' <summary>
    ''' A public parameterless constructor is required for COM creation through ComClass and for
    ''' default instantiation. Every field starts at its default: strings are Nothing and both enums
    ''' are zero.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    '############################################################################
    'ENUMERAZIONI PUBBLICHE
    '############################################################################

    Public Enum ETipoDiPassword
        ''' <summary>
        ''' Because this member is zero, a fresh instance reports NonImpostata until TipoDiPassword
        ''' is assigned. That keeps "not chosen" apart from a deliberately empty password.
        ''' </summary>
        NonImpostata = 0 'Per i database MDB la password e' obbligatoria quindi e' necessario
        'distinguere il caso di password vuota voluta
        Teltavel_C = 1
        Teltavel_U6 = 2
        Teltavel_U8 = 3
        Personalizzata = 4
    End Enum

    Public Enum ETipoDiPercorso
        ''' <summary>
        ''' Zero is also the default of m_TipoDiPercorso, so a path kind that was never set reads as
        ''' NonImpostato.
        ''' </summary>
        NonImpostato = 0
        Assoluto = 1
        Relativo_CartellaProgramma = 2
        Relativo_CartellaUtente = 3
    End Enum

    '############################################################################
    'VARIABILI PRIVATE PER LE PROPRIETA' PUBBLICHE
    '############################################################################
    Private m_NomeFile As String
    ''' <summary>
    ''' The value is stored exactly as given. Nothing here makes it absolute according to
    ''' m_TipoDiPercorso.
    ''' </summary>
    Private m_Percorso As String
    Private m_TipoDiPercorso As ETipoDiPercorso
    ''' <summary>
    ''' Password is kept as plain text in this field and is serialized along with the other
    ''' settings.
    ''' </summary>
    Private m_Password As String
    Private m_TipoDiPassword As ETipoDiPassword

    '############################################################################
    'PROPRIETA' PUBBLICA
    '############################################################################

    Public Property NomeFile() As String
        Get
            NomeFile = m_NomeFile
        End Get
        Set(ByVal value As String)
            m_NomeFile = value
        End Set
    End Property

    Public Property Percorso() As String
        Get
            Percorso = m_Percorso
        End Get
        Set(ByVal value As String)
            m_Percorso = value
        End Set
    End Property

    Public Property TipoDiPercorso() As ETipoDiPercorso
        Get
            TipoDiPercorso = m_TipoDiPercorso
        End Get
        Set(ByVal value As ETipoDiPercorso)
            m_TipoDiPercorso = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property

    Public Property TipoDiPassword() As ETipoDiPassword
        Get
            TipoDiPassword = m_TipoDiPassword
        End Get
        Set(ByVal value As ETipoDiPassword)
            m_TipoDiPassword = value
        End Set
    End Property

    '############################################################################
    'VARIABILI PRIVATE PER LE PROPRIETA' INTERNAL
    '############################################################################
    <NonSerialized> _
    Private m_Connessione As OleDb.OleDbConnection


    '############################################################################
    'PROPRIETA' INTERNAL
    '############################################################################

    Friend Property Connessione() As OleDb.OleDbConnection
        Get
            ' Friend access hides the connection from COM and from outside assemblies. This class
            ' neither creates nor disposes it, so its lifetime belongs to whoever assigns it.
            Connessione = m_Connessione
        End Get
        Set(ByVal value As OleDb.OleDbConnection)
            m_Connessione = value
        End Set
    End Property

End Class
