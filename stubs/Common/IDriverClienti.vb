' Stand-in for the customers driver interface of the outside Common assembly, as CDriverClienti
' implements it.
Namespace Global.Common

    Public Interface IDriverClienti
        Property OrdineElementi As String
        Function CaricaListaClienti(ByVal index_db As Integer) As CUniList
        Function ListaClientiDT(ByVal index_db As Integer) As DataTable
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function InizializzaCliente(ByVal index_db As Integer, ByVal Guid As String) As CCliente
        Function GetGuidbyID(ByVal index_db As Integer, ByVal IdCliente As Integer) As String
        Function SalvaCliente(ByVal index_db As Integer, ByVal Cliente As CCliente) As String
        Sub EliminaCliente(ByVal index_db As Integer, ByVal Guid As String)
        WriteOnly Property LoginBypass As Boolean
    End Interface

End Namespace
