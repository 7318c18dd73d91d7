' Stand-in for the error object of the outside Common assembly: callers only hand it on ByRef.
Namespace Global.Common

    Public Class CErrorObj
    End Class

End Namespace
