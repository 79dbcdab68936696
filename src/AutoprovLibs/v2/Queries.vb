Imports System.Reflection
Imports System.Text
Imports HelpersAutoprov
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2
Public Class Queries

    ''' <summary>
    ''' Reads the licence records that a sync request asks for on the target, and stores a sync
    ''' response's records on the requester.
    ''' </summary>
    Public Class Sync
        Private Shared ReadOnly LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Private Shared ReadOnly LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Private Shared ReadOnly LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Private Shared ReadOnly RemovedPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_phoneids)

        ''' <summary>
        ''' The licence codes changed after the time stamp with their params, the phone rows
        ''' created after it, the older phone rows changed after it, and the removed phone rows.
        ''' </summary>
        Public Shared Function GetLicenses(ByVal timeStamp As Date) As Structures.Sync.SyncResponse
            Dim ret As New Structures.Sync.SyncResponse
            Dim ts As New SQL2.FieldValue("TimeStamp", timeStamp)
            Try
                ret.LicenseCodes = Read(Of Structures.LicenseCode)(String.Format("SELECT * FROM {0} WHERE ChangedDate>@TimeStamp", LicenseCodes), ts)
                ret.LicenseCodesParams = Read(Of Structures.LicenseCodeParams)(String.Format("SELECT P.* FROM {0} AS P JOIN {1} AS C ON C.GUID=P.LicenseCodeGUID WHERE C.ChangedDate>@TimeStamp", LicenseCodesParams, LicenseCodes), ts)
                ret.LicenseCodesPhoneIDs = Read(Of Structures.LicenseCodePhoneId)(String.Format("SELECT * FROM {0} WHERE CreatedDate>@TimeStamp", LicenseCodesPhoneIDs), ts)
                ret.PhoneIdsUpdates = Read(Of Structures.LicenseCodePhoneId)(String.Format("SELECT * FROM {0} WHERE CreatedDate<=@TimeStamp AND ChangedDate>@TimeStamp", LicenseCodesPhoneIDs), ts)
                ret.PhoneIdsDeletes = Read(Of Structures.LicenseCodePhoneId)(String.Format("SELECT * FROM {0}", RemovedPhoneIDs))
            Catch ex As Exception
                ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Exception, ex.Message))
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' One licence by its key, with its params and all its phone rows.
        ''' </summary>
        Public Shared Function GetLicenses(ByVal licenseKey As String) As Structures.Sync.SyncResponse
            Dim ret As New Structures.Sync.SyncResponse
            Dim key As New SQL2.FieldValue("LicenseKey", licenseKey)
            Try
                ret.LicenseCodes = Read(Of Structures.LicenseCode)(String.Format("SELECT * FROM {0} WHERE LicenseKey=@LicenseKey", LicenseCodes), key)
                ret.LicenseCodesParams = Read(Of Structures.LicenseCodeParams)(String.Format("SELECT P.* FROM {0} AS P JOIN {1} AS C ON C.GUID=P.LicenseCodeGUID WHERE C.LicenseKey=@LicenseKey", LicenseCodesParams, LicenseCodes), key)
                ret.LicenseCodesPhoneIDs = Read(Of Structures.LicenseCodePhoneId)(String.Format("SELECT * FROM {0} WHERE LicenseKey=@LicenseKey", LicenseCodesPhoneIDs), key)
            Catch ex As Exception
                ret.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.Exception, ex.Message))
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Updates the phone rows that exist here; others are left out.
        ''' </summary>
        Public Shared Sub UpdatePhoneIDs(ByVal phoneIDs As List(Of Structures.LicenseCodePhoneId))
            For Each phoneID In phoneIDs
                Dim fields As ArrayList = ToFields(phoneID)
                Dim sqlText As New StringBuilder
                sqlText.AppendFormat("UPDATE {0} SET ", LicenseCodesPhoneIDs)
                sqlText.Append(String.Join(", ", fields.Cast(Of SQL2.FieldValue).Select(Function(f) String.Format("`{0}`=@{0}", f.Name))))
                sqlText.Append(" WHERE GUID=@GUID")
                SQL2.ExecuteCommand(sqlText, fields.Cast(Of SQL2.FieldValue).ToArray())
            Next
        End Sub

        ''' <summary>
        ''' The Save* methods insert each row or update the row with its GUID, and count the stored
        ''' and the failed rows. useInternRequest and reserved select nothing here.
        ''' </summary>
        Public Shared Sub SaveLicenseCodes(ByVal useInternRequest As Boolean, ByVal codes As List(Of Structures.LicenseCode), ByRef updateErrors As Integer, ByVal reserved As Integer, ByRef count As Integer)
            For Each code In codes
                Save(LicenseCodes, code, code.GUID, updateErrors, count)
            Next
        End Sub

        Public Shared Sub SaveLicenseCodesParams(ByVal params As List(Of Structures.LicenseCodeParams), ByRef updateErrors As Integer, ByVal reserved As Integer, ByRef count As Integer)
            For Each param In params
                Save(LicenseCodesParams, param, param.GUID, updateErrors, count)
            Next
        End Sub

        Public Shared Sub SaveLicenseCodesPhoneIDs(ByVal phoneIDs As List(Of Structures.LicenseCodePhoneId), ByRef updateErrors As Integer, ByVal reserved As Integer, ByRef count As Integer)
            For Each phoneID In phoneIDs
                Save(LicenseCodesPhoneIDs, phoneID, phoneID.GUID, updateErrors, count)
            Next
        End Sub

        ''' <summary>
        ''' Deletes the phone rows by GUID and counts the rows deleted; a failed delete is an error.
        ''' </summary>
        Public Shared Sub DeletePhoneIDs(ByVal phoneIDs As List(Of Structures.LicenseCodePhoneId), ByRef updateErrors As Integer, ByRef count As Integer)
            For Each phoneID In phoneIDs
                Try
                    Dim sqlText As New StringBuilder
                    sqlText.AppendFormat("DELETE FROM {0} WHERE GUID=@GUID; SELECT ROW_COUNT();", LicenseCodesPhoneIDs)
                    count += Convert.ToInt32(SQL2.GetScalar(sqlText, New SQL2.FieldValue("GUID", phoneID.GUID)))
                Catch
                    updateErrors += 1
                End Try
            Next
        End Sub

        Private Shared Sub Save(ByVal table As String, ByVal record As Object, ByVal guid As String, ByRef updateErrors As Integer, ByRef count As Integer)
            If SQL2.SaveRow(table, ToFields(record), "GUID", guid, False) Then
                count += 1
            Else
                updateErrors += 1
            End If
        End Sub

        Private Shared Function Read(Of T As New)(ByVal sqlText As String, ByVal ParamArray fields() As SQL2.FieldValue) As List(Of T)
            Return HelpersObnorelPublic.Data.DataTableToList(Of T)(SQL2.GetDataTable(New StringBuilder(sqlText), fields))
        End Function

        ''' <summary>
        ''' The record's column fields (not its lists) as field values.
        ''' </summary>
        Private Shared Function ToFields(ByVal record As Object) As ArrayList
            Dim fields As New ArrayList
            For Each fi As FieldInfo In record.GetType().GetFields()
                If Not GetType(IList).IsAssignableFrom(fi.FieldType) Then fields.Add(New SQL2.FieldValue(fi.Name, fi.GetValue(record)))
            Next
            Return fields
        End Function
    End Class

End Class
End Namespace
