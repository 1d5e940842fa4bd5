Imports Brinofen.Xml.Transformations

''' <summary>
''' Runs whatever XSLT exports are pending. Any exception propagates after completion is
''' recorded.
''' </summary>
Public Class TaskXSLT : Inherits Task

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' When SetTaskRunning returns False the sub exits at once, but the Finally block below
            ' still runs.
            If Not SetTaskRunning() Then Exit Sub

            Dim myExport As XSLTExport = New XSLTExport

            myExport.GeneratePendingExports()

        Finally
            ' This runs after success, after the early exit or during an exception; a task whose
            ' Status is already TaskStatus.Err keeps that status rather than being marked
            ' completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

End Class
