Imports System.IO
Imports System.Web
Imports HelpersAutoprov

Module Example
    ''' <summary>
    ''' Printed for an unknown command, no command, or too few arguments.
    ''' </summary>
    Private Const Usage As String = "usage: Example.exe contacts FILE | encrypt TEXT SALT | decrypt TEXT SALT | keybuffer TEMPLATE PARAMSFILE SALT" &
        " | encryptbuffer IN OUT SALT | decryptbuffer IN OUT SALT | log TEXT"

    ''' <summary>
    ''' Returns 0 on success, and 1 for usage errors or a failed key buffer.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' The host's part, as Global.asax does for the site: a web request and the NinjaTools instance.
        HttpContext.Current = New HttpContext(New System.Web.Hosting.SimpleWorkerRequest("/", Directory.GetCurrentDirectory(), "example", "", Console.Out))
        ' The instance is stored under the same application key that WebRequest.Begin uses in the
        ' tests.
        HttpContext.Current.Application("Application_NinjaToolsHelper") = New NinjaTools.NinjaComTools
        Try
            ' With no arguments the empty string reaches Case Else and the usage text is printed.
            Select Case If(args.Length > 0, args(0), "")
                Case "contacts"
                    ' Inside this made-up request Mono's ReadXml fails on its config lookup; the export needs no request.
                    HttpContext.Current = Nothing
                    Dim ds As New DataSet
                    ' The input XML must yield tables named Groups and Contacts, the names passed
                    ' to the export.
                    ds.ReadXml(args(1))
                    Dim xml As Byte() = Contacts.Export.XML(ds, "Groups", "Contacts")
                    ' Writing to the raw output stream sends the bytes unchanged, bypassing
                    ' Console.Out's text encoding.
                    Console.OpenStandardOutput().Write(xml, 0, xml.Length)
                Case "encrypt"
                    Console.WriteLine(HelpersNinjaTools.EncryptString(args(1), args(2)))
                Case "decrypt"
                    Console.WriteLine(HelpersNinjaTools.DecryptString(args(1), args(2)))
                Case "keybuffer"
                    Dim err As String = Nothing
                    Dim paramsWritten As Integer
                    ' Unlike the tests, this call passes a salt (args(3)) as the fifth argument.
                    Dim buff As Byte() = HelpersNinjaTools.GenerateKeyBuffer(err, paramsWritten, args(1), File.ReadAllText(args(2)), args(3))
                    ' A Nothing buffer means err holds the reason. It is printed, and the exit
                    ' code is 1.
                    If buff Is Nothing Then Console.WriteLine("error: " & err) : Return 1
                    Console.WriteLine("paramsWritten: {0}{1}{2}", paramsWritten, Environment.NewLine, Convert.ToBase64String(buff))
                Case "encryptbuffer"
                    ' Reads the whole input file, transforms it with the given salt and writes the
                    ' result in one step.
                    File.WriteAllBytes(args(2), HelpersNinjaTools.EncryptBuffer(File.ReadAllBytes(args(1)), args(3), NinjaTools.BufferCryptType.Standard))
                Case "decryptbuffer"
                    File.WriteAllBytes(args(2), HelpersNinjaTools.DecryptBuffer(File.ReadAllBytes(args(1)), args(3), NinjaTools.BufferCryptType.Standard))
                Case "log"
                    ' The same text goes to every log method, so each log file gets one entry for
                    ' a run.
                    Log.WriteRequestLog(args(1), Text.Encoding.UTF8.GetBytes(args(1)))
                    Log.WritePollLog(args(1), "http://localhost/poll", args(1))
                    Log.WriteYodaLog("http://localhost/yoda", args(1), args(1), args(1), args(1), args(1), "127.0.0.1", AutoprovConsts.ErrorTypes.InvalidLicenseKey)
                    Log.LogLicenseValidation(args(1), args(1), args(1), ObnorelPublic.Enums.RegUnregReason.InvalidLicenseKey)
                    Log.LogSoftwarePatchVersion(args(1))
                    Log.LogSoftwareSign(args(1))
                    Log.WriteLog(New Exception(args(1)))
                    Log.WriteLog("Example", args(1))
                Case Else
                    Console.WriteLine(Usage)
                    Return 1
            End Select
        Catch ex As IndexOutOfRangeException
            ' Indexing past the end of args, meaning too few arguments for the command, lands
            ' here. Other exceptions are not caught.
            Console.WriteLine(Usage)
            Return 1
        End Try
        Return 0
    End Function
End Module
