Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the page over HTTP as a browser would, and seeds and reads its database.
Public Module Page
    Public Const Address As String = "http://127.0.0.1:8080/Inventory/DeliveryOrderExportToExcel.aspx"
    Private ReadOnly Client As New HttpClient()
    Private ReadOnly Config As XDocument = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "web.config"))

    ' Runs a statement with the values as the parameters @0, @1, ...
    Public Function Sql(ByVal command As String, ByVal ParamArray values() As Object) As DataTable
        Using cnn As New MySqlConnection(Config...<add>.First().@connectionString)
            Dim cmd As New MySqlCommand(command, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@" & i, values(i))
            Next
            Dim dt As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    ' Two companies: C1 with the shops 2 and 3, C2 with the shop 4. Shop 2 also has a document
    ' that is already exported, one of the month before and one of another type.
    Public Sub Seed()
        For Each table In {"document", "docdetail", "shopextdata", "productlevel", "materials", "inventoryview", "documenttype", "mapping_exportrequestdocument"}
            Sql("DELETE FROM " & table)
        Next
        For Each shop In {New With {.Id = 2, .Company = "C1", .Name = "North Store"}, New With {.Id = 3, .Company = "C1", .Name = "East Store"}, New With {.Id = 4, .Company = "C2", .Name = "South Store"}}
            Sql("INSERT INTO shopextdata VALUES(@0,@1,@2)", shop.Id, shop.Company, "WH" & shop.Id)
            Sql("INSERT INTO productlevel VALUES(@0,@1,@2)", shop.Id, "P" & shop.Id, shop.Name)
            Sql("INSERT INTO inventoryview VALUES(1,@0,@1)", shop.Id, shop.Name)
            Sql("INSERT INTO documenttype VALUES(17,@0,1,'Delivery order','DO')", shop.Id)
        Next
        Sql("INSERT INTO materials VALUES(10,'M10','Rice'),(11,'M11','Sugar')")
        Dim firstDay As Date = New Date(Today.Year, Today.Month, 1)
        AddDocument(1, 2, firstDay, 42)
        Sql("INSERT INTO docdetail VALUES(1,2,10,'PCS',5),(1,2,11,'BOX',2)")
        AddDocument(2, 3, Today, 7)
        Sql("INSERT INTO docdetail VALUES(2,3,10,'PCS',1)")
        AddDocument(3, 2, Today, 8)
        Sql("INSERT INTO mapping_exportrequestdocument VALUES(3,2,'DeliveryOrder_old',@0)", Today)
        AddDocument(4, 4, Today, 9)
        AddDocument(5, 2, firstDay.AddDays(-1), 41)
        AddDocument(6, 2, Today, 43, 18)
    End Sub

    Public Sub AddDocument(ByVal id As Integer, ByVal shopId As Integer, ByVal day As Date, ByVal number As Integer, Optional ByVal typeId As Integer = 17)
        Sql("INSERT INTO document VALUES(@0,@1,@2,@3,@4,@5,@6)", id, shopId, typeId, day.Year, day.Month, number, day)
    End Sub

    ' The number that the report prints for a stored number of a document of that month.
    Public Function Number(ByVal day As Date, ByVal stored As String) As String
        Return "DO" & day.ToString("MM") & (day.Year + 543).ToString().Substring(2) & "/000" & stored
    End Function

    ' The fields that pick the date range from one day to another.
    Public Function Range(ByVal fromDate As Date, ByVal toDate As Date) As String
        Return String.Format("RdoDocs_DdlDay={0:%d}&RdoDocs_DdlMonth={0:%M}&RdoDocs_DdlYear={0:yyyy}&RdoDoce_DdlDay={1:%d}&RdoDoce_DdlMonth={1:%M}&RdoDoce_DdlYear={1:yyyy}", fromDate, toDate)
    End Function

    Public Function Open() As String
        Return Client.GetStringAsync(Address).Result
    End Function

    ' Posts the form of a page back with its selections, changed by the given "name=value&..." fields.
    Public Function Send(ByVal page As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each hidden As Match In Regex.Matches(page, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = hidden.Groups(2).Value
        Next
        For Each list As Match In Regex.Matches(page, "<select name=""(\w+)""")
            form(list.Groups(1).Value) = Selected(page, list.Groups(1).Value)
        Next
        For Each field In String.Join("&", fields).Split("&"c)
            form(field.Split("="c)(0)) = field.Split("="c)(1)
        Next
        Return Client.PostAsync(Address, New FormUrlEncodedContent(form)).Result
    End Function

    Public Function Post(ByVal page As String, ByVal ParamArray fields() As String) As String
        Return Send(page, fields).Content.ReadAsStringAsync().Result
    End Function

    ' The value of the selected option of a list, or of its first option.
    Public Function Selected(ByVal page As String, ByVal list As String) As String
        Dim options = Regex.Match(page, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        Dim chosen = Regex.Match(options, "selected=""selected"" value=""([^""]*)""")
        Return If(chosen.Success, chosen, Regex.Match(options, "value=""([^""]*)""")).Groups(1).Value
    End Function

    ' The texts of the options of a list.
    Public Function Options(ByVal page As String, ByVal list As String) As String()
        Dim all = Regex.Match(page, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(all, ">([^<]*)</option>").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ' The report's rows in sorted order, each the cells after "#" joined with "|".
    Public Function Rows(ByVal page As String) As String()
        Dim body = Regex.Match(page, "<tbody>(.*?)</tbody>").Groups(1).Value
        Return Regex.Matches(body, "<tr>(.*?)</tr>").Select(Function(row) String.Join("|", Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>").Skip(1).Select(Function(c) c.Groups(1).Value))).Order(StringComparer.Ordinal).ToArray()
    End Function
End Module
