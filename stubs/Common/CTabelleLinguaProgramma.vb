' Stand-in for the per-program translation tables of the outside Common assembly, written from
' CDriverLingue: one CTabellaLingua per language id, and the settings the driver pushes into them.
Namespace Global.Common

    Public Class CTabelleLinguaProgramma

        Public TabelleLingua As New Dictionary(Of Integer, CTabellaLingua)
        Public LinguaAttiva As Integer
        Public IdLinguaAttiva_Stampa As Integer
        Public bShowIdTraduzione As Boolean

        Public Sub AggTabellaLingua(ByVal IdLingua As Integer, ByVal Tabella As CTabellaLingua)
            TabelleLingua.Add(IdLingua, Tabella)
        End Sub

    End Class

End Namespace
