''' <summary>
''' Requests the page over HTTP as the back office's grids do, on data that each test writes anew
''' to the site's database. The site must be running (start.sh); STOCKCARD_PORT names its port.
''' </summary>
Public Class StockCardXMLTests

    Private Shared ReadOnly PageUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("STOCKCARD_PORT"), "8080") & "/StockCardXML.aspx?"
    Private Const February As String = "fromDay=1&fromMonth=2&fromYear=2026&toDay=28&toMonth=2&toYear=2026&shopId=1&mGroupId=-1&mDeptId=-1&mCode="

    ''' <summary>
    ''' Inventory 1 holds two materials of one group: M01 of department เนื้อ, whose box holds 12
    ''' pieces, and D01 of department เครื่องดื่ม. Before February M01 gets 30 and D01 12. In
    ''' February M01 gets 6 on the 10th and loses 9 at 23:00 on the 28th; it loses 51 on 1 March.
    ''' </summary>
    Public Sub New()
        Using cnn As New MySqlConnection("Server=127.0.0.1;Database=stockcard;Uid=stockcard;Pwd=stockcard;CharSet=utf8mb4;SslMode=None")
            cnn.Open()
            Dim cmd As New MySqlCommand("DELETE FROM ProductLevel; DELETE FROM MaterialGroup; DELETE FROM MaterialDept; DELETE FROM Materials;" & _
                " DELETE FROM MaterialUnit; DELETE FROM DocumentTypeGroup; DELETE FROM documenttype; DELETE FROM Document; DELETE FROM DocumentDetail;" & _
                " INSERT INTO ProductLevel VALUES (1,'คลังหลัก',1);" & _
                " INSERT INTO MaterialGroup VALUES (1,'อาหาร',0);" & _
                " INSERT INTO MaterialDept VALUES (10,1,'เนื้อ',0),(20,1,'เครื่องดื่ม',0);" & _
                " INSERT INTO Materials VALUES (100,10,'M01','หมู','ชิ้น',0),(200,20,'D01','น้ำ','ขวด',0);" & _
                " INSERT INTO MaterialUnit VALUES (100,'กล่อง',12);" & _
                " INSERT INTO DocumentTypeGroup VALUES (1,'Receive','รับ'),(2,'Sale','ขาย');" & _
                " INSERT INTO documenttype VALUES (1,2,'รับสินค้า',1,1),(2,2,'ขายสินค้า',2,-1);" & _
                " INSERT INTO Document VALUES (1,1,1,'R1','2026-01-05'),(2,1,1,'R2','2026-02-10'),(3,1,2,'S1','2026-02-28 23:00'),(4,1,2,'S2','2026-03-01'),(5,1,1,'R3','2026-01-10');" & _
                " INSERT INTO DocumentDetail VALUES (1,100,30),(2,100,6),(3,100,9),(4,100,51),(5,200,12);", cnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function RequestPage(ByVal query As String) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            Return client.DownloadString(PageUrl & query)
        End Using
    End Function

    ''' <summary>
    ''' Each row element as its cells joined by "|".
    ''' </summary>
    Private Shared Function Rows(ByVal xml As XDocument) As String()
        Return xml...<row>.Select(Function(row) String.Join("|", row.<cell>.Select(Function(cell) cell.Value))).ToArray
    End Function

    ''' <summary>
    ''' The rows of the XML string that the grid script hands to jqGrid.
    ''' </summary>
    Private Shared Function GridRows(ByVal html As String) As String()
        Return Rows(XDocument.Parse(Regex.Unescape(Regex.Match(html, "var strData=""(.*?)"";").Groups(1).Value)))
    End Function

    <Fact>
    Public Sub OnloadDrawsTheEmptyGridAndAnUnknownActionNothing()
        Dim html As String = RequestPage("action=ViewStockCardOnload")
        Assert.StartsWith("<table id=""gridStockCard""></table>", html)
        Assert.Contains("colNames: ['#', 'รหัสสินค้า', 'รายการสินค้า','หน่วยนับ']", html)
        Assert.Contains(".navGrid('#pageStockDetail'", html)
        Assert.Empty(GridRows(html))
        Assert.Equal("", RequestPage("action=Unknown"))
    End Sub

    <Fact>
    Public Sub StockCardSumsEachColumnUnderItsHeadings()
        Dim html As String = RequestPage("action=ViewStockCard&selectGroup=2&hasMoveMent=2&" & February)
        Assert.Contains("colNames: ['#', 'รหัสสินค้า', 'รายการสินค้า','ยอดยกมา','รับ','ขาย','คงเหลือ','หน่วยนับ','MaterialsID']", html)
        ' S1 at 23:00 on the last day counts, S2 on the day after does not.
        Assert.Equal({"1||Dept :เนื้อ||||||-1", "2|M01|หมู|30.00|6.00|-9.00|27.00|ชิ้น|100", _
                      "3||Dept :เครื่องดื่ม||||||-1", "4|D01|น้ำ|12.00|0|0|12.00|ขวด|200"}, GridRows(html))

        html = RequestPage("action=ViewStockCard&selectGroup=1&hasMoveMent=1&" & February)
        Assert.Equal({"1||Group :อาหาร||||||-1", "2|M01|หมู|30.00|6.00|-9.00|27.00|ชิ้น|100"}, GridRows(html))
    End Sub

    <Fact>
    Public Sub InOutReportListsEachMaterialsDocumentsWithTheRunningBalance()
        Dim xml As XDocument = XDocument.Load(PageUrl & "action=ViewReportInOutStockCard&viewReportBy=1&hasMoveMent=1&" & February)
        Assert.Equal({"||Group :อาหาร||||5", "|M01|หมู|||ชิ้น|6", "||คลังหลัก|30.00||30.00|1", _
                      "10/02/2026|R2|รับสินค้า|6.00|0|36.00|2", "28/02/2026|S1|ขายสินค้า|0|9.00|27.00|2", _
                      "||รวม 2 รายการ|6.00|9.00||3", "||-||||4", _
                      "|D01|น้ำ|||ขวด|6", "||คลังหลัก|12.00||12.00|1", "||รวม 0 รายการ|0|0||3", "||-||||4"}, Rows(xml))

        ' hasMoveMent 2 keeps only M01, which moved in February.
        xml = XDocument.Load(PageUrl & "action=ViewReportInOutStockCard&viewReportBy=2&hasMoveMent=2&" & February)
        Assert.Equal("||Dept :เนื้อ||||5", Rows(xml)(0))
        Assert.Equal("5 6 1 2 2 3 4", String.Join(" ", xml...<row>.Select(Function(row) row.<cell>.Last.Value)))
    End Sub

    <Fact>
    Public Sub StockDetailRunsTheBalanceAndSumsItUp()
        Dim xml As XDocument = XDocument.Load(PageUrl & "action=ViewStockDetail&groupOfInvId=1&materialId=100&" & February)
        Assert.Equal({"|ยอดยกมา|30.00|30.00|ชิ้น", "10 February 2026|R2(รับสินค้า)|6.00|36.00|ชิ้น", "28 February 2026|S1(ขายสินค้า)|-9.00|27.00|ชิ้น", _
                      "จำนวนวัตถุดิบตั้งต้น|30.00|2 กล่อง 6 ชิ้น||", "จำนวนที่มีการเคลื่อนไหว|-3.00|-3 ชิ้น||", "จำนวนคงเหลือ|27.00|2 กล่อง 3 ชิ้น||"}, Rows(xml))
    End Sub

    <Fact>
    Public Sub AmountsInProperUnitKeepTheSignAndDropAnEmptyRemainder()
        Dim xml As XDocument = XDocument.Load(PageUrl & "action=ViewStockDetail&groupOfInvId=1&materialId=100&fromDay=1&fromMonth=3&fromYear=2026&toDay=31&toMonth=3&toYear=2026")
        Assert.Equal({"2 กล่อง 3 ชิ้น", "-4 กล่อง 3 ชิ้น", "-2 กล่อง"}, Rows(xml).Skip(2).Select(Function(row) row.Split("|"c)(2)))
    End Sub

    <Fact>
    Public Sub AnUnknownMaterialGivesNoRows()
        Dim xml As XDocument = XDocument.Load(PageUrl & "action=ViewStockDetail&groupOfInvId=1&materialId=999&" & February)
        Assert.Empty(Rows(xml))
    End Sub

End Class
