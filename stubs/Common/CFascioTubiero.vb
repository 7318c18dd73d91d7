' Stand-in for the shell-and-tube bundle class of the outside Common assembly, written from its
' callers (CDriverFasciTubieri, which loads and saves it): one exchanger model with its tube,
' nozzles and tube plate. The tube and the measures exist from New, as the loaders write into them.
Namespace Global.Common

    Public Class CFascioTubiero

        Public Descrizione As String
        Public GUID As String
        Public IdSerie As Integer
        Public SerieGUID As String
        Public OrderID As Integer

        ' Baffles and tubes, lengths in any unit.
        Public LunghezzaTubi As New CMisura
        Public DistanzaSetti As New CMisura
        Public DistanzaPrimoSetto As New CMisura
        Public DistanzaUltimoSetto As New CMisura
        Public DeltaTraUltimoSettoeUltimoBocchello As New CMisura
        Public TaglioSetti As Double
        Public NumeroSealingStrip As Integer
        Public NumeroSetti As Integer

        Public Tubo As New CTubo
        Public Tubo_Indice_Calcolo As Integer

        Public FattoreResa As Double
        Public FattoreSuperficie As Double
        Public FattoreResaLatoTubi As Double
        Public FattorePerditeCaricoLatoTubi As Double
        Public FattoreResaLatoShell As Double
        Public FattorePerditeCaricoLatoShell As Double

        Public ConnessioneIngressoLatoTubi As CConnessione
        Public ConnessioneUscitaLatoTubi As CConnessione
        Public ConnessioneIngressoLatoShell As CConnessione
        Public ConnessioneUscitaLatoShell As CConnessione

        Public PiastraTubiera As CPiastraTubiera
        Public ModalitaPiastra As Tipi.eModoPiastraTubiera
        Public PosizioneAttacchi As Integer

        ' The TEMA designation letters and the baffle type.
        Public FrontEndTemaType As String
        Public ShellTemaType As String
        Public RearEndtemaType As String
        Public BafflesType As String

        Private m_TipoFascio As Tipi.fTipoFascio

        ''' <summary>
        ''' The exchanger kind; the loader sets it with bAggiorna False.
        ''' </summary>
        Public Property TipoFascio(ByVal bAggiorna As Boolean) As Tipi.fTipoFascio
            Get
                Return m_TipoFascio
            End Get
            Set(ByVal value As Tipi.fTipoFascio)
                m_TipoFascio = value
            End Set
        End Property

    End Class

End Namespace
