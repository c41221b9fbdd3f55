Imports System.Security
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Password-based symmetric encryption for the settings file. The cipher is the one AlgorithmName
''' names ("RIJNDAEL"); its key and IV are derived from the password and gSalt.
''' </summary>
Public Class clsSymmetricEncr

    Public Shared AlgorithmName As String = "RIJNDAEL"
    Public Shared gSalt As String

    ''' <summary>
    ''' Encrypts the stream's whole buffer, GetBuffer() and not only its Length, so a buffer that
    ''' was protected in place comes back whole. sPassword, when given, is used instead of sKey;
    ''' iKeySize 0 takes the cipher's largest key.
    ''' </summary>
    Public Shared Function EncryptString2(ByVal memStream As MemoryStream, ByVal sPassword As String, ByVal sKey As SecureString, ByVal iKeySize As Integer) As Byte()
        Using oAlg As SymmetricAlgorithm = createAlgorithm(sPassword, sKey, gSalt, iKeySize)
            Dim bData() As Byte = memStream.GetBuffer()
            Return oAlg.CreateEncryptor().TransformFinalBlock(bData, 0, bData.Length)
        End Using
    End Function

    ''' <summary>
    ''' Returns a stream over exactly the decrypted bytes, whose buffer may be read with GetBuffer.
    ''' sSalt, when given, is used instead of gSalt.
    ''' </summary>
    Public Shared Function DecyrptString2(ByVal bData() As Byte, ByVal sPassword As String, ByVal sKey As SecureString, ByVal sSalt As String, ByVal iKeySize As Integer) As MemoryStream
        Using oAlg As SymmetricAlgorithm = createAlgorithm(sPassword, sKey, If(sSalt, gSalt), iKeySize)
            Dim bPlain() As Byte = oAlg.CreateDecryptor().TransformFinalBlock(bData, 0, bData.Length)
            Return New MemoryStream(bPlain, 0, bPlain.Length, True, True)
        End Using
    End Function

    Private Shared Function createAlgorithm(ByVal sPassword As String, ByVal sKey As SecureString, ByVal sSalt As String, ByVal iKeySize As Integer) As SymmetricAlgorithm
        If sPassword Is Nothing Then
            Dim ptr As IntPtr = Marshal.SecureStringToBSTR(sKey)
            Try
                sPassword = Marshal.PtrToStringBSTR(ptr)
            Finally
                Marshal.ZeroFreeBSTR(ptr)
            End Try
        End If

        Dim oAlg As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        If iKeySize = 0 Then iKeySize = oAlg.LegalKeySizes(0).MaxSize
        Using oDerive As New Rfc2898DeriveBytes(sPassword, Encoding.UTF8.GetBytes(sSalt), 1000)
            oAlg.Key = oDerive.GetBytes(iKeySize \ 8)
            oAlg.IV = oDerive.GetBytes(oAlg.BlockSize \ 8)
        End Using
        Return oAlg
    End Function

End Class
