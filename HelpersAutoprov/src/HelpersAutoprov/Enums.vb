Namespace HelpersAutoprov
''' <summary>
''' Only the nested enums below carry values; this class holds no members of its own.
''' </summary>
Public Class Enums

    Public Enum ServiceRequestType
        NotSet = 0
        request_license = 1
        update_license = 2
        remove_license = 3
        request_shop_customer_license_codes = 4
        create_shop_customer_license_code = 5
        decrease_shop_customer_license_counter = 6
    End Enum
    Public Enum ResponseValidateStatus
        NOK = 0
        OK = 1
    End Enum


    'Error table codes
    Public Enum ResponseStatus
        NotSet = 0
        TryCatch = 1001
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

    End Enum

    ''' <summary>
    ''' A PhoneStatus variable that is never assigned holds 0, which is Registered and not NotSet.
    ''' </summary>
    Public Enum PhoneStatus
        NotSet = -1
        Registered = 0
        Unregistered = 1
        Banned = 2
    End Enum

    Public Enum RegUnregReason
        NotSet = 0

        'Registration reasons
        Register_Manual = 11
        Register_Auto_Trial = 12
        Register_Manual_Trial = 13
        Register_Auto_dalmeTro = 15

        'Unregistration Manual reasons
        Unregister_Manual = 21
        Unregister_Auto_TrialExpired = 22
        Unregister_Auto_Expired = 23
        Unregister_Auto_LicenseCount = 23
        Unregister_Auto_NoPhoneStatusFound = 23
        Unregister_Auto_Deinstallation = 24

        'Validation reasons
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
        Validation_Unregister_could_not_decrypt_str = 49

        'Validation poll reasons
        Poll_Unregister_phone_unregitered = 51


    End Enum

    Public Enum SkipListValue
        [NotSet] = 0                'Undefined value
        [ALWAYS] = 1                'Always apply parameter in APR file
        [NEVER] = 2                 'Never apply parameter in APR file
        [EXISTS] = 3                'Apply parameter if its value is not NULL or EMPTY
        [NOEXISTS] = 4              'Apply parameter if its value is EMPTY or does not exists (used to force default values)
        [DEFAULTVALUE] = 5          'Apply parameter if its value is not EMPTY or does not exists, otherwise the default value will be applied
    End Enum

    ''' <summary>The rights an agent holds (SessionVars.SessionAgent.Rights), as PageRights checks them.</summary>
    Public Enum Rights
        Calculation_Show = 1
        Calculation_Edit = 2
    End Enum

    Public Enum AgentType
        Agent = 1
        SuperAdmin = 2
    End Enum

    Public Class Sync
        ''' <summary>
        ''' ReceiveSyncRequest accepts only the two Send types and answers any other value with
        ''' Wrong_request_type.
        ''' </summary>
        Enum RequestType
            SendLicensesSyncRequest = 111
            ReceiveLicensesSyncRequest = 121
            SendOneLicenseSyncRequest = 211
            ReceiveOneLicenseSyncRequest = 221
        End Enum

        Enum ResponseType
            SendLicensesSyncResponse = 131
            ReceiveLicensesSyncResponse = 141
            SendOneLicenseSyncResponse = 231
            ReceiveOneLicenseSyncResponse = 241
        End Enum

        ''' <summary>The Type of the phone licence entry of the server config's ServerSyncs.</summary>
        Enum SyncType
            PhoneLicenses = 151
        End Enum
    End Class

End Class
End Namespace
