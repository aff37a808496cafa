' Answers requests chosen by the "action" request parameter. Depending on the action, it renders a
' stock card grid of materials against columns supplied by StockCardModule, an in/out stock
' report, or the movement ledger of a single material. Page_Load turns query parameters into
' integers and dates and calls one builder. Each builder reads data through StockCardModule and
' CDBUtil over the connection that Page_Load opens in the shared objCnn field. It then writes
' either an HTML table with a jqGrid script or a raw XML document, and may cache its tables in
' Session under fixed keys. Page_Unload closes the connection after the request.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.SqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.POSReceipt
Imports POSMySQL.POSInventory
Imports POSMySQL
Imports System.Web.UI
Imports System.Web
Imports System.Web.Configuration
Imports System.Math
Imports System.Int64
Imports System.Convert
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization.NumberFormatInfo
Imports POSMySQL.POSReport
Imports ClsWebInventory
Imports System.Xml
Imports POSInventoryStockCardModule

''' <summary>
''' A new instance handles each request, so the fields below hold state for one request only and are
''' shared by every method that request runs.
''' </summary>
Public Class Inventory_DataXML_StockCardXML
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The New instance is replaced in Page_Load by the connection from EstablishConnection. Every
    ''' query in the page runs on that one connection, and Page_Unload closes it.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' Runs the plain SELECTs through List and is also passed into each StockCardModule call
    ''' together with objCnn.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim shopData As New Shop_Data
    ''' <summary>
    ''' Passed to CreateStockCardEachMaterailForBackOffice in ShowStockcardDetail along with the
    ''' connection and output table.
    ''' </summary>
    Dim strResultText As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The connection opens before the action dispatch so any branch can query. It opens even
        ' when the action matches no branch, in which case nothing is written.
        objCnn = objDB.EstablishConnection

        Dim action As String
        ' Request.Params looks in the query string, form, cookies and server variables in turn.
        ' The comparisons below are exact, so an action in a different letter case matches no
        ' branch.
        action = Request.Params("action")

        If action = "ViewStockCard" Then

            ' The parameter string converts implicitly to Integer. A missing parameter (Nothing)
            ' becomes 0, while non-numeric text raises InvalidCastException and fails the request.
            ' The same applies to every Integer assignment from Request.Params in this method.
            Dim dayFr As Integer = Request.Params("fromDay")
            Dim monthFr As Integer = Request.Params("fromMonth")
            Dim yearFr As Integer = Request.Params("fromYear")
            Dim dayTo As Integer = Request.Params("toDay")
            Dim monthTo As Integer = Request.Params("toMonth")
            Dim yearTo As Integer = Request.Params("toYear")
            Dim shopId As String = Request.Params("shopId")
            Dim gType As Integer

            ' Only selectGroup is checked with IsNumeric first, so a missing or textual value
            ' falls back to group type 0 instead of raising.
            If (IsNumeric(Request.Params("selectGroup")) = False) Then
                gType = 0
            Else
                ' IsNumeric accepts decimals, and the conversion to Integer rounds them, so "2.6"
                ' gives 3.
                gType = Request.Params("selectGroup")
            End If 'Group Type // Group Of Inv.

            Dim mGroupId As Integer = Request.Params("mGroupId")
            Dim mDeptId As Integer = Request.Params("mDeptId")
            Dim mCode As String = Request.Params("mCode")
            Dim hasMoveMentXstr As String = Request.Params("hasMoveMent")
            Dim hasMoveMent As Boolean
            ' Comparing the string with a number converts the string to Double. "1" gives True,
            ' and "2" gives False. Any other numeric value, or a missing parameter, also leaves
            ' hasMoveMent at its default of False. Non-numeric text raises InvalidCastException.
            If hasMoveMentXstr = 1 Then
                hasMoveMent = True
            ElseIf hasMoveMentXstr = 2 Then
                hasMoveMent = False
            End If


            ' The final 2 is the language id, so PrepareColumns uses its Thai labels. shopId is
            ' passed in the groupOfInvId position.
            StockCardData(hasMoveMent, gType, shopId, dayFr, monthFr, yearFr, dayTo, monthTo, yearTo, mGroupId, mDeptId, mCode, 2)

        ElseIf action = "ViewStockCardOnload" Then

            ' Both tables are new and empty. PrepareColumnOnLoad therefore writes only the fixed
            ' columns and no rows, giving an empty grid with a pager.
            Dim dtStockColumns As New DataTable
            Dim dtStockData As New DataTable

            'prepare DT columns
            PrepareColumnOnLoad(dtStockColumns, dtStockData, 2)


        ElseIf action = "ViewReportInOutStockCard" Then
            Dim dayFr As Integer = Request.Params("fromDay")
            Dim monthFr As Integer = Request.Params("fromMonth")
            Dim yearFr As Integer = Request.Params("fromYear")
            Dim dayTo As Integer = Request.Params("toDay")
            Dim monthTo As Integer = Request.Params("toMonth")
            Dim yearTo As Integer = Request.Params("toYear")
            Dim shopId As String = Request.Params("shopId")
            Dim mGroupId As Integer = Request.Params("mGroupId")
            Dim mDeptId As Integer = Request.Params("mDeptId")
            Dim mCode As String = Request.Params("mCode")
            Dim hasMoveMentXstr As String = Request.Params("hasMoveMent")
            Dim hasMoveMent As Boolean
            ' Here "1" maps to False, and every other value, including a missing parameter, maps
            ' to True. This is the reverse of the mapping in the ViewStockCard branch.
            If hasMoveMentXstr = 1 Then
                hasMoveMent = False
            Else
                hasMoveMent = True
            End If

            ' PrepareDataReportInOutStock treats 1 as grouping by material group and 2 as grouping
            ' by department. Any other value produces an XML document with no rows.
            Dim viewReportBy As Integer = Request.Params("viewReportBy")

            ' shopId is a String but the groupOfInvId parameter is Integer, so it converts
            ' implicitly. A missing value becomes 0, and non-numeric text raises
            ' InvalidCastException.
            PrepareDataReportInOutStock(viewReportBy, hasMoveMent, dayFr, monthFr, yearFr, dayTo, monthTo, yearTo, shopId, mGroupId, mDeptId, mCode, 2)

        ElseIf action = "ViewStockDetail" Then

            Dim dayFr As Integer = Request.Params("fromDay")
            Dim monthFr As Integer = Request.Params("fromMonth")
            Dim yearFr As Integer = Request.Params("fromYear")
            Dim dayTo As Integer = Request.Params("toDay")
            Dim monthTo As Integer = Request.Params("toMonth")
            Dim yearTo As Integer = Request.Params("toYear")
            Dim groupOFInvID As String = Request.Params("groupOfInvId")
            Dim materialID As Integer = Request.Params("materialId")
            ' An empty viewDocumenttypeGroupID makes ShowStockcardDetail take every ledger row
            ' instead of filtering by document type group. The trailing 2 selects the Thai summary
            ' labels.
            Call ShowStockcardDetail(groupOFInvID, "", materialID, dayFr, monthFr, yearFr, dayTo, monthTo, yearTo, 2)

        End If

    End Sub 'Page_Load

    ''' <summary>
    ''' Escapes &amp;, &lt; and &gt; and quotes so a database value can sit inside the hand-built
    ''' XML cells. Convert.ToString turns Nothing and DBNull into an empty string, so missing values
    ''' become empty cells.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters so a value can be placed inside a
    ''' single-quoted JavaScript literal in the jqGrid column definitions.
    ''' </summary>
    Private Shared Function JsText(ByVal value As Object) As String
        Return HttpUtility.JavaScriptStringEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Writes HTML option elements straight to the response. The first option, "-- All --", has
    ''' value -1 and is preselected. It is followed by one option per non-deleted material group,
    ''' with id and name encoded.
    ''' </summary>
    Private Sub ListMaterialGroup(ByVal viewFromInvId As Integer, ByVal selectorName As String)

        Dim dt As New DataTable
        dt = objDB.List("SELECT MaterialGroupID,MaterialGroupName FROM MaterialGroup WHERE Deleted=0", objCnn)
        Dim str As String = ""
        Dim selectAll As String = ""
        selectAll = "selected=""selected"""
        ' The value -1 is the "all" marker. ListMaterialDept uses the same convention and skips
        ' its group filter when given -1.
        str += "<option " & selectAll & " value=""-1"">-- All --</option>"
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                str += "<option value=""" & XmlText(dt.Rows(i).Item("MaterialGroupID")) & """>" & XmlText(dt.Rows(i).Item("MaterialGroupName")) & "</option>"
            Next
        End If

        Response.Write(str)


    End Sub

    ''' <summary>
    ''' Writes department options for a select element. Any MaterialGroupID of 0 or more narrows the
    ''' list to that group, so 5 appends " AND MaterialGroupID=5". A value of -1 or below lists
    ''' every non-deleted department.
    ''' </summary>
    Private Sub ListMaterialDept(ByVal MaterialGroupID As Integer)
        Dim sql As String = ""
        sql = "SELECT MaterialDeptID,MaterialDeptName FROM MaterialDept  WHERE Deleted=0"
        If MaterialGroupID > -1 Then
            sql += " AND MaterialGroupID=" & MaterialGroupID
        End If
        Dim dt As New DataTable
        dt = objDB.List(sql, objCnn)
        Dim str As String = ""
        Dim selectAll As String = ""
        selectAll = "selected=""selected"""
        ' The preselected "-- All --" option carries -1 so the client can send it back as the
        ' "all" marker.
        str += "<option " & selectAll & " value=""-1"">-- All --</option>"
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                str += "<option value=""" & dt.Rows(i).Item("MaterialDeptID") & """>" & dt.Rows(i).Item("MaterialDeptName") & "</option>"
            Next
        End If
        Response.Write(str)
    End Sub

    ''' <summary>
    ''' Renders the stock card as an empty table element followed by a script that builds a jqGrid
    ''' from an XML string. The fixed columns are row number, code, item, unit and a hidden material
    ''' id. Between item and unit, one column is added per row of dtStockColumns. Each column's
    ''' header is read from the dtStockColumns field named by sColumnHeaderGroupName, and its cell
    ''' values come from the dtStockData column named in that row's ColumnName field.
    ''' </summary>
    Private Sub PrepareColumns(ByVal dtStockColumns As DataTable, ByVal dtStockData As DataTable, ByVal langId As Integer, ByVal materialHasMovement As Boolean, ByVal groupOfInvId As String, _
                               ByVal dayFrom As Integer, ByVal monthFrom As Integer, ByVal yearFrom As Integer, ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, _
                               ByVal materialGroupId As Integer, ByVal materialDeptId As Integer, ByVal materialCode As String)
        Dim sColumnHeaderGroupName As String 'Stockcard Header
        Dim sColumnHeaderCode As String
        Dim sColumnHeaderItem As String
        Dim sColumnHeaderCloseAmount As String 'Closing Amount
        Dim sColumnHeaderUnitName As String 'Unit Name
        Dim sb_columnList As String = ""
        Dim selectStockcardInfo As String = ""
        ' langId 1 selects English labels and the "ColumnGroupName" header field. Every other id
        ' uses the Thai labels and the "GroupHeader" header field, so the header field
        ' dtStockColumns must have depends on the language.
        If langId = 1 Then
            sColumnHeaderCode = "Code"
            sColumnHeaderItem = "Item"
            sColumnHeaderGroupName = "ColumnGroupName" 'Stockcard Header
            sColumnHeaderCloseAmount = "Summary"
            sColumnHeaderUnitName = "Unit" 'Unit Name 
        ElseIf langId = 2 Then
            sColumnHeaderCode = "รหัสสินค้า"
            sColumnHeaderItem = "รายการสินค้า"
            sColumnHeaderGroupName = "GroupHeader" 'Stockcard Header
            sColumnHeaderCloseAmount = "คงเหลือ"
            sColumnHeaderUnitName = "หน่วยนับ" 'Unit Name 
        Else
            sColumnHeaderCode = "รหัสสินค้า"
            sColumnHeaderItem = "รายการสินค้า"
            sColumnHeaderGroupName = "GroupHeader" 'Stockcard Header
            sColumnHeaderCloseAmount = "คงเหลือ" 'Closing Amount
            sColumnHeaderUnitName = "หน่วยนับ" 'Unit Name 
        End If

        Dim sb_columnName As String = ""
        Dim sb_column As String = ""
        ' Builds two parallel JavaScript fragments, the header names and the column models. Each
        ' entry ends with a comma so the fragments can be spliced between the fixed entries
        ' further down. Both fragments follow the row order of dtStockColumns.
        For j = 0 To dtStockColumns.Rows.Count - 1
            sb_columnName &= "'" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "',"
            sb_column &= "{ name: '" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "', index: '" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "', width: 100 , editable: true, align: 'right' },"
        Next

        selectStockcardInfo += "<?xml version='1.0' encoding='utf-8'?>"

        selectStockcardInfo += "<stockdata>"
        selectStockcardInfo += "<rows>"
        ' Each data row becomes one row element whose cell elements follow exactly the colModel
        ' order below, because jqGrid maps cells to columns by position.
        For i = 0 To dtStockData.Rows.Count - 1
            selectStockcardInfo += "<row>"
            ' The first cell is the 1-based position, which fills the hidden 'id' column. For
            ' example, the third data row gets 3.
            selectStockcardInfo += "<cell>" & i + 1 & "</cell>"
            ' Row kind comes from the -1 markers. With both MaterialDeptID and MaterialID at -1
            ' the row is a group heading. With only MaterialID at -1, for example MaterialDeptID
            ' 3, it is a department heading. Anything else is a material row. Heading rows leave
            ' the Code cell empty and put the label in the Item cell.
            If dtStockData.Rows(i).Item("MaterialDeptID") = -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                'Group Name
                selectStockcardInfo += "<cell></cell>"
                selectStockcardInfo &= "<cell>" & "Group :" & XmlText(dtStockData.Rows(i).Item("MaterialGroupName")) & "</cell>"
            ElseIf dtStockData.Rows(i).Item("MaterialDeptID") <> -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                selectStockcardInfo += "<cell></cell>"
                selectStockcardInfo &= "<cell>" & "Dept :" & XmlText(dtStockData.Rows(i).Item("MaterialDeptName")) & "</cell>"
            Else
                selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("MaterialCode")) & "</cell>"
                selectStockcardInfo += "<cell>" & XmlText(dtStockData.Rows(i).Item("MaterialName")) & "</cell>"
            End If

            For j = 0 To dtStockColumns.Rows.Count - 1
                ' Writes one cell per dynamic column, in the same order as sb_column, using the
                ' value from the data column named by ColumnName.
                selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item(dtStockColumns.Rows(j).Item("ColumnName"))) & "</cell>" 'Create Column
            Next

            selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("UnitName")) & "</cell>"
            ' The material id fills the hidden 'mid' column. Heading rows carry -1 here, which the
            ' double-click handler below rejects with its mid > 0 test.
            selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("MaterialID")) & "</cell>"
            selectStockcardInfo += "</row>"


        Next
        selectStockcardInfo += "</rows>"
        selectStockcardInfo += "</stockdata>"

        'Query Data success lets print the headers to the browser


        Dim htmlStr As String = ""

        htmlStr += "<table id=""gridStockCard"">"
        htmlStr += "</table>"
        htmlStr += "<script type=""text/javascript"">"

        ' The whole XML document becomes one double-quoted JavaScript string literal, because the
        ' second argument True adds the quotes. Quotes and line breaks inside the XML therefore
        ' cannot end the literal early.
        htmlStr += "var strData=" + HttpUtility.JavaScriptStringEncode(selectStockcardInfo, True) + ";"

        htmlStr += "$(""#gridStockCard"").jqGrid({"
        ' With 'xmlstring', jqGrid parses datastr instead of making a request. Its default XML
        ' reader takes each row element and fills the columns from the row's cell elements in
        ' order.
        htmlStr += "datatype: 'xmlstring',"
        htmlStr += "datastr: strData,"
        ' colNames and colModel must have the same length, and that length must equal the cells
        ' per row. With N dynamic columns there are 3 fixed, N dynamic and 2 trailing entries, for
        ' N + 5 in total. For example, 4 dynamic columns give 9 entries and 9 cells per row.
        htmlStr += "colNames: ['#', '" & sColumnHeaderCode & "', '" & sColumnHeaderItem & "',"
        htmlStr += sb_columnName
        htmlStr += "'" & sColumnHeaderUnitName & "'" & ",'MaterialsID'],"
        htmlStr += "colModel: ["
        htmlStr += "{ name: 'id', index: 'id', width: 20, align: 'center' , hidden: true},"
        htmlStr += "{ name: 'Code', index: 'Code', width: 100 },"
        htmlStr += "{ name: 'Item', index: 'Item', width: 200 },"
        htmlStr += sb_column
        htmlStr += "{ name: 'Unit', index: 'Unit', width: 100 ,align: 'right'},"
        htmlStr += "{ name: 'mid', index: 'mid', width: 100 ,align: 'right', hidden: true},"
        htmlStr += "],"
        htmlStr += "autowidth: true,"
        htmlStr += "height: 370,"
        ' A rowNum of -1, with the paging buttons and text switched off, shows every row on a
        ' single page.
        htmlStr += "rowNum: -1,"
        htmlStr += "pgbuttons: false,"
        htmlStr += "pgtext: null,"
        htmlStr += "viewrecords: true,"
        ' A double-click reads the clicked row's cell values by column name. It calls the page's
        ' openDialogStockDetail with the hidden material id and the item text only when mid is
        ' above 0, so heading rows open nothing.
        htmlStr += "ondblClickRow: function(rowID, iRow, iCol, e) {"
        htmlStr += "var materialData = $(this).jqGrid('getRowData', rowID);"
        htmlStr += "if(materialData.mid >0){"
        htmlStr += "openDialogStockDetail(materialData.mid,materialData.Item);"
        htmlStr += "}"
        htmlStr += "},"
        htmlStr += "caption:  'Results'"
        htmlStr += "});"
        htmlStr += "</script>"


        ' The markup is written in one call at the end, so a failure while the strings are built
        ' writes nothing from this method.
        Response.Write(htmlStr)
    End Sub

    ''' <summary>
    ''' Uses the same XML and grid layout as PrepareColumns but leaves out the hidden material id
    ''' column and the double-click handler. Rows carry N + 4 cells to match. It also attaches a
    ''' pager at #pageStockDetail with every navigator button turned off. Called from Page_Load with
    ''' empty tables, it renders the four fixed columns and no rows.
    ''' </summary>
    Private Sub PrepareColumnOnLoad(ByVal dtStockColumns As DataTable, ByVal dtStockData As DataTable, ByVal langId As Integer)
        Dim sColumnHeaderGroupName As String 'Stockcard Header
        Dim sColumnHeaderCode As String
        Dim sColumnHeaderItem As String
        Dim sColumnHeaderCloseAmount As String 'Closing Amount
        Dim sColumnHeaderUnitName As String 'Unit Name
        Dim selectStockcardInfo As String = ""
        If langId = 1 Then
            sColumnHeaderCode = "Code"
            sColumnHeaderItem = "Item"
            sColumnHeaderGroupName = "ColumnGroupName" 'Stockcard Header
            sColumnHeaderCloseAmount = "Summary"
            sColumnHeaderUnitName = "Unit" 'Unit Name 
        ElseIf langId = 2 Then
            sColumnHeaderCode = "รหัสสินค้า"
            sColumnHeaderItem = "รายการสินค้า"
            sColumnHeaderGroupName = "GroupHeader" 'Stockcard Header
            sColumnHeaderCloseAmount = "คงเหลือ"
            sColumnHeaderUnitName = "หน่วยนับ" 'Unit Name 
        Else
            sColumnHeaderCode = "รหัสสินค้า"
            sColumnHeaderItem = "รายการสินค้า"
            sColumnHeaderGroupName = "GroupHeader" 'Stockcard Header
            sColumnHeaderCloseAmount = "คงเหลือ" 'Closing Amount
            sColumnHeaderUnitName = "หน่วยนับ" 'Unit Name 
        End If

        Dim sb_columnName As String = ""
        Dim sb_column As String = ""
        ' With an empty column table, both fragments stay empty and the grid keeps only its fixed
        ' columns.
        If dtStockColumns.Rows.Count > 0 Then
            For j = 0 To dtStockColumns.Rows.Count - 1
                sb_columnName &= "'" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "',"
                sb_column &= "{ name: '" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "', index: '" & JsText(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) & "', width: 100 , editable: true, align: 'right' },"
            Next
        End If

        selectStockcardInfo += "<?xml version='1.0' encoding='utf-8'?>"

        selectStockcardInfo += "<stockdata>"
        selectStockcardInfo += "<rows>"

        ' With no data rows, the XML holds an empty rows element, which jqGrid shows as an empty
        ' grid.
        If dtStockData.Rows.Count > 0 Then

            For i = 0 To dtStockData.Rows.Count - 1
                selectStockcardInfo += "<row>"
                selectStockcardInfo += "<cell>" & i + 1 & "</cell>"
                If dtStockData.Rows(i).Item("MaterialDeptID") = -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                    'Group Name
                    selectStockcardInfo += "<cell></cell>"
                    selectStockcardInfo &= "<cell>" & "Group :" & XmlText(dtStockData.Rows(i).Item("MaterialGroupName")) & "</cell>"
                ElseIf dtStockData.Rows(i).Item("MaterialDeptID") <> -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                    selectStockcardInfo += "<cell></cell>"
                    selectStockcardInfo &= "<cell>" & "Dept :" & XmlText(dtStockData.Rows(i).Item("MaterialDeptName")) & "</cell>"
                Else
                    selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("MaterialCode")) & "</cell>"
                    selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("MaterialName")) & "</cell>"
                End If

                For j = 0 To dtStockColumns.Rows.Count - 1
                    selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item(dtStockColumns.Rows(j).Item("ColumnName"))) & "</cell>" 'Create Column
                Next

                selectStockcardInfo &= "<cell>" & XmlText(dtStockData.Rows(i).Item("UnitName")) & "</cell>"
                selectStockcardInfo += "</row>"


            Next

        End If

        selectStockcardInfo += "</rows>"
        selectStockcardInfo += "</stockdata>"

        'Query Data success lets print the headers to the browser


        Dim htmlStr As String = ""

        htmlStr += "<table id=""gridStockCard"">"
        htmlStr += "</table>"
        htmlStr += "<script type=""text/javascript"">"

        htmlStr += "var strData=" + HttpUtility.JavaScriptStringEncode(selectStockcardInfo, True) + ";"

        htmlStr += "$(""#gridStockCard"").jqGrid({"
        htmlStr += "datatype: 'xmlstring',"
        htmlStr += "datastr: strData,"
        htmlStr += "colNames: ['#', '" & sColumnHeaderCode & "', '" & sColumnHeaderItem & "',"
        htmlStr += sb_columnName
        ' colNames ends at the unit label here because this grid has no hidden material id column.
        ' It has to stay in step with the colModel below.
        htmlStr += "'" & sColumnHeaderUnitName & "'" & "],"
        htmlStr += "colModel: ["
        htmlStr += "{ name: 'id', index: 'id', width: 20, align: 'center' , hidden: true},"
        htmlStr += "{ name: 'Code', index: 'Code', width: 100 },"
        htmlStr += "{ name: 'Item', index: 'Item', width: 200 },"
        htmlStr += sb_column
        htmlStr += "{ name: 'Unit', index: 'Unit', width: 100 ,align: 'right'},"
        htmlStr += "],"
        htmlStr += "autowidth: true,"
        htmlStr += "height: 370,"
        htmlStr += "rowNum: -1,"
        htmlStr += "pgbuttons: false,"
        htmlStr += "pgtext: null,"
        htmlStr += "viewrecords: true,"
        ' The pager is bound to the element with id pageStockDetail. navGrid with every option
        ' false draws the pager bar without the edit, add, delete, search or refresh buttons.
        htmlStr += "pager: $('#pageStockDetail'),"
        htmlStr += "caption:  'Results'"
        htmlStr += "}).navGrid('#pageStockDetail', { edit: false, add: false, del: false, search: false, refresh: false });"

        htmlStr += "</script>"


        Response.Write(htmlStr)


    End Sub

    ''' <summary>
    ''' Copies the stock card into the caller's table as plain string columns, named by the display
    ''' labels, and returns the same table. The table is ByRef, so the caller's object is filled. It
    ''' must not already hold these column names, because Columns.Add raises DuplicateNameException
    ''' for a name that is already there.
    ''' </summary>
    Private Function PrepareData(ByVal dtStockColumns As DataTable, ByVal dtStockData As DataTable, ByRef dt As DataTable, ByVal langID As Integer) As DataTable
        Dim sColumnHeaderGroupName As String 'Stockcard Header
        Dim sColumnHeaderCode As String
        Dim sColumnHeaderItem As String
        Dim sb_columnList As String = ""
        ' In this method any langID other than 1 or 2 falls back to the English labels, whereas
        ' PrepareColumns falls back to Thai.
        If langID = 1 Then
            sColumnHeaderCode = "Code"
            sColumnHeaderItem = "Item"
            sColumnHeaderGroupName = "ColumnGroupName" 'Stockcard Header
        ElseIf langID = 2 Then
            sColumnHeaderCode = "รหัสสินค้า"
            sColumnHeaderItem = "รายการสินค้า"
            sColumnHeaderGroupName = "GroupHeader" 'Stockcard Header
        Else
            sColumnHeaderCode = "Code"
            sColumnHeaderItem = "Item"
            sColumnHeaderGroupName = "ColumnGroupName" 'Stockcard Header

        End If


        dt.Columns.Add(sColumnHeaderCode, System.Type.GetType("System.String"))
        dt.Columns.Add(sColumnHeaderItem, System.Type.GetType("System.String"))


        For j = 0 To dtStockColumns.Rows.Count - 1
            ' Each dynamic column is named by its display title, so two dtStockColumns rows with
            ' the same title would raise DuplicateNameException.
            dt.Columns.Add(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName), System.Type.GetType("System.String"))
        Next

        ' A column added with no type defaults to String.
        dt.Columns.Add("UnitName")

        Dim dr As DataRow
        For i = 0 To dtStockData.Rows.Count - 1
            dr = dt.NewRow
            ' Heading rows are detected with the same -1 markers as in PrepareColumns. Their code
            ' is left empty and the label is prefixed "Group :" or "Dept :".
            If dtStockData.Rows(i).Item("MaterialDeptID") = -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                dr(sColumnHeaderCode) = ""
                dr(sColumnHeaderItem) = "Group :" & dtStockData.Rows(i).Item("MaterialGroupName")
            ElseIf dtStockData.Rows(i).Item("MaterialDeptID") <> -1 And dtStockData.Rows(i).Item("MaterialID") = -1 Then
                dr(sColumnHeaderCode) = ""
                dr(sColumnHeaderItem) = "Dept :" & dtStockData.Rows(i).Item("MaterialDeptName")
            Else
                dr(sColumnHeaderCode) = dtStockData.Rows(i).Item("MaterialCode")
                dr(sColumnHeaderItem) = dtStockData.Rows(i).Item("MaterialName")
            End If

            For j = 0 To dtStockColumns.Rows.Count - 1
                ' Reads the value from the data column named by ColumnName and stores it under the
                ' column named by the display title. This is the same mapping the grid uses by
                ' position.
                dr(dtStockColumns.Rows(j).Item(sColumnHeaderGroupName)) = dtStockData.Rows(i).Item(dtStockColumns.Rows(j).Item("ColumnName"))
            Next


            dr("UnitName") = dtStockData.Rows(i).Item("UnitName")

            dt.Rows.Add(dr)
        Next


        Return dt
    End Function

    ''' <summary>
    ''' Loads the column definitions, then the data for those columns, renders the grid, and only
    ''' then caches both tables in Session. A failure anywhere leaves the previous Session values in
    ''' place. The language passed to StockcardViewDetail is fixed at 2, while langId only affects
    ''' the labels in PrepareColumns.
    ''' </summary>
    Private Sub StockCardData(ByVal materialHasMovement As Boolean, _
                                ByVal selectGroupType As Integer, _
                                ByVal groupOfInvId As String, _
                                ByVal dayFrom As Integer, _
                                ByVal monthFrom As Integer, _
                                ByVal yearFrom As Integer, _
                                ByVal dayTo As Integer, _
                                ByVal monthTo As Integer, _
                                ByVal yearTo As Integer, _
                                ByVal materialGroupId As Integer, _
                                ByVal materialDeptId As Integer, _
                                ByVal materialCode As String, _
                                ByVal langId As Integer)
        Dim dtStockColumns As New DataTable
        Dim dtStockData As New DataTable
        Dim dateFrom As DateTime
        ' The session id is passed to StockCardModule with each request's data call.
        Dim strSessionID As String = Session.SessionID
        Dim strResultSearch As String = ""
        ' New DateTime throws ArgumentOutOfRangeException for an impossible date, such as day 31
        ' of month 4 or a zero part. Both dates are built before the Try.
        dateFrom = New DateTime(yearFrom, monthFrom, dayFrom)
        Dim dateTo As New DateTime(yearTo, monthTo, dayTo)

        ' Any failure inside this Try is raised again, so the request fails. PrepareColumns writes
        ' the grid in one Response.Write at its end, so the response holds either the whole grid or
        ' nothing from this method.
        Try 'Prepare for data columns
            ' The order matters. The column table is passed into StockcardViewDetail, and
            ' PrepareColumns then reads each data column named by the column table's ColumnName
            ' values, so both must come from the same column list.
            dtStockColumns = StockCardModule.StockCardViewColumn(objDB, objCnn)
            dtStockData = StockCardModule.StockcardViewDetail(objDB, objCnn, dtStockColumns, selectGroupType, False, _
                                                              materialHasMovement, groupOfInvId, dateFrom, dateTo, materialGroupId, _
                                                              materialDeptId, materialCode, 0, 0, 0, 0, strSessionID, 2, strResultSearch)
            PrepareColumns(dtStockColumns, dtStockData, langId, materialHasMovement, groupOfInvId, dayFrom, monthFrom, yearFrom, dayTo, monthTo, yearTo, _
                           materialGroupId, materialDeptId, materialCode)

            ' These keys are overwritten on each successful ViewStockCard request and hold the
            ' tables exactly as rendered.
            Session("dtStockColumns") = dtStockColumns
            Session("dtStockData") = dtStockData
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the in/out lines for the chosen grouping from StockCardModule into dt. Each line is
    ''' mapped by its LineType code into a seven-column text table, which is cached in Session and
    ''' written as XML. Writing the XML ends the response, so it is the last step.
    ''' </summary>
    Private Sub PrepareDataReportInOutStock(ByVal viewReportBy As Integer _
                                               , ByVal hasMoveMent As Boolean _
                                               , ByVal fromDay As Integer _
                                               , ByVal fromMonth As Integer _
                                               , ByVal fromYear As Integer _
                                               , ByVal toDay As Integer _
                                               , ByVal toMonth As Integer _
                                               , ByVal toYear As Integer _
                                               , ByVal groupOfInvId As Integer _
                                               , ByVal mGroupId As Integer _
                                               , ByVal mDeptId As Integer _
                                               , ByVal mCode As String _
                                               , ByVal langId As Integer)


        Dim dt As New DataTable
        Dim strSessionID As String = Session.SessionID
        Dim strResultSearch As String = ""

        ' Both lookups are loaded once before the loop. ListDocument supplies document type names
        ' in the request language, and ListInvData supplies inventory level names.
        Dim dtReportInOut As DataTable = ListDocument(langId)
        Dim dtInvData As DataTable = ListInvData()

        ' Case 1 asks the module for group-level grouping and Case 2 for department-level
        ' grouping. Any other value skips the call, so dt stays empty and the XML has no rows.
        Select Case viewReportBy
            Case 1
                Call StockCardModule.CreateStockCardInOutForBackOffice(objDB, objCnn, ViewStockCardType.Group _
                                                    , hasMoveMent _
                                                    , groupOfInvId _
                                                    , fromDay _
                                                    , fromMonth _
                                                    , fromYear _
                                                    , toDay _
                                                    , toMonth _
                                                    , toYear _
                                                    , mGroupId _
                                                    , mDeptId _
                                                    , mCode _
                                                    , 0 _
                                                    , 0 _
                                                    , 0 _
                                                    , 0 _
                                                    , 2 _
                                                    , strSessionID _
                                                    , dt _
                                                    , strResultSearch)
            Case 2

                Call StockCardModule.CreateStockCardInOutForBackOffice(objDB, objCnn, ViewStockCardType.Dept _
                                                        , hasMoveMent _
                                                        , groupOfInvId _
                                                        , fromDay _
                                                        , fromMonth _
                                                        , fromYear _
                                                        , toDay _
                                                        , toMonth _
                                                        , toYear _
                                                        , mGroupId _
                                                        , mDeptId _
                                                        , mCode _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , 2 _
                                                        , strSessionID _
                                                        , dt _
                                                        , strResultSearch)
        End Select

        Dim dr As DataRow
        Dim dtStockData As New DataTable
        dtStockData.Clear()
        ' The columns are untyped and therefore strings, so numbers, dates, blanks and unit names
        ' can share a column. Remain holds a balance on some lines and a unit name on others.
        dtStockData.Columns.Add("Date")
        dtStockData.Columns.Add("DocumentNo")
        dtStockData.Columns.Add("Detail")
        dtStockData.Columns.Add("Receive")
        dtStockData.Columns.Add("Spend")
        dtStockData.Columns.Add("Remain")
        dtStockData.Columns.Add("LineType")

        Dim objRow() As DataRow
        Dim objRowInv() As DataRow
        Dim criteria As String
        Dim criteria2 As String

        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                dr = dtStockData.NewRow
                ' LineType decides the row's layout. 1 is the inventory-level line with receive
                ' and balance, 2 a document line, 3 a totals line, 4 a "-" separator, 5 a group or
                ' department heading, and 6 a material heading. A row with any other code is still
                ' added, and its DBNull fields become empty cells in the XML.
                Select Case dt.Rows(i).Item("LineType")
                    Case 6 'line sum of mateialcode
                        dr("Date") = ""
                        dr("DocumentNo") = dt.Rows(i).Item("MaterialCode")
                        dr("Detail") = dt.Rows(i).Item("MaterialName")
                        dr("Receive") = ""
                        dr("Spend") = ""
                        ' On a material heading line the code sits in DocumentNo, the name in
                        ' Detail and the unit name in Remain.
                        dr("Remain") = dt.Rows(i).Item("UnitName")
                        dr("LineType") = 6
                    Case 5 'line seperate material group or dept
                        dr("Date") = ""
                        dr("DocumentNo") = ""
                        ' If MaterialID is not -1, neither branch runs and Detail stays DBNull,
                        ' which appears as an empty cell.
                        If dt.Rows(i).Item("MaterialDeptID") = -1 And dt.Rows(i).Item("MaterialID") = -1 Then
                            'Group Name
                            dr("Detail") = "Group :" & dt.Rows(i).Item("MaterialGroupName")
                        ElseIf dt.Rows(i).Item("MaterialDeptID") <> -1 And dt.Rows(i).Item("MaterialID") = -1 Then
                            dr("Detail") = "Dept :" & dt.Rows(i).Item("MaterialDeptName")
                        End If
                        dr("Receive") = ""
                        dr("Spend") = ""
                        dr("Remain") = ""
                        dr("LineType") = 5
                    Case 4 'line seperate material group
                        dr("Date") = ""
                        dr("DocumentNo") = ""
                        dr("Detail") = "-"
                        dr("Receive") = ""
                        dr("Spend") = ""
                        dr("Remain") = ""
                        dr("LineType") = 4 'line seperate material group
                    Case 3 'line remain
                        dr("Date") = ""
                        dr("DocumentNo") = ""
                        If langId = 1 Then
                            ' For example, DocumentAmount 12 gives "Total 12 Document". Languages
                            ' other than 1 use the Thai wording.
                            dr("Detail") = "Total " & dt.Rows(i).Item("DocumentAmount") & " Document"
                        ElseIf langId = 2 Then
                            dr("Detail") = "รวม " & dt.Rows(i).Item("DocumentAmount") & " รายการ"
                        Else
                            dr("Detail") = "รวม " & dt.Rows(i).Item("DocumentAmount") & " รายการ"
                        End If
                        dr("Receive") = dt.Rows(i).Item("InAmount")
                        dr("Spend") = dt.Rows(i).Item("OutAmount")
                        dr("Remain") = ""
                        dr("LineType") = 3
                    Case 2 'line detil
                        ' The date is shown with two-digit day and month and a four-digit year,
                        ' separated by slashes.
                        dr("Date") = Format(dt.Rows(i).Item("DocumentDate"), "dd/MM/yyyy")
                        dr("DocumentNo") = dt.Rows(i).Item("DocumentNumber")
                        ' Builds a DataTable.Select filter such as "DocumentTypeID=7" against the
                        ' lookup loaded from ListDocument.
                        criteria = "DocumentTypeID=" & dt.Rows(i).Item("DocumentTypeID")
                        objRow = dtReportInOut.Select(criteria)
                        ' GetUpperBound(0) of an empty array is -1, so this test means at least
                        ' one match. The first match's name is used, and an unknown type gives an
                        ' empty Detail.
                        If objRow.GetUpperBound(0) >= 0 Then
                            dr("Detail") = objRow(0).Item("DocumentTypeName")
                        Else
                            dr("Detail") = ""
                        End If
                        dr("Receive") = dt.Rows(i).Item("InAmount")
                        dr("Spend") = dt.Rows(i).Item("OutAmount")
                        dr("Remain") = dt.Rows(i).Item("BalanceAmount")
                        dr("LineType") = 2
                    Case 1 'line group
                        dr("Date") = ""
                        dr("DocumentNo") = ""

                        ' The lookup uses the request's groupOfInvId rather than a value from the
                        ' row, so every line of this kind gets the same level name. For example, 3
                        ' gives "ProductLevelID=3".
                        criteria2 = "ProductLevelID=" & groupOfInvId
                        objRowInv = dtInvData.Select(criteria2)
                        If objRowInv.GetUpperBound(0) >= 0 Then
                            dr("Detail") = objRowInv(0).Item("ProductLevelName")
                        Else
                            dr("Detail") = ""
                        End If

                        dr("Receive") = dt.Rows(i).Item("InAmount")
                        ' The inventory-level line shows the received amount and the balance but
                        ' leaves Spend blank.
                        dr("Spend") = ""
                        dr("Remain") = dt.Rows(i).Item("BalanceAmount")
                        dr("LineType") = 1
                End Select

                dtStockData.Rows.Add(dr)
            Next
        End If

        ' The table is cached before the XML is written, because GenerateXMLForReportInOutStock
        ' ends the response and nothing after it runs.
        Session("dtStockDataReport") = dtStockData

        GenerateXMLForReportInOutStock(dtStockData)

    End Sub

    ''' <summary>
    ''' Response.Clear discards anything already buffered for this response. The method then writes
    ''' a jqGrid XML document: a rows root with page 1, empty total and records, and one row per
    ''' table row. Each row has seven cells in a fixed column order. XmlTextWriter escapes the text,
    ''' so cell values need no manual encoding here.
    ''' </summary>
    Private Sub GenerateXMLForReportInOutStock(ByVal dtStockData As DataTable)
        Response.Clear()
        Response.ContentType = "text/xml"

        ' The writer goes straight to the output stream, so nothing is assembled as a string
        ' first.
        Dim writer As XmlTextWriter = New XmlTextWriter(Response.OutputStream, System.Text.Encoding.UTF8)

        writer.WriteStartDocument()

        writer.WriteStartElement("rows")
        writer.WriteElementString("page", "1")
        writer.WriteElementString("total", "")
        writer.WriteElementString("records", "")

        If dtStockData.Rows.Count > 0 Then
            For i = 0 To dtStockData.Rows.Count - 1
                writer.WriteStartElement("row")
                ' Row ids here are zero-based, unlike the 1-based number cell in PrepareColumns.
                writer.WriteAttributeString("id", i.ToString)
                writer.WriteElementString("cell", dtStockData.Rows(i)("Date").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("DocumentNo").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("Detail").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("Receive").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("Spend").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("Remain").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("LineType").ToString())
                writer.WriteEndElement()
            Next
        End If
        writer.WriteEndElement()

        writer.WriteEndDocument()
        ' Flush pushes whatever the writer still buffers into the output stream. Without it, that
        ' tail of the XML would be lost when Response.End runs.
        writer.Flush()

        ' Response.End ends the request by raising a ThreadAbortException, so nothing after the
        ' call to this method runs. In ShowStockcardDetail the Catch raises that exception again,
        ' so the request still ends.
        Response.End()
    End Sub

    ''' <summary>
    ''' Uses the same XML envelope and Response.End behaviour as GenerateXMLForReportInOutStock,
    ''' with five cells per row: date, document number, movement, current amount and unit.
    ''' </summary>
    Private Sub GenerateXMLForShowStockDetail(ByVal dtStockData As DataTable)
        Response.Clear()
        Response.ContentType = "text/xml"

        Dim writer As XmlTextWriter = New XmlTextWriter(Response.OutputStream, System.Text.Encoding.UTF8)

        writer.WriteStartDocument()

        writer.WriteStartElement("rows")
        writer.WriteElementString("page", "1")
        writer.WriteElementString("total", "")
        writer.WriteElementString("records", "")

        If dtStockData.Rows.Count > 0 Then
            For i = 0 To dtStockData.Rows.Count - 1
                writer.WriteStartElement("row")
                writer.WriteAttributeString("id", i.ToString)
                writer.WriteElementString("cell", dtStockData.Rows(i)("DocumentDate").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("DocumentNumber").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("MovementAmount").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("CurrentAmount").ToString())
                writer.WriteElementString("cell", dtStockData.Rows(i)("UnitName").ToString())
                writer.WriteEndElement()
            Next
        End If
        writer.WriteEndElement()

        writer.WriteEndDocument()
        writer.Flush()

        ' Ends the request here, so Page_Load does nothing further after ShowStockcardDetail
        ' returns.
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the distinct document type id and name pairs for the language. LangID is an Integer,
    ''' so only digits are added to the SQL.
    ''' </summary>
    Private Function ListDocument(ByVal LangID As Integer) As DataTable
        Dim sql As String = ""
        Dim dt As DataTable
        sql = "select distinct documenttypeid,documenttypename from documenttype where Langid=" & LangID
        dt = objDB.List(sql, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the product levels flagged IsInv=1, which PrepareDataReportInOutStock uses to name
    ''' the inventory-level line.
    ''' </summary>
    Private Function ListInvData() As DataTable
        Dim sql As String = ""
        Dim dt As DataTable
        sql = "SELECT ProductLevelID,ProductLevelName FROM ProductLevel WHERE IsInv=1"
        dt = objDB.List(sql, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Builds the movement ledger for one material. A LineType 1 row sets the opening amount and
    ''' seeds the running balance. Every other row adds its MovementAmount to the balance and to the
    ''' movement total. Three summary rows for opening, movement and remaining amounts close the
    ''' ledger. The result is written as XML. If the module call returns False, the XML has no rows.
    ''' </summary>
    Private Sub ShowStockcardDetail(ByVal groupOFInvID As String, ByVal viewDocumenttypeGroupID As String, ByVal materialID As Integer, ByVal dayFrom As Integer, ByVal monthFrom As Integer, _
                               ByVal yearFrom As Integer, ByVal dayTo As Integer, ByVal monthTo As Integer, ByVal yearTo As Integer, ByVal langID As Integer)
        Try
            ' An impossible date here is caught by the Catch below, which raises it again, so the
            ' request fails.
            Dim dateFrom As New DateTime(yearFrom, monthFrom, dayFrom)
            Dim dateTo As New DateTime(yearTo, monthTo, dayTo)
            Dim dt As New DataTable
            Dim dtStockData As New DataTable
            Dim dr As DataRow
            ' All three accumulators start at zero, so without a LineType 1 row the opening amount
            ' is 0 and the balance starts from 0.
            Dim openAmount As Decimal = 0
            Dim movementTotal As Decimal = 0
            Dim remainAmount As Decimal = 0
            Dim objRow() As DataRow
            Dim criteria As String
            ' An unset DateTime holds DateTime.MinValue, so the first dated row always shows its
            ' date. Later consecutive rows with the same date show a blank, which groups the
            ' ledger by day.
            Dim prevDocumentDate As DateTime
            Dim strSessionID As String = ""
            strSessionID = Session.SessionID

            dtStockData.Clear()
            dtStockData.Columns.Add("DocumentDate")
            dtStockData.Columns.Add("DocumentNumber")
            dtStockData.Columns.Add("MovementAmount")
            dtStockData.Columns.Add("CurrentAmount")
            dtStockData.Columns.Add("UnitName")


            ' dt is filled by the module, and the ledger is built only when the call returns True.
            If StockCardModule.CreateStockCardEachMaterailForBackOffice(objDB, objCnn, groupOFInvID, dayFrom, monthFrom, yearFrom, dayTo, monthTo, _
                                                        yearTo, materialID, 2, strSessionID, dt, strResultText) Then

                Dim initAmountText As String
                Dim movementAmountText As String
                Dim remainAmountText As String
                ' langID 1 selects the English summary labels, and every other value the Thai
                ' ones.
                If langID = 1 Then
                    initAmountText = "Init Qty."
                    movementAmountText = "Movement Qty."
                    remainAmountText = "Remain Qty."
                Else
                    initAmountText = "จำนวนวัตถุดิบตั้งต้น"
                    movementAmountText = "จำนวนที่มีการเคลื่อนไหว"
                    remainAmountText = "จำนวนคงเหลือ"
                End If


                ' A non-empty value filters the ledger to the listed document type groups plus
                ' group 0. For example, "3,5" gives "DocumentTypeGroupID In(0,3,5)".
                If viewDocumenttypeGroupID <> "" Then
                    criteria = "DocumentTypeGroupID In(0," & viewDocumenttypeGroupID & ")"
                    objRow = dt.Select(criteria)
                    ' Summary rows are added only when the filter matched at least one row. The
                    ' unfiltered branch likewise needs at least one row.
                    If objRow.GetUpperBound(0) >= 0 Then
                        For k = 0 To objRow.Length - 1
                            dr = dtStockData.NewRow
                            If objRow(k).Item("LineType") = 1 Then
                                ' The opening amount also seeds the running balance, so later rows
                                ' build on it.
                                openAmount = CDec(objRow(k).Item("MovementAmount"))
                                remainAmount = CDec(objRow(k).Item("MovementAmount"))
                                dr("DocumentDate") = ""
                                dr("DocumentNumber") = objRow(k).Item("DocumentNumber")
                                dr("MovementAmount") = objRow(k).Item("MovementAmount")
                                dr("CurrentAmount") = objRow(k).Item("MovementAmount")
                                dr("UnitName") = objRow(k).Item("UnitName")
                            Else
                                If prevDocumentDate = objRow(k).Item("DocumentDate") Then
                                    dr("DocumentDate") = ""
                                Else
                                    ' "dd MMMM yyyy" writes the full month name in the current
                                    ' culture.
                                    dr("DocumentDate") = Format(objRow(k).Item("DocumentDate"), "dd MMMM yyyy")
                                    prevDocumentDate = objRow(k).Item("DocumentDate")
                                End If
                                dr("DocumentNumber") = objRow(k).Item("DocumentNumber") & "(" & objRow(k).Item("DocumentTypeName") & ")"
                                dr("MovementAmount") = objRow(k).Item("MovementAmount")
                                ' CurrentAmount is the balance after this row's movement. It is
                                ' formatted with thousands separators and two decimals, and the
                                ' running total is updated on the next line.
                                dr("CurrentAmount") = Format(remainAmount + objRow(k).Item("MovementAmount"), "#,##0.00")
                                dr("UnitName") = objRow(k).Item("UnitName")
                                remainAmount += objRow(k).Item("MovementAmount")
                                movementTotal += objRow(k).Item("MovementAmount")
                            End If
                            dtStockData.Rows.Add(dr)
                        Next

                        ' The summary rows reuse the ledger columns: the label goes in
                        ' DocumentDate, the formatted amount in DocumentNumber, and the module's
                        ' unit conversion of that amount for this material in MovementAmount.
                        dr = dtStockData.NewRow
                        dr("DocumentDate") = initAmountText
                        dr("DocumentNumber") = Format(openAmount, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, openAmount)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)

                        dr = dtStockData.NewRow
                        dr("DocumentDate") = movementAmountText
                        dr("DocumentNumber") = Format(movementTotal, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, movementTotal)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)

                        dr = dtStockData.NewRow
                        dr("DocumentDate") = remainAmountText
                        dr("DocumentNumber") = Format(remainAmount, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, remainAmount)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)
                    End If
                Else

                    If dt.Rows.Count > 0 Then
                        For i = 0 To dt.Rows.Count - 1
                            dr = dtStockData.NewRow
                            ' Applies the same opening and movement rules as the filtered branch,
                            ' but to every row the module returned.
                            If dt.Rows(i).Item("LineType") = 1 Then
                                openAmount = CDec(dt.Rows(i).Item("MovementAmount"))
                                remainAmount = CDec(dt.Rows(i).Item("MovementAmount"))
                                dr("DocumentDate") = ""
                                dr("DocumentNumber") = dt.Rows(i).Item("DocumentNumber")
                                dr("MovementAmount") = dt.Rows(i).Item("MovementAmount")
                                dr("CurrentAmount") = dt.Rows(i).Item("MovementAmount")
                                dr("UnitName") = dt.Rows(i).Item("UnitName")
                            Else
                                If prevDocumentDate = dt.Rows(i).Item("DocumentDate") Then
                                    dr("DocumentDate") = ""
                                Else
                                    dr("DocumentDate") = Format(dt.Rows(i).Item("DocumentDate"), "dd MMMM yyyy")
                                    prevDocumentDate = dt.Rows(i).Item("DocumentDate")
                                End If
                                dr("DocumentNumber") = dt.Rows(i).Item("DocumentNumber") & "(" & dt.Rows(i).Item("DocumentTypeName") & ")"
                                dr("MovementAmount") = dt.Rows(i).Item("MovementAmount")
                                ' Worked example: opening 10, then movements +5 and -3.
                                ' CurrentAmount shows 15.00 and then 12.00, the movement total
                                ' ends at 2, and the remaining amount at 12.
                                dr("CurrentAmount") = Format(remainAmount + dt.Rows(i).Item("MovementAmount"), "#,##0.00")
                                dr("UnitName") = dt.Rows(i).Item("UnitName")
                                remainAmount += dt.Rows(i).Item("MovementAmount")
                                movementTotal += dt.Rows(i).Item("MovementAmount")
                            End If

                            dtStockData.Rows.Add(dr)
                        Next

                        ' The opening summary shows the amount taken from the LineType 1 row, or 0
                        ' if there was none.
                        dr = dtStockData.NewRow
                        dr("DocumentDate") = initAmountText
                        dr("DocumentNumber") = Format(openAmount, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, openAmount)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)

                        dr = dtStockData.NewRow
                        dr("DocumentDate") = movementAmountText
                        dr("DocumentNumber") = Format(movementTotal, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, movementTotal)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)

                        dr = dtStockData.NewRow
                        dr("DocumentDate") = remainAmountText
                        dr("DocumentNumber") = Format(remainAmount, "#,##0.00")
                        dr("MovementAmount") = StockCardModule.MaterialAmountInProperUnit(objDB, objCnn, materialID, remainAmount)
                        dr("CurrentAmount") = ""
                        dr("UnitName") = ""
                        dtStockData.Rows.Add(dr)

                    End If
                End If

            End If

            ' This runs whether or not the module call succeeded. An unsuccessful call leaves
            ' dtStockData with its five columns and no rows.
            GenerateXMLForShowStockDetail(dtStockData)


        Catch ex As Exception
            ' Throw without an argument rethrows and keeps the original stack trace, so the
            ' failure surfaces unchanged.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Closes the connection that Page_Load opened and kept in the objCnn field.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

End Class
