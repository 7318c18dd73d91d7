' Stand-in for the materials driver interface of the outside Common assembly, as CDriverMateriali
' implements it.
Namespace Global.Common

    Public Interface IDriverMateriali
        Function CaricaMateriali(ByVal index_db As Integer, Optional ByVal Specializzazione As Tipi.TipologiaMateriale = Tipi.TipologiaMateriale.Scambiatore_Circoli) As CUniList
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function InizializzaMateriale(ByVal index_db As Integer, ByVal Guid As String) As CMateriale
        Function SalvaMateriale(ByVal index_db As Integer, ByVal Mat As CMateriale) As String
        Sub EliminaMateriale(ByVal index_db As Integer, ByVal Guid As String)
    End Interface

End Namespace
