' Stand-in for the plate exchanger frame class of the outside Common assembly, written from its
' callers (CDriverPiastre).
Namespace Global.Common

    Public Class CTelaioPiastre

        Public IdModello As Integer
        Public Modello As String
        Public IdDescrizione As Integer
        Public GUID As String

    End Class

End Namespace
