Imports System.Data.SqlClient
Imports System.IO
Imports Brinofen.Configuration

Namespace Global.RENVATEC.Generic
    Public Module mod_RENVATEC_HO_Orders
        ''' <summary>
        ''' Imports a head-office monthly order file, one "EntityID,ItemID,Quantity" line a store and
        ''' item, as one order (tbHOOrder, tbHOOrderDetail). All or nothing: False when the file is
        ''' missing or a line cannot be read or stored.
        ''' </summary>
        Public Function ImportMonthlyOrder(ByVal sFileName As String) As Boolean
            ' A missing file returns False before any connection opens, so nothing is written.
            If Not File.Exists(sFileName) Then Return False
            Using conn As New SqlConnection(MxAppSettings.ConnectionString)
                conn.Open()
                ' One transaction holds the header and every detail row, so a bad line also undoes
                ' the header. For example, the line "12,34" has no quantity, fields(2) throws
                ' IndexOutOfRangeException, and the rollback below removes the whole order.
                Dim tx = conn.BeginTransaction()
                Try
                    Dim command As New SqlCommand("qryRENVATECHOOrder_Insert", conn, tx) With {.CommandType = CommandType.StoredProcedure}
                    command.Parameters.AddWithValue("@FileName", sFileName)
                    ' The header procedure's scalar result is taken as the new order's ID, which
                    ' ties every detail row to this order.
                    Dim orderID = CInt(command.ExecuteScalar())
                    ' Blank lines are skipped. Each other line needs at least three comma fields,
                    ' and any extra fields are ignored.
                    For Each line In File.ReadAllLines(sFileName).Where(Function(l) l.Trim() <> "")
                        Dim fields = line.Split(","c)
                        ' A new command for each line keeps the earlier line's parameters from
                        ' piling up.
                        command = New SqlCommand("qryRENVATECHOOrderDetail_Insert", conn, tx) With {.CommandType = CommandType.StoredProcedure}
                        command.Parameters.AddWithValue("@HOOrderID", orderID)
                        command.Parameters.AddWithValue("@EntityID", Integer.Parse(fields(0)))
                        command.Parameters.AddWithValue("@ItemID", Integer.Parse(fields(1)))
                        command.Parameters.AddWithValue("@Quantity", Decimal.Parse(fields(2), Globalization.CultureInfo.InvariantCulture))
                        command.ExecuteNonQuery()
                    Next
                    tx.Commit()
                    Return True
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is SqlException
                    tx.Rollback()
                    Return False
                End Try
            End Using
        End Function
    End Module
End Namespace
