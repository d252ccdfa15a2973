Namespace Passwordstate

    Public Class Common

        Public Shared Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">body{font-family:Arial,sans-serif;margin:40px}input,select{margin:4px}</style>"
        End Function

        Public Shared Function CheckNullByte(ByVal Value As Object) As String
            Return If(IsDBNull(Value), "", Value.ToString())
        End Function

        ' One line a call in App_Data/debug.log, where an administrator can read it.
        Public Shared Sub AddDebugInfoData(ByVal Category As String, ByVal Details As String, ByVal Type As String)
            Dim Folder As String = HostingEnvironment.MapPath("~/App_Data")
            Directory.CreateDirectory(Folder)
            File.AppendAllText(Path.Combine(Folder, "debug.log"), String.Join(vbTab, Now.ToString("s"), Type, Category, Details) & vbCrLf)
        End Sub

    End Class

    Public Class Crypto

        ' The stored text is Base64 of a 16-byte IV followed by the AES-256-CBC ciphertext of the
        ' UTF-8 text; the key is Base64 in the AESKey setting.
        Public Shared Function AES_Decrypt(ByVal Text As String) As String
            Dim Data As Byte() = Convert.FromBase64String(Text)
            Using Cipher As Aes = Aes.Create()
                Cipher.Key = Convert.FromBase64String(System.Configuration.ConfigurationManager.AppSettings("AESKey"))
                Cipher.IV = Data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(Cipher.CreateDecryptor().TransformFinalBlock(Data, 16, Data.Length - 16))
            End Using
        End Function

    End Class

    Public Class Password

        ' Nothing in this project stores more than the password in a field, so the value is the
        ' password.
        Public Shared Function ExtractPasswordValue(ByVal Table As String, ByVal KeyColumn As String, ByVal KeyValue As String, ByVal Column As String, ByVal Value As String) As String
            Return Value
        End Function

    End Class

End Namespace
