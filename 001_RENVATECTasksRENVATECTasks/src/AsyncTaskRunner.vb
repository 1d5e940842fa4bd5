Imports System
Imports System.Threading
Imports System.Runtime.Remoting.Messaging

''' ------------------------------------------------------------------------------
''' <summary>
''' Represents a class that runs tasks in parallel.
''' </summary>
''' 
''' <remarks>
''' The class runs multiple parallel instances of the same task. It gets the task
''' data for each instance and starts the task asynchronously. Once all instances
''' are complete, the class returns.
''' </remarks>
''' ------------------------------------------------------------------------------
Public Class AsyncTaskRunner
    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a task that can be executed asynchronously.
    ''' </summary>
    '''
    ''' <param name="taskData">The task-specific data for a single task instance.</param>
    '''
    ''' <remarks>
    ''' After setting up the task data, the class runs each asynchronous task 
    ''' instance asynchronously by invoking the function pointed to by the current
    ''' delegate.
    ''' </remarks>
    ''' ------------------------------------------------------------------------------
    Public Delegate Sub AsyncTaskDelegate(ByVal taskData As Object)

    '''<summary>The task object.</summary>
    Private _asyncTask As IAsyncTask

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new instance of the <see cref="AsyncTaskRunner"/> class.
    ''' </summary>
    ''' 
    ''' <param name="task">
    ''' The task to be executed asynchronously.
    ''' </param>
    ''' ------------------------------------------------------------------------------
    Public Sub New(ByVal task As IAsyncTask)
        ' The task supplies both the per-instance data and the work done for each instance.
        _asyncTask = task
    End Sub

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Runs the task asynchronously.
    ''' </summary>
    ''' ------------------------------------------------------------------------------
    Public Sub Run()
        ' Get the task-specific data for all the task instances.
        Dim taskData() As Object = _asyncTask.SetupTaskData()

        ' Specify the function used to perform cleanup when a task ends.
        ' This function is executed when the task completes.
        Dim cb As New AsyncCallback(AddressOf AsyncTaskEnd)

        ' Create an array to hold the wait handles that will be returned 
        ' when the tasks are invoked.
        Dim [handles](taskData.Length - 1) As WaitHandle

        ' Start each task instance asynchronously.
        For i As Integer = 0 To (taskData.Length - 1)
            ' Each delegate BeginInvoke runs one instance on a thread-pool thread. Every instance
            ' gets one wait handle, and WaitHandle.WaitAll accepts at most 64 handles and no empty
            ' array. SetupTaskData must therefore return between 1 and 64 items.
            Dim result As IAsyncResult = New AsyncTaskDelegate(AddressOf RunSingleTask).BeginInvoke(taskData(i), cb, Nothing)

            ' Add the wait handle for the task instance to the handles array
            ' so that it can be waited upon by the WaitAll function.
            [handles](i) = result.AsyncWaitHandle
        Next

        ' Wait for all tasks to finish executing.
        WaitHandle.WaitAll([handles])
    End Sub

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the task's <see cref="IAsyncTask.RunSingleTask"/> method, passing the
    ''' task data as the input parameter.
    ''' </summary>
    ''' 
    '''<param name="taskData">
    ''' The task-specific data for a single task instance.
    ''' </param>
    ''' ------------------------------------------------------------------------------
    Private Sub RunSingleTask(ByVal taskData As Object)
        ' Every exception is caught here, so the EndInvoke call in the callback has nothing to
        ' rethrow and one failing instance cannot stop the others.
        Try
            _asyncTask.RunSingleTask(taskData)
        Catch ex As Exception
            ' Log the error and set task status to Err.
            Dim t As Task = TryCast(_asyncTask, Task)
            ' Only Task instances can log. For any other IAsyncTask, the exception is dropped
            ' without a trace.
            If t IsNot Nothing Then
                t.Log(String.Format("Task threw exception {0}", ex))
                ' Several instances may set this at once. Any failure leaves the status as Err,
                ' whatever the other instances do.
                t.Status = TaskStatus.Err
            End If
        End Try
    End Sub

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Executes when an asynchronous task is complete.
    ''' </summary>
    ''' 
    ''' <param name="asyncResult">
    ''' An <see cref="IAsyncResult"/> object containing the status of the 
    ''' asynchronous task.
    ''' </param>
    '''
    ''' <remarks>
    ''' Calls the <see cref="AsyncTaskDelegate.EndInvoke"/> function of the delegate
    ''' which processed the task that completed, passing a reference to the
    ''' <see cref="IAsyncResult"/> object as the input parameter.
    ''' </remarks>
    ''' ------------------------------------------------------------------------------
    Private Sub AsyncTaskEnd(ByVal asyncResult As IAsyncResult)
        ' A delegate's BeginInvoke returns a System.Runtime.Remoting.Messaging.AsyncResult, so
        ' this cast holds for every result made in Run.
        Dim result As AsyncResult = DirectCast(asyncResult, AsyncResult)
        Dim cl As AsyncTaskDelegate = DirectCast(result.AsyncDelegate, AsyncTaskDelegate)
        ' EndInvoke must be called once for each BeginInvoke to release the call's resources.
        cl.EndInvoke(asyncResult)
    End Sub

End Class ' End of Class definition
