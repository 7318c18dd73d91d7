' Stand-in for the outside XmlDriver_Soap assembly: saves an object graph to an XML (SOAP) file and
' loads it back, with the SoapFormatter.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports Common

Namespace Global.XmlDriver_Soap

    Public Class CDriver

        Public Function SalvaFileXML(ByVal Oggetto As Object, ByVal NomeFile As String, ByRef tErr As CErrorObj) As Boolean
            Try
                Using fs As New FileStream(NomeFile, FileMode.Create)
                    Dim formatter As New SoapFormatter
                    formatter.Serialize(fs, Oggetto)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the root object of the file, or Nothing when it is missing or unreadable.
        ''' </summary>
        Public Function CaricaFileXML(ByVal NomeFile As String, ByRef tErr As CErrorObj, Optional ByVal bCompatibileVB6 As Boolean = False) As Object
            If Not File.Exists(NomeFile) Then Return Nothing
            Try
                Using fs As New FileStream(NomeFile, FileMode.Open, FileAccess.Read)
                    Dim formatter As New SoapFormatter
                    Return formatter.Deserialize(fs)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
