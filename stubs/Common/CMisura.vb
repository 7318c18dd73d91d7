' Stand-in for the measure type of the outside Common assembly (its name does not appear in src/:
' the drivers reach it through members such as CGeometria.DiametroTubo), written from its callers:
' a value read and written in a named unit through ValD. A value reads back as written in the unit
' it was written in; another unit is converted through the SI unit of its quantity.
Namespace Global.Common

    Public Class CMisura

        Private m_Valore As Double
        Private m_Unita As String = "m"

        ''' <summary>
        ''' The value in the given unit; a unit the drivers do not use throws.
        ''' </summary>
        Public Property ValD(ByVal unita As String) As Double
            Get
                If unita = m_Unita Then Return m_Valore
                Return m_Valore * Fattore(m_Unita) / Fattore(unita)
            End Get
            Set(ByVal value As Double)
                m_Valore = value
                m_Unita = unita
            End Set
        End Property

        ''' <summary>
        ''' How many SI units one of this unit is worth, for the units the drivers use.
        ''' </summary>
        Private Shared Function Fattore(ByVal unita As String) As Double
            Select Case unita
                Case "m", "m²", "m/s", "W/(m K)", "kg/m³"
                    Return 1
                Case "mm"
                    Return 0.001
                Case "mm²"
                    Return 0.000001
                Case Else
                    Throw New ArgumentException("Unità di misura non gestita: " & unita, "unita")
            End Select
        End Function

    End Class

End Namespace
