' Stand-in for the plate geometry class of the outside Common assembly, written from its callers
' (CDriverPiastre): the members they read and write; the constructor creates the measures. The
' enable flags, factors and connections are kept per mode (pTipoPiastre) and side (iCircuito).
Namespace Global.Common

    Public Class CGeometriaPiastra

        ''' <summary>
        ''' The nine coefficients of the new calculation system for one angle. A Structure, as
        ''' the driver writes its fields through C_A1 and C_A2 and fills an un-New'd local.
        ''' </summary>
        Public Structure Coeff_NuovoSistema
            Public CHt As Double
            Public Yt As Double
            Public CHl As Double
            Public Yl As Double
            Public Re As Double
            Public KPt As Double
            Public Zt As Double
            Public KPl As Double
            Public Zl As Double
        End Structure

        Public GUID As String
        Public GUID_SERIE As String
        Public Codice As String
        Public Descrizione As String
        Public CodiceRiferimento As String
        Public CodiceWR As String
        Public Coeff_C As String
        Public StepListaPiastre As String

        Public IdGeometria As Integer
        Public OrderID As Integer
        Public NumeroMininoPiastre As Integer
        Public NumeroMassimoPiastre As Integer
        Public LivelloAttivazioneMinSelezione As Integer
        Public TipoPiastra As Integer

        Public AngoloSpinadiPesce As Double
        Public Angolo_1 As Double
        Public Angolo_2 As Double
        Public Volume_per_Weight As Double
        Public Fixed_Weight As Double
        Public Volume_Fluido As Double

        Public Sistema_Nuovo As Boolean
        Public Coef_CUSTOM As Boolean
        Public Saldobrasata As Boolean
        Public AbilitataSelezione As Boolean

        Public TipoCalcoloSuperficie As Tipi.eTipoCalcoloSuperficie
        Public C_A1 As Coeff_NuovoSistema
        Public C_A2 As Coeff_NuovoSistema

        Public SuperficieDiScambio As New CMisura
        Public SuperficieDiScambioP2 As New CMisura
        Public Spessore As New CMisura
        Public Lunghezza As New CMisura
        Public Larghezza As New CMisura
        Public ProfonditaCanale As New CMisura
        Public PassoCanali As New CMisura
        Public AltezzaZonaScambio As New CMisura
        Public AmpiezzaZonaScambio As New CMisura
        Public QuotaSerraggio As New CMisura
        Public QuotaSerraggio_Fixed As New CMisura
        Public DiametroInternoCollettore As New CMisura
        Public VelocitaLiquidiMin As New CMisura
        Public VelocitaLiquidiMax As New CMisura
        Public VelocitaGasMin As New CMisura
        Public VelocitaGasMax As New CMisura

        Private ReadOnly m_Abilitata As New Dictionary(Of Tipi.pTipoPiastre, Boolean)
        Private ReadOnly m_Fattori As New Dictionary(Of String, Double)
        Private ReadOnly m_Connessioni As New Dictionary(Of String, CConnessione)

        Public Property Abilitata(ByVal Modo As Tipi.pTipoPiastre) As Boolean
            Get
                Return m_Abilitata.ContainsKey(Modo) AndAlso m_Abilitata(Modo)
            End Get
            Set(ByVal value As Boolean)
                m_Abilitata(Modo) = value
            End Set
        End Property

        Public Property Fattore_Scambio_Regime_Turbolento(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As Double
            Get
                Return Fattore("ST", Modo, Circ)
            End Get
            Set(ByVal value As Double)
                m_Fattori(Chiave("ST", Modo, Circ)) = value
            End Set
        End Property

        Public Property Fattore_Scambio_Regime_Laminare(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As Double
            Get
                Return Fattore("SL", Modo, Circ)
            End Get
            Set(ByVal value As Double)
                m_Fattori(Chiave("SL", Modo, Circ)) = value
            End Set
        End Property

        Public Property Fattore_Attrito_Regime_Turbolento(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As Double
            Get
                Return Fattore("AT", Modo, Circ)
            End Get
            Set(ByVal value As Double)
                m_Fattori(Chiave("AT", Modo, Circ)) = value
            End Set
        End Property

        Public Property Fattore_Attrito_Regime_Laminare(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As Double
            Get
                Return Fattore("AL", Modo, Circ)
            End Get
            Set(ByVal value As Double)
                m_Fattori(Chiave("AL", Modo, Circ)) = value
            End Set
        End Property

        Public Property Connessione_Ingresso(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As CConnessione
            Get
                Return Connessione("In", Modo, Circ)
            End Get
            Set(ByVal value As CConnessione)
                m_Connessioni(Chiave("In", Modo, Circ)) = value
            End Set
        End Property

        Public Property Connessione_Uscita(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As CConnessione
            Get
                Return Connessione("Out", Modo, Circ)
            End Get
            Set(ByVal value As CConnessione)
                m_Connessioni(Chiave("Out", Modo, Circ)) = value
            End Set
        End Property

        ''' <summary>
        ''' The inlet connection's GUID (bGUID) or description; "" when there is none.
        ''' </summary>
        Public Function GetDescConnessioneIn(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito, ByVal bGUID As Boolean) As String
            Return Descrivi(Connessione_Ingresso(Modo, Circ), bGUID)
        End Function

        ''' <summary>
        ''' The outlet connection's GUID (bGUID) or description; "" when there is none.
        ''' </summary>
        Public Function GetDescConnessioneOut(ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito, ByVal bGUID As Boolean) As String
            Return Descrivi(Connessione_Uscita(Modo, Circ), bGUID)
        End Function

        Private Shared Function Descrivi(ByVal conn As CConnessione, ByVal bGUID As Boolean) As String
            If conn Is Nothing Then Return ""
            Return If(bGUID, conn.GUID, conn.Descrizione)
        End Function

        Private Shared Function Chiave(ByVal nome As String, ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As String
            Return nome & CInt(Modo) & "_" & CInt(Circ)
        End Function

        Private Function Fattore(ByVal nome As String, ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As Double
            Dim valore As Double
            m_Fattori.TryGetValue(Chiave(nome, Modo, Circ), valore)
            Return valore
        End Function

        Private Function Connessione(ByVal nome As String, ByVal Modo As Tipi.pTipoPiastre, ByVal Circ As Tipi.iCircuito) As CConnessione
            Dim valore As CConnessione = Nothing
            m_Connessioni.TryGetValue(Chiave(nome, Modo, Circ), valore)
            Return valore
        End Function

    End Class

End Namespace
