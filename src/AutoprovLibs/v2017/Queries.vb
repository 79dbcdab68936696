' Builds and runs SQL text for an auto-provisioning service: it prunes and counts poll requests,
' writes request logs, finds accounts by internal credentials, SIP fields or PC information, and
' manages phone license keys. Each query is assembled in a StringBuilder, with string values
' passed through SqlValue before being placed inside quotes, and is then handed to the SQL2
' helpers to execute or select. Poll handling forms one path: addPollRequest inserts or refreshes
' a row per LICID and records a monthly incoming row, removeOldPolls deletes stale rows, and
' GetActivePolls counts recent rows from other LICIDs. Three getAccount overloads share one
' selection rule, while the PcInfo overload matches on a stored machine attribute instead. The
' nested PhoneLicensing class reads license codes, creates a trial key when a scheme and machine
' have none, and passes phone registration to the v1 KeysLicense classes.
Imports System.DirectoryServices
Imports System.Text
Imports System.Web
Imports HelpersObnorelPublic
Imports HelpersAutoprov

Namespace AutoprovLibs.v2017
    ''' <summary>
    ''' Every member is Shared and the class keeps no instance state; the only values held between
    ''' calls are the table names resolved in dbTables.
    ''' </summary>
    Public Class Queries
        ''' <summary>
        ''' Physical table names are resolved from the AutoprovConsts.dbTables enum through
        ''' DB.GetTableName by the shared field initializers, and every PhoneLicensing method builds
        ''' its SQL from these fields or passes them on.
        ''' </summary>
        Private Class dbTables
            Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
            Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
            Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

            ''' <summary>
            ''' SUPERADMIN_RemoveLicense copies rows into these two archive tables with INSERT ...
            ''' SELECT *, so their columns must match LicenseCodes and LicenseCodesPhoneIDs one for
            ''' one and in the same order.
            ''' </summary>
            Friend Shared license_INTERNAL_removed_keys As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_keys)
            Friend Shared license_INTERNAL_removed_phoneids As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_phoneids)
        End Class

        ''' <summary>
        ''' Prepares a value for a single-quoted SQL literal by doubling each backslash and each
        ''' single quote, so O'Brien\x becomes O''Brien\\x; the caller still supplies the
        ''' surrounding quotes.
        ''' </summary>
        Private Shared Function SqlValue(ByVal value As String) As String
            ' Nothing is returned as is; AppendFormat and String.Format render a null argument as
            ' an empty string, so the literal becomes ''.
            If value Is Nothing Then Return value
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

        Public Shared Function removeOldPolls(ByVal schemeGUID As String, ByVal pollTimer As Integer) As Boolean
            ' The cutoff is extended by 9 seconds past the poll interval: with pollTimer 60, only
            ' rows whose PollDate is more than 69 seconds old are deleted.
            pollTimer += 9

            Dim tblPolls As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim sqlText As New StringBuilder

            sqlText.AppendFormat("DELETE FROM {0}", tblPolls)
            ' The cutoff uses the local clock and Common.MySqlDate, the same clock and formatter
            ' addPollRequest uses to write PollDate, so both sides of the comparison share one
            ' time base.
            sqlText.AppendFormat(" WHERE PollDate<'{0}'", Common.MySqlDate(Now.AddSeconds(-pollTimer), True))
            sqlText.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))

            ' Returns whatever SQL2.ExecuteCommand reports; deleting zero rows is not treated
            ' differently here.
            Return SQL2.ExecuteCommand(sqlText)
        End Function

        ''' <summary>
        ''' Counts the accounts of one scheme that are active and not deleted and whose group is
        ''' also active, not deleted and in the same scheme.
        ''' </summary>
        Public Shared Function getSchemeAccountsCounter(ByVal schemeGUID As String) As Integer
            Dim tblAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tblGroups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
            Dim sqlText As New StringBuilder

            ' The comma join together with grou.GUID=acc.groupGUID acts as an inner join, so an
            ' account with no matching group row is not counted.
            sqlText.AppendFormat("SELECT COUNT(*) FROM {0} AS acc, {1} AS grou", tblAccounts, tblGroups)
            sqlText.Append(" WHERE grou.GUID=acc.groupGUID")
            sqlText.AppendFormat(" AND grou.schemeGUID='{0}'", SqlValue(schemeGUID))
            sqlText.AppendFormat(" AND acc.schemeGUID='{0}'", SqlValue(schemeGUID))
            sqlText.Append(" AND grou.Deleted=0")
            sqlText.Append(" AND grou.active=1")
            sqlText.Append(" AND acc.Deleted=0")
            sqlText.Append(" AND acc.active=1")

            ' The scalar goes through Common.NotNullValue with the Integer type before being
            ' returned as the count.
            Return Common.NotNullValue(SQL2.GetScalar(sqlText), GetType(Integer))
        End Function

        ''' <summary>
        ''' Writes one log row per client request, including request credentials and the error code,
        ''' and reports success as a Boolean.
        ''' </summary>
        Public Shared Function addLog(ByVal schemeGUID As String, ByVal accountGUID As String, ByVal reqLIC As String, ByVal reqLCID As String, ByVal LicenseKey As String, ByVal VersionID As String,
                                      ByVal WindowsUser As String, ByVal LocalIP As String,
                                      ByVal reqDisplayName As String, ByVal reqUsername As String, ByVal reqAuthUsername As String, ByVal reqPassword As String,
                                      ByVal reqIntUsername As String, ByVal reqIntPassword As String,
                                      ByVal errorIndex As AutoprovConsts.ErrorTypes, ByVal responseParams As String) As Boolean
            ' The new GUID is used both as the GUID column value and as the key value passed to
            ' SaveRow, so the saved row is identified by it.
            Dim logGUID As String = Common.NewGUID(32)
            Dim myList As New ArrayList
            myList.Add(New SQL2.FieldValue("GUID", logGUID))
            myList.Add(New SQL2.FieldValue("schemeGUID", schemeGUID))
            myList.Add(New SQL2.FieldValue("accountGUID", accountGUID))
            myList.Add(New SQL2.FieldValue("reqLCID", reqLCID))
            myList.Add(New SQL2.FieldValue("reqLIC", reqLIC))
            myList.Add(New SQL2.FieldValue("LicenseKey", LicenseKey))
            myList.Add(New SQL2.FieldValue("VersionID", VersionID))
            myList.Add(New SQL2.FieldValue("WindowsUser", WindowsUser))
            myList.Add(New SQL2.FieldValue("LocalIP", LocalIP))
            myList.Add(New SQL2.FieldValue("reqDisplayName", reqDisplayName))
            myList.Add(New SQL2.FieldValue("reqUsername", reqUsername))
            myList.Add(New SQL2.FieldValue("reqAuthUsername", reqAuthUsername))
            myList.Add(New SQL2.FieldValue("reqPassword", reqPassword))
            myList.Add(New SQL2.FieldValue("reqIntUsername", reqIntUsername))
            myList.Add(New SQL2.FieldValue("reqIntPassword", reqIntPassword))
            ' The enum is stored as its integer value, so the column holds numbers rather than
            ' names.
            myList.Add(New SQL2.FieldValue("errorIndex", CInt(errorIndex)))
            myList.Add(New SQL2.FieldValue("responseParams", responseParams))

            Dim cmdResult As Boolean = False
            ' Any exception raised while resolving the table or saving is swallowed and the method
            ' returns False, so a logging failure does not reach the caller as an exception.
            Try
                Dim tblLogs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)
                cmdResult = SQL2.SaveRow(tblLogs, myList, "GUID", logGUID, True)
            Catch ex As Exception
            End Try

            Return cmdResult
        End Function

        ''' <summary>
        ''' Counts poll rows from LICIDs other than the caller's that are still recent for any
        ''' scheme in the table, each scheme using its own window.
        ''' </summary>
        Public Shared Function GetActivePolls(licPollTimer As Integer, DT_schemes As DataTable, LICID As String) As Integer
            Dim sqlText As New StringBuilder
            ' The caller's own LICID is excluded, so the count reflects only other clients polling
            ' the same schemes.
            sqlText.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))

            ' counter starts at -1 so the first row sees 0 and opens the double parenthesis; later
            ' rows add " OR (" groups. For two schemes the filter is: LICID<>'x' AND ((
            ' SchemeGUID='a' AND PollDate>'t1') OR ( SchemeGUID='b' AND PollDate>'t2')).
            Dim counter As Integer = -1
            For Each DR_scheme As DataRow In DT_schemes.Rows
                Dim PollTimer As Integer = DR_scheme("PollTimer")
                ' A scheme PollTimer of 0 falls back to the license-wide licPollTimer.
                If PollTimer = 0 Then
                    PollTimer = licPollTimer
                End If
                ' The window reaches PollTimer plus one second back: with PollTimer 60, rows newer
                ' than now minus 61 seconds count as active.
                Dim activeDate As Date = Now.AddSeconds(-PollTimer - 1)

                counter += 1
                sqlText.Append(IIf(counter = 0, " AND ((", " OR ("))
                sqlText.AppendFormat(" SchemeGUID='{0}'", SqlValue(Convert.ToString(DR_scheme("GUID"))))
                sqlText.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(activeDate, True))
                sqlText.Append(")")
                ' The outer parenthesis is closed only after the last row; with an empty table no
                ' group is opened, so the filter is only the LICID test and every other LICID row
                ' counts.
                If counter = DT_schemes.Rows.Count - 1 Then
                    sqlText.Append(")")
                End If
            Next

            Dim tblPolls As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Return SQL2.SELECT_COUNT_FROM_TABLE(tblPolls, sqlText.ToString)
        End Function

        ''' <summary>
        ''' Same count as the DataTable overload, but the scheme list is typed and the closing
        ''' parenthesis is added after the loop.
        ''' </summary>
        Public Shared Function GetActivePolls(licPollTimer As Integer, schemes As List(Of AutoprovLibs.v2.Structures.DB.Scheme), LICID As String) As Integer
            Dim sqlText As New StringBuilder
            sqlText.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))

            Dim counter As Integer = -1
            For Each scheme In schemes
                ' A scheme pollTimer of 0 takes licPollTimer, e.g. 0 with licPollTimer 30 gives a
                ' 31-second window.
                Dim PollTimer As Integer = If(scheme.pollTimer = 0, licPollTimer, scheme.pollTimer)
                Dim activeDate As Date = Now.AddSeconds(-PollTimer - 1)

                counter += 1
                sqlText.Append(IIf(counter = 0, " AND ((", " OR ("))
                sqlText.AppendFormat(" SchemeGUID='{0}'", SqlValue(scheme.GUID))
                sqlText.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(activeDate, True))
                sqlText.Append(")")
            Next
            ' counter stays -1 for an empty list, so no parenthesis is added and the filter
            ' remains only LICID<>'x'.
            If counter > -1 Then
                sqlText.Append(")")
            End If

            Dim tblPolls As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Return SQL2.SELECT_COUNT_FROM_TABLE(tblPolls, sqlText.ToString)
        End Function

        ''' <summary>
        ''' Returns the number of client polls for a specific preiod of time
        ''' </summary>
        ''' <param name="pollTimer"></param>
        ''' <param name="schemeGUID"></param>
        ''' <param name="LICID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetActivePolls(pollTimer As Integer, schemeGUID As String, LICID As String) As Integer
            ' Single-scheme form of the same count: rows in this scheme, from other LICIDs, with
            ' PollDate inside the last pollTimer plus one seconds.
            Dim tblPolls As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim sqlText As New StringBuilder
            Dim activeDate As Date = Now.AddSeconds(-pollTimer - 1)

            sqlText.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))
            sqlText.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))
            sqlText.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(activeDate, True))

            Return SQL2.SELECT_COUNT_FROM_TABLE(tblPolls, sqlText.ToString)
        End Function

        ''' <summary>
        ''' Returns the number of PollRequests for each SchemeGUID for a specific preiod of time
        ''' </summary>
        ''' <param name="pollTimer"></param>
        ''' <param name="schemeGUID">SchemeGUID filter (no filtering if schemeGUID="")</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function GetActivePolls(pollTimer As Integer, schemeGUID As String) As DataTable
            ' Returns one row per SchemeGUID with its PollCount over the last pollTimer plus one
            ' seconds, optionally narrowed to a single scheme.
            Dim tblPolls As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim sqlText As New StringBuilder
            Dim activeDate As Date = Now.AddSeconds(-pollTimer - 1)

            sqlText.Append("SELECT SchemeGUID, COUNT(*) AS PollCount")
            sqlText.AppendFormat(" FROM {0}", tblPolls)
            sqlText.Append(" WHERE")
            sqlText.AppendFormat(" PollDate>'{0}'", Common.MySqlDate(activeDate, True))
            ' VB string comparison treats Nothing as an empty string, so both Nothing and "" skip
            ' the scheme filter and every scheme is grouped.
            If schemeGUID > "" Then
                sqlText.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))
            End If
            sqlText.Append(" GROUP BY SchemeGUID")

            Return SQL2.GetDataTable(sqlText)
        End Function

        ''' <summary>
        ''' Records that a client with this LICID has just polled, first by INSERT and, if that
        ''' throws, by UPDATE of the rows with the same LICID; the monthly incoming record is always
        ''' attempted afterwards.
        ''' </summary>
        Public Shared Function addPollRequest(LICID As String, LCID As Integer, SchemeGUID As String, AccountGUID As String, EnableLogPolls As Boolean) As Boolean
            Dim cmdResult As Boolean = False
            Dim tblPollRequests As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)

            ' The date is formatted once with its quotes already added, so the INSERT and the
            ' fallback UPDATE write the same PollDate.
            Dim dbPollDate As String = String.Format("'{0}'", Common.MySqlDate(Now, True))

            Try
                Dim sqlText As StringBuilder
                Try
                    sqlText = New StringBuilder
                    sqlText.AppendFormat("INSERT INTO {0} (LICID, LCID, SchemeGUID, AccountGUID, PollDate) VALUES (", tblPollRequests)
                    sqlText.AppendFormat("'{0}',", SqlValue(LICID))
                    ' LCID is written as a quoted literal here but unquoted in the UPDATE below;
                    ' both carry the same integer.
                    sqlText.AppendFormat("'{0}',", LCID)
                    sqlText.AppendFormat("'{0}',", SqlValue(SchemeGUID))
                    sqlText.AppendFormat("'{0}',", SqlValue(AccountGUID))
                    sqlText.AppendFormat("{0})", dbPollDate)

                    ' Only an exception moves on to the UPDATE; a False result from the INSERT is
                    ' kept and returned without retrying.
                    cmdResult = SQL2.ExecuteCommand(sqlText)
                Catch ex As Exception
                    Try
                        sqlText = New StringBuilder
                        sqlText.AppendFormat("UPDATE {0} SET", tblPollRequests)
                        sqlText.AppendFormat(" LCID={0},", LCID)
                        sqlText.AppendFormat(" SchemeGUID='{0}',", SqlValue(SchemeGUID))
                        sqlText.AppendFormat(" AccountGUID='{0}',", SqlValue(AccountGUID))
                        sqlText.AppendFormat(" PollDate={0}", dbPollDate)
                        ' Every row whose LICID matches is rewritten with the new scheme, account,
                        ' LCID and PollDate.
                        sqlText.AppendFormat(" WHERE LICID='{0}'", SqlValue(LICID))

                        cmdResult = SQL2.ExecuteCommand(sqlText)
                    Catch ex1 As Exception
                        ' When both statements fail the error is only logged and cmdResult stays
                        ' False.
                        HelpersAutoprov.Log.WriteLog("Queries2.XWCG.addPollRequest()", ex1.Message)
                    End Try
                End Try
            Finally
                ' Runs in the Finally block, so the monthly incoming record is attempted whether
                ' the poll row was saved or not; its own errors are only logged and do not change
                ' the return value.
                Try
                    AddPollIncoming(SchemeGUID, LICID)
                Catch ex As Exception
                    HelpersAutoprov.Log.WriteLog("Queries2.XWCG.AddPollIncoming()", ex.Message)
                End Try
            End Try

            ' Logs a plain RETURN FALSE marker whenever neither statement reported success.
            If Not cmdResult Then
                HelpersAutoprov.Log.WriteLog("Queries2.XWCG.addPollRequest()", "RETURN FALSE")
            End If

            Return cmdResult
        End Function

        ''' <summary>
        ''' Se guarda un registro por mes de cada SchemeCode+LICID.
        ''' Asi el porcentaje depende directamente del numero de instalaciones, no el numero de reinicios o polls.
        ''' 
        ''' </summary>
        ''' <param name="schemeGUID"></param>
        ''' <param name="licid"></param>
        ''' <returns></returns>
        ''' <remarks>Se usa la tabla "ninja_poll_incoming" porque se plantea una tabla para almacenar polls con las STRING key y contador.
        ''' Con este contador se podría distribuir.</remarks>
        Private Shared Function AddPollIncoming(schemeGUID As String, licid As String) As Boolean
            ' Returns False when a row for this scheme and LICID already exists in the current
            ' month, so False here does not signal an error.
            Dim tblPollIncoming As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming)
            Dim sqlText As New StringBuilder

            ' The window covers the whole current calendar month: for a leap-year February it runs
            ' from the 1st at 00:00:00 to the 29th at 23:59:59.
            Dim dt_start As Date = New Date(Today.Year, Today.Month, 1)
            ' Adding a month and subtracting one second yields the last second of the month
            ' whatever its length; BETWEEN includes both ends.
            Dim dt_end As Date = dt_start.AddMonths(1).AddSeconds(-1)
            sqlText.AppendFormat("SchemeGUID='{0}'", SqlValue(schemeGUID))
            sqlText.AppendFormat(" AND LICID='{0}'", SqlValue(licid))
            sqlText.AppendFormat(" AND CreatedDate BETWEEN '{0}' AND '{1}'", Common.MySqlDate(dt_start, True), Common.MySqlDate(dt_end, True))

            ' The count is checked before the insert, so repeated polls in the same month add
            ' nothing; the bounds use Today while CreatedDate stores Now.
            If SQL2.SELECT_COUNT_FROM_TABLE(tblPollIncoming, sqlText.ToString) = 0 Then
                Dim dataList As New ArrayList
                dataList.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                dataList.Add(New SQL2.FieldValue("LICID", licid))
                dataList.Add(New SQL2.FieldValue("CreatedDate", Now))

                ' The key column is GUID with an empty key value; only SchemeGUID, LICID and
                ' CreatedDate are supplied.
                Return SQL2.SaveRow(tblPollIncoming, dataList, "GUID", "", True)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True when at least one group row with this GUID is active and not deleted; the
        ''' getAccount overloads use it to choose among candidate accounts.
        ''' </summary>
        Shared Function groupIsActive(ByVal groupGUID As String) As Boolean
            Dim tblGroups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
            Dim WHERE As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", SqlValue(groupGUID))

            Return (SQL2.SELECT_COUNT_FROM_TABLE(tblGroups, WHERE) > 0)
        End Function

        ''' <summary>
        ''' Looks up an account across all schemes by its internal username and password, preferring
        ''' one whose group is active.
        ''' </summary>
        Shared Function getAccount(ByVal intUsername As String, ByVal intPassword As String) As DataRow
            ' FUNCION PARA ANYWHERE - NO LICENCIA - SCHEMECODE - TELEFONIA/DIGIPOS (EVENTOS) - PANELES
            ' No se tienen enconta los IP-Settings (Lista de GroupGUIDs excluidos)
            Dim accountDR As DataRow = Nothing

            Dim tblAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim sqlText As New StringBuilder
            sqlText.Append(" active=1")
            sqlText.Append(" AND Deleted=0")
            sqlText.AppendFormat(" AND IntUsername='{0}'", SqlValue(intUsername))
            sqlText.AppendFormat(" AND Intpassword='{0}'", SqlValue(intPassword))
            ' These two clauses stop empty arguments from matching accounts whose stored internal
            ' credentials are empty.
            sqlText.Append(" AND intUsername>''")
            sqlText.Append(" AND intPassword>''")
            Dim DT_accounts As DataTable = SQL2.SELECT_FROM_TABLE(tblAccounts, sqlText.ToString, "")

            ' Candidates with a group are tried first, in the order they were read, and the first
            ' whose group passes groupIsActive is returned.
            Dim DRWs_account() As DataRow = DT_accounts.Select("GroupGUID>''")
            For Each DRW_account As DataRow In DRWs_account
                If groupIsActive(DRW_account("GroupGUID")) Then
                    accountDR = DRW_account
                    Exit For
                End If
            Next

            ' If no grouped candidate has an active group, the first account with an empty
            ' GroupGUID is used; accounts whose group is inactive are never returned.
            If accountDR Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                accountDR = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return accountDR
        End Function

        ''' <summary>
        ''' Finds an account in a scheme whose credential row matches each field the caller forces,
        ''' then applies the same active-group rule as the other overloads.
        ''' </summary>
        Shared Function getAccount(ByVal schemeGUID As String, ByVal forceDisplayName As Integer, ByVal forceUsername As Integer, ByVal forceAuthUsername As Integer, ByVal forcePassword As Integer, ByVal displayName As String, ByVal username As String, ByVal authUsername As String, ByVal password As String) As DataRow
            Dim accountDR As DataRow = Nothing

            Dim sqlText As New StringBuilder
            Dim tblAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tblCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            ' Only ACC.GUID and ACC.GroupGUID are selected, so the returned row carries no
            ' credential values.
            Dim strFIELDS As String = "ACC.GUID, ACC.GroupGUID"

            ' With no force flag set the LEFT JOIN keeps accounts that have no credential row; any
            ' forced CRE clause removes them, since comparisons with NULL columns fail in WHERE.
            sqlText.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", strFIELDS, tblAccounts, tblCredentials)
            sqlText.Append(" ON ACC.GUID=CRE.AccountGUID")
            sqlText.Append(" WHERE ACC.active=1")
            sqlText.Append(" AND ACC.Deleted=0")
            sqlText.AppendFormat(" AND ACC.SchemeGUID='{0}'", SqlValue(schemeGUID))
            ' The Integer flags are used as Booleans: any nonzero value adds the clause, which
            ' requires the stored value to be non-empty and equal to the argument.
            If forceDisplayName Then sqlText.AppendFormat(" AND CRE.DisplayName>'' AND CRE.DisplayName='{0}'", SqlValue(displayName))
            If forceUsername Then sqlText.AppendFormat(" AND CRE.Username>'' AND CRE.Username='{0}'", SqlValue(username))
            If forceAuthUsername Then sqlText.AppendFormat(" AND CRE.AuthUsername>'' AND CRE.AuthUsername='{0}'", SqlValue(authUsername))
            If forcePassword Then sqlText.AppendFormat(" AND CRE.Password>'' AND CRE.Password='{0}'", SqlValue(password))
            ' An account can appear once per credential row; sorting by CredentialsIndex places
            ' rows with lower indexes first in the fetched table.
            sqlText.Append(" ORDER BY CRE.CredentialsIndex ASC")

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sqlText)
            Dim DRWs_account() As DataRow = DT_accounts.Select("GroupGUID>''")
            For Each DRW_account As DataRow In DRWs_account
                If groupIsActive(DRW_account("GroupGUID")) Then
                    accountDR = DRW_account
                    Exit For
                End If
            Next
            If accountDR Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                accountDR = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return accountDR
        End Function

        ''' <summary>
        ''' Read Account that matches the given PcInfo
        ''' </summary>
        ''' <param name="pcInfoFound">By reference value to inform that the account has a pcinfo matching with the provided data</param>
        ''' <param name="schemeGUID">Filter to limite the search into a Scheme</param>
        ''' <param name="windowsUser">Local user that runs the client request\poll</param>
        ''' <param name="workgroup">Windows workgroup included in the client request\poll</param>
        ''' <param name="domain">Windows domain included in the client request\poll</param>
        ''' <param name="computerName">Computer name included in the client request\poll. This value can not be setup to any other value by the client.</param>
        ''' <param name="pcIP">IP Address included in the client request\poll</param>
        ''' <returns></returns>
        Shared Function getAccount(ByRef pcInfoFound As Boolean, ByVal schemeGUID As String, ByVal windowsUser As String, ByVal workgroup As String, ByVal domain As String, ByVal computerName As String, ByVal pcIP As String) As DataRow
            Dim accountDR As DataRow = Nothing
            Dim sqlText As New StringBuilder

            Dim tblAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tblCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Dim strFIELDS As String = "ACC.GUID, ACC.GroupGUID, ACC.PcInfo, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
            sqlText.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", strFIELDS, tblAccounts, tblCredentials)
            sqlText.Append(" ON ACC.GUID=CRE.AccountGUID")
            sqlText.Append(" WHERE ACC.active=1")
            sqlText.Append(" AND ACC.Deleted=0")
            sqlText.Append(" AND CRE.CredentialsIndex=0")
            sqlText.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlValue(schemeGUID))
            sqlText.AppendFormat(" AND ACC.pcInfo>''")
            sqlText.AppendFormat(" ORDER BY CredentialsIndex ASC")

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sqlText)

            For Each dr_account As DataRow In DT_accounts.Rows
                ' pcInfo holds segments separated by "||", and only the first is used; e.g.
                ' "x|abc||y|z" gives type text "x" and data "abc", while "y|z" is ignored.
                Dim PcInfoData() As String = Split(dr_account("pcInfo"), "||")
                Dim pcInfoTypeFromAccount As AutoprovConsts.PcInfoTypes = AutoprovConsts.PcInfoTypes.NotSet
                Dim pcInfoDataFromAccount As String = ""
                If PcInfoData.Length > 0 Then
                    Dim tmpData() As String = Split(PcInfoData(0), "|")
                    ' A non-numeric type part leaves the type NotSet, so that account can never
                    ' match.
                    If tmpData.Length > 0 AndAlso IsNumeric(tmpData(0)) Then pcInfoTypeFromAccount = CType(CInt(tmpData(0)), AutoprovConsts.PcInfoTypes)
                    If tmpData.Length > 1 Then pcInfoDataFromAccount = tmpData(1)
                End If

                Dim pcInfoDataFromClientRequest As String = ""
                ' pcInfoFound is overwritten for every row read, so after the loop it describes
                ' the matched row or, when nothing matched, the last row; with no rows it keeps
                ' the caller's value.
                pcInfoFound = Not (pcInfoTypeFromAccount = AutoprovConsts.PcInfoTypes.NotSet)
                ' Each stored type selects which client argument to compare against; a type not
                ' listed leaves the client value empty, so it never matches.
                Select Case pcInfoTypeFromAccount
                    Case AutoprovConsts.PcInfoTypes.WindowsUser : pcInfoDataFromClientRequest = windowsUser
                    Case AutoprovConsts.PcInfoTypes.WindowsWorkgroup : pcInfoDataFromClientRequest = workgroup
                    Case AutoprovConsts.PcInfoTypes.WindowsDomain : pcInfoDataFromClientRequest = domain
                    Case AutoprovConsts.PcInfoTypes.WindowsComputerName : pcInfoDataFromClientRequest = computerName
                    Case AutoprovConsts.PcInfoTypes.ComputerIPAddress : pcInfoDataFromClientRequest = pcIP
                End Select
                ' Both values must be non-empty, and the comparison ignores case, so "PC-01"
                ' matches "pc-01".
                If pcInfoDataFromAccount > "" And pcInfoDataFromClientRequest > "" Then
                    If pcInfoDataFromAccount.ToLower = pcInfoDataFromClientRequest.ToLower Then
                        If groupIsActive(dr_account("GroupGUID")) Then
                            accountDR = dr_account
                            Exit For
                        Else
                            pcInfoFound = False
                        End If
                    End If
                End If
            Next

            ' Null credential columns of the chosen row are replaced through NotNullValue with the
            ' String type, so callers can read them as strings; this edits the row inside its
            ' DataTable.
            If Not (accountDR Is Nothing) Then
                accountDR("DisplayName") = Common.NotNullValue(accountDR("DisplayName"), GetType(String))
                accountDR("Username") = Common.NotNullValue(accountDR("Username"), GetType(String))
                accountDR("AuthUsername") = Common.NotNullValue(accountDR("AuthUsername"), GetType(String))
                accountDR("Password") = Common.NotNullValue(accountDR("Password"), GetType(String))
            End If

            Return accountDR
        End Function

        ''' <summary>
        ''' Looks up an account in one scheme by internal username and password and returns its
        ''' first credential row's fields, using the same active-group preference.
        ''' </summary>
        Shared Function getAccount(ByVal schemeGUID As String, ByVal intUsername As String, ByVal intPassword As String) As DataRow
            Dim accountDR As DataRow = Nothing

            Dim sqlText As New StringBuilder
            Dim tblAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tblCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Dim strFIELDS As String = "ACC.GUID, ACC.GroupGUID, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
            ' The comma join with ACC.GUID=CRE.AccountGUID and CredentialsIndex=0 returns only
            ' accounts that have a credential row at index 0.
            sqlText.AppendFormat("SELECT {0} FROM `{1}` AS ACC, `{2}` AS CRE", strFIELDS, tblAccounts, tblCredentials)
            sqlText.Append(" WHERE ACC.GUID=CRE.AccountGUID")
            sqlText.Append(" AND ACC.active=1")
            sqlText.Append(" AND ACC.Deleted=0")
            sqlText.Append(" AND CRE.CredentialsIndex=0")
            sqlText.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlValue(schemeGUID))
            ' No non-empty check is added here, so empty arguments compare directly with the
            ' stored values.
            sqlText.AppendFormat(" AND ACC.intUsername='{0}'", SqlValue(intUsername))
            sqlText.AppendFormat(" AND ACC.intpassword='{0}'", SqlValue(intPassword))

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sqlText)

            Dim DRWs_account() As DataRow = DT_accounts.Select("GroupGUID>''")
            For Each DRW_account As DataRow In DRWs_account
                If groupIsActive(DRW_account("GroupGUID")) Then
                    accountDR = DRW_account
                    Exit For
                End If
            Next
            If accountDR Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                accountDR = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return accountDR
        End Function

        ''' <summary>
        ''' Reads SIP user, password and display name for a ticket from the ak_credentials table
        ''' into the ByRef arguments and returns True when a row was found.
        ''' </summary>
        Shared Function GetSipCredentialsFrom_ak_credentials(ByVal strTicket As String, ByRef strSIPUser As String, ByRef strSIPPassword As String, ByRef strSIPDisplayName As String) As Boolean
            Dim cmdResult As Boolean = False
            ' This table name is a literal and is not resolved through DB.GetTableName like the
            ' others.
            Dim tblCredentials As String = "ak_credentials"
            Try
                Dim DR_credentials As DataRow = SQL2.SELECT_ROW_FROM_TABLE(tblCredentials, strTicket, "strTicket", "")
                If Not (DR_credentials Is Nothing) Then
                    ' All three columns are read into locals before any ByRef argument is set, so
                    ' a failure on any of them leaves every output unchanged and the method
                    ' returns False.
                    Dim sipUser As String = DR_credentials("strSIPUser")
                    Dim sipPassword As String = DR_credentials("strSIPPassword")
                    Dim sipDisplayName As String = DR_credentials("strSIPDisplayName")
                    strSIPUser = sipUser
                    strSIPPassword = sipPassword
                    strSIPDisplayName = sipDisplayName
                    cmdResult = True
                End If
            Catch ex As Exception

            End Try
            Return cmdResult
        End Function


        ''' <summary>
        ''' Groups the license-key operations: reading licenses for a phone, creating trial keys,
        ''' moving a license to a new machine ID, registering phones and removing licenses.
        ''' </summary>
        Public Class PhoneLicensing
            ''' <summary>
            ''' Moves every phone-ID row from prevMachineID to newMachineID and returns the command
            ''' result.
            ''' </summary>
            Public Shared Function UpdatePhoneID(newMachineID As String, prevMachineID As String) As Boolean
                ' Returns False without touching the database when either ID is empty (Nothing
                ' compares equal to "") or both are the same.
                If newMachineID = "" Or prevMachineID = "" Or newMachineID = prevMachineID Then
                    Return False
                Else
                    Dim sqlText As New StringBuilder
                    sqlText.AppendFormat("UPDATE {0}", dbTables.LicenseCodesPhoneIDs)
                    ' The MD5 column is recomputed as the hex hash of the new ID so it stays
                    ' consistent with PhoneId.
                    sqlText.AppendFormat(" SET PhoneId='{0}', MD5='{1}'", SqlValue(newMachineID), Crypt.MD5.MD5Hash(newMachineID, Crypt.MD5.MD5Format.Hex))
                    sqlText.AppendFormat(" WHERE PhoneId='{0}'", SqlValue(prevMachineID))

                    Return SQL2.ExecuteCommand(sqlText)
                End If
            End Function

            ''' <summary>
            ''' Returns a list with one usable license code for the scheme and machine, or an empty
            ''' list; ex is assigned only when saving a new trial key fails and is otherwise left as
            ''' passed in.
            ''' </summary>
            Public Shared Function GetPhoneLicenses(xLicenseTrialDays As Integer, customerGUID As String, schemeGUID As String, machineID As String, prevMachineID As String, brandID As Integer, ByRef ex As Exception) As List(Of Structures.LicenseCode)
                Dim tmpList As New List(Of Structures.LicenseCode)

                Dim autoprovLicense As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                ' The possible keys for this scheme and machine decide the path: none leads to
                ' creating a trial key, any leads to choosing among them.
                Dim tmpAutoprovKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = autoprovLicense.GetPossibleLicenseKeys(schemeGUID, machineID, prevMachineID)
                If tmpAutoprovKeys.Count = 0 Then
                    'CREATE A TRIAL KEY
                    Dim trialDays As Integer = Math.Max(xLicenseTrialDays, 7)
                    If Not String.IsNullOrEmpty(schemeGUID) Then
                        Dim autoProfile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
                        If autoProfile IsNot Nothing Then
                            ' A scheme profile replaces that value outright, even with a value
                            ' below 7.
                            trialDays = autoProfile.Scheme.trialDays
                        End If
                    End If

                    ' This instance serves only to generate the new key string below.
                    Dim aprKeysLicense As New AutoprovLibs.v1.KeysLicense(trialDays, "3800400887653800", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
                    ' The customer number is TRIAL_ followed by the current time as yyMMddHHmm and
                    ' four random characters from GetRandomString.
                    Dim customerNumber As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now, Common.GetRandomString(4, CType(6, HelpersObnorelPublic.Enums.RamdomType)))
                    Dim newLicenseKey As String = aprKeysLicense.GenerateLicenseKey(True, Now, True)
                    ' The trial expires trialDays after now, e.g. 14 days from the moment of
                    ' creation.
                    Dim validUntilDate As Date = Now.AddDays(trialDays)

                    Dim myList_FULL As New ArrayList
                    myList_FULL.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
                    myList_FULL.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
                    myList_FULL.Add(New SQL2.FieldValue("InvoiceNumber", ""))
                    myList_FULL.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                    myList_FULL.Add(New SQL2.FieldValue("BrandID", brandID))
                    myList_FULL.Add(New SQL2.FieldValue("RequestedOn", Now))
                    myList_FULL.Add(New SQL2.FieldValue("LicenseKey", newLicenseKey))
                    ' The trial stores LicenseCounter 1, Factor 1 and IsTestKey 1, so a later call
                    ' finds it in the test-key pass below rather than among regular keys.
                    myList_FULL.Add(New SQL2.FieldValue("LicenseCounter", 1))
                    myList_FULL.Add(New SQL2.FieldValue("Factor", 1))
                    myList_FULL.Add(New SQL2.FieldValue("IsActive", 1))
                    myList_FULL.Add(New SQL2.FieldValue("IsTestKey", 1))
                    myList_FULL.Add(New SQL2.FieldValue("Billing", 1))
                    myList_FULL.Add(New SQL2.FieldValue("LicenseDate", Now))
                    myList_FULL.Add(New SQL2.FieldValue("ValidUntil", validUntilDate))
                    myList_FULL.Add(New SQL2.FieldValue("Firstname", ""))
                    myList_FULL.Add(New SQL2.FieldValue("Lastname", ""))
                    myList_FULL.Add(New SQL2.FieldValue("Company", ""))

                    ' On a successful save the machine is registered against the new key with an
                    ' empty phone GUID and the keys are loaded again so the result reflects the
                    ' stored row; on failure the key list stays empty and so does the returned
                    ' list.
                    If SQL2.SaveRow(dbTables.LicenseCodes, myList_FULL, "GUID", Common.NewGUID(32), False) Then
                        'GUARDADO CORRECTAMENTE
                        autoprovLicense.RegPhone("", newLicenseKey, machineID, True)
                        ' The reload uses the same arguments as the first lookup.
                        tmpAutoprovKeys = autoprovLicense.GetPossibleLicenseKeys(schemeGUID, machineID, prevMachineID)
                    Else
                        'ERROR!!
                        ex = New Exception("Could not save trial key into DB")
                    End If

                    ' After creation the first key found is returned as is, without the validity
                    ' and slot checks applied in the other branch.
                    If tmpAutoprovKeys.Count > 0 Then
                        Dim tmpLicense As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = tmpAutoprovKeys(0)
                        tmpList.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(tmpLicense))
                    End If
                Else
                    ' Keys qualify when not deleted, active, and either ValidUntil is in year 1899
                    ' or not yet passed; a year-1899 ValidUntil passes regardless of the current
                    ' time.
                    Dim validLicenses As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = tmpAutoprovKeys.FindAll(Function(x) Not x.Deleted And x.IsActive And (x.ValidUntil.Year = 1899 Or x.ValidUntil >= Now))
                    ' Regular keys are tried first and the first with a phone slot in AVAILABLE
                    ' status is returned alone.
                    For Each validLicense In validLicenses.FindAll(Function(x) Not x.IsTestKey)
                        If validLicense.PhoneIDs.Find(Function(x) x.PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE) IsNot Nothing Then
                            tmpList.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(validLicense))
                            Exit For
                        End If
                    Next

                    ' Test keys are considered only when no regular key had a free slot.
                    If tmpList.Count = 0 Then
                        'Search also for trial licenses
                        For Each validLicense In validLicenses.FindAll(Function(x) x.IsTestKey)
                            If validLicense.PhoneIDs.Find(Function(x) x.PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE) IsNot Nothing Then
                                tmpList.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(validLicense))
                                Exit For
                            ElseIf validLicense.PhoneIDs.Find(Function(x) x.PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE_MAINTAIN_LVC) IsNot Nothing Then
                                Dim mainTainPhoneID As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = validLicense.PhoneIDs.Find(Function(x) x.PhoneStatus = AutoprovConsts.PHONE_STATUS.AVAILABLE_MAINTAIN_LVC)
                                ' The returned structure is built from validLicense as it was read
                                ' before this registration.
                                autoprovLicense.RegPhone(mainTainPhoneID.GUID, validLicense.LicenseKey, machineID, True) 'Convert into regular\main license\Key
                                tmpList.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(validLicense))
                                Exit For
                            End If
                        Next
                    End If
                End If
                Return tmpList
            End Function

            ''' <summary>
            ''' Copies a v1 key into the Structures.LicenseCode shape, converting BrandID to a
            ''' string and copying each phone ID and parameter as new entries.
            ''' </summary>
            Private Shared Function CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) As Structures.LicenseCode
                Dim tmpSTR As New Structures.LicenseCode
                With tmpSTR
                    .GUID = activationKey.GUID
                    .CustomerGUID = activationKey.CustomerGUID
                    .SchemeGUID = activationKey.SchemeGUID
                    .ShopArticleGUID = activationKey.ShopArticleGUID
                    .ShopCustomerGUID = activationKey.ShopCustomerGUID
                    .ShopInvoiceGUID = activationKey.ShopInvoiceGUID
                    .InvoiceNumber = activationKey.InvoiceNumber
                    .CustomerNumber = activationKey.CustomerNumber
                    .CustomerNumber2 = activationKey.CustomerNumber2
                    .Firstname = activationKey.Firstname
                    .Lastname = activationKey.Lastname
                    .Company = activationKey.Company
                    .BrandID = CStr(activationKey.BrandID)
                    .LicenseKey = activationKey.LicenseKey
                    .Deleted = activationKey.Deleted
                    .IsActive = activationKey.IsActive
                    .IsTestKey = activationKey.IsTestKey
                    .LicenseCounter = activationKey.LicenseCounter
                    .Factor = activationKey.Factor
                    .LicenseDate = activationKey.LicenseDate
                    .RequestedOn = activationKey.RequestedOn
                    .ValidUntil = activationKey.ValidUntil
                    .CreatedDate = activationKey.CreatedDate
                    .ChangedDate = activationKey.ChangedDate
                End With

                ' Phone entries keep their status, MD5 and version fields so callers can inspect
                ' slot use without another query.
                For Each licensePhone In activationKey.PhoneIDs
                    tmpSTR.LicenseCodePhoneIds.Add(New Structures.LicenseCodePhoneId With {.GUID = licensePhone.GUID,
                                                                                             .LicenseKey = licensePhone.LicenseKey,
                                                                                             .PhoneStatus = licensePhone.PhoneStatus,
                                                                                             .PhoneId = licensePhone.PhoneId,
                                                                                             .MD5 = licensePhone.MD5,
                                                                                             .CreatedDate = licensePhone.CreatedDate,
                                                                                             .LastVersionUpdate = licensePhone.LastVersionUpdate,
                                                                                             .LocalIP = licensePhone.LocalIP,
                                                                                             .SoftwareVersion = licensePhone.SoftwareVersion,
                                                                                             .WinUser = licensePhone.WinUser})
                Next
                For Each licenseParam In activationKey.Params
                    tmpSTR.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {.Name = licenseParam.Name, .Value = licenseParam.Value})
                Next

                Return tmpSTR
            End Function

            ''' <summary>
            ''' Ignores every argument and returns a list holding one default LicenseCode.
            ''' </summary>
            <Obsolete>
            Public Shared Function GetPhoneLicenses___OBSOLETE(customerGUID As String, schemeGUID As String, machineID As String, prevMachineID As String, brandID As Integer, ByRef ex As Exception) As List(Of Structures.LicenseCode)
                Dim tmpList_TO_DELETE As New List(Of Structures.LicenseCode)
                tmpList_TO_DELETE.Add(New Structures.LicenseCode)
                Return tmpList_TO_DELETE
            End Function

            ''' <summary>
            ''' Reads one license by scheme and key, with its phone IDs and parameters, after moving
            ''' prevMachineID to machineID when the two differ and neither is empty.
            ''' </summary>
            Public Shared Function GetPhoneLicense(schemeGUID As String, machineID As String, prevMachineID As String, brandID As Integer, licenseKey As String) As Structures.LicenseCode
                ' UpdatePhoneID runs before the reads, so the phone IDs loaded below already show
                ' the new machine ID.
                UpdatePhoneID(machineID, prevMachineID)

                Dim tmpWhere As String = String.Format("SchemeGUID='{0}' AND LicenseKey='{1}'", SqlValue(schemeGUID), SqlValue(licenseKey))
                Dim tmpDR As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodes, tmpWhere, True)
                Dim tmpLicense As Structures.LicenseCode = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCode)(tmpDR)

                'GET LICENSE CODE PHONES
                If tmpLicense.LicenseKey > "" Then
                    tmpWhere = String.Format("LicenseKey='{0}'", SqlValue(tmpLicense.LicenseKey))
                    Dim license_codes_phoneids As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, tmpWhere, "")
                    tmpLicense.LicenseCodePhoneIds = HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCodePhoneId)(license_codes_phoneids)

                    'GET LICENSE CODE PARAMS
                    tmpWhere = String.Format("LicenseCodeGUID='{0}'", SqlValue(tmpLicense.GUID))
                    tmpDR = SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodesParams, tmpWhere, True)
                    Dim tmpLicenseParams As Structures.LicenseCodeParams = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCodeParams)(tmpDR)
                    ' Parameters are stored as text with one Name=Value per line; only separators
                    ' equal to Environment.NewLine split lines.
                    Dim phoneParams() As String = Split(tmpLicenseParams.Params, Environment.NewLine)
                    For Each phoneParam In phoneParams
                        ' Each line is split at its first "=", so "a=b=c" gives name "a" and value
                        ' "b=c"; empty lines and lines without "=" are skipped.
                        If phoneParam > "" AndAlso phoneParam.IndexOf("=") > -1 Then
                            tmpLicense.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {.Name = phoneParam.Substring(0, phoneParam.IndexOf("=")), .Value = phoneParam.Substring(phoneParam.IndexOf("=") + 1)})
                        End If
                    Next
                End If
                ' For a ValidUntil in year 1899 the counter is scaled by Factor and rounded up,
                ' e.g. 5 times 1.5 gives 7.5 and then 8; otherwise the stored counter is returned
                ' unchanged.
                tmpLicense.LicenseCounter = IIf(tmpLicense.ValidUntil.Year = 1899, Math.Ceiling(tmpLicense.LicenseCounter * tmpLicense.Factor), tmpLicense.LicenseCounter)

                Return tmpLicense
            End Function

            Public Shared Function RegisterPhone(phoneIdGUID As String, licenseKey As String, machineID As String, setInitiated As Boolean) As Boolean
                ' The license object comes from application state, so this needs an active
                ' HttpContext.Current.
                Dim xLicense As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
                Dim autoprovLicense As New AutoprovLibs.v1.KeysLicense(xLicense.Licensing.TrialDays, "3800400887653800", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)

                Dim autoprovPhoneLicensing As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                ' Returns the result of RegPhone for the given phone GUID, key and machine.
                Return autoprovPhoneLicensing.RegPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
            End Function

            Public Shared Function UnregisterPhone(phoneIdGUID As String, licenseKey As String, machineID As String, setInitiated As Boolean) As Boolean
                ' Same application-state requirement as RegisterPhone.
                Dim xLicense As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
                Dim autoprovLicense As New AutoprovLibs.v1.KeysLicense(xLicense.Licensing.TrialDays, "3800400887653800", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)

                Dim autoprovPhoneLicensing As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                ' Returns the result of UnregPhone for the given phone GUID, key and machine.
                Return autoprovPhoneLicensing.UnregPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
            End Function

            ''' <summary>
            ''' Archives a license and its phone IDs, then deletes the license, its phone IDs and
            ''' its parameter rows, in one batch of statements.
            ''' </summary>
            Public Shared Function SUPERADMIN_RemoveLicense(xLicense As XLicense.Lic, licenseGUID As String, licenseKey As String, sendRemovalToFallback As Boolean) As Boolean
                Dim sqlText As New Text.StringBuilder

                'REMOVED CODES AND PARAMS
                sqlText.AppendFormat("INSERT INTO {0} SELECT * FROM {1} WHERE GUID='{2}';", dbTables.license_INTERNAL_removed_keys, dbTables.LicenseCodes, SqlValue(licenseGUID))
                sqlText.AppendLine()
                sqlText.AppendFormat("INSERT INTO {0} SELECT * FROM {1} WHERE LicenseKey='{2}';", dbTables.license_INTERNAL_removed_phoneids, dbTables.LicenseCodesPhoneIDs, SqlValue(licenseKey))
                sqlText.AppendLine()
                sqlText.AppendFormat("DELETE FROM {0} WHERE GUID='{1}';", dbTables.LicenseCodes, SqlValue(licenseGUID))
                sqlText.AppendLine()
                sqlText.AppendFormat("DELETE FROM {0} WHERE LicenseKey='{1}';", dbTables.LicenseCodesPhoneIDs, SqlValue(licenseKey))
                sqlText.AppendLine()
                sqlText.AppendFormat("DELETE FROM {0} WHERE LicenseCodeGUID='{1}';", dbTables.LicenseCodesParams, SqlValue(licenseGUID))

                ' The fallback server is notified before the local batch runs, so it is told of
                ' the removal even when the batch then fails.
                If sendRemovalToFallback Then
                    dbSync.PhoneLicensing.SendLicenseRemovalToFallback(30, xLicense.serverGUID, xLicense.fallbackServerGUID, licenseGUID, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
                End If

                ' Returns the result of running the whole multi-statement batch in one call.
                Return SQL2.ExecuteCommand(sqlText)
            End Function
        End Class
    End Class
End Namespace
