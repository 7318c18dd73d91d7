' Stand-in for the tube group of the outside Common assembly, named by the tubes driver only in a
' private method that nothing calls (CopiaNodi), which adds nodes to its SubNodi.
Namespace Global.Common

    Public Class CGruppoTubi

        Public SubNodi As New CCollectionNodiTubo

    End Class

End Namespace
