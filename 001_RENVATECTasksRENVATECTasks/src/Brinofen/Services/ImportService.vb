Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports Brinofen.BusinessObjects
Imports Brinofen.Common
Imports Brinofen.Configuration
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs a data import task: reads each source file (delimited with or without a header line,
    ''' XML through the task's stylesheets, or EDI) into rows of named fields, writes them as
    ''' records of the import type in one transaction a file (dbo.tbImport&lt;type&gt;; invoices to
    ''' tbInvoiceReconciliation), logs at the task's level and moves the file to Archive, or to
    ''' Error when it failed, beside it. In validation mode the rows are read and checked only.
    ''' </summary>
    Public Class ImportService
        ''' <summary>
        ''' The task's ImportType byte is cast to this enum, so the declared order fixes the byte
        ''' values. The value's name also becomes the target table through String.Format: for
        ''' example, Employees writes to dbo.tbImportEmployees. Invoices is the exception and goes
        ''' to a stored procedure instead.
        ''' </summary>
        Public Enum ImportType As Byte
            Employees
            LabourHours
            Customer_SalesItem
            Customer_SalesItemGroup
            Customer_SalesItemDepartment
            Customer_SalesItemCategory
            Customer_Item
            Customer_ItemGroup
            Customer_ItemSubGroup
            ExternalItemSummary
            ItemTransfer
            Invoices
        End Enum

        ''' <summary>
        ''' ReadRows takes the delimited path for any value other than Xml and Edi, including
        ''' Delimited itself.
        ''' </summary>
        Public Enum ImportSourceType As Byte
            Delimited
            Xml
            Edi
        End Enum

        ''' <summary>
        ''' Cast from the task's AuditLogLevel. None logs nothing. Summary logs one line per file,
        ''' plus a line for a failed file. Detail adds one line per row read before the summary
        ''' line.
        ''' </summary>
        Public Enum ImportLoggingLevel As Byte
            None
            Summary
            Detail
        End Enum

        ''' <summary>
        ''' The fields of each import type, in the order a file without a header gives them. A name
        ''' ending in ID is a whole number, one ending in Date a date, one in Numbers a number.
        ''' </summary>
        Private Shared ReadOnly Columns As New Dictionary(Of ImportType, String()) From {
            {ImportType.Employees, Split("EntityID EmployeeNumber FirstName LastName JobCode")},
            {ImportType.LabourHours, Split("EntityID EmployeeNumber WorkDate JobCode Hours")},
            {ImportType.Customer_SalesItem, Split("EntityID Code Description GroupCode Price")},
            {ImportType.Customer_SalesItemGroup, Split("Code Description")},
            {ImportType.Customer_SalesItemDepartment, Split("Code Description")},
            {ImportType.Customer_SalesItemCategory, Split("Code Description")},
            {ImportType.Customer_Item, Split("EntityID Code Description GroupCode UnitCost")},
            {ImportType.Customer_ItemGroup, Split("Code Description")},
            {ImportType.Customer_ItemSubGroup, Split("Code Description")},
            {ImportType.ExternalItemSummary, Split("EntityID Code SummaryDate Quantity Amount")},
            {ImportType.ItemTransfer, Split("FromEntityID ToEntityID Code TransferDate Quantity")},
            {ImportType.Invoices, Split("EntityID VendorID InvoiceNumber InvoiceDate TotalAmountGross ItemID Quantity UnitPrice TaxAmount")}}
        ''' <summary>
        ''' Parameter checks this list only after the ID and Date suffix tests, and sends these
        ''' names as Decimal. Any other name that matches neither suffix is sent as text.
        ''' </summary>
        Private Shared ReadOnly Numbers() As String = Split("Hours Price UnitCost Quantity Amount TotalAmountGross UnitPrice TaxAmount")

        ''' <summary>
        ''' Every setting the import reads comes from _task. _controller may be Nothing, in which
        ''' case cancellation checks and status messages are skipped.
        ''' </summary>
        Private ReadOnly _task As DataImportTask
        Private ReadOnly _controller As ITaskController

        ''' <summary>The second argument is not read here.</summary>
        Public Sub New(ByVal task As DataImportTask, ByVal context As Object, ByVal controller As ITaskController)
            _task = task
            _controller = controller
        End Sub

        ''' <summary>
        ''' A task ImportType byte beyond Invoices has no entry in Columns, so the Columns(Type)
        ''' lookups would throw KeyNotFoundException.
        ''' </summary>
        Private ReadOnly Property Type As ImportType
            Get
                Return CType(_task.ImportType, ImportType)
            End Get
        End Property

        ''' <summary>The full names of the folder's files that match the file name (wildcards allowed), in name order.</summary>
        Public Function GetApplicableFiles(ByVal folder As String, ByVal fileSpec As String) As String()
            ' Sorts by full path using the default string comparer, which is culture-sensitive.
            ' ExecuteDataImport processes files in the order it is given.
            Return FileUtility.GetFileList(folder, fileSpec).Select(Function(f) f.FullName).OrderBy(Function(f) f).ToArray()
        End Function

        ''' <summary>Imports the files one by one; IntegerReference2 is the number of records added.</summary>
        Public Function ExecuteDataImport(ByVal log As List(Of String), ByVal files() As String) As ExecutionStatus
            ' IntegerReference2 starts at 0 and adds each file's written count. Files in
            ' validation mode and files that failed add nothing.
            Dim status As New ExecutionStatus With {.IntegerReference2 = 0}
            Dim level = CType(_task.AuditLogLevel, ImportLoggingLevel)
            For Each file In files
                ' Cancellation is checked only before each file, so a file already being imported
                ' runs to its end.
                If _controller IsNot Nothing Then
                    If _controller.IsCancelled() Then Exit For
                    _controller.SetStatusMsg("Importing " & Path.GetFileName(file))
                End If
                ' The target folder is a subfolder of the file's own folder. It is switched to
                ' Error when reading or writing throws.
                Dim archive = "Archive"
                Try
                    Dim rows = ReadRows(file)
                    If level = ImportLoggingLevel.Detail Then log.AddRange(rows.Select(Function(r, i) String.Format("{0} row {1}: {2}", Path.GetFileName(file), i + 1, String.Join("; ", r.Select(Function(f) f.Key & "=" & f.Value)))))
                    ' In validation mode WriteRows is skipped. Because Parameter is only called
                    ' from WriteRows, the integer, date and decimal parsing of fields never runs
                    ' in that mode.
                    Dim added = If(_task.ValidationMode, 0, WriteRows(rows, Path.GetFileName(file)))
                    status.IntegerReference2 += added
                    ' Example summary line: "a.csv: 3 row(s) read, 3 Employees record(s) added".
                    ' For invoices, the added count comes from the procedure's result, so it can
                    ' differ from the rows read.
                    If level <> ImportLoggingLevel.None Then log.Add(String.Format("{0}: {1} row(s) read, {2} {3} record(s) added", Path.GetFileName(file), rows.Count, added, Type))
                Catch ex As Exception
                    archive = "Error"
                    If level <> ImportLoggingLevel.None Then log.Add(String.Format("{0}: not imported: {1}", Path.GetFileName(file), ex.Message))
                End Try
                ' Outside validation mode a file is always moved, whether it succeeded or failed,
                ' so it is not imported again. In validation mode files stay where they are.
                If Not _task.ValidationMode Then FileUtility.ArchiveFile(New FileInfo(file), Path.Combine(Path.GetDirectoryName(file), archive))
            Next
            Return status
        End Function

        ''' <summary>The file's rows as field name → text.</summary>
        Private Function ReadRows(ByVal file As String) As List(Of Dictionary(Of String, String))
            Select Case CType(_task.ImportSourceType, ImportSourceType)
                Case ImportSourceType.Xml
                    Dim document As New XmlDocument
                    document.Load(file)
                    ' Stylesheets run in list order, and each one transforms the output of the
                    ' previous one.
                    If _task.PreprocessWithXSLT Then
                        For Each stylesheet In _task.DataImportXSLTList
                            Dim transform As New XslCompiledTransform
                            transform.Load(XmlReader.Create(New StringReader(stylesheet.XSLT)))
                            Dim result As New XmlDocument
                            ' The writer from AppendChild must be closed, which the Using block
                            ' does, before the result document is complete enough to use or
                            ' transform again.
                            Using writer = result.CreateNavigator().AppendChild()
                                transform.Transform(document, writer)
                            End Using
                            document = result
                        Next
                    End If
                    ' Each element under the root is a row; its attributes and child elements are the fields.
                    Return document.DocumentElement.ChildNodes.OfType(Of XmlElement)().Select(Function(e) NewRow(
                        e.Attributes.Cast(Of XmlAttribute)().Select(Function(a) New KeyValuePair(Of String, String)(a.Name, a.Value)).Concat(
                        e.ChildNodes.OfType(Of XmlElement)().Select(Function(c) New KeyValuePair(Of String, String)(c.Name, c.InnerText))))).ToList()
                Case ImportSourceType.Edi
                    ' Each EDI row also goes through NewRow, so its field names are matched
                    ' case-insensitively like the other sources.
                    Return EdiImportSourceProvider.ReadRows(IO.File.ReadAllText(file), CType(_task.EdiMapping, EdiImportSourceProvider.EdiMapping)).
                        Select(Function(r) NewRow(r)).ToList()
                Case Else
                    ' An empty delimiter defaults to a comma. The same delimiter also splits the
                    ' task's Header text below.
                    Dim delimiter = If(String.IsNullOrEmpty(_task.DelimitedDelimiter), ",", _task.DelimitedDelimiter)
                    Dim records As New List(Of String())
                    ' The CsvReader is given only the file stream. DelimitedDelimiter is not
                    ' passed to it and affects only the Header split.
                    If _task.CSVFileSource Then
                        Using reader As New CsvReader(IO.File.OpenRead(file))
                            While reader.ReadNextRow()
                                records.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetItem(i)).ToArray())
                            End While
                        End Using
                    Else
                        ' A plain split with no quote handling: "4,Smith, Jr" gives the three
                        ' fields "4", "Smith" and " Jr".
                        records.AddRange(IO.File.ReadAllLines(file).Select(Function(l) l.Split({delimiter}, StringSplitOptions.None)))
                    End If
                    ' Lines whose fields are all blank or whitespace are dropped before the header
                    ' is taken, so a leading blank line cannot become the header.
                    records.RemoveAll(Function(r) r.All(Function(f) f.Trim() = ""))
                    Dim names = Columns(Type)
                    ' A header line in the file takes precedence over the task's Header. If the
                    ' file has no non-blank records, the task's Header or the type's default names
                    ' are used.
                    If _task.DelimitedIncludesHeader AndAlso records.Count > 0 Then
                        names = records(0)
                        records.RemoveAt(0)
                    ElseIf Not String.IsNullOrEmpty(_task.Header) Then
                        names = _task.Header.Split({delimiter}, StringSplitOptions.None)
                    End If
                    ' Each record is cut to the number of names, and names and values are trimmed.
                    ' For Employees, the record "4,17,Ann" gives only EntityID, EmployeeNumber and
                    ' FirstName; the missing fields are later written as NULL and extra fields are
                    ' ignored.
                    Return records.Select(Function(r) NewRow(r.Take(names.Length).Select(Function(f, i) New KeyValuePair(Of String, String)(names(i).Trim(), f.Trim())))).ToList()
            End Select
        End Function

        Private Shared Function NewRow(ByVal fields As IEnumerable(Of KeyValuePair(Of String, String))) As Dictionary(Of String, String)
            ' Case-insensitive keys let a header such as "entityid" match the column EntityID. If
            ' a name repeats, its last value wins.
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each f In fields
                row(f.Key) = f.Value
            Next
            Return row
        End Function

        ''' <summary>Writes the rows in one transaction; returns the records added (for invoices, the new invoices).</summary>
        Private Function WriteRows(ByVal rows As List(Of Dictionary(Of String, String)), ByVal fileName As String) As Integer
            ' The written columns are always the type's fixed list. Field names from the file only
            ' decide which values fill them; unknown names are ignored.
            Dim names = Columns(Type)
            Dim added = 0
            Using connection As New SqlConnection(MxAppSettings.ConnectionString)
                connection.Open()
                Using transaction = connection.BeginTransaction()
                    For i = 0 To rows.Count - 1
                        Dim row = rows(i)
                        ' The task's ImportEntityID is used only when the type has an EntityID
                        ' column, the row's value is missing or empty, and the setting is above 0.
                        ' ItemTransfer has FromEntityID and ToEntityID, so it never gets this
                        ' default.
                        If names.Contains("EntityID") AndAlso Not (row.ContainsKey("EntityID") AndAlso row("EntityID") <> "") AndAlso _task.ImportEntityID > 0 Then row("EntityID") = _task.ImportEntityID.ToString()
                        ' For Customer_ItemGroup, for example, the command is "INSERT INTO
                        ' dbo.tbImportCustomer_ItemGroup (FileName, Code, Description) VALUES
                        ' (@FileName, @Code, @Description)". Table and column names come only from
                        ' the enum and Columns; the values go in as parameters.
                        Using command As New SqlCommand(String.Format("INSERT INTO dbo.tbImport{0} (FileName, {1}) VALUES (@FileName, @{2})", Type, String.Join(", ", names), String.Join(", @", names)), connection, transaction)
                            ' For invoices the INSERT text is replaced by the stored procedure,
                            ' and no @FileName parameter is added. Only the invoice columns are
                            ' passed.
                            If Type = ImportType.Invoices Then
                                command.CommandText = "qryRENVATECInvoiceReconciliation_Import"
                                command.CommandType = CommandType.StoredProcedure
                            Else
                                command.Parameters.AddWithValue("@FileName", fileName)
                            End If
                            Try
                                For Each name In names
                                    ' A field missing from the row is passed as "", which
                                    ' Parameter turns into DBNull.
                                    command.Parameters.Add(Parameter(name, If(row.ContainsKey(name), row(name), "")))
                                Next
                                ' Invoices add the procedure's scalar result. All other types add
                                ' the rows affected by the INSERT.
                                added += If(Type = ImportType.Invoices, CInt(command.ExecuteScalar()), command.ExecuteNonQuery())
                            Catch ex As Exception
                                ' Any failure on a row, such as a parse error or an SQL error, is
                                ' rethrown with its 1-based row number, for example "row 3: Input
                                ' string was not in a correct format.". It leaves the transaction
                                ' uncommitted, so the whole file rolls back.
                                Throw New InvalidDataException(String.Format("row {0}: {1}", i + 1, ex.Message), ex)
                            End Try
                        End Using
                    Next
                    ' The commit is reached only after every row has succeeded, so a file is
                    ' stored completely or not at all.
                    transaction.Commit()
                End Using
            End Using
            Return added
        End Function

        Private Shared Function Parameter(ByVal name As String, ByVal text As String) As SqlParameter
            ' Empty or whitespace-only text becomes DBNull for every type, so a blank field never
            ' fails to parse.
            Dim blank = String.IsNullOrWhiteSpace(text)
            ' Suffixes are tested in order (ID, then Date, then the Numbers list), and the test is
            ' case-sensitive. FromEntityID becomes Int, but InvoiceNumber falls through to text.
            ' Integer.Parse rejects "12.0" and "1,200".
            If name.EndsWith("ID") Then Return New SqlParameter("@" & name, SqlDbType.Int) With {.Value = If(blank, DBNull.Value, CObj(Integer.Parse(text, CultureInfo.InvariantCulture)))}
            ' Parsed with the invariant culture, so dates written with slashes are read month
            ' first.
            If name.EndsWith("Date") Then Return New SqlParameter("@" & name, SqlDbType.DateTime) With {.Value = If(blank, DBNull.Value, CObj(Date.Parse(text, CultureInfo.InvariantCulture)))}
            ' NumberStyles.Number accepts a sign, thousands separators and a point, so "1,234.50"
            ' becomes 1234.50. A currency symbol makes the parse fail.
            If Numbers.Contains(name) Then Return New SqlParameter("@" & name, SqlDbType.Decimal) With {.Value = If(blank, DBNull.Value, CObj(Decimal.Parse(text, NumberStyles.Number, CultureInfo.InvariantCulture)))}
            ' Any other field goes in as NVarChar declared with size 255.
            Return New SqlParameter("@" & name, SqlDbType.NVarChar, 255) With {.Value = If(blank, DBNull.Value, CObj(text))}
        End Function
    End Class
End Namespace
