Imports RENVATEC.Provider
Imports RENVATEC.Utilities
Imports Brinofen.Configuration


''' <summary>
''' Task that posts stock-take barcode files from each device folder to accounting, then
''' archives them.
''' </summary>
Public Class TaskStockTake
    Inherits Task

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.new(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.new(Name, LogPath, LockFilePath, LockTask)

    End Sub

    Public Overrides Sub ProcessTask()
        Dim result As String = String.Empty

        Try

            If Not SetTaskRunning() Then Exit Sub

            'the folder for stocktake
            Dim stockTakeFolder As String = MxAppSettings.StockTakeFileDir

            'this will check the stock folder exists, and create it if not.
            If RENVATECUtils.ManageFiles.CheckDirectoryExistsOrElseCreate(stockTakeFolder, "") Then

                ' An exception listing the folders is logged here, so SetTaskCompleted still
                ' runs.
                Try

                    'first level. has a list of countrent. 
                    If System.IO.Directory.Exists(stockTakeFolder) Then
                        ' Each subfolder of the stock-take folder is one device folder.
                        Dim directoryLevelOne() As String = System.IO.Directory.GetDirectories(stockTakeFolder)


                        result = ""
                        For Each dir As String In directoryLevelOne
                            ' An exception in one device folder is logged and leaves that
                            ' folder unarchived; the next folder is still tried.
                            Try
                                ' Only files directly in the device folder are read, not nested
                                ' ones.
                                Dim files() As String = System.IO.Directory.GetFiles(dir)


                                For Each File As String In files
                                    result += ProcessStockFile(dir, File)
                                Next

                                ' Archiving runs after every file in the folder, whatever each
                                ' file's result.
                                RENVATECUtils.ManageFiles.ArchiveExistingFiles(dir, True)
                            Catch ex As Exception
                                Log("Error: [" & dir & "] " & ex.ToString())
                            End Try

                        Next
                    End If


                Catch ex As Exception
                    Log("Error: " & ex.ToString())
                End Try

            End If
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Function ProcessStockFile(sDirectoryName As String, sFileName As String) As String
        'there's only one route in, at the moment.  RENVATECAccounting and calling the Generic function
        Dim fileName As String = System.IO.Path.GetFileName(sFileName)
        ' The same device id is passed for every file, whichever folder it came from.
        Dim deviceId As String = "PDT3100"
        ' Parent of the device folder, that is, the stock-take folder itself.
        Dim sRootDirectory As String = IO.Path.GetDirectoryName(sDirectoryName)

        Return Generic.RENVATECAccounting.ProcessStockTakeBatchByBarcodeFile(sDirectoryName, fileName, deviceId, sRootDirectory)


    End Function


End Class
