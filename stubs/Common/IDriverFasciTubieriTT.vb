' Stand-in for the tube-in-tube exchanger driver interface of the outside Common assembly, as the
' Implements clauses of CDriverFasciTubieriTT need it.
Namespace Global.Common

    Public Interface IDriverFasciTubieriTT

        Function CaricaListaScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal guid_serie As String) As CUniList
        Function CaricaSerieScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio) As CUniList
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Function EliminaPiastra(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Sub RimuoviSerie(ByVal index_db As Integer, ByVal IdSerie As Long)
        Function EliminaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As Boolean
        Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String) As CConnessione
        Function InizializzaPiastra(ByVal index_db As Integer, ByVal GUID As String) As CPiastraTubiera
        Function InizializzaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As CFascioTubieroTT
        Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As CConnessione) As String
        Function AggiungiSerie(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal NomeSerie As String) As Integer
        Function SalvaPiastra(ByVal index_db As Integer, ByVal Piastra As CPiastraTubiera) As String
        Function SalvaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal Scambiatore As CFascioTubieroTT) As String
        Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio) As CUniList
        Function CaricaListaConnessioni(ByVal index_db As Integer) As CUniList
        Function CaricaListaPressioni(ByVal index_db As Integer) As CUniList
        Function GetIDPressione(ByVal index_db As Integer, ByVal pressione As String) As Integer
        Function GetPressioneByID(ByVal index_db As Integer, ByVal pressione_id As Integer) As String
        Sub MoveUp(ByVal index_db As Integer, ByVal GUID As String)
        Sub MoveDown(ByVal index_db As Integer, ByVal GUID As String)
        Sub MoveUp_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal GUID As String)
        Sub MoveDown_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal GUID As String)
        Sub MoveSerie(ByVal index_db As Integer, ByVal IdSerie As Integer, ByVal direction As Integer)
        Function CaricaListaPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer) As CUniList
        Function CaricaListaTipiPiastre(ByVal index_db As Integer) As CUniList
        Function CaricaListaTipiScambiatori(ByVal index_db As Integer) As CUniList
        Function CaricaListaConfigPiastre(ByVal index_db As Integer) As CUniList
        Function CaricaListaModiPiastre(ByVal index_db As Integer) As CUniList
        Function CaricaListaTipologieTubiDisponibili(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio) As CUniList
        Function GetSerieGUID(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal id_serie As Integer) As String

    End Interface

End Namespace
