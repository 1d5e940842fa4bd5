' Runs two timed clean-ups over store-to-store transfers, each switched off when its hour setting
' is 0. ProcessTransfers applies the configured final action (cancel, receive or notify) to open
' transfers whose TransferDate is past the limit in the sending store's local time, then audits
' and sends a notification on success. DeleteOpenTransfers then deletes "Open" transfers whose
' CreateDate is past a separate limit and audits each deletion. ProcessTask runs them in that
' order between SetTaskRunning and SetTaskCompleted.
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.Interfaces
Imports Brinofen.Services
Imports Brinofen.Configuration
Imports Brinofen.Common.Data

Imports RENVATEC.Utilities

Imports Brinofen.BusinessObjects.AutoNotification

Public Class TaskTransfers
	Inherits Task

#Region " Constructors "
	''' <summary>
	''' Default constructor
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Cp Task constructor
	''' </summary>
	''' <param name="Name"></param>
	Public Sub New(ByVal Name As String)
		MyBase.New(Name)
	End Sub

	''' <summary>
	''' Interface constructor
	''' </summary>
	''' <param name="Name"></param>
	''' <param name="LogPath"></param>
	''' <param name="LockFilePath"></param>
	''' <param name="LockTask"></param>
	Public Sub New(ByVal Name As String, ByVal LogPath As String, _
					ByVal LockFilePath As String, ByVal LockTask As Boolean)
		MyBase.New(Name, LogPath, LockFilePath, LockTask)
	End Sub

#End Region

#Region " Overrides "

       ''' <summary>
       ''' There is no Catch, so if ProcessTransfers throws, DeleteOpenTransfers is skipped and only
       ''' the Finally runs.
       ''' </summary>
       Public Overrides Sub ProcessTask()
           Try
               If SetTaskRunning() = False Then Exit Sub

               ProcessTransfers()
               DeleteOpenTransfers()

           Finally
               If Status <> TaskStatus.Err Then SetTaskCompleted()
           End Try
       End Sub

	Protected Overrides Sub GetSettings()

		LogEnabled = ServerManagerConfiguration.LogTransfers
		AutoMode = ServerManagerConfiguration.AutoStartTransfers

	End Sub

#End Region

#Region " Shared Methods "

       ''' <summary>
       ''' Values follow declaration order, 0 to 2, and match the integer stored in the
       ''' TransfersAutoFinalAction setting.
       ''' </summary>
       Private Enum InstructionEnum
           Cancelling
           Receiving
           Notifying
       End Enum

       Private Sub ProcessTransfers()
           Dim autoFinalActionHours As Integer = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.TransfersAutoFinalActionHours, 0)

           If autoFinalActionHours <> 0 Then
               ' The integer is cast straight to the enum; a value outside 0 to 2 reaches Case
               ' Else and throws at the first overdue transfer.
               Dim instruction As InstructionEnum = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.TransfersAutoFinalAction, 0)
               Dim openTransfers As TransactionTransferList = TransactionTransferService.GetAllOpenTransfers()
               For Each transfer As TransactionTransfer In openTransfers
                   ' With a 48-hour limit, a transfer dated 10:00 is handled once the sending
                   ' store's clock passes 10:00 two days later.
                   If transfer.TransferDate.AddHours(autoFinalActionHours) < EntityService.GetLocalEntityTime(transfer.TransferFromEntityID) Then
                       Dim fromStore As Entity = EntityService.GetEntityByEntityID(transfer.TransferFromEntityID)
                       Dim toStore As Entity = EntityService.GetEntityByEntityID(transfer.TransferToEntityID)

                       Dim transferInfo As String = String.Format("Transfer id {0} from {1} to {2}", transfer.TransactionTransferID, fromStore.Entity, toStore.Entity)
                       ' The enum name is used as text, giving for example "Auto Receiving
                       ' transfer - 123 ".
                       Dim transferDesc As String = String.Format("Auto {0} transfer - {1} ", instruction, transfer.TransactionTransferID)

                       Dim success As Boolean = False
                       Dim notificationType As AutoNotificationType
                       Select Case instruction
                           Case InstructionEnum.Cancelling
                               ' A "Requested" transfer is cancelled through the general
                               ' transaction service, where a result above 0 counts as success;
                               ' any other status uses the inventory cancel and takes its Boolean
                               ' result.
                               If transfer.TransferStatus = "Requested" Then
                                   success = GeneralTransactionService.Transfer_Cancel(transfer.TransactionTransferID, _
                                                                                      Brinofen.BusinessObjects.MxProfile.CurrentOrSystemUser.FullName, _
                                                                                      EntityService.GetLocalEntityTime(transfer.TransferFromEntityID), _
                                                                                      Nothing) _
                                                                                      > 0
                               Else
                                   success = InventoryProcessing.TransferCancel(transfer.TransactionTransferID, transfer.TransferFromEntityID, _
                                                                               Date.Now(), _
                                                                               Brinofen.BusinessObjects.MxProfile.CurrentOrSystemUser.FullName, _
                                                                               EntityService.GetLocalEntityTime(transfer.TransferFromEntityID))
                               End If
                               notificationType = AutoNotificationType.TransferCanceled

                           Case InstructionEnum.Receiving
                               ' Success is set True without a result from TransferIn, so the
                               ' audit and notification always follow.
                               InventoryProcessing.TransferIn(transfer.TransactionTransferID, transfer.TransferFromEntityID, Date.Now(), Brinofen.BusinessObjects.MxProfile.CurrentOrSystemUser.FullName, EntityService.GetLocalEntityTime(transfer.TransferFromEntityID))
                               notificationType = AutoNotificationType.TransferReceived
                               success = True

                           Case InstructionEnum.Notifying
                               ' Only a transfer that was never notified is handled here. Saving
                               ' its NotifyDate makes later runs skip it, so each transfer is
                               ' notified once; already-notified transfers leave success False.
                               If transfer.NotifyDate = MxConstants.DATE_NULL Then
                                   transfer.NotifyDate = Date.Now
                                   TransactionTransferService.UpdateTransactionTransfer(transfer, Nothing)
                                   notificationType = AutoNotificationType.UnacknowledgedTransfers
                                   success = True
                               End If

                           Case Else
                               Throw New System.NotImplementedException(String.Format("Invalid transfer option {0}", instruction))
                       End Select

                       If success Then
                           AuditLogService.Insert(Date.Now, instruction.ToString(), transferDesc, transferInfo, 0, 0, Brinofen.BusinessObjects.MxProfile.CurrentOrSystemUser, transfer.TransferFromEntityID.ToString())
                           AutoNotificationService.SendAutoNotificationByNoticeType(notificationType, transferDesc, transferInfo, Brinofen.BusinessObjects.MxProfile.CurrentOrSystemUser.UserID, transfer.TransferFromEntityID)
                       End If
                   End If
               Next
           End If
       End Sub

       Private Sub DeleteOpenTransfers()

           Dim auotDeleteHours As Integer = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.TransfersAutoCancelHours, 0)


           If auotDeleteHours <> 0 Then
               Dim openTransfers As TransactionTransferList = TransactionTransferService.GetTransferByStatus("Open")
               For Each transfer As TransactionTransfer In openTransfers
                   ' Age here is measured from CreateDate, against the sending store's local time.
                   If transfer.CreateDate.AddHours(auotDeleteHours) < EntityService.GetLocalEntityTime(transfer.TransferFromEntityID) Then
                       TransactionTransferService.DeleteTransfer(transfer.TransactionTransferID, Nothing)
                       ' Store names come from the transfer record itself, without the entity
                       ' lookups that ProcessTransfers uses.
                       Dim transferInfo As String = String.Format("Transfer id {0} from {1} to {2}", transfer.TransactionTransferID, transfer.FromStote, transfer.ToStore)
                       Dim transferDesc As String = String.Format("Auto delete open transfer - {0} ", transfer.TransactionTransferID)
                       AuditService.Audit(New AuditableItem(AuditService.GetStandardAuditItem(AuditItem.AuditCategory.Transfers, AuditItem.AuditEvent.TransferOpenAutoDeleted, transferDesc, transferInfo, CInt(transfer.TransferFromEntityID), Nothing), Nothing), False, Nothing)
                   End If
               Next
           End If

       End Sub

#End Region

End Class
