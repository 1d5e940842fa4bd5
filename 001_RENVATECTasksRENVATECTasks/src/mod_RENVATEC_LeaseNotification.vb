' Scans active leases and contracts for review and option dates that fall inside each record's
' chosen reminder window, e-mails the chosen parties and records what happened. LeaseNotification
' and ContractNotification load the rows, CheckDate decides for each date, and LeaseNotify or
' ContractNotify then build the text with SetSystemMessage, resolve addresses with GetEmailAddress
' and send through SendEMail. Every send attempt writes an audit row. The notification log row,
' which CheckNotificationLog reads to suppress repeats, is written only when every send for that
' date succeeded. Mail goes either through the auto-notification service or straight through SMTP,
' as the caller's flag chooses.
Option Strict Off
Option Explicit On 
Imports RENVATEC.Generic
Imports Brinofen.BusinessObjects
Imports System.Data.SqlClient
Imports System.Messaging
Imports System.Web.Mail

Module mod_RENVATEC_LeaseNotification

    ''' <summary>
    ''' Fills ds with a table named "tbLease" through the shared list helper and returns the
    ''' helper's success flag. The helper's error text is dropped, so a failed query shows up only
    ''' as False. The stored procedure must return every column that LeaseNotification, LeaseNotify
    ''' and SetSystemMessage read: ID, dates, reminders, parties, contacts, names and entity.
    ''' </summary>
    Function ListActiveLeases(ByRef ds As DataSet) As Boolean

        Dim sSQL As String
        Dim sError As String = String.Empty

        sSQL = "Execute qryRENVATECLease_ListActive "

        ListActiveLeases = RENVATECGeneric.RENVATECGeneric_ListAll(sSQL, "tbLease", ds, sError, False)

    End Function

    ''' <summary>
    ''' Counterpart of ListActiveLeases for the "tbContract" table. ContractNotification,
    ''' ContractNotify and SetSystemMessage rely on the ContractID, date, reminder, party, contact,
    ''' title and entity columns it returns.
    ''' </summary>
    Function ListActiveContracts(ByRef ds As DataSet) As Boolean

        Dim sSQL As String
        Dim sError As String = String.Empty

        sSQL = "Execute qryRENVATECContract_ListActive "

        ListActiveContracts = RENVATECGeneric.RENVATECGeneric_ListAll(sSQL, "tbContract", ds, sError, False)

    End Function

    ''' <summary>
    ''' Walks every active lease and tests up to four dates per row independently, so one lease can
    ''' produce several notifications in a single run. Each date is reformatted to dd-MMM-yyyy
    ''' before use, and that text is the date part of the notification log key, so it must match
    ''' what LeaseNotify later writes. The flag passes through unchanged to pick the sending route.
    ''' It is declared without a return type and never assigned, so callers get nothing back.
    ''' </summary>
    Function LeaseNotification(ByVal bUseAutoNotification As Boolean)
        Dim lds As DataSet
        Dim lRow As DataRow
        Dim sLeaseID As String
        Dim sCheckDate As String
        Dim sReminder As String
        Dim sParties As String
        
        ' When the list query fails, nothing is processed and no error is raised here.
        If ListActiveLeases(lds) = True Then

            ' Each row is handled on its own; a date that CDate cannot parse raises an error that
            ' ends the whole loop.
            For Each lRow In lds.Tables("tbLease").Rows
                sLeaseID = CStr(lRow.Item("LeaseID"))

                ' Dates that EvalNull gives back as empty text are skipped, so no reminder, log
                ' row or audit row is made for them.
                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewReminder"))
                    ' The date-type key "ReviewDate" goes to CheckDate, LeaseNotify and both logs,
                    ' and it also appears in the e-mail subject and body.
                    If CheckDate("Lease", "ReviewDate", sLeaseID, sCheckDate, sReminder) Then
                        LeaseNotify(lRow, "ReviewDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If

                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseReviewDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseReviewDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseReviewRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseReviewReminder"))
                    If CheckDate("Lease", "SubLeaseReviewDate", sLeaseID, sCheckDate, sReminder) Then
                        LeaseNotify(lRow, "SubLeaseReviewDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If

                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("LeaseOptionDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("LeaseOptionDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("OptionRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("OptionReminder"))
                    ' The key here is "OptionDate", not the column name "LeaseOptionDate".
                    ' Renaming it would make dates that were already notified look new, and they
                    ' would be sent again.
                    If CheckDate("Lease", "OptionDate", sLeaseID, sCheckDate, sReminder) Then
                        LeaseNotify(lRow, "OptionDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If

                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseOptionDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseOptionDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseOptionRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("SubLeaseOptionReminder"))
                    If CheckDate("Lease", "SubLeaseOptionDate", sLeaseID, sCheckDate, sReminder) Then
                        LeaseNotify(lRow, "SubLeaseOptionDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If

            Next lRow

        End If


    End Function

    ''' <summary>
    ''' Contract counterpart of LeaseNotification with two dates per row: ReviewDate, and
    ''' ContractOptionDate logged under "OptionDate". Lease and contract entries share these
    ''' date-type keys and are told apart in the logs only by the module name "Lease" or "Contract".
    ''' </summary>
    Function ContractNotification(ByVal bUseAutoNotification As Boolean)
        Dim lds As DataSet
        Dim lRow As DataRow
        Dim sContractID As String
        Dim sCheckDate As String
        Dim sReminder As String
        Dim sParties As String

        If ListActiveContracts(lds) = True Then

            ' Party and reminder columns carry the same names as on leases, so the reminder texts
            ' and "All Parties" value mean the same here.
            For Each lRow In lds.Tables("tbContract").Rows
                sContractID = CStr(lRow.Item("ContractID"))
                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ReviewReminder"))
                    If CheckDate("Contract", "ReviewDate", sContractID, sCheckDate, sReminder) Then
                        ContractNotify(lRow, "ReviewDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If

                If Not RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ContractOptionDate")) = "" Then
                    sCheckDate = Format(CDate(RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("ContractOptionDate"))), "dd-MMM-yyyy")
                    sParties = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("OptionRemindParties"))
                    sReminder = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lRow.Item("OptionReminder"))
                    If CheckDate("Contract", "OptionDate", sContractID, sCheckDate, sReminder) Then
                        ContractNotify(lRow, "OptionDate", sCheckDate, sParties, bUseAutoNotification)
                    End If
                End If
            Next lRow
        End If


    End Function

    ''' <summary>
    ''' Decides whether one date needs a reminder now. It gives False when the log already holds
    ''' this module, ID, date and type, when the reminder is "No Reminder", or when the date falls
    ''' outside the window. Example: today 01-Mar and date 10-Mar give a difference of 9; "14 Days
    ''' Prior" sets the window to 14 and 9 &lt;= 14 notifies, while "7 Days Prior" does not.
    ''' Reminder text not in the list leaves the window at 0, so only a date falling today notifies.
    ''' The result is a Boolean returned as Object.
    ''' </summary>
    Private Function CheckDate(ByVal sModuleName As String, ByVal sModuleDateType As String, ByVal sModuleID As String, ByVal sCheckDate As String, ByVal sReminder As String)
        Dim nDays As Long
        Dim dDaysDifference As Long
        Dim bNotify As Boolean
        Dim sMessage As String

        bNotify = False
        sMessage = ""

        ' The log check comes first, so dates already sent cost no date arithmetic and write no
        ' audit rows.
        If CheckNotificationLog(sModuleID, sCheckDate, sModuleDateType, sModuleName) = False Then
            If sReminder <> "No Reminder" Then
                ' Today is formatted and parsed back to drop its time of day, so both sides are
                ' midnights and the difference counts whole days.
                dDaysDifference = DateDiff(DateInterval.Day, CDate(Format(Now, "dd-MMM-yyyy")), CDate(sCheckDate))
                If dDaysDifference >= 0 Then
                    Select Case sReminder
                        Case "7 Days Prior"
                            nDays = 7
                        Case "14 Days Prior"
                            nDays = 14
                        Case "21 Days Prior"
                            nDays = 21
                        Case "30 Days Prior"
                            nDays = 30
                        Case "45 Days Prior"
                            nDays = 45
                        Case "60 Days Prior"
                            nDays = 60
                        Case "90 Days Prior"
                            nDays = 90
                    End Select

                    ' A difference equal to the window notifies, and so does 0, a date falling
                    ' today.
                    If dDaysDifference <= nDays Then
                        bNotify = True
                    End If
                Else
                    ' A past date is not sent. Instead, an audit row with contact "0" and status
                    ' "0" records the date and today's date. No notification log row is written
                    ' for it, so every later run adds another such audit row while the record
                    ' stays active.
                    sMessage = sModuleName & " " & sModuleDateType & " = " & sCheckDate & "."
                    sMessage = sMessage & "Today's Date: " & Format(Now, "dd-MMM-yyyy") & "."
                    NotificationAuditLog_Insert(sModuleName, sModuleID, sModuleDateType, sCheckDate, "0", "", "", "0", sMessage)

                End If
            End If
        End If
        CheckDate = bNotify
    End Function

    ''' <summary>
    ''' Records that a date was notified, using the same ID, date, type and module key that
    ''' CheckNotificationLog looks up. Text arguments have single quotes doubled before being
    ''' wrapped in quotes. The ID and sNotification are placed bare, so they must be numeric text.
    ''' Returns the execute helper's result as Object.
    ''' </summary>
    Private Function NotificationLog_Insert(ByVal sModuleID As String, ByVal sModuleDate As String, ByVal sNotification As String, ByVal sNotificationDate As String, ByVal sModuleDateType As String, ByVal sModuleName As String)
        Dim sError As String
        Dim sSQL As String
        sError = vbNullString

        sSQL = "Execute qryRENVATECNotificationLog_Insert " & sModuleID & ", "
        sSQL = sSQL & "'" & Replace(sModuleDate, "'", "''") & "', " & sNotification & ", "
        sSQL = sSQL & "'" & Replace(sNotificationDate, "'", "''") & "', " & "'" & Replace(sModuleDateType, "'", "''") & "', " & "'" & Replace(sModuleName, "'", "''") & "'"

        NotificationLog_Insert = RENVATECGeneric.RENVATECGeneric_Execute(sSQL, sError)


    End Function

    ''' <summary>
    ''' Returns True only when the lookup succeeds and finds at least one row for this key. A failed
    ''' query therefore reads as "not yet notified", and the caller goes on to evaluate and possibly
    ''' send.
    ''' </summary>
    Private Function CheckNotificationLog(ByVal sModuleID As String, ByVal sModuleDate As String, ByVal sModuleDateType As String, ByVal sModuleName As String) As Boolean
        Dim sSQL As String
        Dim lds As DataSet
        Dim sError As String

        sError = vbNullString
        CheckNotificationLog = False

        sSQL = "Execute qryRENVATECNotificationLog_GetNotification " & sModuleID & ", "
        sSQL = sSQL & "'" & Replace(sModuleDate, "'", "''") & "', " & "'" & Replace(sModuleDateType, "'", "''") & "', " & "'" & Replace(sModuleName, "'", "''") & "'"

        ' Any matching row counts; the row's contents are not examined.
        If RENVATECGeneric.RENVATECGeneric_ListAll(sSQL, "tbNotificationLog", lds, sError, False) Then
            If lds.Tables("tbNotificationLog").Rows.Count > 0 Then
                CheckNotificationLog = True
            End If
        End If


    End Function
    ''' <summary>
    ''' Sends one lease date's reminder to the parties chosen by sParties and audits every attempt.
    ''' sParties is "All Parties" or one of "Lessor", "Manager", "Lessee" or "Sub-Lessee". Any other
    ''' value sends nothing, yet bFault stays False, so the date is still logged as notified.
    ''' </summary>
    Private Sub LeaseNotify(ByVal myLeaseRow As DataRow, ByVal sModuleDateType As String, ByVal sCheckDate As String, ByVal sParties As String, ByVal bUseAutoNotification As Boolean)
        Dim sLeaseID As String
        Dim sLessorID As String
        Dim sManagerID As String
        Dim sLesseeID As String
        Dim sSubLesseeID As String
        Dim sEntityID As String
        Dim sModuleName As String
        Dim sEmailAddress As String

        Dim sSystemEMailSubject As String
        Dim sSystemEMailBody As String

        Dim bFault As Boolean

        Dim sEMailError As String
        Dim sEMailMessage As String

        ' Contact IDs are read as text. An empty string means the lease has no contact in that
        ' role, which the "All Parties" tests below rely on.
        sLeaseID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("LeaseID")).ToString
        sLessorID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("LessorContactID")).ToString
        sManagerID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("ManagerContactID")).ToString
        sLesseeID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("LesseeContactID")).ToString
        sSubLesseeID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("SubLesseeContactID")).ToString
        sEntityID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myLeaseRow.Item("EntityID")).ToString
        sModuleName = "Lease"

        sSystemEMailSubject = ""
        sSystemEMailBody = ""

        'Busines logic to set up the email subject and body
        SetSystemMessage(sModuleName, sModuleDateType, myLeaseRow, sSystemEMailSubject, sSystemEMailBody)

        bFault = False

        ' The body is stored as the e-mail text in each audit row. SendEMail takes it by reference
        ' but does not change it.
        sEMailMessage = sSystemEMailBody

        ' "All Parties" passes over a party the lease has no contact for.
        If (sParties = "All Parties" And sLessorID <> "") Or sParties = "Lessor" Then
            sEmailAddress = GetEmailAddress(sLessorID)
            ' Every lease send uses the option-expiration notice type, whatever the date type
            ' being reminded.
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Leases_Upcoming_Option_Expiration_Date, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sLessorID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sLessorID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If

        If (sParties = "All Parties" And sManagerID <> "") Or sParties = "Manager" Then
            sEmailAddress = GetEmailAddress(sManagerID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Leases_Upcoming_Option_Expiration_Date, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sManagerID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sManagerID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If

        If (sParties = "All Parties" And sLesseeID <> "") Or sParties = "Lessee" Then
            sEmailAddress = GetEmailAddress(sLesseeID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Leases_Upcoming_Option_Expiration_Date, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sLesseeID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sLesseeID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If
        ' Sub-lessees are contacted only for the two sub-lease date types. For ReviewDate or
        ' OptionDate they are passed over, even when they are named alone in sParties.
        If ((sParties = "All Parties" And sSubLesseeID <> "") Or sParties = "Sub-Lessee") AndAlso (sModuleDateType = "SubLeaseReviewDate" Or sModuleDateType = "SubLeaseOptionDate") Then
            sEmailAddress = GetEmailAddress(sSubLesseeID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Leases_Upcoming_Option_Expiration_Date, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sSubLesseeID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sLeaseID, sModuleDateType, sCheckDate, sSubLesseeID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If
        ' One failed send keeps this date out of the notification log. The next run then retries
        ' and re-sends to every selected party, including those that already received it.
        If bFault = False Then
            NotificationLog_Insert(sLeaseID, sCheckDate, 1, Format(Now, "dd-MMM-yyyy"), sModuleDateType, sModuleName)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the contact by ID and returns User_EMail from the first row. With no row or a
    ''' failed query the variable is never assigned, and the function returns Nothing, which
    ''' SendEMail passes on as the recipient. The ID goes into the SQL bare, so it must be numeric
    ''' text.
    ''' </summary>
    Private Function GetEmailAddress(ByVal sContactID As String) As String
        Dim sSQL As String
        Dim lds As DataSet
        Dim sError As String
        Dim sEMailAddress As String

        sError = vbNullString

        sSQL = "Execute qryRENVATECContact_GetByID " & sContactID
        If RENVATECGeneric.RENVATECGeneric_ListAll(sSQL, "tbContact", lds, sError, False) Then
            If lds.Tables("tbContact").Rows.Count > 0 Then
                sEMailAddress = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(lds.Tables("tbContact").Rows(0).Item("User_EMail"))
            End If
        End If
        GetEmailAddress = sEMailAddress
    End Function

    ''' <summary>
    ''' Routes one message either through the auto-notification service, keyed by notice type and
    ''' the entity ID converted to Long, or through direct SMTP by way of SystemEMail. Only the SMTP
    ''' route fills sEMailError; on the service route it keeps whatever value it held before. The
    ''' zero and Nothing arguments to the service are fixed here.
    ''' </summary>
    Private Function SendEMail(ByVal systemAutoSelectEmailAddress As String, ByVal sSystemEMailSubject As String, ByVal sSystemEMailBody As String, ByVal bUseAutoNotify As Boolean, ByVal noticeType As Mx.BusinessObjects.AutoNotification.AutoNotificationType, ByVal sModuleEntityID As String, ByRef sEMailError As String, ByRef sEMailMessage As String) As Boolean
        Dim bResult As Boolean

        If bUseAutoNotify = True Then
            bResult = Mx.Services.AutoNotificationService.SendAutoNotificationByNoticeType(noticeType, sSystemEMailSubject, sSystemEMailBody, 0, CLng(sModuleEntityID), Nothing, systemAutoSelectEmailAddress, Nothing)
            SendEMail = bResult
        Else
            bResult = SystemEMail(systemAutoSelectEmailAddress, sSystemEMailSubject, sSystemEMailBody, sEMailError)
            SendEMail = bResult
        End If
    End Function

    ''' <summary>
    ''' Builds the same audit insert as NotificationAuditLog_Insert but runs it through the insert
    ''' helper with sID by reference, so whatever that helper puts in sID reaches the caller.
    ''' </summary>
    Function NotificationAuditLog_InsertWithID(ByVal sModuleName As String, ByVal sModuleID As String, ByVal sModuleDateType As String, ByVal sModuleDate As String, ByVal sContactID As String, ByVal sEMailAddress As String, ByVal sEMail As String, ByVal sLogStatus As String, ByVal sLogMessage As String, ByRef sID As String)
        Dim sSQL As String
        Dim sError As String
        sError = vbNullString

        sSQL = "Execute qryRENVATECNotificationAuditLog_Insert "
        sSQL = sSQL & "'" & Replace(sModuleName, "'", "''") & "', "
        sSQL = sSQL & sModuleID & ", "
        sSQL = sSQL & "'" & Replace(sModuleDateType, "'", "''") & "', "
        sSQL = sSQL & "'" & Replace(sModuleDate, "'", "''") & "', "
        sSQL = sSQL & sContactID & ",  "
        If sEMailAddress = "" Then
            sSQL = sSQL & "'', "
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sEMailAddress, False) & "', "
        End If
        If sEMail = "" Then
            sSQL = sSQL & "'', "
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sEMail, False) & "', "
        End If
        sSQL = sSQL & sLogStatus & ", "
        If sLogMessage = "" Then
            sSQL = sSQL & "''"
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sLogMessage, False) & "'"
        End If

        RENVATECGeneric.RENVATECGeneric_Insert(sSQL, sID, sError)

    End Function

    ''' <summary>
    ''' Writes one audit row per send attempt or past date. sLogStatus is "1" for a success and "0"
    ''' for a failure or a past date. Module name, date type and date are quoted with doubled single
    ''' quotes, and the address, e-mail text and message go through SQLEncode. Module ID, contact ID
    ''' and status are placed bare and must be numeric text.
    ''' </summary>
    Function NotificationAuditLog_Insert(ByVal sModuleName As String, ByVal sModuleID As String, ByVal sModuleDateType As String, ByVal sModuleDate As String, ByVal sContactID As String, ByVal sEMailAddress As String, ByVal sEMail As String, ByVal sLogStatus As String, ByVal sLogMessage As String)
        Dim sSQL As String
        Dim sError As String
        sError = vbNullString

        sSQL = "Execute qryRENVATECNotificationAuditLog_Insert "
        sSQL = sSQL & "'" & Replace(sModuleName, "'", "''") & "', "
        sSQL = sSQL & sModuleID & ", "
        sSQL = sSQL & "'" & Replace(sModuleDateType, "'", "''") & "', "
        sSQL = sSQL & "'" & Replace(sModuleDate, "'", "''") & "', "
        sSQL = sSQL & sContactID & ",  "
        ' Empty text is written as a literal '' instead of being passed to SQLEncode.
        If sEMailAddress = "" Then
            sSQL = sSQL & "'', "
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sEMailAddress, False) & "', "
        End If
        If sEMail = "" Then
            sSQL = sSQL & "'', "
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sEMail, False) & "', "
        End If
        sSQL = sSQL & sLogStatus & ", "
        If sLogMessage = "" Then
            sSQL = sSQL & "''"
        Else
            sSQL = sSQL & "'" & RENVATEC.Generic.RENVATECMiscFunctions.SQLEncode(sLogMessage, False) & "'"
        End If

        RENVATECGeneric.RENVATECGeneric_Execute(sSQL, sError)

    End Function

    ''' <summary>
    ''' Sends the prepared message and turns any exception into False, with the full exception text
    ''' in sEMailError. On success sEMailError is set to the empty string, which clears any earlier
    ''' error.
    ''' </summary>
    Function CreateEMail(ByVal mMessage As System.Web.Mail.MailMessage, ByRef sEMailError As String) As Boolean
        Dim sError As String
        sError = ""
        CreateEMail = True
        Try
            SmtpMail.Send(mMessage)
        Catch objException As Exception
            sError = objException.ToString
            CreateEMail = False
        End Try
        sEMailError = sError

    End Function

    ''' <summary>
    ''' Fills subject and body for "Lease" or "Contract" rows. The body names the date type and
    ''' lists every date of the record, not only the one falling due. Example: a lease named "Unit
    ''' 4" with date type "ReviewDate" gets the subject "Lease ReviewDate Reminder for: Unit 4". Any
    ''' other module name leaves both locals unset.
    ''' </summary>
    Private Sub SetSystemMessage(ByVal sModuleName As String, ByVal sModuleDateType As String, ByVal myRow As DataRow, ByRef sEMailSubject As String, ByRef sEMailBody As String)
        Dim sTempBody As String
        Dim varTempSubject As Object

        Select Case sModuleName
            Case "Lease"
                sTempBody = "This is a reminder that the " & sModuleDateType & " for the following lease "
                sTempBody = sTempBody & "expires soon. " & vbNewLine.ToString & vbNewLine.ToString
                sTempBody = sTempBody & "Lease Name : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("LeaseName")) & vbNewLine.ToString
                sTempBody = sTempBody & "Entity : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("Entity")) & vbNewLine.ToString
                sTempBody = sTempBody & "Group : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("GroupName")) & vbNewLine.ToString() & vbNewLine.ToString
                ' Dates go through FormatDate, so empty ones print as blank instead of failing in
                ' CDate.
                sTempBody = sTempBody & "ReviewDate : " & FormatDate(myRow.Item("ReviewDate")) & vbNewLine.ToString
                sTempBody = sTempBody & "SubLease ReviewDate : " & FormatDate(myRow.Item("SubLeaseReviewDate")) & vbNewLine.ToString
                sTempBody = sTempBody & "OptionDate: " & FormatDate(myRow.Item("LeaseOptionDate")) & vbNewLine.ToString
                sTempBody = sTempBody & "SubLease OptionDate: " & FormatDate(myRow.Item("SubLeaseOptionDate")) & vbNewLine.ToString
                varTempSubject = sModuleName & " " & sModuleDateType & " Reminder for: " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("LeaseName"))
            Case "Contract"
                sTempBody = "This is a reminder that the " & sModuleDateType & " for the following contract "
                sTempBody = sTempBody & "expires soon. " & vbNewLine.ToString & vbNewLine.ToString
                sTempBody = sTempBody & "Contract Name : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("ContractTitle")) & vbNewLine.ToString
                sTempBody = sTempBody & "Contract Type : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("ContractType")) & vbNewLine.ToString
                sTempBody = sTempBody & "Entity : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("Entity")) & vbNewLine.ToString
                sTempBody = sTempBody & "Group : " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("GroupName")) & vbNewLine.ToString() & vbNewLine.ToString
                sTempBody = sTempBody & "ReviewDate : " & FormatDate(myRow.Item("ReviewDate")) & vbNewLine.ToString
                sTempBody = sTempBody & "OptionDate: " & FormatDate(myRow.Item("ContractOptionDate")) & vbNewLine.ToString
                varTempSubject = sModuleName & " " & sModuleDateType & " Reminder for: " & RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myRow.Item("ContractTitle"))
        End Select

        sEMailSubject = CStr(varTempSubject)
        sEMailBody = sTempBody
    End Sub

    ''' <summary>The date as dd-MMM-yyyy; an empty date (DBNull) gives "".</summary>
    Private Function FormatDate(ByVal value As Object) As String
        Dim sDate As String = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(value)
        Return If(sDate = "", "", Format(CDate(sDate), "dd-MMM-yyyy"))
    End Function

    ''' <summary>
    ''' Builds a plain message to one recipient with no copies. It sets the process-wide SMTP server
    ''' from configuration on every call and passes the port as a CDO configuration field, since
    ''' System.Web.Mail has no port property. Failures come back through CreateEMail's result and
    ''' error text.
    ''' </summary>
    Private Function SystemEMail(ByVal sEMailAddress As String, ByVal sSystemEMailSubject As String, ByVal sSystemEMailBody As String, ByRef sEMailError As String) As Boolean
        Dim bResult As Boolean
        Dim lMessage As System.Web.Mail.MailMessage

        lMessage = New System.Web.Mail.MailMessage
        lMessage.To = sEMailAddress
        lMessage.Cc = ""
        lMessage.Bcc = ""
        lMessage.From = "DoNotReply@notifications.example"
        SmtpMail.SmtpServer = Brinofen.Configuration.MxAppSettings.SmtpServer
        lMessage.Fields("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = Brinofen.Configuration.MxAppSettings.SmtpPort

        lMessage.Subject = sSystemEMailSubject
        lMessage.Body = sSystemEMailBody

        bResult = CreateEMail(lMessage, sEMailError)
        SystemEMail = bResult

    End Function

    ''' <summary>
    ''' Contract counterpart of LeaseNotify with four numbered parties, taken from the
    ''' BetweenContactID and And1 to And3 contact columns; "Party 1" to "Party 4" in sParties each
    ''' pick one. Every send uses the contract option-expiration notice type. The same rule holds as
    ''' for leases: any failed send leaves the date unlogged, so the whole set is retried on the
    ''' next run.
    ''' </summary>
    Private Sub ContractNotify(ByVal myContractRow As DataRow, ByVal sModuleDateType As String, ByVal sCheckDate As String, ByVal sParties As String, ByVal bUseAutoNotification As Boolean)

        Dim sContractID As String
        Dim sPartyOneID As String
        Dim sPartyTwoID As String
        Dim sPartyThreeID As String
        Dim sPartyFourID As String
        Dim sModuleName As String
        Dim sEmailAddress As String
        Dim sEntityID As String

        Dim sSystemEMailSubject As String
        Dim sSystemEMailBody As String

        Dim bFault As Boolean
        Dim sEMailError As String
        Dim sEMailMessage As String

        sContractID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("ContractID")).ToString
        sPartyOneID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("BetweenContactID")).ToString
        sPartyTwoID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("And1ContactID")).ToString
        sPartyThreeID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("And2ContactID")).ToString
        sPartyFourID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("And3ContactID")).ToString
        sEntityID = RENVATEC.Generic.RENVATECMiscFunctions.EvalNull(myContractRow.Item("EntityID")).ToString
        sModuleName = "Contract"

        ' Unlike LeaseNotify, subject and body are not cleared first, because SetSystemMessage
        ' assigns both for "Contract".
        SetSystemMessage(sModuleName, sModuleDateType, myContractRow, sSystemEMailSubject, sSystemEMailBody)

        bFault = False

        sEMailMessage = sSystemEMailBody

        ' "All Parties" reaches each of the four contacts the contract has. A single "Party n"
        ' value reaches only that contact.
        If (sParties = "All Parties" And sPartyOneID <> "") Or sParties = "Party 1" Then
            sEmailAddress = GetEmailAddress(sPartyOneID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Contracts_Upcoming_Option_Expiration, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyOneID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyOneID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If

        If (sParties = "All Parties" And sPartyTwoID <> "") Or sParties = "Party 2" Then
            sEmailAddress = GetEmailAddress(sPartyTwoID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Contracts_Upcoming_Option_Expiration, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyTwoID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyTwoID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If

        If (sParties = "All Parties" And sPartyThreeID <> "") Or sParties = "Party 3" Then
            sEmailAddress = GetEmailAddress(sPartyThreeID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Contracts_Upcoming_Option_Expiration, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyThreeID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyThreeID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If

        If (sParties = "All Parties" And sPartyFourID <> "") Or sParties = "Party 4" Then
            sEmailAddress = GetEmailAddress(sPartyFourID)
            If Not SendEMail(sEmailAddress, sSystemEMailSubject, sSystemEMailBody, bUseAutoNotification, AutoNotification.AutoNotificationType.Contracts_Upcoming_Option_Expiration, sEntityID, sEMailError, sEMailMessage) Then
                bFault = True
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyFourID, sEmailAddress, sEMailMessage, "0", sEMailError)
            Else
                NotificationAuditLog_Insert(sModuleName, sContractID, sModuleDateType, sCheckDate, sPartyFourID, sEmailAddress, sEMailMessage, "1", "")
            End If
        End If


        ' Logged with notification value 1 and today's date, keyed by the contract ID, the check
        ' date and the date type.
        If bFault = False Then
            NotificationLog_Insert(sContractID, sCheckDate, 1, Format(Now, "dd-MMM-yyyy"), sModuleDateType, sModuleName)
        End If
    End Sub
End Module
