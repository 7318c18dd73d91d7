' Stand-in for the drawings driver interface of the outside Common assembly, as the Implements
' clauses of CDriverDrawings need it.
Namespace Global.Common

    Public Interface IDriverDrawings

        Function CaricaListaVariabili(ByVal index_db As Integer, Optional ByVal Modalita As Integer = -1) As CUniList
        Function ControllaDatabase(ByVal index_db As Integer) As Boolean
        Function GetIDSetQuote(ByVal index_db As Integer, ByVal idTipologia As Integer, ByVal guidSerie As String, ByVal guidModello As String) As String
        Function GetIDSetQuote_NoSerie(ByVal index_db As Integer, ByVal guidModello As String) As String
        Function GetDatatableSetQuote(ByVal index_db As Integer, ByVal codiceSet As String) As DataTable
        Function GetIDDisegno(ByVal index_db As Integer, ByVal idTipologia As Integer, ByVal guidSerie As String, ByVal guidModello As String) As Integer
        Function GetIDDisegno_NoSerie(ByVal index_db As Integer, ByVal guidModello As String) As Integer
        Function GetDatatableDisegni(ByVal index_db As Integer) As DataTable
        Function GetDatatableListaSetQuote(ByVal index_db As Integer) As DataTable
        Function GetNomeFileDisegno(ByVal index_db As Integer, ByVal idDisegno As Integer) As String
        Sub SalvaDatatableDisegni(ByVal index_db As Integer, dt As DataTable)
        Sub SalvaDatatableSetQuote(ByVal index_db As Integer, dt As DataTable, ByVal codice As String)
        Function GetAssociazioni_ByDisegno(ByVal index_db As Integer, ByVal Disegno As String) As DataTable
        Function GetAssociazioni_ByElemento(ByVal index_db As Integer, ByVal GUID_Elemento As String) As DataTable
        Sub RimuoviAssociazioneModelloDisegno(ByVal index_db As Integer, ByVal GUID_Elemento As String, ByVal Disegno As String)
        Sub SalvaAssociazioneModelloDisegno(ByVal index_db As Integer, ByVal GUID_Elemento As String, ByVal Disegno As String)

    End Interface

End Namespace
