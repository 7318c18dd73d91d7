' Stand-in for the plate heat exchanger class of the outside Common assembly, written from its
' callers (CDriverPiastre.FiltraNumeroPiastre reads its geometry); the constructor creates it.
Namespace Global.Common

    Public Class CScambiatorePiastre

        Public Geometria As New CGeometriaPiastra

    End Class

End Namespace
