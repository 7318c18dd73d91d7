' Stand-in for the tube node interface of the outside Common assembly, named by the tubes driver only
' in a private method that nothing calls (CopiaNodi); nothing of it is used.
Namespace Global.Common

    Public Interface INodoTubo
    End Interface

End Namespace
