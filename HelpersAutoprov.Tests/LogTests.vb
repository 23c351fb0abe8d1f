Imports System.IO
Imports System.Linq
Imports System.Web
Imports Xunit

Public Class LogTests
    ''' <summary>
    ''' Error entries and request entries are expected in this file.
    ''' </summary>
    Private Const EditorLog As String = "C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log"

    <Fact>
    Public Sub EveryMethodWritesItsEntryInARequest()
        WebRequest.Begin()
        ' New Byte(4) gives the upper index, so the array has 5 bytes, which matches "Response
        ' length: 5 bytes" below.
        Log.WriteRequestLog("GetConfig", New Byte(4) {})
        Log.WritePollLog("Poll error", "http://host/poll", "answer")
        Log.WriteYodaLog("http://host/yoda", "PC1", "KEY1", "{S}", "7", "anna", "10.0.0.1", AutoprovConsts.ErrorTypes.InvalidLicenseKey)
        Log.LogLicenseValidation("PC1", "KEY1", "{S}", ObnorelPublic.Enums.RegUnregReason.ComputerIDMismatch)
        Log.LogSoftwarePatchVersion("patch 3")
        Log.LogSoftwareSign("signed")
        Log.WriteLog(New InvalidOperationException("boom"))
        Log.WriteLog("Save", "disk full")
        HttpContext.Current = Nothing
        ' Each method is expected to write to its own file under the same folder, so each
        ' assertion reads a different log.
        Dim editor As String = File.ReadAllText(EditorLog)
        Assert.Contains("Response length: 5 bytes", editor)
        Assert.Contains("boom", editor)
        Assert.Contains("Error in Save()", editor)
        Assert.Contains("answer", File.ReadAllText("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log"))
        Assert.Contains("Error: InvalidLicenseKey", File.ReadAllText("C:\NinjaAutoprovAppData\NinjaAutoprovYoda.log"))
        Assert.Contains("UnregReason: ComputerIDMismatch", File.ReadAllText("C:\NinjaAutoprovAppData\NinjaAutoprovLicValidation.log"))
        Assert.Contains("patch 3", File.ReadAllText("C:\NinjaAutoprovAppData\NinjaAutoprovSoftwarePatchVersion.log"))
        Assert.Contains("signed", File.ReadAllText("C:\NinjaAutoprovAppData\NinjaAutoprovSoftwareSign.log"))
    End Sub

    <Fact>
    Public Sub WritesNothingOutsideARequest()
        HttpContext.Current = Nothing
        ' The file is deleted first, so its absence afterwards shows that this call created
        ' nothing.
        File.Delete(EditorLog)
        Log.WriteLog("Save", "disk full")
        Assert.False(File.Exists(EditorLog))
    End Sub

    <Fact>
    Public Sub RotatesAFileOver2MiBBeforeTheNextEntry()
        ' Rotated copies are matched by underscore-separated parts in front of the log name,
        ' searched in the working directory.
        Const Archives As String = "*_*_*NinjaAutoprovEditor.log"
        ' Older archives are removed so that Single below finds only the one this test makes.
        For Each archive As String In Directory.GetFiles(".", Archives) : File.Delete(archive) : Next
        ' New Byte(2097152) holds 2097153 bytes, one more than 2 MiB (2097152), so the file is
        ' already over the limit.
        File.WriteAllBytes(EditorLog, New Byte(2097152) {})
        WebRequest.Begin()
        Log.WriteLog("Save", "disk full")
        HttpContext.Current = Nothing
        ' After the write, the live log holds only the new short entry. The archive keeps the full
        ' old 2097153 bytes.
        Assert.True(New FileInfo(EditorLog).Length < 1000)
        Assert.Equal(2097153L, New FileInfo(Directory.GetFiles(".", Archives).Single()).Length)
    End Sub
End Class
