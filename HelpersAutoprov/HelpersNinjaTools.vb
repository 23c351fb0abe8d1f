' Wraps the NinjaTools component for encrypting and decrypting strings and byte buffers, and for
' building a key buffer from a template. Each method gets a NinjaComTools instance the same way.
' During a web request it reuses the one held in application state under
' "Application_NinjaToolsHelper"; otherwise it builds a new one. No other state is kept between
' calls.
Imports System.Web

Public Class HelpersNinjaTools
    Public Shared Function EncryptString(ByVal PlainStr As String, ByVal SaltKey As String) As String
        Dim objNinjaTools As NinjaTools.NinjaComTools
        If HttpContext.Current Is Nothing Then
            objNinjaTools = New NinjaTools.NinjaComTools
        Else
            ' The application entry must be filled beforehand; an empty entry casts to Nothing.
            objNinjaTools = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
        End If
        Return objNinjaTools.EncryptString(PlainStr, SaltKey)
    End Function

    Public Shared Function DecryptString(ByVal EncryptedStr As String, ByVal SaltKey As String) As String
        Dim objNinjaTools As NinjaTools.NinjaComTools
        If HttpContext.Current Is Nothing Then
            objNinjaTools = New NinjaTools.NinjaComTools
        Else
            objNinjaTools = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
        End If
        Return objNinjaTools.DecryptString(EncryptedStr, SaltKey)
    End Function

    Public Shared Function GenerateKeyBuffer(ByRef err As String, ByRef paramsWritten As Integer, ByVal TemplateFileName As String, ByVal AllParams As String, Optional salt As String = "") As Byte()
        Dim objNinjaTools As NinjaTools.NinjaComTools
        Dim outBuff As Byte()
        ' This method has no fallback to a new instance, so it needs a current HttpContext, and
        ' this line runs outside the Try.
        objNinjaTools = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
        Try
            ' The component returns the buffer as Base64. A malformed string, like any component
            ' error, ends up in the Catch.
            outBuff = Convert.FromBase64String(objNinjaTools.CreateBufferBase64(TemplateFileName, AllParams, paramsWritten, salt))
        Catch ex As Exception
            ' On failure the caller gets Nothing and reads the reason from err, which is left
            ' untouched on success.
            err = ex.Message
            outBuff = Nothing
        End Try

        Return outBuff
    End Function

    Public Shared Function EncryptBuffer(ByVal inBuff As Byte(), ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim objNinjaTools As NinjaTools.NinjaComTools
        Dim outBuff As Byte()
        If HttpContext.Current Is Nothing Then
            objNinjaTools = New NinjaTools.NinjaComTools
        Else
            objNinjaTools = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
        End If
        ' ReDim takes an upper bound, so a 16-byte input gives a 17-byte output array for the
        ' component to fill.
        ReDim outBuff(inBuff.Length)
        objNinjaTools.EncryptBuffer(inBuff, outBuff, salt, cryptType)
        Return outBuff
    End Function


    Public Shared Function DecryptBuffer(ByVal inBuff As Byte(), ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim objNinjaTools As NinjaTools.NinjaComTools
        Dim outBuff As Byte()
        If HttpContext.Current Is Nothing Then
            objNinjaTools = New NinjaTools.NinjaComTools
        Else
            objNinjaTools = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
        End If
        ' Sized as in EncryptBuffer, one element longer than the input.
        ReDim outBuff(inBuff.Length)
        objNinjaTools.DecryptBuffer(inBuff, outBuff, salt, cryptType)
        Return outBuff
    End Function

End Class
