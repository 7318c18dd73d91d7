' Stand-in for the measure type of the outside Common assembly (its name does not appear in src/:
' the drivers reach it through members such as CGeometria.DiametroTubo), written from its callers:
' a value read and written in a named unit through ValD. A value reads back as written in the unit
' it was written in; another unit is converted through the unit's SI base.
Namespace Global.Common

    Public Class CMisura

        Private m_Valore As Double
        Private m_Unita As String = "mm"

        ' How many SI base units one of the unit is; a unit the callers use is added here.
        Private Shared ReadOnly FattoriSI As New Dictionary(Of String, Double) From {{"mm", 0.001}}

        ''' <summary>
        ''' The value in the given unit; an unknown unit throws.
        ''' </summary>
        Public Property ValD(ByVal unita As String) As Double
            Get
                If unita = m_Unita Then Return m_Valore
                Return m_Valore * FattoriSI(m_Unita) / FattoriSI(unita)
            End Get
            Set(ByVal value As Double)
                m_Valore = value
                m_Unita = unita
            End Set
        End Property

    End Class

End Namespace
