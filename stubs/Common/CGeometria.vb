' Stand-in for the coil geometry class of the outside Common assembly, written from its callers
' (CDriverBatterieElettriche, CDriverBatterie): the members they read and write; the constructor
' creates the measures.
Namespace Global.Common

    Public Class CGeometria

        ''' <summary>
        ''' Tube layout, stored as the text S, Q or SS.
        ''' </summary>
        Public Enum SQ
            S
            Q
            SS
        End Enum

        ''' <summary>
        ''' Fin corrugation, stored as its number in TipoCorrugazioneAletta.
        ''' </summary>
        Public Enum eFinCorrugationType
            None = 0
        End Enum

        ''' <summary>
        ''' Tube corrugation, stored as its number in TipoCorrugazioneTubo.
        ''' </summary>
        Public Enum eTubeCorrugationType
            None = 0
        End Enum

        Public GUID As String
        Public Descrizione As String
        Public Sigla As String
        Public PSQ As SQ
        Public AICS As Integer
        Public ItipoB As Integer

        Public DiametroTubo As New CMisura
        Public PassoRanghi As New CMisura
        Public PassoTubi As New CMisura
        Public SpessoreAletta As New CMisura
        Public SpessoreTubo As New CMisura
        Public AltezzaAletta As New CMisura

        Public FattAttrAria As Double
        Public FatCorAl As Double
        Public FatRidAumSup As Double

        Public SlopeFatCorAl As Double
        Public FatCoeflattub As Double
        Public SlopeFatCoeflattub As Double
        Public FatCorrFatAttr As Double
        Public SlopeFatCorrFatAttr As Double
        Public RidAreaPasstubo As Double
        Public SlopeFattoreAttrAria As Double
        Public FattoreAttrAriaLatente As Double
        Public FatSens As Double
        Public FattIdrofilica As Double
        Public FatRappSupIntTubo As Double
        Public MultiFattori As Boolean
        Public SecurityFactor As Double
        Public FinCorrugationType As eFinCorrugationType
        Public TubeCorrugationType As eTubeCorrugationType
        Public Certificata As Boolean

    End Class

End Namespace
