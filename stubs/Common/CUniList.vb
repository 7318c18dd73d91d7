' Stand-in for the list classes of the outside Common assembly, written from their callers: an
' ordered list of items (Text, ID, GUID, Obj) that the registry saves to file, so it is serializable.
Namespace Global.Common

    <Serializable()>
    Public Class CUniObject
    End Class

    <Serializable()>
    Public Class CUniListItem
        Public Text As String
        Public ID As Integer
        Public GUID As String
        Public Obj As Object
    End Class

    <Serializable()>
    Public Class CUniList
        Inherits CUniObject

        Private m_Items As New List(Of CUniListItem)

        ''' <summary>
        ''' Appends an item and returns its ID. The drivers pass column values, so a DBNull becomes Nothing.
        ''' </summary>
        Public Function AddItem(ByVal Text As Object, ByVal ID As Object, Optional ByVal GUID As Object = Nothing, Optional ByVal Obj As Object = Nothing) As Integer
            Dim item As New CUniListItem
            If Not IsDBNull(Text) Then item.Text = Text
            If Not IsDBNull(ID) Then item.ID = ID
            If Not IsDBNull(GUID) Then item.GUID = GUID
            item.Obj = Obj
            m_Items.Add(item)
            Return item.ID
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As CUniListItem
            Get
                Return m_Items(index)
            End Get
        End Property

        ''' <summary>
        ''' Removes the items with this ID; an ID that is not there changes nothing.
        ''' </summary>
        Public Sub Remove(ByVal ID As Integer)
            m_Items.RemoveAll(Function(x) x.ID = ID)
        End Sub

        ''' <summary>
        ''' Whether an item has this GUID.
        ''' </summary>
        Public Function Exists(ByVal GUID As Object) As Boolean
            Return m_Items.Exists(Function(x) x.GUID = CStr(GUID))
        End Function

        Public Function Contiene(ByVal GUID As String) As Boolean
            Return Exists(GUID)
        End Function

        Public Sub Clear()
            m_Items.Clear()
        End Sub

    End Class

End Namespace
