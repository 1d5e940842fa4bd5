Imports System.Globalization
Imports Brinofen.Services

Namespace Global.RENVATEC.Generic
    ''' <summary>Stock counts from scanner files, and cost changes carried into the stores' sales items.</summary>
    Partial Public Class RENVATECAccounting
        ''' <summary>
        ''' Posts a stock-take batch file of a barcode scanner that sits in a device folder of the
        ''' stock-take folder (rootDirectory); the device folder's name is the store number. Each
        ''' line "barcode,quantity" (or tab-separated) is a count, made now, of the item with that
        ''' barcode. Answers a line with the number counted and the lines that were not.
        ''' </summary>
        Public Shared Function ProcessStockTakeBatchByBarcodeFile(ByVal directory As String, ByVal fileName As String, ByVal deviceID As String, ByVal rootDirectory As String) As String
            Dim counted = 0, notCounted As New List(Of String)
            For Each line In IO.File.ReadAllLines(IO.Path.Combine(directory, fileName)).Where(Function(l) l.Trim() <> "")
                Dim fields = line.Split(","c, ControlChars.Tab), quantity As Decimal
                If fields.Length = 2 AndAlso Decimal.TryParse(fields(1), NumberStyles.Number, CultureInfo.InvariantCulture, quantity) AndAlso
                   ServicesDb.Query("qryRENVATECTransactionStockCount_InsertByBarcode", Nothing, "@StoreNumber", IO.Path.GetFileName(directory), "@Barcode", fields(0).Trim(),
                                 "@Quantity", quantity, "@CountDate", Date.Now, "@DeviceID", deviceID, "@FileName", fileName).Rows.Count > 0 Then
                    counted += 1
                Else
                    notCounted.Add(line)
                End If
            Next
            Return String.Format("{0}: {1} counted{2}{3}", fileName, counted, If(notCounted.Count = 0, "", ", not counted: " & String.Join("; ", notCounted)), Environment.NewLine)
        End Function

        ''' <summary>Costs the store's sales items that are the item itself at the average cost.</summary>
        Public Shared Sub UpdateEntitySalesItem(ByVal entityID As String, ByVal itemID As String, ByVal averageCost As String)
            ServicesDb.Execute("qryRENVATECEntitySalesItem_UpdateCost", Nothing, "@EntityID", CLng(entityID), "@ItemID", CLng(itemID), "@Cost", CDec(averageCost))
        End Sub

        ''' <summary>Costs again the store's sales items whose recipe holds the item.</summary>
        Public Shared Sub UpdateEntityRecipeItems(ByVal entityID As String, ByVal itemID As String)
            ServicesDb.Execute("qryRENVATECEntitySalesItem_UpdateRecipeCost", Nothing, "@EntityID", CLng(entityID), "@ItemID", CLng(itemID))
        End Sub
    End Class
End Namespace
