' Stand-in for the tube plate class of the outside Common assembly, written from its callers (the
' tube-in-tube driver, which loads and saves it as a row of Tbl_Plates). The measures exist from New,
' as the driver writes into them.
Namespace Global.Common

    Public Class CPiastraTubiera

        Public Descrizione As String
        Public GUID As String
        Public OrderID As Integer
        ' Tbl_Plates.IdTipoPiastra (Tbl_PlateTypes.IndiceEnumerato).
        Public TipoPiastra As Integer
        ' Tbl_Plates.ConfigurazionePiastra (Tbl_PlateConfig.IndiceEnumerato).
        Public ConfigPiastra As Integer
        Public DisposizioneTubi As Integer
        Public FileNellaFinestra As Integer
        Public TubiNellaFinestra As Integer
        Public NumeroPassaggiLatoShell As Integer
        Public NumeroPassaggiLatoTubi As Integer
        Public NumeroTotaleTubi As Integer
        Public RapportoPassoTubi_DiamEsternoTubo As Double
        Public TubeLanePartition As Double
        Public Tracciatura As String

        Public DiametroCircPiuEsterna As New CMisura
        Public DiametroForoSetto As New CMisura
        Public DiametroInternoMantello As New CMisura
        Public DiametroSetto As New CMisura

    End Class

End Namespace
