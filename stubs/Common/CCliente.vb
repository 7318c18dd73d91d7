' Stand-in for the customer class of the outside Common assembly, written from its callers.
Namespace Global.Common

    Public Class CCliente
        Public Property ID As Long
        Public Property GUID As String
        Public Property NomeAzienda As String
        Public Property Indirizzo As String
        Public Property CAP As String
        Public Property Citta As String
        Public Property Provincia As String
        Public Property Paese As String
        Public Property Telefono As String
        Public Property Fax As String
        Public Property EMail As String
        Public Property SitoWeb As String
        Public Property Attenzione As String
        Public Property Riferimento As String
        Public Property Note As String
    End Class

End Namespace
