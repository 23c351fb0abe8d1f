' Contact data held in a DataSet is serialised into an XML byte array, and request, poll,
' validation, patch, signing and error events are appended to log files under one fixed folder.
' Export.XML reads one groups table and one contacts table, joined by GUID, and writes a two-level
' Group/ContactItem document. Every Log method follows the same order: build the path, rotate the
' file when it is over the size limit, then hand one entry to HelpersObnorelPublic.Log.WriteLine.
' Every Log method catches its own exceptions, so a logging failure never reaches the caller.
Imports ObnorelPublic
Imports System.Web.HttpContext
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Text

Public Class Contacts
    ''' <summary>
    ''' Group ExternGUID values in this list are exported with an empty Designation attribute, while
    ''' all other groups keep their stored Designation.
    ''' </summary>
    Public Shared PredefGroups As String() = {"{00000000-0000-0000-0001-000000000001}",
                                              "{00000000-0000-0000-0001-000000000002}",
                                              "{00000000-0000-0000-0001-000000000003}",
                                              "{00000000-0000-0000-0001-000000000004}",
                                              "{00000000-0000-0000-0001-000000000005}",
                                              "{00000000-0000-0000-0001-000000000006}"}

    Class Export
        ''' <summary>
        ''' The contacts parameter must hold a table named by dmGroups with GUID, ExternGUID,
        ''' Persistent, ReadOnly and Designation columns, and a table named by dmContacts with
        ''' GroupGUID, Lastname and every column read below. It returns the UTF-8, indented XML as
        ''' bytes.
        ''' </summary>
        Shared Function XML(contacts As DataSet, ByVal dmGroups As String, ByVal dmContacts As String) As Byte()
            Dim backupXMLStream As MemoryStream = New MemoryStream()
            Dim oSettings As XmlWriterSettings = New XmlWriterSettings()
            oSettings.Indent = True
            oSettings.Encoding = System.Text.Encoding.UTF8

            ' The writer leaves the MemoryStream open after Close, so ToArray can still be called
            ' at the end.
            Dim writer As XmlWriter = XmlWriter.Create(backupXMLStream, oSettings)
            Dim drContacts() As DataRow
            With writer
                .WriteStartDocument()
                .WriteStartElement("Contacts")
                ' Groups are ordered by ExternGUID. If the groups table is empty, the result is a
                ' Contacts root element with no children.
                For Each rowGroup As DataRow In contacts.Tables(dmGroups).Select("", "ExternGUID ASC")
                    ' Only contacts whose GroupGUID equals this group's GUID are written, ordered
                    ' by Lastname. A contact whose GroupGUID matches no group row does not appear
                    ' anywhere in the output.
                    drContacts = contacts.Tables(dmContacts).Select(String.Format("GroupGUID='{0}'", rowGroup("GUID")), "Lastname ASC")
                    .WriteStartElement("Group")
                    .WriteAttributeString("ID", rowGroup("ExternGUID"))
                    .WriteAttributeString("Persistent", rowGroup("Persistent"))
                    .WriteAttributeString("ReadOnly", rowGroup("ReadOnly"))
                    ' Expanded is derived from the filtered contacts: a group with no contacts
                    ' gets 0, and a group with one or more gets 1.
                    .WriteAttributeString("Expanded", IIf(drContacts.Length = 0, 0, 1))
                    ' IndexOf returns -1 when the ExternGUID is not in PredefGroups. In that case
                    ' the stored Designation is written; otherwise an empty string is written.
                    .WriteAttributeString("Designation", IIf(Array.IndexOf(PredefGroups, rowGroup("ExternGUID")) < 0, rowGroup("Designation"), ""))
                    For Each rowContact As DataRow In drContacts
                        .WriteStartElement("ContactItem")
                        .WriteAttributeString("ID", rowContact("ExternGUID"))
                        .WriteAttributeString("Persistent", rowContact("Persistent"))
                        .WriteAttributeString("ReadOnly", rowContact("ReadOnly"))
                        .WriteAttributeString("FirstName", rowContact("FirstName"))
                        .WriteAttributeString("LastName", rowContact("LastName"))
                        .WriteAttributeString("Company", rowContact("Company"))
                        .WriteAttributeString("Position", rowContact("Position"))
                        .WriteAttributeString("Email", rowContact("Email"))
                        .WriteAttributeString("WebSite", rowContact("WebSite"))
                        .WriteAttributeString("Street", rowContact("Street"))
                        .WriteAttributeString("Zip", rowContact("Zip"))
                        .WriteAttributeString("City", rowContact("City"))
                        .WriteAttributeString("Country", rowContact("Country"))
                        .WriteAttributeString("SDI", rowContact("SDI"))
                        .WriteAttributeString("Phone1", rowContact("Phone1"))
                        .WriteAttributeString("Phone2", rowContact("Phone2"))
                        .WriteAttributeString("Phone3", rowContact("Phone3"))
                        .WriteAttributeString("Phone4", rowContact("Phone4"))
                        ' Each CR/LF pair in the remark becomes the two characters backslash and
                        ' n. A remark containing "a" + NewLine + "b" is therefore exported as a\nb
                        ' on one line.
                        .WriteAttributeString("Remark", Replace(rowContact("Remark"), Environment.NewLine, "\n"))
                        ' BuddyInfo is a child element of ContactItem. The first WriteEndElement
                        ' below closes BuddyInfo and the second closes ContactItem.
                        .WriteStartElement("BuddyInfo")
                        .WriteAttributeString("Entity", rowContact("Entity"))
                        ' Any negative AccountSlot is written as -99, and zero or positive values
                        ' pass through unchanged. For example, -1 and -5 both export as -99, and 3
                        ' exports as 3.
                        .WriteAttributeString("AccountSlot", IIf(rowContact("AccountSlot") < 0, -99, rowContact("AccountSlot")))
                        .WriteAttributeString("IsPresenceRelevant", rowContact("IsPresenceRelevant"))
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                Next
                .WriteEndElement()
                .WriteEndDocument()
                ' Close flushes the writer's buffered output into the stream. Reading the stream
                ' before this point could give an incomplete document.
                .Close()
            End With
            Return backupXMLStream.ToArray
        End Function
    End Class

End Class

''' <summary>
''' All methods here share DeleteFileIfTooBig with the same limit and swallow every exception. Any
''' of them can be called from anywhere without guarding against I/O errors.
''' </summary>
Public Class Log
    Public Shared Sub WriteRequestLog(ByVal functionName As String,
                                      ByVal respBytes As Byte())
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            ' Rotation happens before the write. The entry that pushes a file past 2097152 bytes
            ' stays in it, and the file is only rotated on the following call.
            DeleteFileIfTooBig(logFilePath, 2097152L)
            Dim resLen As Integer = 0
            ' A Nothing response is logged as length 0 instead of throwing.
            If respBytes IsNot Nothing Then resLen = respBytes.Length
            HelpersObnorelPublic.Log.WriteLine(logFilePath, String.Format("{0}()", functionName), String.Format("Response length: {0} bytes", resLen))
        Catch : End Try
    End Sub

    Public Shared Sub WritePollLog(ByVal pollError As String,
                                   ByVal URI As String,
                                   ByVal respPoll As String)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)
            ' The URI and the poll response are placed on separate lines, each followed by a
            ' newline. Newlines inside the response are removed so it stays on a single line.
            Dim sMsg As String = String.Format("{1}{0}{2}{0}", Environment.NewLine, URI, Replace(respPoll, Environment.NewLine, ""))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, pollError, sMsg)
        Catch : End Try
    End Sub


    Public Shared Sub WriteYodaLog(ByVal URI As String,
                                   ByVal ComputerID As String,
                                   ByVal LicenseKey As String,
                                   ByVal SchemeGUID As String,
                                   ByVal VersionID As String,
                                   ByVal User As String,
                                   ByVal LocalIP As String,
                                   ByVal errorType As AutoprovConsts.ErrorTypes)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovYoda.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)

            ' Each field starts on its own line. The error line also ends with a newline, which
            ' separates this entry from the next.
            Dim sb As New StringBuilder
            sb.AppendFormat("{1}URI: {0}", URI, Environment.NewLine)
            sb.AppendFormat("{1}Computer ID: {0}", ComputerID, Environment.NewLine)
            sb.AppendFormat("{1}License key: {0}", LicenseKey, Environment.NewLine)
            sb.AppendFormat("{1}Scheme GUID: {0}", SchemeGUID, Environment.NewLine)
            sb.AppendFormat("{1}VErsion ID: {0}", VersionID, Environment.NewLine)
            sb.AppendFormat("{1}Windows user: {0}", User, Environment.NewLine)
            sb.AppendFormat("{1}Local IP: {0}", LocalIP, Environment.NewLine)
            ' GetName turns the enum value into its member name. A value that matches no defined
            ' member yields Nothing, so the line shows an empty name.
            sb.AppendFormat("{1}Error: {0}{1}", [Enum].GetName(GetType(AutoprovConsts.ErrorTypes), errorType), Environment.NewLine)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Validation error", sb.ToString)
        Catch : End Try
    End Sub

    Public Shared Sub LogLicenseValidation(ByVal ComputerID As String,
                                           ByVal LicenseKey As String,
                                           ByVal SchemeGUID As String,
                                           ByVal RegUnregReason As Enums.RegUnregReason)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovLicValidation.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)

            Dim sb As New StringBuilder
            ' The fields are tab-separated on one line, so each validation entry occupies a single
            ' log line.
            sb.AppendFormat("ComputerID: {0}", ComputerID)
            sb.Append(vbTab)
            sb.AppendFormat("SchemeGUID: {0}", SchemeGUID)
            sb.Append(vbTab)
            sb.AppendFormat("LicenseKey: {0}", LicenseKey)
            sb.Append(vbTab)
            sb.AppendFormat("ComputerID: {0}", ComputerID)
            sb.Append(vbTab)
            sb.AppendFormat("UnregReason: {0}", [Enum].GetName(GetType(Enums.RegUnregReason), RegUnregReason))
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Validation error", sb.ToString)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LogSoftwarePatchVersion(ByVal message As String)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovSoftwarePatchVersion.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Software patch version", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LogSoftwareSign(ByVal message As String)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovSoftwareSign.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Software sign", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub WriteLog(ByVal ex As Exception)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)
            ' The request path comes first, followed by the full exception text with its stack
            ' trace. This uses the Editor log, the same file as WriteRequestLog.
            Dim sMsg As String = String.Format("{0}{1}{2}", Current.Request.Path, Environment.NewLine, ex.ToString)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, "Error on function", sMsg)
        Catch : End Try
    End Sub

    Public Shared Sub WriteLog(ByVal functionName As String,
                               ByVal err As String)
        Try
            Dim logFilePath As String = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(logFilePath, 2097152L)
            HelpersObnorelPublic.Log.WriteLine(logFilePath, String.Format("Error in {0}()", functionName), err)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Archives a log that has grown beyond maxLength bytes by copying it and then deleting the
    ''' original. A file at or below the limit, or a missing file, is left untouched.
    ''' </summary>
    Private Shared Sub DeleteFileIfTooBig(ByVal logFilePath As String,
                                          ByVal maxLength As Int64)
        Try
            Dim fiLogFile As New FileInfo(logFilePath)
            If fiLogFile.Exists AndAlso fiLogFile.Length > maxLength Then
                ' The copy's name is the current time formatted as yyyyMMdd_HHmmss, an underscore,
                ' and then the original file name. Because the timestamp has seconds resolution, a
                ' second rotation within the same second finds the name taken. CopyTo then throws
                ' and the original is not deleted.
                fiLogFile.CopyTo(String.Format("{0}_{1}", Format(Now, "yyyyMMdd_HHmmss"), fiLogFile.Name))
                ' The delete runs only after the copy succeeds, so a failed copy never loses the
                ' existing log.
                fiLogFile.Delete()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
