' Stand-in for the electric tube bundle class of the outside Common assembly, written from its callers.
Namespace Global.Common

    Public Class CFascioTubieroElettrico

        Public Enum EDisposizione
            NonImpostata = 0
            Triangolare30 = 1
            Quadrata45 = 2
            Quadrata90 = 3
            Triangolare60 = 4
        End Enum

        Public Enum ETipoSetto
            NonImpostato = 0
            Circolare = 1
            Rettangolare = 2
            Triangolare = 3
        End Enum

    End Class

End Namespace
