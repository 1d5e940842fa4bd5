' Pre-generates reports for every entity linked to one zone. The seven-argument constructor stores
' the zone ID, the timing value and the report file names. ProcessTask uses them once the base
' class has marked the task running. It lists the zone's entity links and passes each entity ID,
' with the stored timing and file names, to the pregeneration call. A failure for one entity is
' logged and the loop moves on. The Finally block completes the task unless its status is Err.
Imports Brinofen.Services
Imports Brinofen.BusinessObjects

''' -----------------------------------------------------------------------------
''' <summary>
''' Generate reports task class
''' </summary>
''' -----------------------------------------------------------------------------
Public Class TaskPreGenerateReports
    Inherits Task

#Region " Contructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

#End Region

#Region " Private Member Variables "

    ''' <summary>
    ''' Zone whose entities are processed; it stays 0 when the object is built through the
    ''' parameterless or name-only constructors.
    ''' </summary>
    Private _zoneID As Int32
    ''' <summary>
    ''' This array and _timing are handed unchanged to the pregeneration call for each entity; the
    ''' shorter constructors leave both Nothing.
    ''' </summary>
    Private _reportFileNames As String()
    Private _timing As String

#End Region

#Region " Constructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal name As String, _
                   ByVal logPath As String, _
                   ByVal lockFilePath As String, _
                   ByVal lockTask As Boolean, _
                   ByVal zoneID As Int32, _
                   ByVal timing As String, _
                   ByVal reportFileNames As String())

        MyBase.New(name, logPath, lockFilePath, lockTask)

        _zoneID = zoneID
        _timing = timing
        _reportFileNames = reportFileNames

    End Sub

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pre generate reports for zone - zone id passed in.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub ProcessTask()
        Try
            ' A task that could not be marked running is left in Err by the Finally block.
            If Not SetTaskRunning() Then Exit Sub

            For Each entityZone As EntityZone In EntityZoneService.ListEntityByZoneID(_zoneID)

                SetStatusMsg(String.Format("Generating for {0}", entityZone.Entity))
                Log(10, String.Format("Generating for {0}", entityZone.Entity))

                ' The inner Try keeps one entity's failure from stopping the rest of the zone.
                Try
                    Mx.Reporting.Pregenerate.PreGenerateReportsForEntity(entityZone.EntityID, _timing, _reportFileNames)

                Catch ex As Exception
                    ' Only the log records the failure; the status message still names the entity
                    ' last attempted.
                    Log(String.Format("Generating for {0} failed {1}", entityZone.Entity, ex))
                End Try

            Next

        Finally
            ' This also runs when listing the zone's entities throws, so the task is marked
            ' completed while that exception still propagates.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
End Class
