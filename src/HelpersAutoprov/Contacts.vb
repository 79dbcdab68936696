' Serializes a DataSet that holds a group table and a contact table into an indented UTF-8 XML
' document, returned as a byte array. Export.XML walks the groups in ExternGUID order. For each
' group it selects the contacts whose GroupGUID matches the group's GUID and nests one ContactItem
' per contact, each with a single BuddyInfo child. The shared PredefGroups list decides which
' groups have their Designation written out empty.
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace HelpersAutoprov
Public Class Contacts

    ''' <summary>
    ''' Groups whose ExternGUID appears in this list get an empty Designation attribute on export;
    ''' any other group keeps its stored Designation.
    ''' </summary>
    Public Shared PredefGroups() As String = {
        "{00000000-0000-0000-0001-000000000001}",
        "{00000000-0000-0000-0001-000000000002}",
        "{00000000-0000-0000-0001-000000000003}",
        "{00000000-0000-0000-0001-000000000004}",
        "{00000000-0000-0000-0001-000000000005}",
        "{00000000-0000-0000-0001-000000000006}"
    }

    Public Class [Export]

        ''' <summary>
        ''' contacts must hold the tables named by dmGroups and dmContacts; the group table needs
        ''' GUID and ExternGUID columns and the contact table needs GroupGUID and Lastname for
        ''' filtering and sorting.
        ''' </summary>
        Public Shared Function XML(ByVal contacts As DataSet,
                                   ByVal dmGroups As String,
                                   ByVal dmContacts As String) As Byte()

            Dim oMemStream As New System.IO.MemoryStream()
            Dim oXMLSettings As New System.Xml.XmlWriterSettings()
            oXMLSettings.Indent = True
            oXMLSettings.Encoding = System.Text.Encoding.UTF8
            Dim oXmlWriter As XmlWriter = XmlWriter.Create(oMemStream, oXMLSettings)

            With oXmlWriter
                .WriteStartDocument()
                .WriteStartElement("Contacts")
                ' An empty filter selects every group row, and sorting by ExternGUID fixes the
                ' order of Group elements in the output.
                For Each rowGroup In contacts.Tables(dmGroups).Select("", "ExternGUID ASC")
                    ' Contacts are reached only through their group, so a contact whose GroupGUID
                    ' matches no group row is never written.
                    Dim filter As String = String.Format("GroupGUID='{0}'", rowGroup("GUID"))
                    Dim rowContacts() As DataRow = contacts.Tables(dmContacts).Select(filter, "Lastname ASC")
                    .WriteStartElement("Group")
                    .WriteAttributeString("ID", rowGroup("ExternGUID"))
                    .WriteAttributeString("Persistent", rowGroup("Persistent"))
                    .WriteAttributeString("ReadOnly", rowGroup("ReadOnly"))
                    ' A group with no matching contacts gets Expanded="0", otherwise "1"; e.g.
                    ' three matching rows give "1".
                    .WriteAttributeString("Expanded", IIf(rowContacts.Length = 0, 0, 1))
                    ' IndexOf compares by equality, so only an exact string match against the list
                    ' blanks the designation.
                    .WriteAttributeString("Designation", IIf(Array.IndexOf(PredefGroups, rowGroup("ExternGUID")) < 0, _
                        rowGroup("Designation"), ""))
                    For Each rowContact In rowContacts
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
                        ' Line breaks in the remark become the two characters backslash and n, so
                        ' the remark stays on one line inside the attribute.
                        .WriteAttributeString("Remark", Replace(rowContact("Remark"), Environment.NewLine, "\n"))
                        .WriteStartElement("BuddyInfo")
                        .WriteAttributeString("Entity", rowContact("Entity"))
                        ' Negative slots are written as -99; e.g. -1 gives "-99" while 2 gives
                        ' "2". IIf evaluates both branches before choosing.
                        .WriteAttributeString("AccountSlot", IIf(rowContact("AccountSlot") < 0, -99, rowContact("AccountSlot")))
                        .WriteAttributeString("IsPresenceRelevant", rowContact("IsPresenceRelevant"))
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                Next
                .WriteEndElement()
                .WriteEndDocument()
                ' Closing flushes the writer's buffered output into the memory stream; calling
                ' ToArray before this could return an incomplete document.
                .Close()
            End With

            Return oMemStream.ToArray()
        End Function

    End Class

End Class
End Namespace
