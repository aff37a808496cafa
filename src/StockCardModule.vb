Namespace POSInventoryStockCardModule

    ''' <summary>
    ''' What the heading rows of the in/out report stand for: a material group or a department.
    ''' </summary>
    Public Enum ViewStockCardType
        Group = 1
        Dept = 2
    End Enum

    ''' <summary>
    ''' Stock card data of one inventory (a ProductLevel row), read from its documents. Amounts are
    ''' in the material's stock unit: a line of a document type whose MovementInStock is 1 moves
    ''' stock in, -1 out. The balance at a date is the sum of the movements before that date, and a
    ''' period runs from the start of its first day to the end of its last.
    ''' Parameters that no caller shows a use for (reservedFlag, reserved1 to reserved4 and
    ''' strSessionID) are taken and not used.
    ''' </summary>
    Public Module StockCardModule

        ''' <summary>
        ''' The stock card's value columns in order: the opening balance, one column per document
        ''' type group (ColumnName "Group" and its ID) and the closing balance.
        ''' </summary>
        Public Function StockCardViewColumn(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtGroup As DataTable = objDB.List("SELECT DocumentTypeGroupID,ColumnGroupName,GroupHeader FROM DocumentTypeGroup ORDER BY DocumentTypeGroupID", objCnn)
            Dim dt As New DataTable
            dt.Columns.Add("ColumnName")
            dt.Columns.Add("ColumnGroupName")
            dt.Columns.Add("GroupHeader")
            dt.Columns.Add("DocumentTypeGroupID", GetType(Integer))
            dt.Rows.Add("OpenAmount", "Opening", "ยอดยกมา", 0)
            For i = 0 To dtGroup.Rows.Count - 1
                dt.Rows.Add("Group" & dtGroup.Rows(i).Item("DocumentTypeGroupID"), dtGroup.Rows(i).Item("ColumnGroupName"), _
                            dtGroup.Rows(i).Item("GroupHeader"), dtGroup.Rows(i).Item("DocumentTypeGroupID"))
            Next
            dt.Rows.Add("CloseAmount", "Summary", "คงเหลือ", 0)
            Return dt
        End Function

        ''' <summary>
        ''' A row per material with its opening balance, the period's movements of each document type
        ''' group and its closing balance, under the columns of StockCardViewColumn. selectGroupType
        ''' 1 puts a heading row before each material group, 2 before each department.
        ''' </summary>
        Public Function StockcardViewDetail(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtStockColumns As DataTable, _
                                            ByVal selectGroupType As Integer, ByVal reservedFlag As Boolean, ByVal materialHasMovement As Boolean, _
                                            ByVal groupOfInvId As String, ByVal dateFrom As DateTime, ByVal dateTo As DateTime, _
                                            ByVal materialGroupId As Integer, ByVal materialDeptId As Integer, ByVal materialCode As String, _
                                            ByVal reserved1 As Integer, ByVal reserved2 As Integer, ByVal reserved3 As Integer, ByVal reserved4 As Integer, _
                                            ByVal strSessionID As String, ByVal langID As Integer, ByRef strResultSearch As String) As DataTable
            Dim dtMaterial As DataTable = ListMaterial(objDB, objCnn, materialGroupId, materialDeptId, materialCode)
            Dim dtMovement As DataTable = ListMovement(objDB, objCnn, groupOfInvId, -1, dateFrom, dateTo, langID)
            Dim dtStockData As DataTable = dtMaterial.Clone
            For j = 0 To dtStockColumns.Rows.Count - 1
                dtStockData.Columns.Add(dtStockColumns.Rows(j).Item("ColumnName"), GetType(Decimal))
            Next

            Dim headingID As Integer = -1
            For i = 0 To dtMaterial.Rows.Count - 1
                Dim criteria As String = "MaterialID=" & dtMaterial.Rows(i).Item("MaterialID")
                If materialHasMovement AndAlso dtMovement.Select(criteria & " AND InPeriod=1").Length = 0 Then Continue For
                Dim periodAmount As Decimal = SumMovement(dtMovement, criteria & " AND InPeriod=1")

                AddHeading(dtStockData, dtMaterial.Rows(i), selectGroupType, headingID)
                Dim dr As DataRow = AddLine(dtStockData, dtMaterial.Rows(i))
                Dim openAmount As Decimal = SumMovement(dtMovement, criteria & " AND InPeriod=0")
                For j = 0 To dtStockColumns.Rows.Count - 1
                    Select Case dtStockColumns.Rows(j).Item("ColumnName")
                        Case "OpenAmount"
                            dr("OpenAmount") = openAmount
                        Case "CloseAmount"
                            dr("CloseAmount") = openAmount + periodAmount
                        Case Else
                            dr(dtStockColumns.Rows(j).Item("ColumnName")) = SumMovement(dtMovement, criteria & " AND InPeriod=1 AND DocumentTypeGroupID=" & _
                                                                                        dtStockColumns.Rows(j).Item("DocumentTypeGroupID"))
                    End Select
                Next
            Next
            Return dtStockData
        End Function

        ''' <summary>
        ''' Fills dt with the in/out report: for each material its heading (LineType 6), opening line
        ''' (1), a line per document line of the period (2) with the running balance, its totals (3)
        ''' and a separator (4), under a heading (5) for each group or department.
        ''' </summary>
        Public Sub CreateStockCardInOutForBackOffice(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal viewType As ViewStockCardType, _
                                                     ByVal hasMoveMent As Boolean, ByVal groupOfInvId As Integer, _
                                                     ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                     ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                     ByVal materialGroupId As Integer, ByVal materialDeptId As Integer, ByVal materialCode As String, _
                                                     ByVal reserved1 As Integer, ByVal reserved2 As Integer, ByVal reserved3 As Integer, ByVal reserved4 As Integer, _
                                                     ByVal langID As Integer, ByVal strSessionID As String, ByRef dt As DataTable, ByRef strResultSearch As String)
            Dim dtMaterial As DataTable = ListMaterial(objDB, objCnn, materialGroupId, materialDeptId, materialCode)
            Dim dtMovement As DataTable = ListMovement(objDB, objCnn, groupOfInvId, -1, New DateTime(yearFrom, monthFrom, dayFrom), New DateTime(yearTo, monthTo, dayTo), langID)
            dt = dtMaterial.Clone
            dt.Columns.Add("LineType", GetType(Integer))
            dt.Columns.Add("DocumentDate", GetType(DateTime))
            dt.Columns.Add("DocumentNumber")
            dt.Columns.Add("DocumentTypeID", GetType(Integer))
            dt.Columns.Add("InAmount", GetType(Decimal))
            dt.Columns.Add("OutAmount", GetType(Decimal))
            dt.Columns.Add("BalanceAmount", GetType(Decimal))
            dt.Columns.Add("DocumentAmount", GetType(Integer))

            Dim headingID As Integer = -1
            Dim dr As DataRow
            For i = 0 To dtMaterial.Rows.Count - 1
                Dim criteria As String = "MaterialID=" & dtMaterial.Rows(i).Item("MaterialID")
                Dim objRow() As DataRow = dtMovement.Select(criteria & " AND InPeriod=1")
                If hasMoveMent And objRow.Length = 0 Then Continue For

                dr = AddHeading(dt, dtMaterial.Rows(i), viewType, headingID)
                If dr IsNot Nothing Then dr("LineType") = 5
                AddLine(dt, dtMaterial.Rows(i))("LineType") = 6

                Dim balanceAmount As Decimal = SumMovement(dtMovement, criteria & " AND InPeriod=0")
                dr = AddLine(dt, dtMaterial.Rows(i))
                dr("LineType") = 1
                dr("InAmount") = balanceAmount
                dr("BalanceAmount") = balanceAmount

                Dim inTotal As Decimal = 0
                Dim outTotal As Decimal = 0
                For k = 0 To objRow.Length - 1
                    Dim movementAmount As Decimal = objRow(k).Item("MovementAmount")
                    balanceAmount += movementAmount
                    dr = AddLine(dt, dtMaterial.Rows(i))
                    dr("LineType") = 2
                    dr("DocumentDate") = objRow(k).Item("DocumentDate")
                    dr("DocumentNumber") = objRow(k).Item("DocumentNumber")
                    dr("DocumentTypeID") = objRow(k).Item("DocumentTypeID")
                    dr("InAmount") = Math.Max(movementAmount, 0)
                    dr("OutAmount") = Math.Max(-movementAmount, 0)
                    dr("BalanceAmount") = balanceAmount
                    inTotal += dr("InAmount")
                    outTotal += dr("OutAmount")
                Next

                dr = AddLine(dt, dtMaterial.Rows(i))
                dr("LineType") = 3
                dr("DocumentAmount") = objRow.Select(Function(row) row("DocumentID")).Distinct.Count
                dr("InAmount") = inTotal
                dr("OutAmount") = outTotal
                AddLine(dt, dtMaterial.Rows(i))("LineType") = 4
            Next
        End Sub

        ''' <summary>
        ''' Fills dt with one material's movements in one inventory: a LineType 1 row with the opening
        ''' balance, then a LineType 2 row per document line of the period, signed. Returns False, with
        ''' the reason in strResultText, when the material does not exist.
        ''' </summary>
        Public Function CreateStockCardEachMaterailForBackOffice(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvId As String, _
                                                                 ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, _
                                                                 ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                                                                 ByVal materialID As Integer, ByVal langID As Integer, ByVal strSessionID As String, _
                                                                 ByRef dt As DataTable, ByRef strResultText As String) As Boolean
            Dim dtMaterial As DataTable = objDB.List("SELECT UnitName FROM Materials WHERE MaterialID=@MaterialID", objCnn, New MySqlParameter("@MaterialID", materialID))
            If dtMaterial.Rows.Count = 0 Then
                strResultText = "Material " & materialID & " not found"
                Return False
            End If
            Dim unitName As String = dtMaterial.Rows(0).Item("UnitName")
            Dim dtMovement As DataTable = ListMovement(objDB, objCnn, groupOfInvId, materialID, New DateTime(yearFrom, monthFrom, dayFrom), New DateTime(yearTo, monthTo, dayTo), langID)
            Dim criteria As String = "MaterialID=" & materialID

            dt = New DataTable
            dt.Columns.Add("LineType", GetType(Integer))
            dt.Columns.Add("DocumentDate", GetType(DateTime))
            dt.Columns.Add("DocumentNumber")
            dt.Columns.Add("DocumentTypeName")
            dt.Columns.Add("MovementAmount", GetType(Decimal))
            dt.Columns.Add("UnitName")
            dt.Columns.Add("DocumentTypeGroupID", GetType(Integer))
            dt.Rows.Add(1, DBNull.Value, If(langID = 1, "Opening Balance", "ยอดยกมา"), "", SumMovement(dtMovement, criteria & " AND InPeriod=0"), unitName, 0)
            Dim objRow() As DataRow = dtMovement.Select(criteria & " AND InPeriod=1")
            For k = 0 To objRow.Length - 1
                dt.Rows.Add(2, objRow(k).Item("DocumentDate"), objRow(k).Item("DocumentNumber"), objRow(k).Item("DocumentTypeName"), _
                            objRow(k).Item("MovementAmount"), unitName, objRow(k).Item("DocumentTypeGroupID"))
            Next
            Return True
        End Function

        ''' <summary>
        ''' Spells an amount in stock units from the material's largest unit down: with Box holding 12
        ''' Pieces, 27 gives "2 Box 3 Piece", 24 gives "2 Box" and -27 gives "-2 Box 3 Piece". A
        ''' fraction stays on the stock unit, and 0 gives "0 Piece".
        ''' </summary>
        Public Function MaterialAmountInProperUnit(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer, ByVal amount As Decimal) As String
            Dim dtUnit As DataTable = objDB.List("SELECT UnitName,UnitAmount FROM MaterialUnit WHERE MaterialID=@MaterialID" & _
                                                 " UNION ALL SELECT UnitName,1 FROM Materials WHERE MaterialID=@MaterialID ORDER BY UnitAmount DESC", _
                                                 objCnn, New MySqlParameter("@MaterialID", materialID))
            Dim remainAmount As Decimal = Math.Abs(amount)
            Dim str As String = ""
            For i = 0 To dtUnit.Rows.Count - 1
                Dim unitAmount As Decimal = dtUnit.Rows(i).Item("UnitAmount")
                Dim unitCount As Decimal = remainAmount
                If i < dtUnit.Rows.Count - 1 Then unitCount = Decimal.Floor(remainAmount / unitAmount)
                If unitCount <> 0 Or (i = dtUnit.Rows.Count - 1 And str = "") Then
                    str &= " " & Format(unitCount, "#,##0.####") & " " & dtUnit.Rows(i).Item("UnitName")
                End If
                remainAmount -= unitCount * unitAmount
            Next
            If amount < 0 Then str = "-" & str.TrimStart
            Return str.TrimStart
        End Function

        ''' <summary>
        ''' The materials that the filters keep, by group, department and code. A group or department
        ''' ID restricts only when above -1, and an empty code keeps every material.
        ''' </summary>
        Private Function ListMaterial(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialGroupId As Integer, _
                                      ByVal materialDeptId As Integer, ByVal materialCode As String) As DataTable
            Dim sql As String = "SELECT g.MaterialGroupID,g.MaterialGroupName,d.MaterialDeptID,d.MaterialDeptName,m.MaterialID,m.MaterialCode,m.MaterialName,m.UnitName" & _
                                " FROM Materials m INNER JOIN MaterialDept d ON d.MaterialDeptID=m.MaterialDeptID" & _
                                " INNER JOIN MaterialGroup g ON g.MaterialGroupID=d.MaterialGroupID" & _
                                " WHERE m.Deleted=0 AND d.Deleted=0 AND g.Deleted=0"
            If materialGroupId > -1 Then sql += " AND g.MaterialGroupID=@MaterialGroupID"
            If materialDeptId > -1 Then sql += " AND d.MaterialDeptID=@MaterialDeptID"
            If materialCode <> "" Then sql += " AND m.MaterialCode=@MaterialCode"
            sql += " ORDER BY g.MaterialGroupID,d.MaterialDeptID,m.MaterialCode"
            Return objDB.List(sql, objCnn, New MySqlParameter("@MaterialGroupID", materialGroupId), _
                              New MySqlParameter("@MaterialDeptID", materialDeptId), New MySqlParameter("@MaterialCode", materialCode))
        End Function

        ''' <summary>
        ''' Every document line of the inventory up to the end of dateTo, in date order, with its
        ''' signed MovementAmount and InPeriod 1 when it falls on or after dateFrom. A materialID of
        ''' -1 keeps every material.
        ''' </summary>
        Private Function ListMovement(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfInvId As String, ByVal materialID As Integer, _
                                      ByVal dateFrom As DateTime, ByVal dateTo As DateTime, ByVal langID As Integer) As DataTable
            Dim sql As String = "SELECT dd.MaterialID,d.DocumentID,d.DocumentDate,d.DocumentNumber,d.DocumentTypeID,t.DocumentTypeName,t.DocumentTypeGroupID," & _
                                "dd.Amount*t.MovementInStock AS MovementAmount,d.DocumentDate>=@DateFrom AS InPeriod" & _
                                " FROM DocumentDetail dd INNER JOIN Document d ON d.DocumentID=dd.DocumentID" & _
                                " INNER JOIN documenttype t ON t.DocumentTypeID=d.DocumentTypeID AND t.LangID=@LangID" & _
                                " WHERE d.ProductLevelID=@ProductLevelID AND d.DocumentDate<@DateTo AND (@MaterialID=-1 OR dd.MaterialID=@MaterialID)" & _
                                " ORDER BY d.DocumentDate,d.DocumentID"
            Return objDB.List(sql, objCnn, New MySqlParameter("@DateFrom", dateFrom.Date), New MySqlParameter("@DateTo", dateTo.Date.AddDays(1)), _
                              New MySqlParameter("@LangID", langID), New MySqlParameter("@ProductLevelID", groupOfInvId), New MySqlParameter("@MaterialID", materialID))
        End Function

        Private Function SumMovement(ByVal dtMovement As DataTable, ByVal criteria As String) As Decimal
            Dim total As Object = dtMovement.Compute("SUM(MovementAmount)", criteria)
            If IsDBNull(total) Then Return 0
            Return total
        End Function

        ''' <summary>
        ''' Adds a heading row when the material starts a new group (viewType 1) or department (2).
        ''' PrepareColumns tells a group heading by MaterialDeptID and MaterialID -1, a department
        ''' heading by MaterialID -1 alone. Returns Nothing when no heading is due.
        ''' </summary>
        Private Function AddHeading(ByVal dt As DataTable, ByVal material As DataRow, ByVal viewType As Integer, ByRef headingID As Integer) As DataRow
            Dim id As Integer
            If viewType = ViewStockCardType.Group Then
                id = material("MaterialGroupID")
            ElseIf viewType = ViewStockCardType.Dept Then
                id = material("MaterialDeptID")
            Else
                Return Nothing
            End If
            If id = headingID Then Return Nothing
            headingID = id

            Dim dr As DataRow = dt.NewRow
            dr("MaterialGroupID") = material("MaterialGroupID")
            dr("MaterialGroupName") = material("MaterialGroupName")
            dr("MaterialDeptID") = If(viewType = ViewStockCardType.Group, -1, id)
            dr("MaterialDeptName") = material("MaterialDeptName")
            dr("MaterialID") = -1
            dt.Rows.Add(dr)
            Return dr
        End Function

        ''' <summary>
        ''' Adds a row holding the material's columns and returns it.
        ''' </summary>
        Private Function AddLine(ByVal dt As DataTable, ByVal material As DataRow) As DataRow
            dt.ImportRow(material)
            Return dt.Rows(dt.Rows.Count - 1)
        End Function

    End Module

End Namespace
