' Copies the product list from an external SQL Server database into local item, vendor item and
' vendor entity item records for one named vendor and every Australian entity. ProcessTask marks
' the task running, opens the shared connection, runs SynchroniseInventory, and always closes the
' connection in its Finally block. SynchroniseInventory reads products through GetProductList,
' which needs the connection opened by ConnectToJiwa first. For each product it upserts the item,
' links it to the vendor and to each entity, and pushes the price. It then removes vendor links
' whose code was not processed in this run.
Imports Brinofen.Services.Interfaces
Imports Brinofen.BusinessObjects
Imports Brinofen.Common
Imports Brinofen.Labour.BusinessObjects
Imports Brinofen.Labour.Services.Interfaces
Imports Brinofen.Services
Imports Brinofen.Logging
Imports Brinofen.MappedStatistic
Imports Brinofen.Extensions
Imports System.Data.SqlClient
Imports Brinofen.Configuration
Imports RENVATEC.Generic



Public Class TaskJiwaInventory
    Inherits Task


    ''' <summary>
    ''' Opened by ConnectToJiwa, read by GetProductList and closed in ProcessTask's Finally, so it
    ''' lives for exactly one run.
    ''' </summary>
    Private connectionJiwa As SqlConnection = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' A task that was not started is left in Err by the Finally.
            If SetTaskRunning = False Then Exit Sub

            'Connect to Jiwa
            If ConnectToJiwa() = False Then
                ' ConnectToJiwa does not change Status, so after this exit the Finally decides
                ' completion from whatever state the task already holds.
                Exit Sub
            End If

            'Synchronise the inventory
            SynchroniseInventory()

        Finally
            ' Close errors are swallowed so that the status check below still runs.
            Try
                'Release the Jiwa connection
                If connectionJiwa Is Nothing = False Then connectionJiwa.Close()
            Catch ex As Exception
            End Try

            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Any exception while creating or opening the connection is discarded and reported only as
    ''' False; the field may still hold an unopened connection, which the Finally closes.
    ''' </summary>
    Private Function ConnectToJiwa() As Boolean
        Try
            connectionJiwa = New SqlConnection(MxAppSettings.JirehConnectionString)
            connectionJiwa.Open()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private Sub SynchroniseInventory()
        ' The vendor is looked up by a fixed name; without it nothing is synchronised.
        Dim vendorRow As DataRow = VendorService.GetByName("Jireh International Pty Ltd")
        If vendorRow Is Nothing Then
            Exit Sub
        End If

        Dim vendorID As Long = vendorRow.Item("VendorID")

        Dim productList As DataSet = GetProductList()
        Dim vendorItemList As DataSet = VendorItemService.ListByVendorID(vendorID, "")

        ' GetProductList returns Nothing when there are no rows, so an empty source stops the run
        ' here, before the delete pass could remove every vendor item.
        If ServicesUtility.DataSetValid(productList) = False OrElse ServicesUtility.DataSetValid(vendorItemList) = False Then
            Exit Sub
        End If

        ' Holds the part codes of products whose item upsert succeeded; the delete pass keeps only
        ' vendor items whose code is in this list.
        Dim processedItems As List(Of String) = New List(Of String)

        For Each itemRow As DataRow In productList.Tables(0).Rows
            Dim itemID As Long = InsertUpdateInventoryItem(itemRow)

            ' InsertUpdateInventoryItem returns 0 only for a blank PartNo.
            If itemID = 0 Then
                'Dont try insert vendor item or vendor entity items if there is no itemID
                Continue For
            End If

            processedItems.Add(RENVATECMiscFunctions.EvalNull(itemRow.Item("PartNo")))

            If VendorItemService.CheckVendorItemExists(vendorID, itemID) = False Then
                VendorItemService.InsertVendorItem(vendorID, itemID)
            End If

            AddVendorItemToAusStores(vendorID, itemID)

            ' Update the inventory unit cost on teh item
            UpdateEntityItem(itemID, itemRow.Item("PurchaseUnitPriceExGST"))

            ' The same purchase price also goes to the item and its entity items.
            VendorItemService.UpdatePriceCodeByVendorIDItemID(vendorID, itemID, itemRow.Item("PurchaseUnitPriceExGST"), RENVATECMiscFunctions.EvalNull(itemRow.Item("PartNo")))
            VendorEntityItemService.UpdateDetailsByVendorItemCountry(vendorID, itemID, "Australia", itemRow.Item("PurchaseUnitPriceExGST"), RENVATECMiscFunctions.EvalNull(itemRow.Item("PurchaseUnit")), RENVATECMiscFunctions.EvalNull(itemRow.Item("PartNo")))
        Next

        ' Delete teh vendor items and entity items not in the list

        Dim listAfter As DataSet = VendorItemService.ListByVendorID(vendorID, "")
        Dim itemIDL As Long

        ' The list is re-read so that vendor items inserted above are also present; they survive
        ' because their codes were recorded. Contains compares codes exactly, including case.
        For Each itemRow As DataRow In listAfter.Tables(0).Rows

            ' Only delete the items that were not processed in this run
            If processedItems.Contains(RENVATECMiscFunctions.EvalNull(itemRow.Item("ItemCodeOnly"))) = False Then
                ' Rows whose ItemID is not numeric are left untouched.
                If Long.TryParse(RENVATECMiscFunctions.EvalNull(itemRow.Item("ItemID")), itemIDL) Then
                    VendorItemService.DeleteByVendorIDItemID(vendorID, itemIDL)
                    VendorEntityItemService.DeleteByVendorIDItemID(vendorID, itemIDL)
                End If
            End If
        Next
    End Sub

    Private Function InsertUpdateInventoryItem(item As DataRow) As Long
        Dim itemCode As String = RENVATECMiscFunctions.EvalNull(item.Item("PartNo"))
        If itemCode = "" Then
            Return 0
        End If

        Dim itemRow As DataRow = ItemService.GetByItemCode(itemCode)
        Dim itemID As Long
        If itemRow Is Nothing Then
            itemID = ItemService.InsertItem(itemCode)
        Else
            itemID = itemRow.Item("ItemID")
        End If

        ' The item is re-read by ID so that a freshly inserted item also yields an editable row.
        itemRow = ItemService.GetByItemID(itemID)

        itemRow.Item("Description") = item.Item("PartDescription")
        ' Every unit field takes the purchase unit, so inventory, sales and stocktake all use one
        ' unit.
        itemRow.Item("InventoryUnit") = item.Item("PurchaseUnit")
        itemRow.Item("PurchaseUnit") = item.Item("PurchaseUnit")
        itemRow.Item("SalesUnit") = item.Item("PurchaseUnit")
        itemRow.Item("StocktakeUnit1") = item.Item("PurchaseUnit")
        itemRow.Item("InventoryUnitCost") = item.Item("PurchaseUnitPriceExGST")
        itemRow.Item("TaxableFlag") = item.Item("TaxCode")
        itemRow.Item("GroupID") = TranslateCategoryToGroup(RENVATECMiscFunctions.EvalNull(item.Item("Category")))

        ' The whole DataSet holding the modified row is passed to the service for saving.
        ItemService.UpdateByItemId(itemRow.Table.DataSet, itemID)

        Return itemID

    End Function

    ''' <summary>
    ''' Only entity items that already exist are updated. Each one is marked in use and given the
    ''' new cost, then the accounting helpers receive the IDs and cost as strings.
    ''' </summary>
    Private Sub UpdateEntityItem(ByVal itemID As Long, ByVal inventoryUnitCost As Single)
        Dim entityList As DataSet = EntityService.ListByCountry("Australia")

        If entityList Is Nothing = False Then
            For Each entity As DataRow In entityList.Tables(0).Rows
                Dim entityID As Long

                If Long.TryParse(entity.Item("EntityID").ToString(), entityID) Then
                    Dim entityItem As DataRow = EntityItemService.GetByEntityIDItemID(entityID, itemID)

                    If entityItem Is Nothing = False Then
                        entityItem.Item("InUse") = "1"
                        entityItem.Item("InventoryUnitCost") = inventoryUnitCost
                        EntityItemService.UpdateByEntityIDItemID(entityID, itemID, entityItem.Table.DataSet)

                        RENVATECAccounting.UpdateEntitySalesItem(entityID.ToString(), itemID.ToString(), inventoryUnitCost.ToString())
                        RENVATECAccounting.UpdateEntityRecipeItems(entityID.ToString(), itemID.ToString())
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For example, "3" gives group 3, "7" gives 6 (so categories 6 and 7 share a group), and "0"
    ''' or "abc" gives 1.
    ''' </summary>
    Private Function TranslateCategoryToGroup(ByVal category As String) As Long
        Dim cat As Integer

        If Integer.TryParse(category, cat) = False OrElse cat < 1 Then
            Return 1 ' Default to first group
        End If

        ' Categories 1 to 6 map straight to their group, higher categories map one group down
        If cat <= 6 Then
            Return cat
        End If

        Return cat - 1
    End Function

    ''' <summary>
    ''' When the entity list is Nothing, the exception is not caught anywhere in this class. It ends
    ''' SynchroniseInventory mid-loop and skips the delete pass, while ProcessTask's Finally still
    ''' closes the connection.
    ''' </summary>
    Private Sub AddVendorItemToAusStores(ByVal vendorID As Long, ByVal itemID As Long)
        Dim entityList As DataSet = EntityService.ListByCountry("Australia")

        If entityList Is Nothing Then
            Throw New Exception()
        End If

        For Each entity As DataRow In entityList.Tables(0).Rows
            Dim entityIDL As Long

            If Long.TryParse(entity.Item("EntityID").ToString(), entityIDL) Then
                ' The existence check keeps repeated runs from inserting a duplicate link for the
                ' same vendor, entity and item.
                If VendorEntityItemService.CheckVendorEntityItemExists(vendorID, entityIDL, itemID) = False Then
                    VendorEntityItemService.InsertVendorEntityItem(vendorID, entityIDL, itemID)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the stored procedure with a 1200-second timeout. It returns Nothing both when no rows
    ''' come back and when the call fails; the failure is logged against the command.
    ''' </summary>
    Private Function GetProductList() As DataSet
        Dim listCmd As New SqlCommand("usp_ProductList_Mx", connectionJiwa)

        listCmd.CommandTimeout = 1200
        listCmd.CommandType = CommandType.StoredProcedure

        Try
            ExternalDbFunctions.LogExternalCall(listCmd)
            Dim da As New SqlDataAdapter(listCmd)
            Dim ds As New DataSet

            da.Fill(ds)

            If ServicesUtility.DataSetHasRows(ds) = False Then
                Return Nothing
            End If

            Return ds

        Catch ex As Exception
            ExternalDbFunctions.LogException(listCmd, ex)
            Return Nothing
        End Try
    End Function

End Class
