' Stand-in for the maker's general helper library HelpersObnorelPublic: only the members the
' project calls, written from their callers. SQL2 runs on MariaDB through MySqlConnector.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports MySqlConnector

Namespace HelpersObnorelPublic

    Public Class Log
        ''' <summary>Appends a time-stamped entry to the file, creating it (and its folder).</summary>
        Public Shared Sub WriteLine(ByVal filePath As String, ByVal title As String, ByVal message As String)
            Dim folder As String = Path.GetDirectoryName(filePath)
            If folder > "" Then Directory.CreateDirectory(folder)
            File.AppendAllText(filePath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{3}{2}", Now, title, Environment.NewLine, message))
        End Sub
    End Class

    Public Class XML
        Public Class Converts
            Public Shared Function IndentXML(ByVal xmlDoc As XmlDocument) As String
                Dim sw As New StringWriter()
                Using xw As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                    xmlDoc.Save(xw)
                End Using
                Return sw.ToString()
            End Function
        End Class
    End Class

    Public Class Enums
        <Flags>
        Public Enum RamdomType
            Numbers = 1
            LowerCase = 2
            UpperCase = 4
        End Enum
    End Class

    Public Class Common
        Private Shared ReadOnly rnd As New Random()

        Public Shared Function ArrayToString(ByVal list As ArrayList, ByVal separator As String) As String
            Return String.Join(separator, list.ToArray())
        End Function

        Public Shared Function MySqlDate(ByVal value As Date, ByVal withTime As Boolean) As String
            Return value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"))
        End Function

        ''' <summary>Nothing and DBNull become the type's empty value ("" for String).</summary>
        Public Shared Function NotNullValue(ByVal value As Object, ByVal valueType As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then
                Return If(valueType Is GetType(String), "", Activator.CreateInstance(valueType))
            End If
            Return Convert.ChangeType(value, valueType)
        End Function

        Public Shared Function NewGUID(ByVal length As Integer) As String
            Return Guid.NewGuid().ToString("N").Substring(0, Math.Min(length, 32))
        End Function

        Public Shared Function GetRandomString(ByVal length As Integer, ByVal type As Enums.RamdomType) As String
            Dim chars As String = ""
            If type.HasFlag(Enums.RamdomType.Numbers) Then chars &= "0123456789"
            If type.HasFlag(Enums.RamdomType.LowerCase) Then chars &= "abcdefghijklmnopqrstuvwxyz"
            If type.HasFlag(Enums.RamdomType.UpperCase) Then chars &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim sb As New StringBuilder()
            SyncLock rnd
                For i As Integer = 1 To length
                    sb.Append(chars(rnd.Next(chars.Length)))
                Next
            End SyncLock
            Return sb.ToString()
        End Function
    End Class

    Public Class Crypt
        Public Class MD5
            Public Enum MD5Format
                Hex = 0
            End Enum

            Public Shared Function MD5Hash(ByVal text As String, ByVal format As MD5Format) As String
                Using md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                    Return BitConverter.ToString(md.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
                End Using
            End Function
        End Class
    End Class

    Public Class Data
        ''' <summary>XML-serializes, optionally compresses, then encrypts with AES under a key made from saltKey.</summary>
        Public Shared Function SerializeObject(Of T)(ByVal obj As T, ByVal compress As Boolean, ByVal saltKey As String) As Byte()
            Dim ms As New MemoryStream()
            Dim target As Stream = ms
            If compress Then target = New GZipStream(ms, CompressionMode.Compress, True)
            Call New XmlSerializer(GetType(T)).Serialize(target, obj)
            target.Dispose()
            Using aes As Aes = CreateAes(saltKey)
                Return aes.CreateEncryptor().TransformFinalBlock(ms.ToArray(), 0, CInt(ms.Length))
            End Using
        End Function

        ''' <summary>The reverse of SerializeObject; another saltKey fails to decrypt or to decompress and throws.</summary>
        Public Shared Function DeserializeObject(Of T)(ByVal data As Byte(), ByVal compress As Boolean, ByVal saltKey As String) As T
            Dim plain As Byte()
            Using aes As Aes = CreateAes(saltKey)
                plain = aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)
            End Using
            Dim source As Stream = New MemoryStream(plain)
            If compress Then source = New GZipStream(source, CompressionMode.Decompress)
            Using source
                Return CType(New XmlSerializer(GetType(T)).Deserialize(source), T)
            End Using
        End Function

        Private Shared Function CreateAes(ByVal saltKey As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using kdf As New Rfc2898DeriveBytes(If(saltKey, ""), Encoding.UTF8.GetBytes("HelpersObnorelPublic.Data"), 1000)
                aes.Key = kdf.GetBytes(32)
                aes.IV = kdf.GetBytes(16)
            End Using
            Return aes
        End Function

        ''' <summary>Fills the same-named public fields and properties of a new T from the row; Nothing gives an empty T.</summary>
        Public Shared Function DataRowToGeneric(Of T As New)(ByVal row As DataRow) As T
            Dim obj As New T
            If row Is Nothing Then Return obj
            For Each col As DataColumn In row.Table.Columns
                Dim value As Object = row(col)
                If IsDBNull(value) Then Continue For
                Dim member As MemberInfo = GetType(T).GetMember(col.ColumnName, MemberTypes.Field Or MemberTypes.Property, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).FirstOrDefault()
                If TypeOf member Is FieldInfo Then
                    Dim fi As FieldInfo = DirectCast(member, FieldInfo)
                    fi.SetValue(obj, ConvertTo(value, fi.FieldType))
                ElseIf TypeOf member Is PropertyInfo AndAlso DirectCast(member, PropertyInfo).CanWrite Then
                    Dim pi As PropertyInfo = DirectCast(member, PropertyInfo)
                    pi.SetValue(obj, ConvertTo(value, pi.PropertyType), Nothing)
                End If
            Next
            Return obj
        End Function

        Public Shared Function DataTableToList(Of T As New)(ByVal table As DataTable) As List(Of T)
            Dim list As New List(Of T)
            For Each row As DataRow In table.Rows
                list.Add(DataRowToGeneric(Of T)(row))
            Next
            Return list
        End Function

        Private Shared Function ConvertTo(ByVal value As Object, ByVal targetType As Type) As Object
            If targetType.IsEnum Then Return [Enum].ToObject(targetType, Convert.ToInt32(value))
            Return Convert.ChangeType(value, targetType)
        End Function
    End Class

    Public Class InOut
        Public Shared Function WriteTextData(ByVal filePath As String, ByVal text As String, ByRef ex As Exception) As Boolean
            Try
                File.WriteAllText(filePath, text)
                Return True
            Catch e As Exception
                ex = e
                Return False
            End Try
        End Function

        ''' <summary>Reads up to length bytes, fewer only when the stream ends first.</summary>
        Public Shared Function StreamToByteArray(ByVal input As Stream, ByVal length As Integer) As Byte()
            Dim buffer(length - 1) As Byte
            Dim read As Integer = 0
            While read < length
                Dim n As Integer = input.Read(buffer, read, length - read)
                If n <= 0 Then Exit While
                read += n
            End While
            If read < length Then ReDim Preserve buffer(read - 1)
            Return buffer
        End Function
    End Class

    Public Class HTTP
        Public Enum ResponseType
            ''' <summary>application/octet-stream</summary>
            os
        End Enum

        ''' <summary>Sends the bytes as the current response: an attachment with its Content-Length.</summary>
        Public Shared Sub ResponseBYTE(ByVal data As Byte(), ByVal fileName As String, ByVal type As ResponseType, ByRef ex As Exception)
            Try
                Dim response As HttpResponse = HttpContext.Current.Response
                response.Clear()
                response.ContentType = "application/octet-stream"
                response.AddHeader("Content-Disposition", String.Format("attachment; filename={0}", fileName))
                response.AddHeader("Content-Length", data.Length.ToString())
                response.BinaryWrite(data)
            Catch e As Exception
                ex = e
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Runs SQL on MariaDB. Values handed in as FieldValue become command parameters (@Name).
    ''' Errors are thrown to the caller, except by SaveRow, which answers False.
    ''' </summary>
    Public Class SQL2
        ''' <summary>From the "autoprov" connection string of the application's configuration unless set.</summary>
        Public Shared ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("autoprov")?.ConnectionString

        Public Class FieldValue
            Public Name As String
            Public Value As Object
            Public Sub New(ByVal name As String, ByVal value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Private Shared Function Run(Of T)(ByVal sqlText As String, ByVal fields As IEnumerable(Of FieldValue), ByVal action As Func(Of MySqlCommand, T)) As T
            Using con As New MySqlConnection(ConnectionString)
                con.Open()
                Using cmd As New MySqlCommand(sqlText, con)
                    For Each f As FieldValue In fields
                        cmd.Parameters.AddWithValue("@" & f.Name, If(f.Value, DBNull.Value))
                    Next
                    Return action(cmd)
                End Using
            End Using
        End Function

        Private Shared Function Fill(ByVal cmd As MySqlCommand) As DataTable
            Dim table As New DataTable()
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>Runs one or more statements; True when they ran, an SQL error throws.</summary>
        Public Shared Function ExecuteCommand(ByVal sqlText As StringBuilder, ByVal ParamArray fields() As FieldValue) As Boolean
            Run(sqlText.ToString(), fields, Function(cmd) cmd.ExecuteNonQuery())
            Return True
        End Function

        Public Shared Function GetScalar(ByVal sqlText As StringBuilder, ByVal ParamArray fields() As FieldValue) As Object
            Return Run(sqlText.ToString(), fields, Function(cmd) cmd.ExecuteScalar())
        End Function

        Public Shared Function GetDataTable(ByVal sqlText As StringBuilder, ByVal ParamArray fields() As FieldValue) As DataTable
            Return Run(sqlText.ToString(), fields, AddressOf Fill)
        End Function

        ''' <summary>
        ''' Inserts the row (isNew) or inserts it and updates a row with the same key. The key field
        ''' is added when the list lacks it, with a new GUID when keyValue is empty.
        ''' </summary>
        Public Shared Function SaveRow(ByVal table As String, ByVal fields As ArrayList, ByVal keyField As String, ByVal keyValue As String, ByVal isNew As Boolean) As Boolean
            Try
                Dim list As List(Of FieldValue) = fields.Cast(Of FieldValue).ToList()
                If Not list.Exists(Function(f) f.Name = keyField) Then list.Add(New FieldValue(keyField, If(keyValue > "", keyValue, Common.NewGUID(32))))
                Dim sqlText As String = String.Format("INSERT INTO `{0}` ({1}) VALUES ({2})", table,
                                                      String.Join(", ", list.Select(Function(f) "`" & f.Name & "`")),
                                                      String.Join(", ", list.Select(Function(f) "@" & f.Name)))
                If Not isNew Then sqlText &= " ON DUPLICATE KEY UPDATE " & String.Join(", ", list.Select(Function(f) String.Format("`{0}`=VALUES(`{0}`)", f.Name)))
                Return Run(sqlText, list, Function(cmd) cmd.ExecuteNonQuery()) > 0
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(ByVal table As String, ByVal where As String) As Integer
            Return Convert.ToInt32(GetScalar(New StringBuilder(String.Format("SELECT COUNT(*) FROM `{0}`{1}", table, If(where > "", " WHERE " & where, "")))))
        End Function

        Public Shared Function SELECT_FROM_TABLE(ByVal table As String, ByVal where As String, ByVal orderBy As String) As DataTable
            Return GetDataTable(New StringBuilder(String.Format("SELECT * FROM `{0}`{1}{2}", table, If(where > "", " WHERE " & where, ""), If(orderBy > "", " ORDER BY " & orderBy, ""))))
        End Function

        ''' <summary>The first row whose keyField equals keyValue, or Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(ByVal table As String, ByVal keyValue As String, ByVal keyField As String, ByVal orderBy As String) As DataRow
            Dim sqlText As New StringBuilder(String.Format("SELECT * FROM `{0}` WHERE `{1}`=@key{2} LIMIT 1", table, keyField, If(orderBy > "", " ORDER BY " & orderBy, "")))
            Return FirstRow(GetDataTable(sqlText, New FieldValue("key", keyValue)))
        End Function

        ''' <summary>The first row matching where, or Nothing. The callers' Boolean selects nothing here.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(ByVal table As String, ByVal where As String, ByVal flag As Boolean) As DataRow
            Return FirstRow(GetDataTable(New StringBuilder(String.Format("SELECT * FROM `{0}` WHERE {1} LIMIT 1", table, where))))
        End Function

        Private Shared Function FirstRow(ByVal table As DataTable) As DataRow
            Return If(table.Rows.Count > 0, table.Rows(0), Nothing)
        End Function
    End Class

End Namespace
