' Stand-in for the fluids driver interface of the outside Common assembly, written from the
' Implements clauses of CDriverFluidi and of its nested fluid classes.
Namespace Global.Common

    Public Interface IDriverFluidi

        Sub SetAppPath(ByVal Path As String)
        Sub DecomprimiFile()
        Sub EliminaFile()
        Function Get_TempMax_PROP8(ByVal Filename As String) As Double
        Function Get_PressMax_PROP8(ByVal Filename As String) As Double
        Function TabellaFluidi(ByVal SoloCustom As Boolean) As DataTable
        Function GetIdFluido(ByVal Tipo_Fluido As Tipi.TipoFluidoConst, ByVal Filename As String) As Long
        Function GetIdLingua(ByVal Tipo_Fluido As Tipi.TipoFluidoConst, ByVal IndiceFluido As Integer) As Long
        Sub SalvaLivelloAttivazioneFLuido(ByVal vTipoFluido As Tipi.TipoFluidoConst, ByVal idFluido As Integer, ByVal LivelloAttivazione As Integer)
        Function GetLivelloAttivazioneFluido(ByVal vTipoFluido As Tipi.TipoFluidoConst, ByVal idFluido As Integer) As Integer
        Function EsisteFluido(ByVal Filename As String) As Boolean

        ''' <summary>
        ''' A user fluid (pure, gas mixture, liquid mixture, refrigerant): the members that all four
        ''' classes have with the same signature.
        ''' </summary>
        Interface IFluido
            Property ListaFluidi(ByVal id As Integer) As String
            ReadOnly Property NFluidi() As Integer
            Property NomeFile() As String
            Property IdFluido() As Integer
            Property IdDescrizione() As Integer
            Property FluidoFast() As Boolean
            Property Descrizione() As String
            Function Carica() As Boolean
            Function Salva() As Boolean
            Function Elimina() As Boolean
        End Interface

    End Interface

End Namespace
