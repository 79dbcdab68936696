' Stand-in for the maker's licence library XLicense: its data classes only, as the project reads
' them. It holds no licence file, loader or key; the site finds no licence unless one is handed in.
Namespace XLicense
    Public Class Lic
        Public serverType As Enums.ServerType
        Public enableFallback As Boolean
        Public serverGUID As String
        Public fallbackServerGUID As String
        Public fallbackAutoprovURL As String
        Public fallbackDescription As String
        Public autoprovURL As String
        Public saltKey As String
        Public PrimaryServers As New List(Of LicPrimaryServer)
        Public Licensing As New LicLicensing

        Public Class LicLicensing
            Public UseInternRequest As Boolean
            Public TrialDays As Integer
        End Class
    End Class

    Public Class LicPrimaryServer
        Public ServerGUID As String
        Public AutoprovURL As String
        Public Description As String
        Public Enabled As Boolean
    End Class

    Public Class Enums
        Public Enum ServerType
            Primary
            Fallback
        End Enum
    End Class
End Namespace
