' Initialises new rewards customer cards with a single service call. The base class first marks
' the task running, and the task is marked completed afterwards unless its status is Err.
Option Explicit On
Option Strict On

Imports Brinofen.BusinessObjects
Imports Mx.BusinessObjects.Labour
Imports Brinofen.Common.EnumsUI
Imports Brinofen.Common.EnumsUI.MxEnumsUIAssetManagement
Imports Mx.Exports.Interfaces
Imports Mx.Ordering.BusinessObjects
Imports Brinofen.Services
Imports Mx.Services.Interfaces
Imports Mx.Services.Labour
Imports RENVATEC.POS
Imports RENVATEC.Generic
Imports RENVATEC.Generic.POSImportExportBase
Imports Brinofen.Common.EnumsUI.MxEnumsUI
Imports RENVATEC.Utilities
Imports Mx.ARTS
Imports Mx.BusinessObjects.Ordering
Imports System.Data.SqlClient
Imports Mx.BusinessObjects.AssetManagement
Imports Mx.Services.AssetManagement
Imports Mx.BusinessObjects.POSImportExport

Public Class TaskRewards
    Inherits Task

#Region " Constructors "

    ''' <summary>
    ''' The only constructor shown takes the log and lock settings and passes them straight to the
    ''' base class.
    ''' </summary>
    Public Sub New(ByVal Name As String, _
                   ByVal LogPath As String, _
                   ByVal LockFilePath As String, _
                   ByVal LockTask As Boolean)

        MyBase.New(Name, LogPath, LockFilePath, LockTask)

    End Sub

#End Region

    Public Overrides Sub ProcessTask()
        Try
            ' When SetTaskRunning refuses to start the task, the Finally block leaves it in Err.
            If Not SetTaskRunning() Then Exit Sub

            SetStatusMsg("Initialising new customer cards")

            ' An exception here is not caught, yet the Finally below still marks the task
            ' completed unless its status is Err.
            RewardsCustomerCardsService.InitialiseNewCards()

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
End Class
