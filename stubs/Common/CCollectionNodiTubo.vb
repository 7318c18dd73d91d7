' Stand-in for the tube node collection of the outside Common assembly, named by the tubes driver only
' in a private method that nothing calls (CopiaNodi), which walks it with For Each.
Namespace Global.Common

    Public Class CCollectionNodiTubo
        Inherits List(Of INodoTubo)
    End Class

End Namespace
