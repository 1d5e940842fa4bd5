Imports System.Globalization

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Reads an EDI (ANSI X12) interchange into import rows. The separators come from the ISA
    ''' header (element separator after "ISA", segment terminator at position 106), else "*" and "~".
    ''' </summary>
    Public Class EdiImportSourceProvider
        Public Enum EdiMapping As Byte
            None
            ''' <summary>X12 810 invoices: one Invoices row a line item (IT1), or one for an invoice without lines.</summary>
            X12_810Invoice
        End Enum

        Public Shared Function ReadRows(ByVal text As String, ByVal mapping As EdiMapping) As List(Of Dictionary(Of String, String))
            If mapping <> EdiMapping.X12_810Invoice Then Throw New NotSupportedException("No EDI mapping is set for this import")
            Dim isa = text.StartsWith("ISA") AndAlso text.Length > 105
            Dim separator = If(isa, text(3), "*"c)
            Dim terminator = If(isa, text(105), "~"c)
            Dim rows As New List(Of Dictionary(Of String, String))
            Dim invoice As New Dictionary(Of String, String)
            Dim lines As New List(Of Dictionary(Of String, String))
            For Each segment In text.Split(terminator).Select(Function(s) s.Trim().Split(separator))
                Dim e = Function(i As Integer) If(i < segment.Length, segment(i), "")
                Select Case segment(0)
                    Case "ST"
                        invoice = New Dictionary(Of String, String)
                        lines.Clear()
                    Case "BIG"   ' invoice date (CCYYMMDD), invoice number
                        invoice("InvoiceDate") = Date.ParseExact(e(1), "yyyyMMdd", CultureInfo.InvariantCulture).ToString("yyyy-MM-dd")
                        invoice("InvoiceNumber") = e(2)
                    Case "N1"    ' ship-to store and vendor, by their identification code (N104)
                        If e(1) = "ST" Then invoice("EntityID") = e(4)
                        If e(1) = "VN" OrElse e(1) = "SE" Then invoice("VendorID") = e(4)
                    Case "IT1"   ' quantity, unit price, item
                        lines.Add(New Dictionary(Of String, String) From {{"Quantity", e(2)}, {"UnitPrice", e(4)}, {"ItemID", e(7)}})
                    Case "TXI"   ' the tax of the line before it
                        If lines.Count > 0 Then lines.Last()("TaxAmount") = e(2)
                    Case "TDS"   ' the invoice total, in cents
                        invoice("TotalAmountGross") = (Decimal.Parse(e(1), CultureInfo.InvariantCulture) / 100).ToString(CultureInfo.InvariantCulture)
                    Case "SE"
                        If lines.Count = 0 Then lines.Add(New Dictionary(Of String, String))
                        rows.AddRange(lines.Select(Function(l) l.Concat(invoice).ToDictionary(Function(f) f.Key, Function(f) f.Value)))
                End Select
            Next
            Return rows
        End Function
    End Class
End Namespace
