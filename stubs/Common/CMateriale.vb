' Stand-in for the material class of the outside Common assembly, written from its callers: the
' record of Tbl_Materiali, its specialisations and the coefficients of its conductivity.
Namespace Global.Common

    Public Class CMateriale

        Public Property GUID As String
        Public Property IdMateriale As Integer
        Public Property IDDescrizione As Integer
        Public Property Codice As String
        Public Property Costo As Double
        Public Property ConducibilitaTermica As New CMisura
        Public Property Densita As New CMisura
        Public Property Coeff_A As Double
        Public Property Coeff_B As Double
        Public Property Coeff_C As Double

        Private m_Descrizione As New Dictionary(Of Integer, String)
        Private m_Specializza(Tipi.TipologiaMateriale.ScambiatoreRotido) As Boolean

        ''' <summary>
        ''' The description in a language; -1, the default, is the material's own description.
        ''' </summary>
        Public Property Descrizione(Optional ByVal lingua As Integer = -1) As String
            Get
                Dim testo As String = ""
                m_Descrizione.TryGetValue(lingua, testo)
                Return testo
            End Get
            Set(value As String)
                m_Descrizione(lingua) = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the material serves the specialisation (a TipologiaMateriale value).
        ''' </summary>
        Public Property Specializza(ByVal tipo As Integer) As Boolean
            Get
                Return m_Specializza(tipo)
            End Get
            Set(value As Boolean)
                m_Specializza(tipo) = value
            End Set
        End Property

    End Class

End Namespace
