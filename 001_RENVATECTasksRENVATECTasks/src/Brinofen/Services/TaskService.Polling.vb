Namespace Global.Brinofen.Services
    ''' <summary>The definitions of polling-queue tasks (tbTaskPolling) and Panasonic tasks (tbTaskPanasonic), by task.</summary>
    Partial Public Class TaskService
        ''' <summary>Adds (or replaces) the task's definition; returns its NameId.</summary>
        Public Shared Function AddPolling(ByVal name As String, ByVal description As String, ByVal queueName As String, ByVal timeout As Integer,
                                          ByVal runAsync As Integer, ByVal autoMode As Integer, ByVal logLevel As Integer, ByVal instanceNo As Short) As Integer
            ' There are 8 name and value pairs, and a Nothing scalar becomes 0. @InstanceNo is
            ' sent only here, because UpdatePolling has no instance number to pass. RunAsync and
            ' AutoMode are Integers for polling tasks.
            Return CInt(If(ServicesDb.Scalar("qryRENVATECTaskPolling_Add", Nothing, "@TaskName", name, "@Description", description, "@QueueName", queueName,
                "@Timeout", timeout, "@RunAsync", runAsync, "@AutoMode", autoMode, "@LogLevel", logLevel, "@InstanceNo", instanceNo), 0))
        End Function

        ''' <summary>Returns the number of definitions changed.</summary>
        Public Shared Function UpdatePolling(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal queueName As String,
                                             ByVal timeout As Integer, ByVal runAsync As Integer, ByVal autoMode As Integer, ByVal logLevel As Integer) As Integer
            ' CInt turns a Nothing scalar into 0 as well, and a DBNull scalar throws
            ' InvalidCastException.
            Return CInt(ServicesDb.Scalar("qryRENVATECTaskPolling_Update", Nothing, "@TaskNameId", nameId, "@TaskName", name, "@Description", description,
                "@QueueName", queueName, "@Timeout", timeout, "@RunAsync", runAsync, "@AutoMode", autoMode, "@LogLevel", logLevel))
        End Function

        Public Shared Function DeletePolling(ByVal nameId As Integer, ByVal name As String) As Integer
            ' The task is identified by both @TaskNameId and @TaskName.
            Return CInt(ServicesDb.Scalar("qryRENVATECTaskPolling_Delete", Nothing, "@TaskNameId", nameId, "@TaskName", name))
        End Function

        Public Shared Function AddPanasonic(ByVal name As String, ByVal description As String, ByVal filePath As String, ByVal messageQueueNumber As Integer,
                                            ByVal customProcess As Boolean, ByVal logLevel As Integer, ByVal logEnabled As Boolean, ByVal runAsync As Boolean, ByVal autoMode As Boolean) As Integer
            ' There are 9 pairs. Unlike polling tasks, CustomProcess, LogEnabled, RunAsync and
            ' AutoMode go out as Booleans. A Nothing result becomes 0.
            Return CInt(If(ServicesDb.Scalar("qryRENVATECTaskPanasonic_Add", Nothing, "@TaskName", name, "@Description", description, "@FilePath", filePath,
                "@MessageQueueNumber", messageQueueNumber, "@CustomProcess", customProcess, "@LogLevel", logLevel, "@LogEnabled", logEnabled,
                "@RunAsync", runAsync, "@AutoMode", autoMode), 0))
        End Function

        Public Shared Function UpdatePanasonic(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal filePath As String, ByVal messageQueueNumber As Integer,
                                               ByVal customProcess As Boolean, ByVal logLevel As Integer, ByVal logEnabled As Boolean, ByVal runAsync As Boolean, ByVal autoMode As Boolean) As Integer
            ' These are the 9 pairs of AddPanasonic, led by @TaskNameId. The count of definitions
            ' changed comes from the scalar.
            Return CInt(ServicesDb.Scalar("qryRENVATECTaskPanasonic_Update", Nothing, "@TaskNameId", nameId, "@TaskName", name, "@Description", description,
                "@FilePath", filePath, "@MessageQueueNumber", messageQueueNumber, "@CustomProcess", customProcess, "@LogLevel", logLevel,
                "@LogEnabled", logEnabled, "@RunAsync", runAsync, "@AutoMode", autoMode))
        End Function

        Public Shared Function DeletePanasonic(ByVal nameId As Integer, ByVal name As String) As Integer
            ' Same parameters as DeletePolling; only the procedure differs.
            Return CInt(ServicesDb.Scalar("qryRENVATECTaskPanasonic_Delete", Nothing, "@TaskNameId", nameId, "@TaskName", name))
        End Function
    End Class
End Namespace
