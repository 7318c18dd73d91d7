' Stand-in for the translation table of one language, a class of the outside Common assembly,
' written from its callers (CDriverLingue fills it, CTabelleLinguaProgramma reads it).
Namespace Global.Common

    Public Class CTabellaLingua

        Public ReadOnly IdLingua As Integer
        Public ReadOnly Nome As String
        Public ReadOnly NomeInternazionale As String
        Public ReadOnly Icona As String
        Public ReadOnly Codice As String
        Public ReadOnly Traduzioni As New Dictionary(Of Integer, String)

        Public Sub New(ByVal idLingua As Integer, ByVal nome As String, ByVal nomeInternazionale As String, ByVal icona As String, ByVal codice As String)
            Me.IdLingua = idLingua
            Me.Nome = nome
            Me.NomeInternazionale = nomeInternazionale
            Me.Icona = icona
            Me.Codice = codice
        End Sub

        Public Sub AggTraduzione(ByVal idTraduzione As Integer, ByVal testo As String)
            Traduzioni(idTraduzione) = testo
        End Sub

    End Class

End Namespace
