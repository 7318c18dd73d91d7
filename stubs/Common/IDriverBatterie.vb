' Stand-in for the finned coil driver interface of the outside Common assembly, written from the
' Implements clauses of CDriverBatterie.
Namespace Global.Common

    Public Interface IDriverBatterie
        Function CaricaPassiAletta(ByVal index_db As Integer) As CUniList
        Function CaricaSpessoriAletta(ByVal index_db As Integer) As CUniList
        Function CaricaSpessoriTubi(ByVal index_db As Integer) As CUniList
        Function CaricaGeometrie(ByVal index_DB As Integer, ByVal modalita As Tipi.EModalita) As CUniList
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function InizializzaGeometria(ByVal index_DB As Integer, ByVal Guid As String, ByVal modalita As Tipi.EModalita) As CGeometria
        Function InizializzaCollettore(ByVal index_DB As Integer, ByVal Guid As String) As CCollettore
        Function CaricaCollettori(ByVal index_db As Integer, Optional ByVal guidmatcollettori As String = "") As CUniList
        Sub EliminaGeometria(ByVal index_db As Integer, ByVal Guid As String, ByVal modalita As Tipi.EModalita)
        Function SalvaGeometria(ByVal index_db As Integer, ByRef Geom As CGeometria, ByVal modalita As Tipi.EModalita) As String
        Function AggiungiAggiornaSpessoreAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String
        Function AggiungiAggiornaPassoAletta(ByVal index_db As Integer, ByVal NewValue As Double, Optional ByVal Guid As String = "") As String
        Sub RimuoviPassoAletta(ByVal index_db As Integer, ByVal Guid As String)
        Sub RimuoviSpessoreAletta(ByVal index_db As Integer, ByVal Guid As String)
    End Interface

End Namespace
