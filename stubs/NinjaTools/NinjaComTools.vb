' Stand-in for the NinjaTools COM encryption component, which can't be had here. Only the members
' that HelpersNinjaTools calls. The cipher XORs the data with a SHA-256 keystream of the salt, so
' it keeps the length and running it twice with the same salt gives the data back.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Enum BufferCryptType
    Standard = 0
End Enum

Public Class NinjaComTools
    Public Function EncryptString(ByVal plain As String, ByVal salt As String) As String
        Return Convert.ToBase64String(Crypt(Encoding.UTF8.GetBytes(plain), salt))
    End Function

    Public Function DecryptString(ByVal encrypted As String, ByVal salt As String) As String
        Return Encoding.UTF8.GetString(Crypt(Convert.FromBase64String(encrypted), salt))
    End Function

    ''' <summary>
    ''' Reads the template, replaces each %name% by its value from allParams (name=value lines),
    ''' encrypts the result when a salt is given and returns it as Base64.
    ''' </summary>
    Public Function CreateBufferBase64(ByVal templateFileName As String, ByVal allParams As String, ByRef paramsWritten As Integer, ByVal salt As String) As String
        Dim text As String = File.ReadAllText(templateFileName)
        paramsWritten = 0
        For Each line As String In allParams.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim pos As Integer = line.IndexOf("="c)
            If pos < 1 Then Continue For
            Dim token As String = "%" & line.Substring(0, pos) & "%"
            Dim found As Integer = text.Split({token}, StringSplitOptions.None).Length - 1
            If found = 0 Then Continue For
            paramsWritten += found
            text = text.Replace(token, line.Substring(pos + 1))
        Next
        Dim buff As Byte() = Encoding.UTF8.GetBytes(text)
        If Not String.IsNullOrEmpty(salt) Then buff = Crypt(buff, salt)
        Return Convert.ToBase64String(buff)
    End Function

    Public Sub EncryptBuffer(ByVal inBuff As Byte(), ByVal outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
        Crypt(inBuff, salt).CopyTo(outBuff, 0)
    End Sub

    Public Sub DecryptBuffer(ByVal inBuff As Byte(), ByVal outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
        Crypt(inBuff, salt).CopyTo(outBuff, 0)
    End Sub

    Private Shared Function Crypt(ByVal data As Byte(), ByVal salt As String) As Byte()
        Dim result(data.Length - 1) As Byte
        Dim block As Byte() = Nothing
        Using sha As SHA256 = SHA256.Create()
            For i As Integer = 0 To data.Length - 1
                If i Mod 32 = 0 Then block = sha.ComputeHash(Encoding.UTF8.GetBytes(salt & ":" & (i \ 32)))
                result(i) = data(i) Xor block(i Mod 32)
            Next
        End Using
        Return result
    End Function
End Class
