' Stand-in for the plate exchanger gasket class of the outside Common assembly, written from its
' callers (CDriverPiastre).
Namespace Global.Common

    Public Class CGuarnizionePiastre

        Public IdGuarnizione As Integer
        Public Modello As String
        Public IdDescrizione As Integer
        Public GUID As String

    End Class

End Namespace
