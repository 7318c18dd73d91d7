' Stand-in for the electric coil driver interface of the outside Common assembly, written from the
' Implements clauses of CDriverBatterieElettriche.
Namespace Global.Common

    Public Interface IDriverBatterieElettriche
        Function ControllaDatabase(ByVal index_DB As Integer) As Boolean
        Function CaricaGeometrie(ByVal index_DB As Integer, Optional ByVal vtuboliscio As Boolean = False) As CUniList
        Function InizializzaGeometria(ByVal index_DB As Integer, ByVal Guid As String, Optional ByVal vtuboliscio As Boolean = False) As CGeometria
        Sub EliminaGeometria(ByVal index_DB As Integer, ByVal Guid As String, Optional ByVal vtuboliscio As Boolean = False)
        Function CaricaPassiAletta(ByVal index_db As Integer) As CUniList
        Function CaricaSpessoriAletta(ByVal index_db As Integer) As CUniList
        Sub RimuoviPassoAletta(ByVal index_db As Integer, ByVal Guid As String)
        Sub RimuoviSpessoreAletta(ByVal index_db As Integer, ByVal Guid As String)
        Function AggiungiAggiornaSpessoreAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String
        Function AggiungiAggiornaPassoAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String
    End Interface

End Namespace
