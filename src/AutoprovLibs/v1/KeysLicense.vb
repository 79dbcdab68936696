Imports System.Text
Imports HelpersAutoprov
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v1
''' <summary>
''' Makes licence keys, and finds and registers the phone slots of the keys (Autoprovisioning).
''' </summary>
Public Class KeysLicense

    Private ReadOnly licenseCodesTable As String

    ''' <summary>
    ''' trialDays, code and the phone-ID and params tables are kept by the callers' form only; no
    ''' caller shows a use for them here.
    ''' </summary>
    Public Sub New(ByVal trialDays As Integer, ByVal code As String, ByVal licenseCodesTable As String, ByVal phoneIdsTable As String, ByVal paramsTable As String)
        Me.licenseCodesTable = licenseCodesTable
    End Sub

    ''' <summary>
    ''' A new key of four dashed groups of five letters and digits that is not yet in the
    ''' licence-codes table. The arguments select nothing here.
    ''' </summary>
    Public Function GenerateLicenseKey(ByVal isTrial As Boolean, ByVal keyDate As Date, ByVal flag As Boolean) As String
        Dim licenseKey As String
        Dim sqlText As New StringBuilder
        sqlText.AppendFormat("SELECT COUNT(*) FROM {0} WHERE LicenseKey=@LicenseKey", licenseCodesTable)
        Do
            Dim groups As New List(Of String)
            For i As Integer = 1 To 4
                groups.Add(Common.GetRandomString(5, HelpersObnorelPublic.Enums.RamdomType.Numbers Or HelpersObnorelPublic.Enums.RamdomType.UpperCase))
            Next
            licenseKey = String.Join("-", groups)
        Loop While Convert.ToInt32(SQL2.GetScalar(sqlText, New SQL2.FieldValue("LicenseKey", licenseKey))) > 0
        Return licenseKey
    End Function

    Public Class Autoprovisioning
        Private Shared ReadOnly LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Private Shared ReadOnly LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Private Shared ReadOnly LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

        ''' <summary>
        ''' The scheme's keys that have a slot for the machine. A row of the machine (by PhoneId or
        ''' its MD5) is AVAILABLE, a row of its previous ID AVAILABLE_MAINTAIN_LVC, both unless
        ''' banned; a key with fewer rows registered to other machines than its LicenseCounter and
        ''' no row of this machine lists one open entry (empty GUID). Other rows are NOT_AVAILABLE,
        ''' and keys with no available slot are left out.
        ''' </summary>
        Public Function GetPossibleLicenseKeys(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String) As List(Of JugglerKey)
            Dim keys As New List(Of JugglerKey)
            Dim machineMD5 As String = Crypt.MD5.MD5Hash(machineID, Crypt.MD5.MD5Format.Hex)
            Dim prevMD5 As String = If(String.IsNullOrEmpty(prevMachineID), Nothing, Crypt.MD5.MD5Hash(prevMachineID, Crypt.MD5.MD5Format.Hex))

            Dim sqlText As New StringBuilder
            sqlText.AppendFormat("SELECT * FROM {0} WHERE SchemeGUID=@SchemeGUID ORDER BY CreatedDate", LicenseCodes)
            For Each codeRow As DataRow In SQL2.GetDataTable(sqlText, New SQL2.FieldValue("SchemeGUID", schemeGUID)).Rows
                Dim key As JugglerKey = HelpersObnorelPublic.Data.DataRowToGeneric(Of JugglerKey)(codeRow)
                Dim ownRow As Boolean = False
                Dim registeredToOthers As Integer = 0

                sqlText = New StringBuilder
                sqlText.AppendFormat("SELECT * FROM {0} WHERE LicenseKey=@LicenseKey ORDER BY CreatedDate", LicenseCodesPhoneIDs)
                For Each phoneRow As DataRow In SQL2.GetDataTable(sqlText, New SQL2.FieldValue("LicenseKey", key.LicenseKey)).Rows
                    Dim phone As JugglerKey.JugglerKeyPhoneID = HelpersObnorelPublic.Data.DataRowToGeneric(Of JugglerKey.JugglerKeyPhoneID)(phoneRow)
                    Dim status As HelpersAutoprov.Enums.PhoneStatus = CType(CInt(phoneRow("PhoneStatus")), HelpersAutoprov.Enums.PhoneStatus)
                    Dim banned As Boolean = (status = HelpersAutoprov.Enums.PhoneStatus.Banned)
                    If phone.PhoneId = machineID OrElse phone.MD5 = machineMD5 Then
                        ownRow = True
                        phone.PhoneStatus = If(banned, AutoprovConsts.PHONE_STATUS.NOT_AVAILABLE, AutoprovConsts.PHONE_STATUS.AVAILABLE)
                    Else
                        If status = HelpersAutoprov.Enums.PhoneStatus.Registered Then registeredToOthers += 1
                        If prevMD5 IsNot Nothing AndAlso (phone.PhoneId = prevMachineID OrElse phone.MD5 = prevMD5) AndAlso Not banned Then
                            phone.PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE_MAINTAIN_LVC
                        Else
                            phone.PhoneStatus = AutoprovConsts.PHONE_STATUS.NOT_AVAILABLE
                        End If
                    End If
                    key.PhoneIDs.Add(phone)
                Next
                If Not ownRow AndAlso registeredToOthers < key.LicenseCounter Then
                    key.PhoneIDs.Add(New JugglerKey.JugglerKeyPhoneID With {.GUID = "", .LicenseKey = key.LicenseKey, .PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE})
                End If
                If key.PhoneIDs.Exists(Function(x) x.PhoneStatus <> AutoprovConsts.PHONE_STATUS.NOT_AVAILABLE) Then
                    key.Params = ReadParams(key.GUID)
                    keys.Add(key)
                End If
            Next
            Return keys
        End Function

        ''' <summary>
        ''' The params row's NAME=VALUE lines, each split at its first "=".
        ''' </summary>
        Private Function ReadParams(ByVal licenseCodeGUID As String) As List(Of AutoprovLibs.v2.Structures.LicenseCodeParam)
            Dim params As New List(Of AutoprovLibs.v2.Structures.LicenseCodeParam)
            Dim row As DataRow = SQL2.SELECT_ROW_FROM_TABLE(LicenseCodesParams, licenseCodeGUID, "LicenseCodeGUID", "")
            If row IsNot Nothing Then
                For Each line As String In Split(Common.NotNullValue(row("Params"), GetType(String)), Environment.NewLine)
                    If line > "" AndAlso line.IndexOf("=") > -1 Then params.Add(New AutoprovLibs.v2.Structures.LicenseCodeParam With {.Name = line.Substring(0, line.IndexOf("=")), .Value = line.Substring(line.IndexOf("=") + 1)})
                Next
            End If
            Return params
        End Function

        ''' <summary>
        ''' The row with phoneIdGUID, or for an empty GUID the key's row of this machine, or Nothing.
        ''' </summary>
        Private Function FindPhoneRow(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String) As String
            If phoneIdGUID > "" Then Return phoneIdGUID
            Dim sqlText As New StringBuilder
            sqlText.AppendFormat("SELECT GUID FROM {0} WHERE LicenseKey=@LicenseKey AND (PhoneId=@PhoneId OR MD5=@MD5) LIMIT 1", LicenseCodesPhoneIDs)
            Dim guid As Object = SQL2.GetScalar(sqlText, New SQL2.FieldValue("LicenseKey", licenseKey), New SQL2.FieldValue("PhoneId", machineID), New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(machineID, Crypt.MD5.MD5Format.Hex)))
            Return If(guid Is Nothing, Nothing, guid.ToString())
        End Function

        ''' <summary>
        ''' Registers the machine on the row with phoneIdGUID, or with an empty GUID on the key's
        ''' row of this machine or a new one. True when the row was stored. setInitiated selects
        ''' nothing here.
        ''' </summary>
        Public Function RegPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
            Dim fields As New ArrayList
            fields.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            fields.Add(New SQL2.FieldValue("PhoneId", machineID))
            fields.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(machineID, Crypt.MD5.MD5Format.Hex)))
            fields.Add(New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Registered)))
            Return SQL2.SaveRow(LicenseCodesPhoneIDs, fields, "GUID", FindPhoneRow(phoneIdGUID, licenseKey, machineID), False)
        End Function

        ''' <summary>
        ''' Sets the row with phoneIdGUID, or the key's row of this machine, Unregistered. True when
        ''' a row was stored.
        ''' </summary>
        Public Function UnregPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
            Dim guid As String = FindPhoneRow(phoneIdGUID, licenseKey, machineID)
            If guid Is Nothing Then Return False
            Dim sqlText As New StringBuilder
            sqlText.AppendFormat("UPDATE {0} SET PhoneStatus=@PhoneStatus WHERE GUID=@GUID AND LicenseKey=@LicenseKey; SELECT ROW_COUNT();", LicenseCodesPhoneIDs)
            Return Convert.ToInt32(SQL2.GetScalar(sqlText, New SQL2.FieldValue("PhoneStatus", CInt(HelpersAutoprov.Enums.PhoneStatus.Unregistered)), New SQL2.FieldValue("GUID", guid), New SQL2.FieldValue("LicenseKey", licenseKey))) > 0
        End Function

        ''' <summary>
        ''' A licence key with its phone slots and params, as GetPossibleLicenseKeys finds it.
        ''' </summary>
        Public Class JugglerKey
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
            Public BrandID As Integer
            Public LicenseKey As String
            Public Deleted As Boolean
            Public IsActive As Boolean
            Public IsTestKey As Boolean
            Public LicenseCounter As Integer
            Public Factor As Double
            Public LicenseDate As Date
            Public RequestedOn As Date
            Public ValidUntil As Date
            Public CreatedDate As Date
            Public ChangedDate As Date
            Public PhoneIDs As New List(Of JugglerKeyPhoneID)
            Public Params As New List(Of AutoprovLibs.v2.Structures.LicenseCodeParam)

            ''' <summary>
            ''' A phone slot; PhoneStatus tells whether the asking machine may take it.
            ''' </summary>
            Public Class JugglerKeyPhoneID
                Public GUID As String
                Public LicenseKey As String
                Public PhoneStatus As AutoprovConsts.PHONE_STATUS
                Public PhoneId As String
                Public MD5 As String
                Public CreatedDate As Date
                Public LastVersionUpdate As Date
                Public LocalIP As String
                Public SoftwareVersion As String
                Public WinUser As String
            End Class
        End Class
    End Class

End Class
End Namespace
