Imports RENVATEC.Utilities
Imports System.Messaging

''' <summary>
''' Holds polling settings as public fields. ProcessTask and the private procedures here have
''' empty bodies.
''' </summary>
Public Class TaskPolling
    Inherits Task

#Region "Public Variables"
    Public CheckForDupes As Integer
    Public Transfer As Boolean
    Public Archive As Boolean
    Public UpdateItem As Boolean
    Public ItemsPerSale As Boolean
    Public Translate As Boolean
    Public RegenReps As Boolean
    Public Rewards As Boolean
    Public MaxFiles As Integer
#End Region

#Region "Public Procedures"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' Only the first four arguments are passed to Task. TranslatePollData and TransferPollData
    ''' are not stored.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean, ByVal TranslatePollData As Boolean, ByVal TransferPollData As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
    End Sub

    ''' <summary>
    ''' Always returns True and changes no state.
    ''' </summary>
    Public Overrides Function Cancel() As Object
        Return True
    End Function
#End Region

#Region "Private Procedures"

    Private Sub ProcessData()
    End Sub

    Private Sub BatchProcessRewards()
    End Sub

    Private Sub CleanNewRewardsData()
    End Sub

    Private Sub PurgeSyncTokens()
    End Sub

#End Region

#Region "Public Poll Data Procedures"
    ''' <summary>
    ''' The MaxFiles parameter, default 5000, hides the MaxFiles field inside this procedure.
    ''' </summary>
    Public Sub ProcessPolledData(ByVal bTranslate As Boolean, ByVal bTransfer As Boolean,
                                 ByVal bArchive As Boolean, ByVal bUpdateItem As Boolean,
                                 ByVal bItemsPerSale As Boolean, ByVal iCheckForDupes As Integer, Optional ByVal MaxFiles As Integer = 5000)
    End Sub

    ''' <summary>
    ''' Returns True and leaves ds as passed in.
    ''' </summary>
    Private Function ListPollPOS(ByRef ds As DataSet) As Boolean
        Return True
    End Function

#End Region

End Class
