' Stand-in for the maker's CostingClass library: only the member that this library calls.
Imports MySql.Data.MySqlClient

Namespace CostingClass.pRoMiSeCosting
    Public Class CostClass
        ''' <summary>
        ''' Creates tableName with one row per material received at the store (documents of type
        ''' 2 and 39 in status 2, 3 or 4) up to the end of the month. TotalAmount and TotalPrice
        ''' are the month's quantity in smallest units and its net value, BeginningPricePerUnit
        ''' the average net price per smallest unit before the month, and PricePerUnit that of the
        ''' latest receipt up to the month's end.
        ''' </summary>
        Public Sub MaterialStdCost(ByVal tableName As String, ByVal docMonth As Integer, ByVal docYear As Integer, _
                                   ByVal invID As Integer, ByVal objCnn As MySqlConnection)
            Const Receipts As String = "From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & _
                "AND d.DocumentTypeID IN (2, 39) AND d.DocumentStatus IN (2, 3, 4) AND d.ProductLevelID = @invID AND d.DocumentDate <= @monthEnd "
            Dim strSQL As String = "Drop Table If Exists " & tableName & "; " & _
                "Create Table " & tableName & " Select dd.ProductID as MaterialID, " & _
                "SUM(IF(d.DocumentDate >= @monthStart, dd.UnitSmallAmount, 0)) as TotalAmount, " & _
                "SUM(IF(d.DocumentDate >= @monthStart, dd.ProductNetPrice, 0)) as TotalPrice, " & _
                "IFNULL(SUM(IF(d.DocumentDate < @monthStart, dd.ProductNetPrice, 0)) / " & _
                "NULLIF(SUM(IF(d.DocumentDate < @monthStart, dd.UnitSmallAmount, 0)), 0), 0) as BeginningPricePerUnit, " & _
                "IFNULL((Select dl.ProductNetPrice / NULLIF(dl.UnitSmallAmount, 0) From Document l, DocDetail dl " & _
                "Where l.DocumentID = dl.DocumentID AND l.ShopID = dl.ShopID AND l.DocumentTypeID IN (2, 39) " & _
                "AND l.DocumentStatus IN (2, 3, 4) AND l.ProductLevelID = @invID AND l.DocumentDate <= @monthEnd " & _
                "AND dl.ProductID = dd.ProductID Order by l.DocumentDate DESC, l.DocumentID DESC, dl.DocDetailID DESC Limit 1), 0) as PricePerUnit " & _
                Receipts & "Group by dd.ProductID"
            Dim monthStart As New Date(docYear, docMonth, 1)
            Using cmd As New MySqlCommand(strSQL, objCnn)
                cmd.Parameters.AddWithValue("@invID", invID)
                cmd.Parameters.AddWithValue("@monthStart", monthStart)
                cmd.Parameters.AddWithValue("@monthEnd", monthStart.AddMonths(1).AddDays(-1))
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
