' Stand-in for the plate heat exchanger driver interface of the outside Common assembly, as the
' Implements clauses of CDriverPiastre need it (the connections driver is a class of this library:
' the stubs compile into it).
Namespace Global.Common

    Public Interface IDriverPiastre

        Sub setOpzione(ByVal Opzione As String, ByVal Valore As String)
        Function GetOpzione(ByVal Opzione As String, ByVal Valore As String) As String
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function CaricaListaTipologieGeo() As CUniList
        Function CaricaListaSERIE(Optional ByVal index_db As Integer = -1) As CUniList
        Function CaricaListaAngoli(ByVal index_db As Integer) As CUniList
        Function CaricaListaGeometrie(ByVal index_db As Integer, Optional ByVal TipoProgetto As Tipi.pTipoPiastre = 0, Optional ByVal GUID_Serie As String = "") As CUniList
        Function CaricaListaGeometrie_ByProfilo(ByVal index_db As Integer, ByVal profiloCorrente As Integer) As CUniList
        Function CaricaListaTipiGeometrie(ByVal index_db As Integer) As CUniList
        Function GetValoreAngolo(ByVal index_db As Integer, ByVal idAngolo As Integer) As String
        Function CaricaListaConnessioni_PerGeometria(ByVal index_db As Integer, ByVal mdriverConnessioni As Global.DBDriverMDB.CDriverConnessioni, ByVal GUIDGeometriaPiastra As String, ByVal Circ As Tipi.iCircuito, ByVal Out As Boolean) As Object
        Function InizializzaGeometria(ByVal index_db As Integer, ByVal GUID As String, ByVal mdriverConnessioni As Object) As CGeometriaPiastra
        Function SalvaGeometria(ByVal index_db As Integer, ByVal Piastra As CGeometriaPiastra) As String
        Function EliminaGeometria(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Function IsGeometriaCompleta(ByVal index_db As Integer, ByVal guidGeometria As String) As Boolean
        Function CaricaListaConnessioni(ByVal index_db As Integer) As CUniList
        Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String) As CConnessionePiastra
        Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As CConnessionePiastra) As String
        Function CaricaDatiConnessioni(ByVal index_db As Integer, ByVal CodicePiastra As String, ByVal idTelaio As Integer, ByVal conn As Integer, Optional ByVal Conn1 As String = "") As CUniList
        Function CaricaDatiProfilo(ByVal index_db As Integer, ByVal tipo_piastra As Tipi.pTipoPiastre) As CUniList
        Function GetIndexDB_GeometriaPiastra(ByVal guid_GeometriaPiastra As String) As Integer
        Function CaricaTelai(ByVal index_db As Integer) As CUniList
        Function CaricaTelai(ByVal index_db As Integer, ByVal LivelloAttivazione As Integer) As CUniList
        Function CaricaTelaiPiastra(ByVal index_db As Integer, ByVal CodicePiastra As String) As CUniList
        Function CaricaTelaiPiastra(ByVal index_db As Integer, ByVal CodicePiastra As String, ByVal LivelloAttivazione As Integer) As CUniList
        Function InizializzaTelaioById(ByVal index_db As Integer, ByVal id As Integer) As CTelaioPiastre
        Function SalvaTelaio(ByVal index_db As Integer, ByVal mTelaio As CTelaioPiastre) As String
        Sub EliminaTelaio(ByVal index_db As Integer, ByVal mGUID As String)
        Function CaricaGuarnizioni(ByVal index_db As Integer) As CUniList
        Function InizializzaGuarnizioneByGUID(ByVal index_db As Integer, ByVal mGUID As String) As CGuarnizionePiastre
        Sub EliminaGuarnizione(ByVal index_db As Integer, ByVal mGUID As String)
        Sub MoveUp(ByVal index_db As Integer, ByVal GUID As String)
        Sub MoveDown(ByVal index_db As Integer, ByVal GUID As String)
        Function CaricaCategoriePressioni(ByVal index_db As Integer, Optional ByVal Saveindex_db_InGuid As Boolean = False, Optional ByVal GUID_Piastra As String = "") As CUniList
        Function GetMaterialeTirantiByTipoPressione(ByVal index_db As Integer, ByVal idTipoPressione As Integer) As String
        Function AggiungiCategoriaPressione(ByVal index_db As Integer, ByVal Desc As String) As Integer
        Sub EliminaCategoriaPressione(ByVal index_db As Integer, ByVal IdCategoria As Integer)
        Sub EliminaPessione(ByVal index_db As Integer, ByVal mGuid As String)
        Function Get_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String) As DataTable
        Function Get_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String, ByVal Guaina_GUID As String) As DataTable
        Sub Salva_Limiti_Pressioni(ByVal index_db As Integer, ByVal Press_GUID As String, ByVal Guaina_GUID As String, ByVal MaxT As String, ByVal MinT As String, ByVal MaxWorkPressure As String, ByVal TestPressure As String, ByVal Permitted_diff_press_diff As String)
        Function CaricaPressioni(ByVal index_db As Integer, ByVal IdCategoria As Integer, Optional ByVal GUID_Piastra As String = "") As CUniList
        Function Get_Pressioni_byPiastre(ByVal index_db As Integer, ByVal GUID_Piastra As String) As DataTable
        Function Get_Piastre_byPressioni(ByVal index_db As Integer, ByVal GUID_Pressione As String) As DataTable
        Sub RimuoviAssociazioneModelloPressione(ByVal index_db As Integer, ByVal GUID_Piastra As String, ByVal GUID_Pressione As String)
        Sub SalvaAssociazioneModelloPressione(ByVal index_db As Integer, ByVal GUID_Piastra As String, ByVal GUID_Pressione As String)
        Function SalvaPressione(ByVal index_db As Integer, ByVal IdCategoria As Integer, ByVal Guid As String, ByVal Descr As String, ByVal PressioneNominale As String, ByVal IDOrdine As Integer) As String
        Function getDescPressione(ByVal index_db As Integer, ByVal mGUID As String) As String
        Function GetLetteraCategoriaPressione(ByVal index_db As Integer, ByVal idCategoria As Integer) As String
        Function GetDescrizioneCategoriaPressione(ByVal index_db As Integer, ByVal idCategoria As Integer, ByVal nomecampo As String) As String
        Function GetIDCategoriaPressione(ByVal index_db As Integer, ByVal mGUID As String) As Integer
        Function GetValorePressione(ByVal index_db As Integer, ByVal categoria As Integer, ByVal idPressione As Integer) As String
        Function GetCodicePressione(ByVal index_db As Integer, ByVal categoria As Integer, ByVal idPressione As Integer) As String
        Function CaricaListaCategoriePressioniByPiastraSelezionata(ByVal index_Db As Integer, ByVal IdPiastra As Integer) As CUniList
        Function CaricaPressioniCondizionate(ByVal index_Db As Integer, ByVal idPiastra As Integer, ByVal idTipoCategoriaPressione As Integer) As CUniList
        Function CaricaMaterialiPiastra(ByVal index_Db As Integer, ByVal IdPiastra As Integer, ByVal nomeCampo As String) As CUniList
        Function GetSpessorePiastra(ByVal index_db As Integer, ByVal idPiastra As Integer, ByVal idMaterialePiastra As Integer, ByVal idMaterialeGuarnizione As Integer) As Double
        Function GetCodicePiastraByID(ByVal index_db As Integer, ByVal id As Integer) As String
        Function GetCodiceMateriale(ByVal index_db As Integer, ByVal id As Integer) As String
        Function GetTemperaturaLavoroGuarnizione(ByVal index_db As Integer, ByVal idMatGuarnizione As Integer) As Double
        Function FiltraNumeroPiastre(ByVal npiastrereq As Integer, ByRef scamb As CScambiatorePiastre) As Integer
        Function GetConnection(ByVal index_db As Integer) As Object
        Function GetPrezzoPesoPiastra(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal Spessore As Double, ByVal bPeso As Boolean) As Double
        Function GetPrezzoPesoTelaio(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal PRess_GUID As String, ByVal NP As Integer, ByVal bPeso As Boolean) As Double
        Function GetPrezzoPesoGuaina(ByVal index_db As Integer, ByRef Geom_GUID As String, ByVal Mat_GUID As String, ByVal bPeso As Boolean) As Double
        Function CaricaSpessori(ByVal index_db As Integer, ByVal CodiceGeometriaPiastra As String) As CUniList

    End Interface

End Namespace
