' Stand-in for System.Security.Cryptography.ProtectedMemory, which throws
' PlatformNotSupportedException under Mono. It is declared in Namespace xCELLcolor so that
' Module1's unqualified ProtectedMemory finds it first. Where the framework's own works, it hands
' on to it; otherwise it encrypts the buffer in place with a key of the current user.
Imports System.Security.Cryptography
Imports System.Text

Namespace xCELLcolor

    Public NotInheritable Class ProtectedMemory

        Public Shared Sub Protect(ByVal userData() As Byte, ByVal scope As MemoryProtectionScope)
            Try
                System.Security.Cryptography.ProtectedMemory.Protect(userData, scope)
            Catch ex As PlatformNotSupportedException
                Transform(userData, True)
            End Try
        End Sub

        Public Shared Sub Unprotect(ByVal encryptedData() As Byte, ByVal scope As MemoryProtectionScope)
            Try
                System.Security.Cryptography.ProtectedMemory.Unprotect(encryptedData, scope)
            Catch ex As PlatformNotSupportedException
                Transform(encryptedData, False)
            End Try
        End Sub

        Private Shared Sub Transform(ByVal data() As Byte, ByVal encrypt As Boolean)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            If data.Length Mod 16 <> 0 Then Throw New CryptographicException("The data length must be a multiple of 16 bytes.")

            Using aes As Aes = Aes.Create()
                Using sha As SHA256 = SHA256.Create()
                    aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.UserDomainName & "\" & Environment.UserName))
                End Using
                aes.IV = New Byte(15) {}
                aes.Padding = PaddingMode.None
                Using transformer As ICryptoTransform = If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
                    Buffer.BlockCopy(transformer.TransformFinalBlock(data, 0, data.Length), 0, data, 0, data.Length)
                End Using
            End Using
        End Sub

    End Class

End Namespace
