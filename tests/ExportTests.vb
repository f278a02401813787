''' <summary>
''' Tests the export against the data of Seed. Each test reseeds the tables, opens the page, and
''' posts the form back with the Export button. It then reads the workbook rows through Cells and
''' the export records from mapping_exportrequestdocument. Rows are sorted ordinally, so only the
''' set of rows is asserted.
''' </summary>
Public Class ExportTests
    Private Const Export As String = "btnExportData=Export"

    Private Const Header As String = "Storerkey|SO#|Customer_code|Sku/Code|Article|UOM|QTY ORDER|OrderDate|Costumer Name"

    ' The rows of a workbook, each its cells joined with "|".
    Private Function Cells(ByVal workbook As String) As String()
        ' Without Singleline, "." stops at line ends, so each row must sit on one line; only
        ' String cells are read, and an empty one, like SO#, gives an empty field.
        Return Regex.Matches(workbook, "<Row>(.*?)</Row>").Select(Function(row) String.Join("|", Regex.Matches(row.Groups(1).Value, "<Data ss:Type=""String"">(.*?)</Data>").Select(Function(c) c.Groups(1).Value))).ToArray()
    End Function

    <Fact>
    Public Sub ExportReturnsTheLinesOfTheDocumentsAndRecordsThemAsExported()
        Seed()
        Dim response = Send(Open(), Export)
        Dim fileName = response.Content.Headers.ContentDisposition.FileName
        Assert.Matches("^DeliveryOrder_\d{14}\.xls$", fileName)
        Dim workbook = response.Content.ReadAsStringAsync().Result
        Assert.StartsWith("<?xml", workbook)
        Assert.EndsWith("</Workbook>", workbook)
        Dim firstDay As New Date(Today.Year, Today.Month, 1)
        Dim firstDayText = firstDay.ToString("yyyy-MM-dd")
        Dim todayText = Today.ToString("yyyy-MM-dd")
        Assert.Equal(Header, Cells(workbook)(0))
        ' Documents 1 and 2 give one line per docdetail row; documents 3 to 6 are absent, being
        ' already exported, of company C2, of the month before, or of type 18.
        Assert.Equal({"BRITETIX-C1||WH2-C1|M10|Rice|PCS|5.00|" & firstDayText & "|North Store",
                      "BRITETIX-C1||WH2-C1|M11|Sugar|BOX|2.00|" & firstDayText & "|North Store",
                      "BRITETIX-C1||WH3-C1|M10|Rice|PCS|1.00|" & todayText & "|East Store"}, Cells(workbook).Skip(1).Order(StringComparer.Ordinal))
        Dim name = fileName.Replace(".xls", "")
        ' Each exported document is recorded with its shop and today's date, under the file name
        ' without ".xls".
        Dim mapping = Sql("SELECT documentid, shopid, DATE_FORMAT(insertdate, '%Y-%m-%d') AS day FROM mapping_exportrequestdocument WHERE filename=@0 ORDER BY documentid", name)
        Assert.Equal({"1|2|" & todayText, "2|3|" & todayText}, mapping.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        Dim page = Open()
        Assert.Empty(Rows(page))
        ' Document 3 keeps its older file name, and the other two show the new one.
        Assert.Equal({"<img src=""../Images/checkbl.gif"" />|" & Number(Today, "007") & "|" & todayText & "|East Store|" & name & "|" & todayText,
                      "<img src=""../Images/checkbl.gif"" />|" & Number(Today, "008") & "|" & todayText & "|North Store|DeliveryOrder_old|" & todayText,
                      "<img src=""../Images/checkbl.gif"" />|" & Number(firstDay, "042") & "|" & firstDayText & "|North Store|" & name & "|" & todayText},
                     Rows(Post(page, "ddlDocumentStatus=2&btnShowReport=Show report")))
    End Sub

    ' Names with markup characters stay text, in the workbook and in the report.
    <Fact>
    Public Sub ExportAndReportEscapeNames()
        Seed()
        Sql("UPDATE materials SET materialname='Rice & <Beans>' WHERE materialid=10")
        Sql("UPDATE productlevel SET productlevelname='East & <Co>' WHERE productlevelid=3")
        Dim page = Open()
        Assert.Contains("<td>East &amp; &lt;Co&gt;</td>", page)
        ' XDocument.Parse throws unless the workbook is well-formed XML, so an unescaped "&" or
        ' "<" fails here; LocalName ignores the elements' namespace.
        Dim workbook = XDocument.Parse(Send(page, "ddlWhareHouse=3", Export).Content.ReadAsStringAsync().Result)
        Dim values = workbook.Descendants().Where(Function(e) e.Name.LocalName = "Data").Select(Function(d) d.Value)
        Assert.Contains("Rice & <Beans>", values)
        Assert.Contains("East & <Co>", values)
    End Sub

    <Fact>
    Public Sub ReExportReplacesTheExportRecord()
        Seed()
        Dim fileName = Send(Open(), "ddlDocumentStatus=-1&ddlWhareHouse=2", Export).Content.Headers.ContentDisposition.FileName
        Dim mapping = Sql("SELECT filename FROM mapping_exportrequestdocument WHERE documentid=3 AND shopid=2")
        ' Assert.Single fails if document 3's DeliveryOrder_old row remains beside the new one.
        Assert.Equal(fileName.Replace(".xls", ""), CStr(Assert.Single(mapping.Rows.Cast(Of DataRow)).Item("filename")))
    End Sub

    <Fact>
    Public Sub ExportOfNothingHasTheHeaderAloneAndRecordsNothing()
        Seed()
        Dim workbook = Send(Open(), Range(New Date(Today.Year - 1, 1, 1), New Date(Today.Year - 1, 1, 2)), Export).Content.ReadAsStringAsync().Result
        Assert.Equal({Header}, Cells(workbook))
        ' The one row is document 3's seeded record; COUNT(*) comes back as a 64-bit integer,
        ' hence 1L.
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM mapping_exportrequestdocument").Rows(0)(0))
    End Sub
End Class
