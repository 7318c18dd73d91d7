' Stand-in for the per-program translation tables of the outside Common assembly, written from its
' callers: one CTabellaLingua per language id, filled by CDriverLingue, the settings the driver
' pushes into them, and the lookup the drivers call.
Namespace Global.Common

    Public Class CTabelleLinguaProgramma

        Public TabelleLingua As New Dictionary(Of Integer, CTabellaLingua)
        Public LinguaAttiva As Integer
        Public IdLinguaAttiva_Stampa As Integer
        Public bShowIdTraduzione As Boolean

        Public Sub AggTabellaLingua(ByVal IdLingua As Integer, ByVal Tabella As CTabellaLingua)
            TabelleLingua(IdLingua) = Tabella
        End Sub

        ''' <summary>
        ''' The text of the translation in the language (-1: the active one), or testoDefault when
        ''' that language has no such translation. The callers' fourth argument is not used here.
        ''' </summary>
        Public Function Traduzione(ByVal idTraduzione As Integer, ByVal testoDefault As String, ByVal lingua As Integer, ByVal opzione As Boolean) As String
            Dim tabella As CTabellaLingua = Nothing
            Dim testo As String = Nothing
            If lingua = -1 Then lingua = LinguaAttiva
            If TabelleLingua.TryGetValue(lingua, tabella) AndAlso tabella.Traduzioni.TryGetValue(idTraduzione, testo) Then Return testo
            Return testoDefault
        End Function

    End Class

End Namespace
