' Stand-in for one language's translation table of the outside Common assembly, written from its
' callers: CDriverLingue fills it (the customer database first, the standard one after it) and
' CTabelleLinguaProgramma reads it.
Namespace Global.Common

    Public Class CTabellaLingua

        Public IdLingua As Integer
        Public Nome As String
        Public NomeInternazionale As String
        Public Icona As String
        Public Codice As String
        Public Traduzioni As New Dictionary(Of Integer, String)

        Public Sub New(ByVal IdLingua As Integer, ByVal Nome As String, ByVal NomeInternazionale As String, ByVal Icona As String, ByVal Codice As String)
            Me.IdLingua = IdLingua
            Me.Nome = Nome
            Me.NomeInternazionale = NomeInternazionale
            Me.Icona = Icona
            Me.Codice = Codice
        End Sub

        ''' <summary>
        ''' The first text given for an id stays: a customer translation overrides the standard one.
        ''' </summary>
        Public Sub AggTraduzione(ByVal IdTraduzione As Integer, ByVal Traduzione As String)
            If Not Traduzioni.ContainsKey(IdTraduzione) Then Traduzioni.Add(IdTraduzione, Traduzione)
        End Sub

    End Class

End Namespace
