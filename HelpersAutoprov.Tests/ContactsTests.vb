Imports System.Xml
Imports Xunit

Public Class ContactsTests
    ''' <summary>
    ''' Builds a two-table DataSet, runs it through Contacts.Export.XML and parses the result.
    ''' Columns are added by name only, so every column holds strings and the rows can be filled
    ''' from string literals.
    ''' </summary>
    Private Shared Function Export() As XmlDocument
        Dim ds As New DataSet
        Dim groups As DataTable = ds.Tables.Add("Groups")
        For Each c As String In {"GUID", "ExternGUID", "Persistent", "ReadOnly", "Designation"}
            groups.Columns.Add(c)
        Next
        Dim people As DataTable = ds.Tables.Add("Contacts")
        For Each c As String In {"GroupGUID", "ExternGUID", "Persistent", "ReadOnly", "FirstName", "LastName", "Company", "Position", "Email", "WebSite", "Street", "Zip", "City", "Country", "SDI", "Phone1", "Phone2", "Phone3", "Phone4", "Remark", "Entity", "AccountSlot", "IsPresenceRelevant"}
            people.Columns.Add(c)
        Next
        ' Groups are added out of insertion order (g2, g1, g3), so the ID order asserted below
        ' shows the export reorders them rather than copying row order.
        groups.Rows.Add("g2", "{B}", "1", "0", "Friends")
        groups.Rows.Add("g1", "{00000000-0000-0000-0001-000000000001}", "1", "1", "Predefined")
        ' g3 has no contacts and Persistent "0", unlike the two groups before it.
        groups.Rows.Add("g3", "{C}", "0", "0", "Empty")
        ' Both contacts go into g2. Zorn is added before Adler, carries a remark with a line break
        ' and AccountSlot -1, while Adler has an empty remark and slot 2.
        For Each c As Object() In {New Object() {"Zorn", "a" & Environment.NewLine & "b", -1}, New Object() {"Adler", "", 2}}
            Dim row As DataRow = people.NewRow()
            For Each col As DataColumn In people.Columns
                ' Every column is first filled with "x" so no field is left DBNull; only the four
                ' fields under test are then overwritten.
                row(col) = "x"
            Next
            row("GroupGUID") = "g2" : row("LastName") = c(0) : row("Remark") = c(1) : row("AccountSlot") = c(2)
            people.Rows.Add(row)
        Next
        Dim doc As New XmlDocument
        ' GetString keeps a leading byte-order mark as U+FEFF, so it is trimmed before LoadXml
        ' parses the text.
        doc.LoadXml(System.Text.Encoding.UTF8.GetString(Contacts.Export.XML(ds, "Groups", "Contacts")).TrimStart(ChrW(&HFEFF)))
        Return doc
    End Function

    <Fact>
    Public Sub XmlFollowsTheExportRules()
        Dim groups As XmlNodeList = Export().SelectNodes("/Contacts/Group")
        ' Group IDs come from the ExternGUID column, not GUID.
        Assert.Equal({"{00000000-0000-0000-0001-000000000001}", "{B}", "{C}"}, groups.Cast(Of XmlElement).Select(Function(g) g.GetAttribute("ID")))
        ' The Predefined group is expected with an empty Designation, while Friends keeps its own.
        Assert.Equal("", CType(groups(0), XmlElement).GetAttribute("Designation"))
        Assert.Equal("Friends", CType(groups(1), XmlElement).GetAttribute("Designation"))
        ' Only the middle group, Friends, is expected with Expanded "1".
        Assert.Equal({"0", "1", "0"}, groups.Cast(Of XmlElement).Select(Function(g) g.GetAttribute("Expanded")))
        Dim items As XmlNodeList = groups(1).SelectNodes("ContactItem")
        ' Contacts are expected sorted by LastName: Adler comes before Zorn even though Zorn was
        ' added first.
        Assert.Equal({"Adler", "Zorn"}, items.Cast(Of XmlElement).Select(Function(i) i.GetAttribute("LastName")))
        ' The remark's line break is expected as a literal backslash followed by n, two
        ' characters.
        Assert.Equal("a\nb", CType(items(1), XmlElement).GetAttribute("Remark"))
        ' AccountSlot sits on a BuddyInfo child element. Adler's 2 is kept, while Zorn's -1 is
        ' expected as -99.
        Assert.Equal({"2", "-99"}, items.Cast(Of XmlElement).Select(Function(i) CType(i.SelectSingleNode("BuddyInfo"), XmlElement).GetAttribute("AccountSlot")))
    End Sub
End Class
