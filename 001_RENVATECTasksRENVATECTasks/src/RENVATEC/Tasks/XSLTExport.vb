' Runs every pending XSLT export. For each pending profile it checks the four expected parameters,
' looks up the reporting period for the profile's trading day, runs the profile's stored procedure
' and pipes the results through the profile's XSLT scripts into a text file. It then writes an
' empty acknowledgement file and records a Success or Failed status. After all profiles, the
' output files are zipped by five-character store prefix into a Ready subfolder and then archived.
' RunXSLTProfile sets m_storeNum and m_currDate, which ResolveFileName reads, so file names must
' be resolved after those fields are set for the current profile.
Imports RENVATEC.Tasks.RENVATECTasks
Imports Brinofen.Services
Imports Brinofen.Services.XSLTService
Imports System.IO
Imports System.Xml
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.RENVATECUtils
Imports RENVATEC.Generic

Namespace Global.RENVATEC.Tasks

Public Class XSLTExport
    ''' <summary>
    ''' Store number of the profile being processed; padded to five digits in file names.
    ''' </summary>
    Private m_storeNum As String
    ''' <summary>
    ''' Date used both in file names and as the key of the export status; reassigned at several
    ''' steps of RunXSLTProfile.
    ''' </summary>
    Private m_currDate As Date
    Private m_outputDir As String
    ''' <summary>
    ''' Path of the external zip program run by ZipFiles; read once when the instance is created.
    ''' </summary>
    Private ReadOnly ZIPPER_PATH As String = Brinofen.Configuration.MxAppSettings.WinZipPath
    ''' <summary>
    ''' Subfolder of the output directory that receives one zip per store; if it still holds files,
    ''' zipping is skipped.
    ''' </summary>
    Private Const ZIP_DIRECTORY As String = "Ready"

    Public Sub GeneratePendingExports()
        ' Set before any profile runs; every file written, zipped or archived later lives under
        ' this directory.
        m_outputDir = Brinofen.Configuration.MxAppSettings.JDEDir
        Dim ds As DataSet = XSLTService.ListAllPendingExports()

        ' With no pending rows the method returns before zipping, so nothing is zipped on this
        ' run.
        If ServicesUtility.DataSetHasRows(ds) = False Then
            Exit Sub
        End If
        'if we got here, there is at least one pending export
        For Each profile As DataRow In ds.Tables(0).Rows
            Me.RunXSLTProfile(profile)
        Next
        ' Runs once after all profiles, including profiles that returned early or failed.
        ZipFilesByDateByStore()
    End Sub

    Private Sub RunXSLTProfile(ByRef profile As DataRow)
        Dim XSLTManagerID As Long = CLng(profile("XSLTManagerID"))
        Dim entityID As Long = CLng(profile("EntityID"))
        Dim POSDayID As Long = CLng(profile("POSDayID"))
        Dim SP As String = RENVATECMiscFunctions.EvalNull(profile("StoredProcedure"))
        Dim fileName As String = RENVATECMiscFunctions.EvalNull(profile("FileName"))
        m_storeNum = RENVATECMiscFunctions.EvalNull(profile("StoreNumber"))

        Dim results As DataSet
        results = ListAllDetailsByXSLTManagerID(XSLTManagerID)
        If ServicesUtility.DataSetHasRows(results) = False Then Exit Sub
        ' Exactly four parameters are required, named @EntityID, @startDate, @endDate and
        ' @currentDate in that row order, matching the values later passed to the query builder.
        ' Any other shape returns without recording a status.
        If results.Tables(0).Rows.Count <> 4 Then Exit Sub
        If RENVATECMiscFunctions.EvalNull(results.Tables(0).Rows(0)("Name")) <> "@EntityID" Then Exit Sub
        If RENVATECMiscFunctions.EvalNull(results.Tables(0).Rows(1)("Name")) <> "@startDate" Then Exit Sub
        If RENVATECMiscFunctions.EvalNull(results.Tables(0).Rows(2)("Name")) <> "@endDate" Then Exit Sub
        If RENVATECMiscFunctions.EvalNull(results.Tables(0).Rows(3)("Name")) <> "@currentDate" Then Exit Sub

        Try
            ' This profile's day, so that a failure below is recorded against it.
            m_currDate = CDate(profile("CalendarDay"))
            ' The first row of the period found for this POS day and frequency supplies StartDate,
            ' EndDate and CurrentDate.
            Dim period As DataRow = ServicesUtility.GetFirstRow(MXDayService.GetPeriodByTradingDayFrequency(CLng(profile("POSDayID")), RENVATECMiscFunctions.EvalNull(profile("Frequency"))))
            If period Is Nothing Then
                m_currDate = CDate(profile("CalendarDay"))
                'there is no period for the existing trading day, so mark the export done for the calendar day.
                XSLTTradingDayExportStatusService.AddExportStatus(entityID, m_currDate, XSLTManagerID, XSLTService.ExportStatus.Success)
                Exit Sub
            End If
            Dim startDate As Date = CDate(period("StartDate"))
            Dim endDate As Date = CDate(period("EndDate"))
            ' From here on, the period's CurrentDate, not the calendar day, names the output files
            ' and keys the status.
            m_currDate = CDate(period("CurrentDate"))
            Dim rawsql As String = RENVATECGeneric.RENVATECGeneric_BuildQueryString(SP, entityID, startDate, endDate, m_currDate)
            Dim sError As String = ""
            ' A False return is turned into an exception, so the Catch records a Failed status.
            If RENVATECGeneric.RENVATECGeneric_ListAll(rawsql, "tbResults", results, sError, False) = False Then
                Throw New Exception("Error running quesry: " & sError)
            End If
            ' The transform, the acknowledgement and the Success status happen only after the
            ' query succeeds; an exception in the transform or in the status call leads to Failed
            ' instead.
            Me.TransformDataSet(results, XSLTManagerID, fileName)

            Me.CreateEntityDateAcknowledgement()
            XSLTTradingDayExportStatusService.AddExportStatus(entityID, m_currDate, XSLTManagerID, XSLTService.ExportStatus.Success)
        Catch ex As Exception
            'something went wrong, record it in the UA log
            'for now, just log it in the audit aile.
            Generic.RENVATECMiscFunctions.SetAuditEntry(Now(), "Admin Audit", "XSLT Export Failed", _
                                        String.Format("For export {0}, exception thrown was: '{1}'", XSLTManagerID, ex.Message), 1.0, 0, "ServerManager", "ServerManager", "")
            ' m_currDate holds whichever date was set last before the failure: the calendar day,
            ' or the period's CurrentDate once it has been read.
            XSLTTradingDayExportStatusService.AddExportStatus(entityID, m_currDate, XSLTManagerID, XSLTService.ExportStatus.Failed)
        End Try
    End Sub

    Private Sub TransformDataSet(ByVal ds As DataSet, ByVal XSLTManagerID As Long, ByVal encodedFileName As String)
        ' XmlDataDocument uses the DataSet name as the root element, so the scripts see a document
        ' element named Root.
        ds.DataSetName = "Root"
        Dim outStream As System.IO.MemoryStream = New MemoryStream()
        Dim fileName As String = Me.ResolveFileName(encodedFileName)

        Dim dsdoc As XmlDataDocument = New XmlDataDocument(ds)
        outStream = cls_RENVATEC_XsltUtil.TransformToStream(Me.MakeTransformPipeline(XSLTManagerID), dsdoc)
        ' Creates the output directory if it is missing before the file is written.
        RENVATECUtils.ManageFiles.CheckDirectoryExistsOrElseCreate(m_outputDir, "")
        Dim xreader As System.IO.StreamReader = New StreamReader(outStream)
        Dim xmlResults As String = xreader.ReadToEnd()
        xreader.Close()
        ' The output is written as plain text, not XML. Because &amp; is replaced first,
        ' "&amp;lt;" ends up as "<".
        xmlResults = xmlResults.Replace("&amp;", "&")
        xmlResults = xmlResults.Replace("&gt;", ">")
        xmlResults = xmlResults.Replace("&lt;", "<")
        ' StreamWriter with only a path overwrites an existing file of the same name and writes
        ' UTF-8.
        Dim writer As System.IO.StreamWriter = New StreamWriter(System.IO.Path.Combine(m_outputDir, fileName))
        writer.Write(xmlResults)
        writer.Close()

    End Sub
    ''' <summary>
    ''' Builds one reader per script row, in the order the rows come back, for TransformToStream.
    ''' </summary>
    Private Function MakeTransformPipeline(ByVal XSLTManagerID As Long) As Collection
        Dim ds As DataSet = XSLTService.ListAllScriptsByXSLTManagerID(XSLTManagerID)
        Dim pipeline As New Collection
        Dim xtr As XmlTextReader
        For Each row As DataRow In ds.Tables(0).Rows
            xtr = New XmlTextReader(New StringReader(Generic.RENVATECMiscFunctions.EvalNull(row("Script"))))
            ' With no resolver, external references in a script such as DTDs are not fetched.
            xtr.XmlResolver = Nothing
            pipeline.Add(xtr)
        Next
        Return pipeline
    End Function
    Private Function ResolveFileName(ByVal encodedFileName As String) As String
        ' Example: store "123" on 5 October turns "<storeNum>SEM.<m><dd>" into "00123SEM.A05".
        encodedFileName = encodedFileName.Replace("<storeNum>", m_storeNum.PadLeft(5, "0"))
        encodedFileName = encodedFileName.Replace("<m>", Me.TranslateMonth(m_currDate.Month))
        encodedFileName = encodedFileName.Replace("<dd>", m_currDate.Day.ToString.PadLeft(2, "0"))
        Return encodedFileName
    End Function

    ''' <summary>
    ''' Keeps the month to one character: 1 to 9 stay as digits and 10, 11, 12 become A, B, C. The
    ''' Select reads m_currDate.Month, which is the value the only caller passes in.
    ''' </summary>
    Private Function TranslateMonth(ByVal month As Integer) As String
        'JDE does not accept 2 digit month 
        Select Case m_currDate.Month
            Case 10
                Return "A"
            Case 11
                Return "B"
            Case 12
                Return "C"
            Case Else
                Return month.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Any exception while creating the file is swallowed, so a missing acknowledgement does not
    ''' stop the Success status.
    ''' </summary>
    Private Sub CreateEntityDateAcknowledgement()
        'create a file called storenumSEM.myy eg: 10070SEM.6105

        Dim fs As FileStream = Nothing
        Try
            Dim filename As String = Me.ResolveFileName("<storeNum>SEM.<m><dd>")
            fs = New FileStream(System.IO.Path.Combine(m_outputDir, filename), FileMode.Create)
        Catch ex As Exception
        End Try
        If fs IsNot Nothing Then fs.Close()
    End Sub

    Private Sub ZipFilesByDateByStore()
        'do not process anything if the output directory has files in it, unprocessed
        Dim readyDir As String = System.IO.Path.Combine(m_outputDir, ZIP_DIRECTORY)
        ' A Ready folder that still holds files stops zipping for this whole run, so the existing
        ' zips are left as they are.
        If System.IO.Directory.Exists(readyDir) Then
            Dim outputFiles() As String = System.IO.Directory.GetFiles(readyDir)
            If outputFiles.Length > 0 Then Exit Sub
        End If

        Dim dInfo As IO.DirectoryInfo
        Dim fInfoList() As IO.FileInfo
        Dim fInfo As IO.FileInfo
        Dim storeList As New List(Of String)
        Dim monthList As New List(Of String)
        Dim theStore As String
        Dim theMonth As String

        dInfo = New System.IO.DirectoryInfo(m_outputDir)
        ' The list is taken before Ready is created, and GetFiles returns files only, so no
        ' folders are included.
        fInfoList = dInfo.GetFiles()

        RENVATECUtils.ManageFiles.CheckDirectoryExistsOrElseCreate(m_outputDir, ZIP_DIRECTORY)

        For Each fInfo In fInfoList
            ' The first five characters are taken as the store, matching the five-digit padding in
            ' ResolveFileName; a name shorter than five characters makes Substring throw.
            theStore = fInfo.Name.Substring(0, 5)
            ' Each store is zipped once, at its first file, because the zip command uses a
            ' wildcard that picks up every file with that prefix.
            If Not storeList.Contains(theStore) Then
                ZipFiles(theStore, fInfo, System.IO.Path.Combine(System.IO.Path.Combine(m_outputDir, ZIP_DIRECTORY), theStore & "upf.zip"))
                storeList.Add(theStore)
            End If
        Next
    End Sub

    Private Sub ZipFiles(ByVal storeNumber As String, ByVal fileInfo As FileInfo, ByVal outputPath As String)
        ' Example: store 00123 builds the zipper path, then -o, then the quoted path of
        ' Ready\00123upf.zip, then the quoted output directory path with 00123*.*; quoting keeps
        ' paths with spaces intact.
        Dim cmd As String = """" & ZIPPER_PATH & """ -o """ & outputPath & """ """ & System.IO.Path.Combine(fileInfo.DirectoryName, storeNumber & "*.*") & """"

        Try
            ' Waits up to 60000 ms, one minute, for the zipper. Shell returns 0 once it has ended;
            ' while it still runs the files are not archived. An exception skips archiving for
            ' this store, and nothing is logged.
            If Shell(cmd, AppWinStyle.MinimizedNoFocus, True, 60000) = 0 Then
                ArchiveFiles(fileInfo.DirectoryName, storeNumber)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ArchiveFiles(ByVal fileDirectory As String, ByVal filePrefix As String)
        ' Archive all of the files with the given prefix in the given directory
        ' Move each file to a subfolder in the format 'YYYY.MM.DD\Archive'
        Try
            Dim fileList As String() = IO.Directory.GetFiles(fileDirectory)
            For Each filePath As String In fileList
                ' Moving the zipped files out of the output directory keeps them from being zipped
                ' again on the next run.
                If IO.Path.GetFileName(filePath).StartsWith(filePrefix) Then
                    RENVATECUtils.ManageFiles.ArchiveFile(filePath, RENVATECUtils.ManageFiles.ArchiveFolderStyle.YYYY_MM_DD, RENVATECUtils.ManageFiles.ArchiveFileNameStyle.Original, "Archive")
                End If
            Next
        Catch ex As Exception
            ' An exception stops archiving of the remaining files; unlike a zipping failure, it is
            ' logged.
            MxLogger.LogError(MxLogger.LogCategory.General, MxLogger.EventId.ConnectSqlError, 0, "XSLT Export Archive error", Nothing, "{0}", ex)
        End Try

    End Sub
End Class
End Namespace
