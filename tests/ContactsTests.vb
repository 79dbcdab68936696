Imports System.Xml
Imports HelpersAutoprov

Public Class ContactsTests
    Private Shared Function Sample() As DataSet
        Dim ds As New DataSet()
        Dim groups As DataTable = ds.Tables.Add("dmGroups")
        For Each col In {"GUID", "ExternGUID", "Persistent", "ReadOnly", "Designation"}
            groups.Columns.Add(col)
        Next
        Dim contacts As DataTable = ds.Tables.Add("dmContacts")
        For Each col In {"GroupGUID", "ExternGUID", "Persistent", "ReadOnly", "FirstName", "LastName", "Company", "Position", "Email", "WebSite", "Street", "Zip", "City", "Country", "SDI", "Phone1", "Phone2", "Phone3", "Phone4", "Remark", "Entity", "IsPresenceRelevant"}
            contacts.Columns.Add(col)
        Next
        contacts.Columns.Add("AccountSlot", GetType(Integer))
        groups.Rows.Add("g2", "{B}", "1", "0", "Friends")
        groups.Rows.Add("g1", HelpersAutoprov.Contacts.PredefGroups(0), "1", "1", "Predefined")
        groups.Rows.Add("g3", "{C}", "0", "0", "Empty")
        ' Zeta is added before Alpha and carries a two-line remark, so the export's sort by last
        ' name and its line-break handling both have something to show; both contacts go into
        ' group g2.
        For Each c In {({"g2", "c1", "Zeta", "line1" & Environment.NewLine & "line2"}), ({"g2", "c2", "Alpha", ""})}
            Dim row As DataRow = contacts.NewRow()
            For Each col As DataColumn In contacts.Columns
                ' Columns added without a type are String columns, so every text field starts as
                ' an empty string rather than DBNull. AccountSlot is Integer and is skipped here,
                ' then set explicitly below.
                If col.DataType Is GetType(String) Then row(col) = ""
            Next
            row("GroupGUID") = c(0) : row("ExternGUID") = c(1) : row("LastName") = c(2) : row("Remark") = c(3)
            ' c1 (Zeta) gets the negative slot -5 and c2 (Alpha) gets 2, so both branches of the
            ' slot rule appear in the output.
            row("AccountSlot") = If(c(1) = "c1", -5, 2)
            contacts.Rows.Add(row)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub ExportsGroupsWithTheirContactsAsIndentedUtf8Xml()
        Dim bytes As Byte() = HelpersAutoprov.Contacts.Export.XML(Sample(), "dmGroups", "dmContacts")
        Dim xmlText As String = System.Text.Encoding.UTF8.GetString(bytes)
        Assert.Contains("encoding=""utf-8""", xmlText)
        ' Indentation is checked on the raw text: a newline followed by two spaces before a Group
        ' element.
        Assert.Contains(Environment.NewLine & "  <Group", xmlText)
        Dim doc As New XmlDocument()
        ' The decoded text may start with the byte-order-mark character U+FEFF. Trimming it makes
        ' the XML declaration the first thing LoadXml reads.
        doc.LoadXml(xmlText.TrimStart(ChrW(&HFEFF)))
        Dim groups As XmlNodeList = doc.SelectNodes("/Contacts/Group")
        ' The predefined group is inserted second but is expected first. It is followed by {B} and
        ' then {C}.
        Assert.Equal({HelpersAutoprov.Contacts.PredefGroups(0), "{B}", "{C}"}, groups.Cast(Of XmlElement).Select(Function(g) g.GetAttribute("ID")).ToArray())
        ' The second group is {B} (Friends), which holds both sample contacts.
        Assert.Equal(2, groups(1).SelectNodes("ContactItem").Count)
    End Sub

    <Fact>
    Public Sub AppliesTheOrderingAndAttributeRules()
        Dim doc As New XmlDocument()
        doc.LoadXml(System.Text.Encoding.UTF8.GetString(HelpersAutoprov.Contacts.Export.XML(Sample(), "dmGroups", "dmContacts")).TrimStart(ChrW(&HFEFF)))
        ' The positional picks assume the group order checked in the export test: predefined,
        ' Friends, Empty.
        Dim predef As XmlElement = doc.SelectSingleNode("/Contacts/Group[1]")
        Dim friends As XmlElement = doc.SelectSingleNode("/Contacts/Group[2]")
        Dim empty As XmlElement = doc.SelectSingleNode("/Contacts/Group[3]")
        ' Predefined groups lose their designation; others keep it.
        Assert.Equal("", predef.GetAttribute("Designation"))
        Assert.Equal("Friends", friends.GetAttribute("Designation"))
        ' Expanded follows whether the group has contacts.
        Assert.Equal("1", friends.GetAttribute("Expanded"))
        Assert.Equal("0", empty.GetAttribute("Expanded"))
        ' Contacts by last name; remarks keep line breaks as \n; negative slots become -99.
        Dim items = friends.SelectNodes("ContactItem").Cast(Of XmlElement).ToList()
        Assert.Equal({"Alpha", "Zeta"}, items.Select(Function(i) i.GetAttribute("LastName")).ToArray())
        ' "\n" in a VB string is a literal backslash and n, so the remark's Environment.NewLine is
        ' expected to be stored as those two characters.
        Assert.Equal("line1\nline2", items(1).GetAttribute("Remark"))
        ' After sorting, items(1) is Zeta with slot -5, which is written as -99. Alpha keeps its
        ' slot of 2.
        Assert.Equal("-99", items(1).SelectSingleNode("BuddyInfo").Attributes("AccountSlot").Value)
        Assert.Equal("2", items(0).SelectSingleNode("BuddyInfo").Attributes("AccountSlot").Value)
    End Sub
End Class
