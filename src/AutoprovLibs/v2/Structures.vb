Namespace AutoprovLibs.v2
''' <summary>
''' Data shapes shared by the queries, the config and the sync traffic. Public fields and
''' parameterless constructors keep them serializable.
''' </summary>
Public Class Structures

    ''' <summary>
    ''' The server's config.xml.
    ''' </summary>
    Public Class Config
        ''' <summary>
        ''' Both lists start empty, so a Config made with New can be added to at once; SaveConfig
        ''' writes it whole to config.xml through XmlSerializer.
        ''' </summary>
        Public Logging As New List(Of Log)
        Public ServerSyncs As New List(Of ServerSync)

        ''' <summary>
        ''' A licence key (and phone) whose calls TraceLog writes to the licensing log.
        ''' </summary>
        Public Class Log
            Public LicenseKey As String
            Public PhoneID As String
        End Class

        Public Class ServerSync
            Public Type As HelpersAutoprov.Enums.Sync.SyncType
            Public XmlResultsFolder As String
            ''' <summary>
            ''' The time of the last successful sync of this type.
            ''' </summary>
            Public TimeStamp As Date
            Public BgTaskTimerInMinutes As Integer
        End Class
    End Class

    Public Class DB
        ''' <summary>
        ''' GetProfile fills this from the scheme's row of the schemes table through
        ''' DataRowToGeneric, matching fields to columns by name.
        ''' </summary>
        Public Class Scheme
            Public GUID As String
            Public pollTimer As Integer
            Public trialDays As Integer
        End Class
    End Class

    ''' <summary>
    ''' A row of the licence-codes table, with its phone rows and params.
    ''' </summary>
    Public Class LicenseCode
        ''' <summary>
        ''' Queries.Sync saves a code by turning every public field that is not a list into a column
        ''' of the INSERT, so each such field must name a column of the licence-codes table; a new
        ''' field here adds a column to every save.
        ''' </summary>
        Public GUID As String
        Public CustomerGUID As String
        Public SchemeGUID As String
        Public ShopArticleGUID As String
        Public ShopCustomerGUID As String
        Public ShopInvoiceGUID As String
        Public InvoiceNumber As String
        Public CustomerNumber As String
        Public CustomerNumber2 As String
        Public Firstname As String
        Public Lastname As String
        Public Company As String
        ''' <summary>
        ''' A String here, while KeysLicense's JugglerKey reads the same column as an Integer.
        ''' </summary>
        Public BrandID As String
        Public LicenseKey As String
        Public Deleted As Boolean
        Public IsActive As Boolean
        Public IsTestKey As Boolean
        Public Billing As Integer
        Public LicenseCounter As Integer
        Public Factor As Double
        Public LicenseDate As Date
        Public RequestedOn As Date
        Public ValidUntil As Date
        Public CreatedDate As Date
        Public ChangedDate As Date
        ''' <summary>
        ''' Lists are left out of the saved columns; GetLicenses returns the phone rows and params
        ''' in their own lists of the response, not in these.
        ''' </summary>
        Public LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
        Public LicenseCodeParams As New List(Of LicenseCodeParam)
    End Class

    ''' <summary>
    ''' A row of the phone-ID table: one phone slot of a licence key.
    ''' </summary>
    Public Class LicenseCodePhoneId
        Public GUID As String
        Public LicenseKey As String
        ''' <summary>
        ''' Holds a HelpersAutoprov.Enums.PhoneStatus value as a number (RegPhone stores Registered,
        ''' UnregPhone Unregistered), not an AutoprovConsts.PHONE_STATUS.
        ''' </summary>
        Public PhoneStatus As Integer
        Public PhoneId As String
        Public MD5 As String
        ''' <summary>
        ''' GetLicenses sends a row created after the time stamp as new, and a row created at or
        ''' before it but changed after it as an update, so a row falls in only one of the two
        ''' lists.
        ''' </summary>
        Public CreatedDate As Date
        Public ChangedDate As Date
        Public LastVersionUpdate As Date
        Public LocalIP As String
        Public SoftwareVersion As String
        Public WinUser As String
    End Class

    Public Class LicenseCodeParam
        ''' <summary>
        ''' Split at the first "=", so the line A=B=C gives Name A and Value B=C.
        ''' </summary>
        Public Name As String
        Public Value As String
    End Class

    ''' <summary>
    ''' A row of the params table: the licence's params as NAME=VALUE lines.
    ''' </summary>
    Public Class LicenseCodeParams
        Public GUID As String
        Public LicenseCodeGUID As String
        ''' <summary>
        ''' NAME=VALUE lines joined by Environment.NewLine; ReadParams skips lines without "=".
        ''' </summary>
        Public Params As String
    End Class

    Public Class Sync

        Public Class SyncRequest
            Public RequestType As HelpersAutoprov.Enums.Sync.RequestType
            Public TimeStamp As Date
            Public LicenseKey As String
            Public LicenseGUID As String
            Public RequestServer As String
            Public TargetServer As String
        End Class

        ''' <summary>
        ''' GetLicenses fills the lists in turn inside one Try; an exception leaves the lists
        ''' already read filled, the rest empty, and its message in Errors.
        ''' </summary>
        Public Class SyncResponse
            Public ResponseServer As String
            Public Errors As New List(Of [Error])
            Public LicenseCodes As New List(Of LicenseCode)
            Public LicenseCodesParams As New List(Of LicenseCodeParams)
            Public LicenseCodesPhoneIDs As New List(Of LicenseCodePhoneId)
            Public PhoneIdsUpdates As New List(Of LicenseCodePhoneId)
            ''' <summary>
            ''' The time-stamp overload fills this with the whole removed-phone-IDs table; the
            ''' licence-key overload leaves this and PhoneIdsUpdates empty.
            ''' </summary>
            Public PhoneIdsDeletes As New List(Of LicenseCodePhoneId)
        End Class

        Public Class SyncResult
            Public RequesterServer As Server
            Public TargetServer As Server
            Public Errors As New List(Of [Error])
            Public CountLicenseCodes As Integer
            Public CountLicenseCodesParams As Integer
            Public CountLicenseCodesPhoneIDs As Integer
            Public CountLicenseCodesLogs As Integer
            Public CountLicenseCodesPhoneIDsDeletes As Integer
            Public CountUpdateErrors As Integer
            Public TimeStampUpdatedTo As Date

            Public Class Server
                Public GUID As String
                Public Description As String
                Public URI As String
            End Class
        End Class

        Public Class [Error]
            Public Type As ErrorType
            Public Message As String

            ''' <summary>
            ''' XmlSerializer needs this parameterless constructor to read an Error back.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(ByVal type As ErrorType, ByVal message As String)
                Me.Type = type
                Me.Message = message
            End Sub
        End Class

        ''' <summary>
        ''' XmlSerializer writes an enum member by its name, so renaming a member changes the
        ''' serialized Error.
        ''' </summary>
        Public Enum ErrorType
            Exception
            Sync_response_is_null
            No_data_received
            Could_not_find_server_sync_type_phone_licences
            Could_not_update_sync_time_stamp
            Server_license_could_not_be_loaded
            Empty_input_stream_incomming
            Empty_data_buffer_in_incoming_stream
            Target_server_does_not_match
            Request_server_does_not_match
            Wrong_request_type
            Could_not_convert_incoming_data_to_SyncRequest_object
            License_removal_request_not_allowd_on_primary_server
        End Enum
    End Class

End Class
End Namespace
