' Stand-in for the tube calculation file class of the outside Common assembly, written from its
' caller (the tubes driver, which reads and writes it as <CartellaProgramma>\Tubes\<Filename>): two
' calculation indexes and two rows of 20 parameters.
Namespace Global.Common

    Public Class CTuboFile

        Public Filename As String
        Public Percorso As String
        Public IdApplicazione As Integer
        Public IdModalita As Integer
        Public IndiceCalcolo(1) As Integer
        Public Parametro(1, 19) As Double

    End Class

End Namespace
