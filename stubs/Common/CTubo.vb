' Stand-in for the tube class of the outside Common assembly, written from its callers (the tubes
' driver, which reads and saves it): one record of a subtype table, with its kind, geometry and
' materials. The measures exist from New, as the driver writes into them.
Namespace Global.Common

    Public Class CTubo

        Public Tipo As Tipi.ETipoTubo
        Public IdTipologia As Integer
        Public IdSottoTipologia As Integer
        Public GUID As String
        Public Descrizione As String
        Public Code As String
        ' The wall thickness chosen in Tbl_Spessori (its SpessoreUID).
        Public SpessoreUID As String
        ' The thickness kind and the thickness (a Tbl_Spessori SpessoreUID), as the exchanger
        ' drivers store them with the tube they use.
        Public IdTipoSpessore As Integer
        Public GuidSottoTipoSpessore As String

        ' Ratios and factors of the calculation.
        Public RapR1 As Double
        Public RapR2 As Double
        Public RapR3 As Double
        Public CorrugFactor As Double
        Public SurfaceFactor As Double
        Public GlobalFactor As Double

        ' Smooth and grooved tubes.
        Public DiametroEsterno As New CMisura
        Public DiametroInterno As New CMisura
        Public SpessoreInterno As New CMisura
        Public SpessoreEsterno As New CMisura
        Public SpessoreTubo As New CMisura
        Public ForoSetto As New CMisura
        Public GroovesNumber As Integer
        Public FinHeight As Double
        Public SpiralAngle As Double
        Public ApexAngle As Double

        ' Finned tubes.
        Public DiametroEsternoZonaPiana As New CMisura
        Public DiametroEsternoSottoAletta As New CMisura
        Public SpessoreSottoAletta As New CMisura
        Public AltezzaAletta As New CMisura
        Public SpessoreAletta As New CMisura
        Public ParteLisciaEsterna As New CMisura
        Public ParteLisciaInterna As New CMisura
        Public NAletteMetro As Integer
        Public SupScambio_mq_m As Double

        ' Porous tubes (Tbl_Dati_Porosity.IdPorosity).
        Public SpessoreStrutturaPorosa As New CMisura
        Public RaggioEffettivo As New CMisura
        Public IdTipoPorosity As Integer

        Public MaterialeTubo As CMateriale
        Public MaterialeInterno As CMateriale
        Public MaterialeEsterno As CMateriale

    End Class

End Namespace
