' Stand-in for the heat-pipe wick mesh class of the outside Common assembly, written from its
' callers (CDriverHeatPipe): the members they write; the constructor creates the measures.
Namespace Global.Common

    Public Class CMeshHeatPipe

        Public ID As Double
        Public Description As String
        Public Porosita As Double
        Public Wick_Raggio As New CMisura
        Public Permeabilita As New CMisura

    End Class

End Namespace
