' Stand-in for the class attribute of the outside Common assembly that describes an object
' (description, version, reviewer), written from its callers.
Namespace Global.Common

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TeltavelObjectAttribute
        Inherits Attribute

        Public ReadOnly Descrizione As String
        Public ReadOnly Versione As Integer
        Public ReadOnly Revisore As Tipi.Revisori

        Public Sub New(ByVal Descrizione As String, ByVal Versione As Integer, ByVal Revisore As Tipi.Revisori)
            Me.Descrizione = Descrizione
            Me.Versione = Versione
            Me.Revisore = Revisore
        End Sub

    End Class

End Namespace
