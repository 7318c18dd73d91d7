' Stand-in for the measure type of the outside Common assembly (a quantity read and written in a
' unit), written from its callers: ValD(unit) gives or sets the value in that unit.
Namespace Global.Common

    Public Class CMisura

        ' The value in the SI unit of its quantity.
        Private m_Valore As Double

        Public Property ValD(ByVal unita As String) As Double
            Get
                Return m_Valore / Fattore(unita)
            End Get
            Set(value As Double)
                m_Valore = value * Fattore(unita)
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
