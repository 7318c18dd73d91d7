' Stand-in for the measure type of the outside Common assembly, written from its callers: the domain
' classes hold their lengths as measures, read and written through ValD(unit) in the unit given.
Namespace Global.Common

    Public Class CMisura

        ' The value in the unit's SI base (metres for a length).
        Private m_ValoreSI As Double

        ' How many SI base units one of the unit is; a unit the callers use is added here.
        Private Shared ReadOnly FattoriSI As New Dictionary(Of String, Double) From {{"mm", 0.001}}

        ''' <summary>
        ''' The value in the given unit; an unknown unit throws.
        ''' </summary>
        Public Property ValD(ByVal unita As String) As Double
            Get
                Return m_ValoreSI / FattoriSI(unita)
            End Get
            Set(ByVal value As Double)
                m_ValoreSI = value * FattoriSI(unita)
            End Set
        End Property

    End Class

End Namespace
