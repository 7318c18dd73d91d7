' Stand-in for the measure-handling class of the outside Common assembly, written from its callers.
Namespace Global.Common

    Public Class CGestioneMisure

        ''' <summary>
        ''' The number at the start of a text written with "." as decimal separator, whatever the
        ''' culture, as the fluid files hold them ("253.15", "-0.1234E+02", " 12 ").
        ''' </summary>
        Public Function ValS(ByVal Testo As String) As Double
            Return Val(Testo)
        End Function

    End Class

End Namespace
