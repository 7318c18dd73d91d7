' Stand-in for the connections driver interface of the outside Common assembly, as the Implements
' clauses of CDriverConnessioni need it.
Namespace Global.Common

    Public Interface IDriverConnessioni

        Sub GeneraFileConnessioni(NomeApp As String, gAppPath As String)
        Function EsisteCampoApp(ByVal index_db As Integer, ByVal nome_campo As String) As Boolean
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function GetCollectionApps() As Microsoft.VisualBasic.Collection
        Function EliminaConnessione(ByVal index_db As Integer, ByVal GUID As String) As Boolean
        Function InizializzaConnessione(ByVal index_db As Integer, ByVal GUID As String, Optional ByVal bypass_app As Boolean = False) As CConnessione
        Function SalvaConnessione(ByVal index_db As Integer, ByVal Conn As CConnessione, Optional ByVal bypass_app As Boolean = False) As String
        Function CaricaListaConnessioni(ByVal index_db As Integer, Optional ByVal iApp As String = "", Optional ByVal pres_id As Integer = -1) As CUniList
        Function CaricaListeTipologie(ByVal index_db As Integer) As CUniList
        Function CaricaListaConnessioni_DataTable(ByVal index_db As Integer, Optional ByVal idConnessione1 As Integer = -1) As DataTable
        Function GetCodiceConnessione(ByVal index_db As Integer, ByVal NomeConnessione As String) As String
        Function GetInfoConnessione(ByVal index_db As Integer, ByVal NomeConnessione As String, ByVal nomeCampo As String, Optional ByVal campoRitornoDefault As String = "-1") As String
        Function CaricaListaPressioni(ByVal index_db As Integer) As CUniList
        Function GetIDPressione(ByVal index_db As Integer, ByVal pressione As String) As Integer
        Function GetPressioneByID(ByVal index_db As Integer, ByVal pressione_id As Integer) As String
        Function GetPressioneByID(pressione_id As Integer) As String
        Function GetGUID_Tipologia(ByVal Tipologia As String) As String
        Function GetTipologiaByGUID(ByVal Guid_type As String) As String
        Function GetConnection(index_db As Integer) As Object
        Function CaricaListaConnessioni_DataTable_PP(ByVal index_db As Integer, Optional ByVal idConnessione1 As Integer = -1) As DataTable
        Function CaricaListaConnessioni_DataTable_PP_Telaio(ByVal index_db As Integer, ByVal idPiastra As Integer, ByVal idTelaio As Integer, Optional ByVal idConnessione1 As Integer = -1) As DataTable
        Function CaricaConnessioneById(ByVal index_db As Integer, ByVal connessione As String) As CUniList

    End Interface

End Namespace
