' Stand-in for the coil geometry class of the outside Common assembly, written from its callers
' (CDriverBatterieElettriche): the members they read and write; the constructor creates the measures.
Namespace Global.Common

    Public Class CGeometria

        ''' <summary>
        ''' Tube layout, stored as the text S, Q or SS.
        ''' </summary>
        Public Enum SQ
            S
            Q
            SS
        End Enum

        Public GUID As String
        Public Descrizione As String
        Public Sigla As String
        Public PSQ As SQ
        Public AICS As Integer

        Public DiametroTubo As New CMisura
        Public PassoRanghi As New CMisura
        Public PassoTubi As New CMisura
        Public SpessoreAletta As New CMisura
        Public AltezzaAletta As New CMisura

        Public FattAttrAria As Double
        Public FatCorAl As Double
        Public FatRidAumSup As Double

    End Class

End Namespace
