' Stand-in for the plate connection class of the outside Common assembly, written from its callers
' (CDriverConnessioni.InizializzaConnessioneByID, CDriverPiastre).
Namespace Global.Common

    Public Class CConnessionePiastra

        Public IdDescrizione As Integer
        Public IDConnessione As Integer
        Public OrderID As Integer
        Public NomeConnessione As String
        Public DiametroEsterno As New CMisura
        Public DiametroInterno As New CMisura

    End Class

End Namespace
