' Stand-in for the electric tube bundle geometry class of the outside Common assembly, written from
' its callers (CDriverFasciTubieriElettrici): the members they read and write; the constructor
' creates the measures.
Namespace Global.Common

    Public Class CGeometriaFascioTubieroElettrico

        Public GUID As String
        Public Descrizione As String

        Public DiametroEsterno As New CMisura
        Public DiametroForo As New CMisura

        Public FattoreCorrettivoCoefficiente As Double
        Public FattoreCorrettivoAttrito As Double

    End Class

End Namespace
