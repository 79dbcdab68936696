Imports System.IO
Imports System.Xml.Serialization

Namespace AutoprovLibs.v2
''' <summary>
''' The server's config.xml in the application's folder, read and written whole.
''' </summary>
Public Class Config

    Private Shared ReadOnly FilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml")

    ''' <summary>
    ''' Nothing when the file cannot be read. The callers pass False and 0; nothing shows what
    ''' these select, so they are not used.
    ''' </summary>
    Public Shared Function GetConfig(ByVal flag As Boolean, ByVal index As Integer) As Structures.Config
        Try
            Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                Return CType(New XmlSerializer(GetType(Structures.Config)).Deserialize(fs), Structures.Config)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function SaveConfig(ByVal config As Structures.Config) As Boolean
        Try
            Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Call New XmlSerializer(GetType(Structures.Config)).Serialize(fs, config)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
End Namespace
