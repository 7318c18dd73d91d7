' Stand-in for the tube-in-tube exchanger class of the outside Common assembly, written from its
' callers (the tube-in-tube driver, which loads and saves it as a row of one of its seven exchanger
' tables). The measures exist from New, as the driver writes into them.
Namespace Global.Common

    Public Class CFascioTubieroTT

        Public Descrizione As String
        Public GUID As String
        Public TipoFascio As Tipi.fTipoFascio
        Public IdSerie As Integer
        Public SerieGUID As String
        Public OrderID As Integer

        Public LunghezzaTubi As New CMisura
        Public DistanzaSetti As New CMisura
        Public DistanzaPrimoSetto As New CMisura
        Public DistanzaUltimoSetto As New CMisura
        Public TaglioSetti As Double
        Public NumeroSealingStrip As Integer
        Public NumeroSetti As Integer

        Public FattoreResa As Double
        Public FattoreSuperficie As Double
        Public FattoreResaLatoTubi As Double
        Public FattorePerditeCaricoLatoTubi As Double
        Public FattoreResaLatoShell As Double
        Public FattorePerditeCaricoLatoShell As Double

        Public Tubo As CTubo
        Public ConnessioneIngressoLatoTubi As CConnessione
        Public ConnessioneUscitaLatoTubi As CConnessione
        Public ConnessioneIngressoLatoShell As CConnessione
        Public ConnessioneUscitaLatoShell As CConnessione
        Public PiastraTubiera As CPiastraTubiera

    End Class

End Namespace
