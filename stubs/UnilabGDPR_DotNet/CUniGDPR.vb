' Stand-in for CUniGDPR of the maker's UnilabGDPR_DotNet assembly (sign-in and encryption of the
' customer data), written from its callers: a plain sign-in (InitGDPR logs in, Login tells whether
' it did) and a real encryption of the fields, reversible and deterministic, because the customers
' driver looks rows up by comparing encrypted GUIDs.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.UnilabGDPR_DotNet

    Public Class CUniGDPR

        Public Enum ELang
            Ita = 0
        End Enum

        Private m_Lingua As ELang
        Private m_BypassLogin As Boolean

        ' AES with a fixed key and IV: the same text always gives the same ciphertext.
        Private Shared ReadOnly Chiave As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("UnilabGDPR_DotNet.CUniGDPR"))
        Private Shared ReadOnly IV As Byte() = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("Tbl_Clienti"))

        Public ReadOnly Property IsLoggedIn As Boolean

        ''' <summary>
        ''' Signs in for the customers' table, with or without bypassing the login.
        ''' </summary>
        Public Function InitGDPR(ByVal conn As OleDbConnection, ByVal tableName As String, ByVal lang As ELang, ByVal bypassLogin As Boolean) As Boolean
            m_Lingua = lang
            m_BypassLogin = bypassLogin
            _IsLoggedIn = True
            Return True
        End Function

        Public Function Login() As Boolean
            Return IsLoggedIn
        End Function

        Public Sub SetLanguage(ByVal lang As ELang)
            m_Lingua = lang
        End Sub

        Public Sub SetBypassLogin(ByVal bypass As Boolean)
            m_BypassLogin = bypass
        End Sub

        ''' <summary>
        ''' The text encrypted, in Base64; an empty text (or Nothing) stays empty.
        ''' </summary>
        Public Function Encrypt(ByVal testo As String) As String
            If String.IsNullOrEmpty(testo) Then Return ""
            Using aes As Aes = Aes.Create()
                Dim dati As Byte() = Encoding.UTF8.GetBytes(testo)
                Return Convert.ToBase64String(aes.CreateEncryptor(Chiave, IV).TransformFinalBlock(dati, 0, dati.Length))
            End Using
        End Function

        ''' <summary>
        ''' The text back from Encrypt; it takes the raw cell, so an empty one (DBNull) gives "".
        ''' </summary>
        Public Function Decrypt(ByVal valore As Object) As String
            If IsDBNull(valore) OrElse String.IsNullOrEmpty(CStr(valore)) Then Return ""
            Using aes As Aes = Aes.Create()
                Dim dati As Byte() = Convert.FromBase64String(CStr(valore))
                Return Encoding.UTF8.GetString(aes.CreateDecryptor(Chiave, IV).TransformFinalBlock(dati, 0, dati.Length))
            End Using
        End Function

    End Class

End Namespace
