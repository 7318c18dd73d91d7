' Stand-in for the tube plate class of the outside Common assembly, written from its callers (the
' shell-and-tube and tube-in-tube drivers, which load and save it as a row of Tbl_Plates). The
' measures exist from New, as the drivers write into them.
Namespace Global.Common

    Public Class CPiastraTubiera

        Public Descrizione As String
        Public GUID As String
        Public OrderID As Integer
        ' Tbl_Plates.IdTipoPiastra (Tbl_PlateTypes.IndiceEnumerato).
        Public TipoPiastra As Integer

        Public DiametroCircPiuEsterna As New CMisura
        Public DiametroForoSetto As New CMisura
        Public DiametroInternoMantello As New CMisura
        Public DiametroSetto As New CMisura
        Public VerPass As New CMisura
        Public HorPass As New CMisura
        Public Tolleranza As New CMisura
        Public Spessore As New CMisura
        Public AltezzaNeutra As New CMisura
        Public AltezzaNeutra_Inferiore As New CMisura

        Public DisposizioneTubi As Integer
        Public FileNellaFinestra As Integer
        Public TubiNellaFinestra As Integer
        Public NumeroPassaggiLatoShell As Integer
        Public NumeroPassaggiLatoTubi As Integer
        Public NumeroTotaleTubi As Integer
        Public RapportoPassoTubi_DiamEsternoTubo As Double
        Public TubeLanePartition As Double
        Public PosizioneIniziale As Integer
        Public Tracciatura As String
        ' Tbl_Plates.ConfigurazionePiastra (Tbl_PlateConfig.IndiceEnumerato).
        Public ConfigPiastra As Tipi.eConfigPiastra

        ' The tube the plate is drilled for.
        Public DefaultTube As CTubo

    End Class

End Namespace
