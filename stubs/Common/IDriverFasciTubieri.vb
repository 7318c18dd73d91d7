' Stand-in for the shell-and-tube exchanger driver interface of the outside Common assembly, as the
' Implements clauses of CDriverFasciTubieri need it. GetIndexDB_ByGUID takes the driver's own nested
' enum: the stubs compile in the same assembly, so the interface can name it.
Namespace Global.Common

    Public Interface IDriverFasciTubieri

        Function GetNomeSerieByGuid(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal guid_serie As String) As String
        Function CaricaListaScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal guid_serie As String) As CUniList
        Function CaricaCircuitiSerie(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio) As CUniList
        Function GetFreonValidiBySerieGUID(ByVal SERIE_GUID As String) As String
        Function CaricaSerieScambiatori(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, Optional ByVal Ncir As Integer = -1) As CUniList
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function EliminaPiastra(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Sub RimuoviSerie(ByVal index_db As Integer, ByVal IdSerie As Long)
        Function EliminaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As Boolean
        Function InizializzaPiastra(ByVal index_db As Integer, ByVal GUID As String) As CPiastraTubiera
        Function InizializzaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal GUID_scambiatore As String) As CFascioTubiero
        Function SalvaPiastra(ByVal index_db As Integer, ByVal Piastra As CPiastraTubiera) As String
        Function SalvaScambiatore(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal Scambiatore As CFascioTubiero) As String
        Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, Optional ByVal modo_progetto As Tipi.eModoProgettoFascioTubiero = 0) As CUniList
        Sub MoveUp_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal GUID As String)
        Sub MoveDown_Scambiatore(ByVal index_db As Integer, ByVal Tipologia As Tipi.fTipoFascio, ByVal GUID As String)
        Sub MoveSerie(ByVal index_db As Integer, ByVal IdSerie As Integer, ByVal direction As Integer)
        Function CaricaListaPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer, Optional ByVal npassaggi As Integer = -1) As CUniList
        Function CaricaListaTipiPiastre(ByVal index_db As Integer, Optional ByVal b_specifictype As Tipi.fTipoFascio = Nothing) As CUniList
        Function CaricaListaPassaggiPiastre(ByVal index_db As Integer, ByVal id_tipo_piastra As Integer) As CUniList
        Function CaricaListaTipiScambiatori(ByVal index_db As Integer) As CUniList
        Function GetIndexDB_ByGUID(ByVal tipo_oggetto As Global.DBDriverMDB.CDriverFasciTubieri.eTipoOggetto, ByVal guid_oggetto As String, Optional ByVal tipo_scambiatore As Tipi.fTipoFascio = Nothing) As Integer
        Function CaricaListaConfigPiastre(ByVal index_db As Integer, ByVal NPassaggi As Integer) As CUniList
        Function CaricaListaModiPiastre(ByVal index_db As Integer) As CUniList
        Function CaricaListaTipologieTubiDisponibili(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio) As CUniList
        Function GetSerieGUID(ByVal index_db As Integer, ByVal tipo_scambiatore As Tipi.fTipoFascio, ByVal id_serie As Integer) As String
        Function CaricaListaElementiTEMA(ByVal tipo_elemento As Integer) As CUniList
        Function GetTEMAElement_Filename(ByVal tipo_elemento As Integer, ByVal letter As String) As String

    End Interface

End Namespace
