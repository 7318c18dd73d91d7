' Stand-in for the liquid of the outside Common assembly, written from its callers (the Shark
' readers of CDriverFluidi): a pure liquid's tabulated points and polynomials, or a mixture of
' liquids.
Namespace Global.Common

    Public Class CLiquido

        Public Structure Componente
            Public m_Fluido As CLiquido
            Public m_Perc As Double
        End Structure

        Public Structure PuntoTF
            Public Temperatura As Double
            Public Densita As Double
            Public CaloreSpecifico As Double
            Public Viscosita As Double
            Public CondTermica As Double
        End Structure

        Public Structure Polinomi
            Public Tmin As Double
            Public Tmax As Double
            Public Dn() As Double
            Public Cs() As Double
            Public Vs() As Double
            Public Ct() As Double
        End Structure

        Public m_IdLiquido As Integer
        Public m_nComponenti As Integer
        Public m_Miscela() As Componente
        Public m_Loaded As Boolean
        Public m_Polinomiale As Boolean
        Public m_Pm As Double
        ' Points 1 to 10 are used.
        Public m_dbPropTF(10) As PuntoTF
        Public m_dbPropTF_Poli As Polinomi

        Public Sub New()
            ReDim m_dbPropTF_Poli.Dn(4)
            ReDim m_dbPropTF_Poli.Cs(4)
            ReDim m_dbPropTF_Poli.Vs(4)
            ReDim m_dbPropTF_Poli.Ct(4)
        End Sub

    End Class

End Namespace
