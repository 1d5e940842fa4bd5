Imports Mx.Services
Imports Mx.Configuration
Imports Mx.Data
Imports Mx.MessageQueuing
Imports System.Messaging
Imports System.Threading
Imports Brinofen.Common
Imports RENVATEC.Generic
Imports Mx.BusinessObjects.Labour
Imports Mx.Services.Labour
Imports Mx.MsmqLibs
Imports Mx.Polling.POSixml
Imports Mx.Reporting
Imports MXODBCServer
Imports Mx.Services.AssetManagement
Imports Mx.Exports.Interfaces
Imports Mx.BusinessObjects.AssetManagement

#Region "Store Interactions data transfer"

''' <summary>
''' Only changes the task state. SetTaskCompleted runs through Finally, unless SetTaskRunning
''' returns False.
''' </summary>
Public Class TaskEmployeeTransfer
    Inherits Task

#Region "Declarations/Constructor"

    ''' <summary>
    ''' Parameterless constructor; all setup is left to the base Task constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub
    ''' <summary>
    ''' Passes the name, log path, lock file path and lock flag unchanged to the base Task; this
    ''' class keeps no state of its own.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)

    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' No work happens between marking the task running and completing it, so a run only moves the
    ''' task's status.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try
            ' Exit Sub inside Try still runs the Finally block, so SetTaskCompleted is also
            ' reached on this path whenever Status is not Err.
            If SetTaskRunning() = False Then Exit Sub

        Finally
            'Set the thread as completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

#End Region

End Class

#End Region
