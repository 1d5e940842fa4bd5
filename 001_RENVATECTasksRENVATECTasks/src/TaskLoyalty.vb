' Runs the loyalty processing for this task. ProcessTask sets a status message and calls
' RunLoyaltyTasks between two polled-log entries marking begin and end. The loyalty services are
' resolved lazily from the IoC container and cached per task instance. LoyaltyTask pairs a
' LoyaltyMethod delegate with a title, so a unit of work can be invoked with a date and task
' controller and identified by name.
Imports Brinofen.Common
Imports Brinofen.Services.Loyalty.Interfaces
Imports RENVATEC.Generic
Imports RENVATEC.Utilities

Partial Public Class TaskLoyalty
    Inherits Task

#Region " Constructors/Destructors "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String,
                   ByVal LogPath As String,
                   ByVal LockFilePath As String,
                   ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

#End Region

#Region "Overridden functions"

    Protected Overrides Sub GetSettings()
        LogEnabled = ServerManagerConfiguration.LogLoyalty
        AutoMode = ServerManagerConfiguration.AutoStartLoyalty
    End Sub

#End Region

#Region " Public functions "

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return
            SetStatusMsg("Processing data")

            ' The begin entry carries the local time formatted with a day-month-year pattern.
            RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0",
                    "", 0, "Begin Loyalty Processing", "",
                    0, 0, "Begin Processing: " & Format(Now, "dd-MMM-yyyy hh:mm:ss"),
                    "RENVATEC_EM_Main", "ProcessData", "")
            RunLoyaltyTasks()

            ' There is no Catch, so this end entry is written only when RunLoyaltyTasks returns
            ' normally. A throw skips it and propagates after the Finally block.
            RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0",
                                        "", 0, "End Loyalty Processing", "",
                                        0, 0, "End Processing: " & Format(Now, "dd-MMM-yyyy hh:mm:ss"),
                                        "RENVATEC_EM_Main", "ProcessData", "")
        Finally
            ' While Status is Err, completion is not recorded.
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub

#End Region

#Region "Private Properties"
    ''' <summary>
    ''' Each backing field stays Nothing until its property is first read, so no container lookup
    ''' happens unless a service is actually used.
    ''' </summary>
    Private _loyaltyEmailService As ILoyaltyEmailService
    Private _loyaltyCardService As ILoyaltyCardService
    Private _benefitService As IBenefitService
    Private _customerBenefitTransferService As ICustomerBenefitTransferService
    Private _loyaltyTaskManager As ILoyaltyTaskManager

    ''' <summary>
    ''' On first access the service is resolved from the IoC container and stored. Later reads on
    ''' the same task object return that cached instance. The four properties below follow the same
    ''' pattern.
    ''' </summary>
    Private ReadOnly Property LoyaltyEmailService As ILoyaltyEmailService
        Get
            If _loyaltyEmailService Is Nothing Then
                _loyaltyEmailService = IoC.Resolve(Of ILoyaltyEmailService)()
            End If
            Return _loyaltyEmailService
        End Get
    End Property

    Private ReadOnly Property LoyaltyCardService As ILoyaltyCardService
        Get
            If _loyaltyCardService Is Nothing Then
                _loyaltyCardService = IoC.Resolve(Of ILoyaltyCardService)()
            End If
            Return _loyaltyCardService
        End Get
    End Property

    Private ReadOnly Property BenefitService As IBenefitService
        Get
            If _benefitService Is Nothing Then
                _benefitService = IoC.Resolve(Of IBenefitService)()
            End If
            Return _benefitService
        End Get
    End Property

    Private ReadOnly Property CustomerBenefitTransferService As ICustomerBenefitTransferService
        Get
            If _customerBenefitTransferService Is Nothing Then
                _customerBenefitTransferService = IoC.Resolve(Of ICustomerBenefitTransferService)()
            End If
            Return _customerBenefitTransferService
        End Get
    End Property

    Private ReadOnly Property LoyaltyTaskManager As ILoyaltyTaskManager
        Get
            If _loyaltyTaskManager Is Nothing Then
                _loyaltyTaskManager = IoC.Resolve(Of ILoyaltyTaskManager)()
            End If
            Return _loyaltyTaskManager
        End Get
    End Property

#End Region

#Region "Private methods"
    ''' <summary>
    ''' The signature every loyalty unit of work must match: the date to process for and the
    ''' controller the work reports through.
    ''' </summary>
    Public Delegate Sub LoyaltyMethod(ByVal currentDate As Date, ByVal taskController As ITaskController)

    ''' <summary>
    ''' A small holder that lets a delegate and its display title travel together.
    ''' </summary>
    Private Class LoyaltyTask
        Private _method As LoyaltyMethod
        Private _title As String

        Public Sub New(ByVal task As LoyaltyMethod, title As String)
            _method = task
            _title = title
        End Sub

        Public Property Method() As LoyaltyMethod
            Get
                Return _method
            End Get
            Set(ByVal value As LoyaltyMethod)
                _method = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property


        Public Sub Execute(ByVal currentDate As Date, ByVal taskController As ITaskController)
            ' Both arguments are forwarded unchanged. If Method has been set to Nothing, Invoke
            ' raises a NullReferenceException.
            _method.Invoke(currentDate, taskController)
        End Sub
    End Class

#End Region
End Class
