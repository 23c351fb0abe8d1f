Imports System.IO
Imports System.Web
Imports Xunit

Public Class HelpersNinjaToolsTests
    <Fact>
    Public Sub EncryptsOutsideARequest()
        ' Clearing the context checks that string and buffer encryption also work without a
        ' request.
        HttpContext.Current = Nothing
        Dim encrypted As String = HelpersNinjaTools.EncryptString("secret text", "salt")
        Assert.NotEqual("secret text", encrypted)
        Assert.Equal("secret text", HelpersNinjaTools.DecryptString(encrypted, "salt"))

        Dim plain As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim buff As Byte() = HelpersNinjaTools.EncryptBuffer(plain, "salt", NinjaTools.BufferCryptType.Standard)
        ' A 16-byte input comes back as 17 bytes. Only the first 16 are passed to DecryptBuffer,
        ' and only the first 16 bytes of its output are compared.
        Assert.Equal(17, buff.Length)
        Assert.Equal(plain, HelpersNinjaTools.DecryptBuffer(buff.Take(16).ToArray(), "salt", NinjaTools.BufferCryptType.Standard).Take(16))
    End Sub

    <Fact>
    Public Sub GeneratesKeyBufferInARequest()
        ' GenerateKeyBuffer is called inside a request built by WebRequest.Begin.
        WebRequest.Begin()
        Dim template As String = Path.GetTempFileName()
        File.WriteAllText(template, "id=%ID%;user=%USER%;again=%ID%")
        Dim err As String = Nothing
        Dim written As Integer
        ' %ID% appears twice in the template and %USER% once, so the expected count is 2 + 1 = 3
        ' replacements.
        Dim buff As Byte() = HelpersNinjaTools.GenerateKeyBuffer(err, written, template, "ID=42" & vbCrLf & "USER=anna")
        Assert.Null(err)
        Assert.Equal(3, written)
        Assert.Equal("id=42;user=anna;again=42", System.Text.Encoding.UTF8.GetString(buff))

        ' A missing template makes the call return Nothing and set err instead of throwing.
        Assert.Null(HelpersNinjaTools.GenerateKeyBuffer(err, written, template & ".missing", "ID=42"))
        Assert.NotNull(err)
        ' Clearing the context keeps later tests from inheriting this request.
        HttpContext.Current = Nothing
    End Sub
End Class
