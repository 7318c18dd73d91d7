' Stand-in for the measure-handling class of the outside Common assembly, written from its callers.
Namespace Global.Common

    Public Class CGestioneMisure
    End Class

End Namespace
