' Stand-in for the runtime fluid of the outside Common assembly, written from its callers
' (CDriverFluidi.InizializzaFluidoSecondario, InizializzaRefrigerante and the Shark readers): what
' the driver fills from the database and the fluid files.
Namespace Global.Common

    Public Class CFluido

        Public Enum eRefrigerant
            Pure = 0
            Mix = 1
        End Enum

        ''' <summary>
        ''' A band of the fast properties: its lower bound and the coefficient set (IPar1) it uses.
        ''' </summary>
        Public Structure Fascia
            Public value As Double
            Public index As Integer
        End Structure

        Public Lato As Integer
        Public INDFL As Integer
        Public IdFluido As Integer
        Public IdDescrizione As Integer
        Public OrderID As Integer
        Public IdCategoria As Integer
        Public TipoFluido As Tipi.TipoFluidoConst
        Public TipoDati As Tipi.TipoStruttura
        Public TipoRefrigetante As eRefrigerant
        Public Elaborated As Boolean
        Public PressioneRichiesta As Boolean
        Public Concentrazione As Double
        Public ConcentrazioneMinima As Double
        Public ConcentrazioneMassima As Double
        Public Temp_Max_K As Double
        Public Press_Max_kPa As Double
        Public FluidName As String
        Public FluidName_Completed As String
        Public GUID As String

        ' Shark compatibility: the fast-property coefficients PtPh(coefficient 1-12, property
        ' 2-21, coefficient set 1-4) and the temperature and pressure bands.
        Public m_HasPolinomialeIng As Boolean
        Public UseFastProp As Boolean
        Public PtPh(12, 21, 4) As Double
        Public m_NTemp2 As Integer
        Public m_NPress2 As Integer
        Public m_QTemp2() As Fascia
        Public m_QPress2() As Fascia
        Public LiquidoMischela As CLiquido

        Public Sub New(ByVal NonUsare_DammiIndice As Boolean)
        End Sub

        ''' <summary>
        ''' The property engine is not here: the fluid is only marked as initialised.
        ''' </summary>
        Public Sub InizializzaFluido(ByVal bForzaInizializzazione As Boolean, ByVal bCaricaDati As Boolean)
            Elaborated = True
        End Sub

    End Class

End Namespace
