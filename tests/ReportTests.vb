''' <summary>
''' Tests the report on the data of Seed: the company postback, the status and warehouse filters,
''' the date range and the document numbers, each read through Rows after posting Show.
''' </summary>
Public Class ReportTests
    Private Const Show As String = "btnShowReport=Show report"

    <Fact>
    Public Sub ChangingTheCompanyListsOnlyItsWarehouses()
        Seed()
        ' __EVENTTARGET makes the post act as a change of the company list, and C2 has only shop
        ' 4.
        Dim page = Post(Open(), "ddlCompany=C2&__EVENTTARGET=ddlCompany")
        Assert.Equal({"-- All --", "South Store"}, Options(page, "ddlWhareHouse"))
    End Sub

    <Fact>
    Public Sub ShowReportListsTheDocumentsOfEachStatus()
        Seed()
        Dim page = Open()
        Dim todayText = Today.ToString("yyyy-MM-dd")
        Dim firstDay As New Date(Today.Year, Today.Month, 1)
        Dim exported = "<img src=""../Images/checkbl.gif"" />|" & Number(Today, "008") & "|" & todayText & "|North Store|DeliveryOrder_old|" & todayText
        Dim notExported = {"-|" & Number(Today, "007") & "|" & todayText & "|East Store|-|-",
                           "-|" & Number(firstDay, "042") & "|" & firstDay.ToString("yyyy-MM-dd") & "|North Store|-|-"}
        Assert.Equal(notExported.Append(exported).Order(StringComparer.Ordinal), Rows(Post(page, "ddlDocumentStatus=-1", Show)))
        ' Number 007 sorts before 042 in the same month, so notExported already has the ordinal
        ' order Rows returns.
        Assert.Equal(notExported, Rows(Post(page, "ddlDocumentStatus=1", Show)))
        Assert.Equal({exported}, Rows(Post(page, "ddlDocumentStatus=2", Show)))
    End Sub

    <Fact>
    Public Sub ShowReportOfOneWarehouseListsOnlyItsDocuments()
        Seed()
        Assert.Equal({"-|" & Number(Today, "007") & "|" & Today.ToString("yyyy-MM-dd") & "|East Store|-|-"}, Rows(Post(Open(), "ddlWhareHouse=3", Show)))
    End Sub

    ' A range of March, whose document numbers pad the month to "03".
    <Fact>
    Public Sub ShowReportKeepsBothBoundsOfTheRangeAndPadsTheMonth()
        Seed()
        Dim fromDate As New Date(Today.Year - 1, 3, 10)
        Dim toDate As New Date(Today.Year - 1, 3, 20)
        ' The documents one day outside each bound must be absent, and those on the bounds
        ' present.
        AddDocument(11, 2, fromDate.AddDays(-1), 1)
        AddDocument(12, 2, fromDate, 2)
        AddDocument(13, 3, toDate, 3)
        AddDocument(14, 3, toDate.AddDays(1), 4)
        ' Substring(2) keeps the last two digits of the four-digit sum, so document 12 reads
        ' "DO03", those digits, then "/000002".
        Dim year = (Today.Year - 1 + 543).ToString().Substring(2)
        Assert.Equal({"-|DO03" & year & "/000002|" & fromDate.ToString("yyyy-MM-dd") & "|North Store|-|-",
                      "-|DO03" & year & "/000003|" & toDate.ToString("yyyy-MM-dd") & "|East Store|-|-"}, Rows(Post(Open(), Range(fromDate, toDate), Show)))
    End Sub
End Class
