' Stand-in for the tubes driver interface of the outside Common assembly, as the Implements
' clauses of CDriverTubi need it.
Namespace Global.Common

    Public Interface IDriverTubi

        Function CaricaTipologieTubi(ByVal index_db As Integer, ByVal id_app As Tipi.CategorieApplicazione, ByVal id_modo As Integer) As CUniList
        Function CaricaSottoTipologieTubi(ByVal index_db As Integer, ByVal IdTipologia As Integer, ByVal id_app As Tipi.CategorieApplicazione, ByVal id_modo As Integer) As CUniList
        Function InizializzaTubo(ByVal index_db As Integer, ByVal index_db_mat As Integer, ByVal GUID As String, ByVal id_sottotipologia As Integer) As Object
        Sub EliminaTubo(ByVal index_db As Integer, ByVal myTubo As CTubo, ByVal id_sottotipologia As Integer)
        Function SalvaTubo(ByVal index_db As Integer, ByVal myTubo As CTubo, ByVal id_sottotipologia As Integer) As String
        Function CaricaSpessoriTubi(ByVal index_db As Integer) As CUniList
        Function CaricaTipiSpessoriTubi(ByVal index_db As Integer) As CUniList
        Function CaricaSpessoriTubiByTipo(ByVal index_db As Integer, ByVal TipoSpessore As String) As CUniList
        Function GetSpessoreValore(ByVal index_db As Integer, ByVal guid_spessore As String) As Double
        Function GetTipoSpessoreByUID(ByVal index_db As Integer, ByVal guid_spessore As String) As String
        Function CaricaDisposizioniTubi(ByVal index_db As Integer) As CUniList
        Function CaricaApplicazioni(ByVal index_db As Integer) As CUniList
        Function CaricaApplicazioni_Modalita(ByVal index_db As Integer, ByVal id_app As Integer) As CUniList
        Function CaricaParametriTubo(ByVal index_db As Integer, ByVal tipo_tubo As Tipi.ETipoTubo) As CUniList
        Function CaricaConfigurazioniTuboCalcolo(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_modo As Integer, Optional ByVal per_secondafase As Boolean = False) As CUniList
        Function Applicazione_Modalita_Richiede2Fase(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_modo As Integer) As Boolean
        Function IndiceCalcolo_Richiede2Fase(ByVal index_db As Integer, ByVal id_app As Integer, ByVal id_indicecalcolo As Integer) As Boolean
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean

    End Interface

End Namespace
