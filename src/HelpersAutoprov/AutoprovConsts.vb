Namespace HelpersAutoprov
Public Class AutoprovConsts

    ''' <summary>
    ''' The database tables; DB.GetTableName gives the name of each.
    ''' </summary>
    Public Enum dbTables
        ninja_accounts
        ninja_account_credentials
        ninja_groups
        ninja_logs
        ninja_poll_requests
        ninja_poll_incoming
        ninja_keys_license_codes
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_params
        ninja_keys_license_INTERNAL_removed_keys
        ninja_keys_license_INTERNAL_removed_phoneids
    End Enum

    ''' <summary>
    ''' The error index a request log row stores.
    ''' </summary>
    Public Enum ErrorTypes
        NotSet = 0
    End Enum

    ''' <summary>
    ''' The type part of an account's PcInfo, stored as "type|value".
    ''' </summary>
    Public Enum PcInfoTypes
        NotSet = 0
        WindowsUser = 1
        WindowsWorkgroup = 2
        WindowsDomain = 3
        WindowsComputerName = 4
        ComputerIPAddress = 5
    End Enum

    ''' <summary>
    ''' Whether a phone slot of a licence key can be taken by the asking machine.
    ''' </summary>
    Public Enum PHONE_STATUS
        NOT_AVAILABLE = 0
        AVAILABLE = 1
        ''' <summary>
        ''' The slot belongs to the machine's previous ID and carries over to the new one.
        ''' </summary>
        AVAILABLE_MAINTAIN_LVC = 2
    End Enum

End Class
End Namespace
