' Stand-in for the pipe connection (nozzle) class of the outside Common assembly, written from its
' callers (CDriverConnessioni, and the exchanger drivers that load their nozzles through it).
Namespace Global.Common

    Public Class CConnessione

        Public Descrizione As String
        Public GUID As String
        Public IDConnessione As Integer
        Public OrderID As Integer
        Public PressioneID As Integer
        ' The connection type (Tbl_Connections_Type.Conn_Type_GUID).
        Public Guid_Type As String
        Public DiametroEsterno As New CMisura
        Public DiametroInterno As New CMisura
        ' The application flags by column name (EHE, PHE, SHELL, TT, TTnew, COAX), each -1/True or
        ' 0/False; IDriverConnessioni.GetCollectionApps gives the full set.
        Public iApp As New Microsoft.VisualBasic.Collection

    End Class

End Namespace
