' Stand-in for the measure type of the outside Common assembly (its name does not appear in src/:
' the drivers reach it through members such as CGeometria.DiametroTubo), written from its callers:
' a value read and written in a named unit through ValD. A value reads back as written in the unit
' it was written in; another unit is converted through metres.
Namespace Global.Common

    Public Class CMisura

        Private m_Valore As Double
        Private m_Unita As String = "m"

        Public Property ValD(ByVal Unita As String) As Double
            Get
                If Unita = m_Unita Then Return m_Valore
                Return m_Valore * Fattore(m_Unita) / Fattore(Unita)
            End Get
            Set(ByVal value As Double)
                m_Valore = value
                m_Unita = Unita
            End Set
        End Property

        ''' <summary>
        ''' Metres in one of the unit.
        ''' </summary>
        Private Shared Function Fattore(ByVal Unita As String) As Double
            Select Case Unita
                Case "mm"
                    Return 0.001
                Case Else
                    Return 1
            End Select
        End Function

    End Class

End Namespace
