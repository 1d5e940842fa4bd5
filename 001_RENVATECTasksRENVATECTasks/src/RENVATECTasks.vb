' Shared enums for task priority, task status and lock status, plus an interface for asynchronous
' tasks. In that interface, SetupTaskData returns an Object array and RunSingleTask takes a single
' Object.
Imports RENVATEC.Tasks.RENVATECTasks
Public Enum TaskPriority
    None
    Low
    Medium
    High
End Enum

Public Enum TaskStatus
    Offline
    Pending
    NonePending
    Immediate
    Idle
    Ready
    Running
    WaitingForLock
    Completed
    Cancelled
    Cancelling
    Err
    Unknown
End Enum

Public Enum TaskLockStatus
    NoLock
    Waiting
    Locked
    Unlocked
    Err
End Enum

Namespace Global.RENVATEC.Tasks
Public Interface IAsyncTask
    Function SetupTaskData() As Object()
    Sub RunSingleTask(ByVal taskData As Object)
End Interface
End Namespace
