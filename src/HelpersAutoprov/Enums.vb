Namespace HelpersAutoprov
Public Class Enums


    ''' <summary>
    ''' [Enable/Disable/Bann] this value represents the returncode of the license code generator, the postbackvalues and the HTTP STAUS 
    ''' </summary>
    Public Enum PhoneStatus
        ''' <summary>
        ''' NotSet is -1, so an unassigned PhoneStatus variable holds 0 and reads as Registered, not
        ''' NotSet.
        ''' </summary>
        NotSet = -1
        Registered = 0
        Unregistered = 1
        Banned = 2
    End Enum

    ''' <summary>
    ''' Represents the request and response error codes for phone valdiations 
    ''' </summary>
    Public Enum RegUnregReason
        ''' <summary>
        ''' Values are grouped by tens: 1x register, 2x unregister, 3x and 4x unregister validation,
        ''' 5x polling.
        ''' </summary>
        NotSet = 0

        ' Register reasons 
        Register_Manual = 11
        Register_Auto_Trial = 12
        Register_Manual_Trial = 13
        Register_Auto_dalmeTro = 15

        ' Unregister reasons 
        Unregister_Manual = 21
        Unregister_Auto_TrialExpired = 22
        Unregister_Auto_Expired = 23
        Unregister_Auto_LicenseCount = 23
        Unregister_Auto_NoPhoneStatusFound = 23
        Unregister_Auto_Deinstallation = 24

        ' Validation error codes - unregister 
        Validation_Unregister_empty_scheme_guid = 31
        Validation_Unregister_empty_computer_id = 32
        Validation_Unregister_empty_license_key = 33
        Validation_Unregister_wrong_license_key = 34
        Validation_Unregister_no_scheme_found_in_db = 35
        Validation_Unregister_expired_scheme = 36
        Validation_Unregister_license_key_does_not_match_to_scheme = 37
        Validation_Unregister_license_is_not_Active = 38
        Validation_Unregister_no_phone_registered = 39
        Validation_Unregister_phone_deregistered = 40
        Validation_Unregister_phone_banned = 41
        Validation_Unregister_license_expired = 42

        Validation_Unregister_license_has_been_deleted = 47
        Validation_Unregister_could_not_decrypt_str = 49


        ' Polling error code 
        Poll_Unregister_phone_unregitered = 51

    End Enum

    ''' <summary>
    ''' Represents the status code of the response 
    ''' </summary>
    Public Enum ResponseStatus
        ''' <summary>
        ''' Codes 1001 to 5001 fall under the error-code comment. Codes from 9001 name outcomes such
        ''' as succeeded, already registered or demo mode.
        ''' </summary>
        NotSet = 0

        ' Error codes 
        TryCatch = 1001
        AES_decryption_exception = 1005
        Not_allowed_to_use_this_service = 1009
        Empty_session_id = 1011
        Empty_LICID = 1013
        EmptyCustomerNumber = 1015
        EmptyLicenseKey = 1017
        Profile_not_found = 1021
        Empty_brand_id = 1023
        Profile_no_more_valid = 1025

        Wrong_parent_window = 1031
        Empty_phone_id = 2021
        Customer_does_not_match = 2023
        Phone_license_combination_not_found = 2025

        Scheme_does_not_match = 2151
        Scheme_brand_id_has_a_wrong_format = 2171
        Scheme_brand_id_has_a_negative_value = 2173

        Brand_id_is_not_authorized = 2277
        No_corresponding_license_found_into_db = 2279
        Brand_has_already_a_key = 2281
        Could_not_save_license_into_db = 2307
        Could_not_load_APR_template = 2309
        Error_while_generating_license = 2313

        License_is_not_active = 3031
        License_has_been_deleted = 3032
        License_counter_0_cause_of_update = 3041
        License_is_expired = 3051
        Max_number_of_licenses_reached = 3061

        Phone_banned = 4011
        Activation_status_not_registered = 5001

        Phone_new_registeration_succeeded = 9001
        Phone_already_registered = 9003
        Phone_reregisteration_succeeded = 9005
        Phone_deregisteration_succeeded = 9201
        Phone_already_deregistered = 9203
        Activation_status_registered = 9501

        Phone_set_to_demo_mode = 9999

    End Enum

    Public Enum ResponseValidateStatus
        ''' <summary>
        ''' NOK is 0, the default of an unset variable, so an unassigned status reads as NOK.
        ''' </summary>
        NOK = 0
        OK = 1
    End Enum

    Public Enum ServiceRequestType
        ''' <summary>
        ''' Implicit values run from NotSet 0 to decrease_shop_customer_license_counter 6. No member
        ''' has 7; terminate_license is 8.
        ''' </summary>
        NotSet
        request_license
        update_license
        remove_license
        request_shop_customer_license_codes
        create_shop_customer_license_code
        decrease_shop_customer_license_counter
        terminate_license = 8
        cancel_termination = 9
    End Enum

    Public Enum SkipListValue
        NotSet = 0
        ALWAYS = 1
        NEVER = 2
        EXISTS = 3
        NOEXISTS = 4
        DEFAULTVALUE = 5
    End Enum


#Region " SYNCHRONIZATION / REPLICATION "

    Public Class Sync

        ''' <summary>
        ''' Die verschiedenen Requests die an einen anderen Autoprov Server versendet werden können
        ''' </summary>
        Public Enum RequestType
            ''' <summary>
            ''' The number is serialized into SyncRequest and compared by the receiving server, so
            ''' both servers must agree on these values.
            ''' </summary>
            SendLicensesSyncRequest = 111
            ''' <summary>
            ''' dbSync never sends the Receive* members, and its receiving checks reject them.
            ''' </summary>
            ReceiveLicensesSyncRequest = 121

            SendOneLicenseSyncRequest = 211
            ReceiveOneLicenseSyncRequest = 221

            SendLicenseRemovalRequest = 311
            ReceiveLicenseRemovalRequest = 321
        End Enum

        ''' <summary>
        ''' Die zwei verschiedenen Response Types mit welchen man auf einen Sync Request antwortet 
        ''' </summary>
        Public Enum ResponseType
            ''' <summary>
            ''' dbSync neither sets nor reads these values.
            ''' </summary>
            SendLicensesSyncResponse = 131
            ReceiveLicensesSyncResponse = 141

            SendOneLicenseSyncResponse = 231
            ReceiveOneLicenseSyncResponse = 241
        End Enum


        ''' <summary>
        ''' Die typen von sync requests 
        ''' wird verwendet um den Sync Zeitstempel der config.xml hochzuzählen
        ''' </summary>
        Public Enum SyncType
            ''' <summary>
            ''' dbSync uses this value to find the config entry whose sync time stamp it reads and
            ''' advances.
            ''' </summary>
            PhoneLicenses = 151
        End Enum
    End Class
#End Region

End Class
End Namespace
