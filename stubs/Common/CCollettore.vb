' Stand-in for the coil header class of the outside Common assembly, written from its callers
' (CDriverBatterie): the members they read and write; the constructor creates the measures.
Namespace Global.Common

    Public Class CCollettore

        Public GUID As String
        Public NomeCollettore As String
        Public DiametroEsterno As New CMisura
        Public SpessoreCollettore As New CMisura
        Public MaterialeCollettore As CMateriale

    End Class

End Namespace
