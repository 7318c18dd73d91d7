' Stand-in for the electric tube bundle driver interface of the outside Common assembly, written
' from the Implements clauses of CDriverFasciTubieriElettrici.
Namespace Global.Common

    Public Interface IDriverFasciTubieriElettrici
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function CaricaGeometrie(ByVal index_db As Integer) As CUniList
        Function InizializzaGeometria(ByVal index_db As Integer, ByVal Guid As String) As CGeometriaFascioTubieroElettrico
        Sub EliminaGeometria(ByVal index_db As Integer, ByVal Guid As String)
        Function SalvaGeometria(ByVal index_db As Integer, ByVal Geom As CGeometriaFascioTubieroElettrico) As String
    End Interface

End Namespace
