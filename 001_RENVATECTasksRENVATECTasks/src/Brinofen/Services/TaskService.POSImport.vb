Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The definitions of the POS import tasks by task (Database/55_POSImport.sql): ARTS (tbTaskARTS),
    ''' POSixml (tbTaskPOSixml), Compris TLog (tbTaskComprisTLog), Service Point (tbTaskServicePoint),
    ''' STM (tbTaskSTM). Add returns the task's NameId (0 on failure), Update and Delete the number
    ''' of definitions changed.
    ''' </summary>
    Partial Public Class TaskService
        ''' <summary>
        ''' Turns a comma list of column names and a matching array of values into the alternating
        ''' name and value arguments that ServicesDb.Scalar takes. A Nothing result becomes 0. The
        ''' method is Friend so that QuestTaskService can share it.
        ''' </summary>
        Friend Shared Function RunPOSImport(ByVal procedure As String, ByVal names As String, ByVal values() As Object) As Integer
            ' SelectMany's index pairs the i-th name with values(i). For example,
            ' "TaskNameId,TaskName" with {5, "X"} gives {"@TaskNameId", 5, "@TaskName", "X"}.
            ' Spaces are not trimmed, so the lists must have none. Fewer values than names throw
            ' IndexOutOfRangeException, and extra values are ignored.
            Dim nameValues = names.Split(","c).SelectMany(Function(n, i) New Object() {"@" & n, values(i)}).ToArray()
            ' If maps a Nothing scalar to 0 before CInt. A DBNull scalar still throws
            ' InvalidCastException.
            Return CInt(If(ServicesDb.Scalar(procedure, Nothing, nameValues), 0))
        End Function

        ''' <summary>
        ''' These are 14 columns, so AddARTS takes 16 values (name and description first) and
        ''' UpdateARTS takes 17 (id, name, description first), in this exact order.
        ''' </summary>
        Private Const ARTSColumns = "DataDirectory,FileMask,MessageQueueNumber,LogLevel,LogEnabled,RunAsync,AutoMode,ArchiveDays,ErrorDays,FilesPerProcess,FileDelay,TransactionDelay,DBDelay,CompressArchiveTLD"
        ''' <summary>
        ''' These are 15 columns. Compared with ARTS there is no DBDelay, and GiftCardSalePayType
        ''' and DeliveryChargePayType come last.
        ''' </summary>
        Private Const POSixmlColumns = "DataDirectory,FileMask,MessageQueueNumber,LogLevel,LogEnabled,RunAsync,AutoMode,ArchiveDays,ErrorDays,FilesPerProcess,FileDelay,TransactionDelay,CompressArchiveTLD,GiftCardSalePayType,DeliveryChargePayType"
        ''' <summary>
        ''' These are 5 columns, so Add takes 7 values and Update takes 8.
        ''' </summary>
        Private Const ServicePointColumns = "LogLevel,LogEnabled,AutoMode,MaxInstances,ThisInstance"
        ''' <summary>
        ''' These are 8 columns, so Add takes 10 values and Update takes 11.
        ''' </summary>
        Private Const STMColumns = "DataDirectory,MessageQueueNumber,LogLevel,LogEnabled,RunAsync,AutoMode,MaxInstances,ThisInstance"

        ''' <summary>
        ''' The values are untyped and only matched by position against the column list. Neither
        ''' their count nor their types are checked before the call.
        ''' </summary>
        Public Shared Function AddARTS(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskARTS_Add", "TaskName,Description," & ARTSColumns, values)
        End Function
        Public Shared Function UpdateARTS(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskARTS_Update", "TaskNameId,TaskName,Description," & ARTSColumns, values)
        End Function
        Public Shared Function DeleteARTS(ByVal nameId As Integer, ByVal name As String) As Integer
            ' Every Delete sends only the id and the name, whatever the task kind.
            Return RunPOSImport("qryRENVATECTaskARTS_Delete", "TaskNameId,TaskName", {nameId, name})
        End Function

        Public Shared Function AddPOSixml(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskPOSixml_Add", "TaskName,Description," & POSixmlColumns, values)
        End Function
        Public Shared Function UpdatePOSixml(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskPOSixml_Update", "TaskNameId,TaskName,Description," & POSixmlColumns, values)
        End Function
        Public Shared Function DeletePOSixml(ByVal nameId As Integer, ByVal name As String) As Integer
            Return RunPOSImport("qryRENVATECTaskPOSixml_Delete", "TaskNameId,TaskName", {nameId, name})
        End Function

        Public Shared Function AddServicePoint(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskServicePoint_Add", "TaskName,Description," & ServicePointColumns, values)
        End Function
        Public Shared Function UpdateServicePoint(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskServicePoint_Update", "TaskNameId,TaskName,Description," & ServicePointColumns, values)
        End Function
        Public Shared Function DeleteServicePoint(ByVal nameId As Integer, ByVal name As String) As Integer
            Return RunPOSImport("qryRENVATECTaskServicePoint_Delete", "TaskNameId,TaskName", {nameId, name})
        End Function

        Public Shared Function AddSTM(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskSTM_Add", "TaskName,Description," & STMColumns, values)
        End Function
        Public Shared Function UpdateSTM(ParamArray values() As Object) As Integer
            Return RunPOSImport("qryRENVATECTaskSTM_Update", "TaskNameId,TaskName,Description," & STMColumns, values)
        End Function
        Public Shared Function DeleteSTM(ByVal nameId As Integer, ByVal name As String) As Integer
            Return RunPOSImport("qryRENVATECTaskSTM_Delete", "TaskNameId,TaskName", {nameId, name})
        End Function

        ''' <summary>The Compris TLog tasks' definitions.</summary>
        Public Shared Function GetComprisTLog() As ComprisTLogTaskList
            ' Each row becomes one ComprisTLogTask, in the order the procedure returns them. CStr,
            ' CBool and CInt throw on DBNull, so a null in any of these six columns fails the
            ' whole list.
            Dim list As New ComprisTLogTaskList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECTaskComprisTLog_List", Nothing).Rows
                list.Add(New ComprisTLogTask With {.TaskName = CStr(row("TaskName")), .RunAsync = CBool(row("RunAsync")), .AutoStart = CBool(row("AutoStart")),
                    .PollingDirectory = CStr(row("PollingDirectory")), .MaxFiles = CInt(row("MaxFiles")), .MessageQueueNumber = CInt(row("MessageQueueNumber"))})
            Next
            Return list
        End Function
    End Class

    ''' <summary>The Quest tasks' definitions (tbTaskQuest); called unqualified by TaskQuest.</summary>
    Public Module QuestTaskService
        ''' <summary>
        ''' These are 10 columns, so AddQuest takes 12 values and UpdateQuest takes 13, positioned
        ''' as in the POS import methods.
        ''' </summary>
        Private Const QuestColumns = "PollPOSID,QuestDirectory,MessageQueueNumber,MaxFiles,Attendance,MaxRunTime,LogLevel,RunAsync,AutoMode,FileMask"

        Public Function AddQuest(ParamArray values() As Object) As Integer
            ' RunPOSImport is called through TaskService because this module sits outside that
            ' class, and Friend access restricts it to the same assembly.
            Return TaskService.RunPOSImport("qryRENVATECTaskQuest_Add", "TaskName,Description," & QuestColumns, values)
        End Function
        Public Function UpdateQuest(ParamArray values() As Object) As Integer
            Return TaskService.RunPOSImport("qryRENVATECTaskQuest_Update", "TaskNameId,TaskName,Description," & QuestColumns, values)
        End Function
        Public Function DeleteQuest(ByVal nameId As Integer, ByVal name As String) As Integer
            Return TaskService.RunPOSImport("qryRENVATECTaskQuest_Delete", "TaskNameId,TaskName", {nameId, name})
        End Function
    End Module
End Namespace
