Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports Brinofen.ARTS.Exceptions
Imports RENVATEC.POS

Namespace Global.Brinofen.ARTS
    ''' <summary>
    ''' Reads an ARTS POSLog file: root POSLog (in any namespace) with Transaction elements, each with
    ''' RetailStoreID, WorkstationID, SequenceNumber, BeginDateTime, EndDateTime, OperatorID
    ''' (@OperatorName) and a RetailTransaction of LineItems (Sale/Return: ItemID, Quantity,
    ''' ExtendedAmount; Tender @TenderType: Amount; Discount and Tax: Amount) and Totals
    ''' (@TotalType TransactionGrandAmount).
    ''' </summary>
    Public Class TransactionsXML
        Private ReadOnly _fileName As String

        ''' <summary>entityId: the store the caller last worked; each transaction names its own store.</summary>
        Public Sub New(ByVal fileName As String, ByVal entityId As Integer)
            _fileName = fileName
        End Sub

        Public Function ProcessExport() As POSLogType
            Dim doc As XDocument
            Try
                doc = XDocument.Load(_fileName)
            Catch ex As XmlException
                Throw New ArtsXmlException(String.Format("{0} is not well-formed XML: {1}", _fileName, ex.Message), ex)
            Catch ex As IOException
                Throw New ArtsFileProcessException(String.Format("{0} cannot be read", _fileName), ex)
            End Try
            If doc.Root.Name.LocalName <> "POSLog" Then Throw New ArtsXmlException(String.Format("{0} has no POSLog root but {1}", _fileName, doc.Root.Name.LocalName))
            Return New POSLogType With {.Transaction = doc.Root.Elements().Where(Function(e) e.Name.LocalName = "Transaction").Select(Function(e) New POSLogTransaction(e)).ToArray()}
        End Function
    End Class

    Public Class POSLogType
        Public Transaction() As POSLogTransaction
    End Class

    ''' <summary>One POSLog Transaction element.</summary>
    Public Class POSLogTransaction
        Public ReadOnly Element As XElement
        Public Sub New(ByVal element As XElement)
            Me.Element = element
        End Sub

        ''' <summary>The text of the first descendant of that local name, or Nothing.</summary>
        Friend Function Text(ByVal parent As XElement, ByVal name As String) As String
            Return parent.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
        End Function
    End Class

    ''' <summary>A POSLog transaction as polled rows: its sales and its speed of service.</summary>
    Public Class ARTSTransactionRecords
        Private ReadOnly _tx As POSLogTransaction
        Public Property EntityId As Integer
        Public ReadOnly Property SalesList As New SalesMainDetailList
        Public ReadOnly Property SpeedOfService As New SalesMainDetailList

        Public Sub New(ByVal tx As POSLogTransaction)
            _tx = tx
        End Sub

        Public ReadOnly Property StoreNumber As String
            Get
                Return _tx.Text(_tx.Element, "RetailStoreID")
            End Get
        End Property

        ''' <summary>
        ''' Sales: the header (H, the grand total or else the items' sum), the items (I; a Return
        ''' negative), tenders (F/Payment by tender type), discounts (F/Discount) and tax (F/Tax).
        ''' Speed of service: one S row of the seconds from BeginDateTime to EndDateTime.
        ''' </summary>
        Public Sub GetTransactionRecords()
            Dim x = _tx.Element, retail = x.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "RetailTransaction")
            If retail Is Nothing Then Exit Sub
            Dim number = CLng(If(_tx.Text(x, "SequenceNumber"), "0")), register = CInt(If(_tx.Text(x, "WorkstationID"), "0")), clerk = CInt(If(_tx.Text(x, "OperatorID"), "0"))
            Dim clerkName = x.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "OperatorID")?.@OperatorName
            Dim begin = Date.Parse(_tx.Text(x, "BeginDateTime"), CultureInfo.InvariantCulture)
            Dim rows As New List(Of Object())
            For Each line In retail.Elements().Where(Function(e) e.Name.LocalName = "LineItem").SelectMany(Function(e) e.Elements())
                Dim amount = PolledRows.Dec(_tx.Text(line, If(line.Name.LocalName = "Sale" OrElse line.Name.LocalName = "Return", "ExtendedAmount", "Amount")))
                Select Case line.Name.LocalName
                    Case "Sale", "Return"
                        Dim sign = If(line.Name.LocalName = "Return", -1, 1)
                        rows.Add({"I", "", sign * amount, sign * PolledRows.Dec(If(_tx.Text(line, "Quantity"), "1")), _tx.Text(line, "ItemID")})
                    Case "Tender"
                        rows.Add({"F", "Payment", amount, 1D, line.@TenderType})
                    Case "Discount", "Tax"
                        rows.Add({"F", line.Name.LocalName, amount, 1D, ""})
                End Select
            Next
            Dim grand = retail.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Total" AndAlso e.@TotalType = "TransactionGrandAmount")
            Dim total = If(grand IsNot Nothing, PolledRows.Dec(grand.Value), rows.Where(Function(r) CStr(r(0)) = "I").Sum(Function(r) CDec(r(2))))
            PolledRows.AddRow(SalesList.Table, "H", "", EntityId, begin, total, 1, number, clerk, clerkName, register, "")
            For Each r In rows
                PolledRows.AddRow(SalesList.Table, CStr(r(0)), CStr(r(1)), EntityId, begin, CDec(r(2)), CDec(r(3)), number, clerk, clerkName, register, CStr(r(4)))
            Next
            Dim finish = _tx.Text(x, "EndDateTime")
            If finish IsNot Nothing Then
                PolledRows.AddRow(SpeedOfService.Table, "S", "SpeedOfService", EntityId, begin, CDec((Date.Parse(finish, CultureInfo.InvariantCulture) - begin).TotalSeconds), 1, number, clerk, clerkName, register, "")
            End If
        End Sub
    End Class

    ''' <summary>Polled rows of transactions: each header (H) row a sales main record, the rows after it its details.</summary>
    Public Class SalesMainDetailList
        Public ReadOnly Table As DataTable = PolledRows.NewTable()

        Public Sub New()
            For Each column In {"VersionNumber", "SalesMainId", "ParentId"}
                Table.Columns.Add(column)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Table.Rows.Count
            End Get
        End Property

        Public Sub SetVersionNumber(ByVal version As Integer)
            For Each row As DataRow In Table.Rows
                row("VersionNumber") = version
            Next
        End Sub

        ''' <summary>Numbers the header rows 1, 2, ...</summary>
        Public Sub SetSalesMainId()
            Dim id = 0
            For Each row As DataRow In Table.Rows.Cast(Of DataRow).Where(Function(r) CStr(r("RecordType")) = "H")
                id += 1
                row("SalesMainId") = id
            Next
        End Sub

        ''' <summary>Gives each detail row the SalesMainId of the header before it.</summary>
        Public Sub UpdateParentId()
            Dim parent As Object = DBNull.Value
            For Each row As DataRow In Table.Rows
                If CStr(row("RecordType")) = "H" Then parent = row("SalesMainId") Else row("ParentId") = parent
            Next
        End Sub

        Public Function ToDataSet() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(Table.Copy())
            Return ds
        End Function
    End Class
End Namespace
