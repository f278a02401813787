' Lists documents of type 17 for a chosen company and date range, and exports their detail lines
' as an Excel XML spreadsheet download. On first load it fills the company, warehouse, status and
' date dropdowns, then queries through getDocument and renders an HTML table with ShowReport. The
' export button gets detail rows from getData and header rows from getDocument, builds the
' workbook with getWorksheets and getWorkbookTemplate, and records each exported document in
' mapping_exportrequestdocument through setExportData before writing the file to the response. The
' status filter depends on that mapping table: status 1 keeps only unrecorded documents and status
' 2 only recorded ones. All queries share the connection that Page_Load opens.
Imports MySql.Data.MySqlClient
Imports CLRUtility
Imports pRoMiSeLanguage
Imports ClsWebInventory
Imports System.Web.UI.WebControls
Imports System.Text

Partial Class Inventory_DeliveryOrderExportToExcel
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Replaced on every request in Page_Load, so each query method and event handler relies on
    ''' Page_Load having run first.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim toInvID As Integer = 0
    ''' <summary>
    ''' Set to en-US in Page_Load so that year strings and dates always format with Gregorian
    ''' digits, whatever the server culture is.
    ''' </summary>
    Dim InvC As System.Globalization.CultureInfo

    Dim inventoryId As Integer = 1
    ''' <summary>
    ''' Language id passed to the language list, the date dropdown helpers and GetDocumentNumber.
    ''' </summary>
    Dim pageLangId As Integer = 1

    ''' <summary>
    ''' Status captions filled by SetLanguage and read by getStatus. If SetLanguage fails they stay
    ''' empty, and the two status items then show blank text.
    ''' </summary>
    Dim txtStatus1 As String = ""
    Dim txtStatus2 As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' An exception stops the filling part-way and is shown in place of the report.
        Try
            ' Opened on postbacks too, because the click handlers that run after Load query
            ' through this connection.
            objCnn = objDB.EstablishConnection()
            InvC = New System.Globalization.CultureInfo("en-US")
            ' Must run before getStatus, which reads the status captions this sets.
            SetLanguage()
            If Not (Page.IsPostBack) Then
                getCompany()
                ' After DataBind, SelectedValue returns the first company, so the initial
                ' warehouse list belongs to that company.
                getWhareHouse(ddlCompany.SelectedValue)
                getStatus()

                ' Starts on status 1, so the first report shows only documents that have no export
                ' record yet.
                ddlDocumentStatus.SelectedValue = 1

                ' Each list is filled before its value is set, because setting a value the list
                ' lacks throws, and the Catch below then shows the message. The default range runs
                ' from day 1 of the current month to today; on the 15th, for example, it covers
                ' days 1 to 15.
                ShowYear()
                RdoDocs_DdlYear.SelectedValue = Now.Year
                ShowDueYear()
                RdoDoce_DdlYear.SelectedValue = Now.Year
                ShowMonth()
                RdoDocs_DdlMonth.SelectedValue = Now.Month
                ShowDueMonth()
                RdoDoce_DdlMonth.SelectedValue = Now.Month
                ShowDay()
                RdoDocs_DdlDay.SelectedValue = 1
                ShowDueDay()
                RdoDoce_DdlDay.SelectedValue = Now.Day

                Dim dtData As New DataTable

                ' getDocument reads the dropdown selections that were just set, so it must run
                ' after them.
                dtData = getDocument(ddlCompany.SelectedValue)

                ShowReport(dtData)

            End If
        Catch ex As Exception
            ' Controls already filled before the exception keep their contents.
            Me.resultText.InnerHtml = Server.HtmlEncode(ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Marks each document row as exported under fileName, with a single timestamp shared by all
    ''' rows. Every statement goes into one batch for a single sqlExecute call. An empty table sends
    ''' nothing.
    ''' </summary>
    Sub setExportData(ByVal dtData As DataTable, ByVal fileName As String)
        Dim strSQLDelete As String = ""
        Dim strSQLExComd As New Text.StringBuilder
        Dim dtmNow As DateTime = Now()

        If dtData.Rows.Count > 0 Then
            For i As Integer = 0 To dtData.Rows.Count - 1

                ' Deleting first keeps one mapping row per documentid and shopid pair, so a
                ' re-export replaces the earlier file name and date instead of adding a second
                ' row.
                strSQLExComd.Append("DELETE FROM mapping_exportrequestdocument WHERE documentid =" & dtData.Rows(i).Item("documentid") & " AND shopid=" & dtData.Rows(i).Item("shopid") & ";" & vbLf)

                strSQLExComd.Append("INSERT INTO mapping_exportrequestdocument(documentid,shopid,filename,insertdate)VALUES(" & dtData.Rows(i).Item("documentid") & "," & dtData.Rows(i).Item("shopid") & ",'" & fileName & "'," & Utilitys.FormatDate(dtmNow) & ");" & vbLf)
            Next

            If (strSQLExComd.ToString <> "") Then
                objDB.sqlExecute(strSQLExComd.ToString, objCnn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a display number as the type's header, the month, the year, "/" and a six-digit
    ''' sequence. Adding 1000000 and keeping the rightmost six characters pads with zeros: 42
    ''' becomes 1000042 and then "000042". Only the last six digits survive.
    ''' </summary>
    Public Function GetDocumentNumber(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal LangID As Integer, ByVal YearType As Integer) As String
        ' Used when no stored number is found, which gives "000001".
        Dim DocumentNumber As Integer = 1000000 + 1
        Dim dt As New DataTable
        ' Row 0 of this table supplies the header. With no matching DocumentType row, indexing row
        ' 0 throws.
        dt = GetDocumentType(objDB, objCnn, ShopID, DocumentTypeID, LangID)
        Dim result As String
        Dim dtResult As New DataTable
        ' A DocumentID of 0 predicts the next number for the current month of the current year.
        If DocumentID = 0 Then
            dtResult = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND ShopID=" & ShopID.ToString & " AND DocumentYear=" & System.DateTime.Now.ToString("yyyy", InvC) & " AND DocumentMonth=" & System.DateTime.Now.Month.ToString(), objCnn)
            ' MAX returns NULL when the month has no documents, so IsNumeric fails and the default
            ' of 1 stays.
            If IsNumeric(dtResult.Rows(0).Item("MaxNumber")) Then
                DocumentNumber = dtResult.Rows(0).Item("MaxNumber") + 1 + 1000000
            End If

            Dim YearPrint As Integer = CInt(System.DateTime.Now.ToString("yyyy", InvC))
            ' YearType 1 adds 543 to the year: 2024 becomes 2567. ShowReport always passes 1.
            If YearType = 1 Then
                YearPrint = YearPrint + 543
            End If

            If dtResult.Rows.Count > 0 Then
                ' This branch uses the full four-digit year. With YearType 1, month 3 of 2024 and
                ' a stored maximum of 41, the result is the header followed by "032567/000042".
                result = dt.Rows(0).Item("DocumentTypeHeader") + System.DateTime.Now.ToString("MM") + YearPrint.ToString + "/" + Right(DocumentNumber.ToString, 6)
            Else
                result = ""
            End If
        Else
            ' For an existing document, its stored number, year and month are used instead of the
            ' current date.
            dtResult = objDB.List("SELECT DocumentNumber AS MaxNumber,DocumentYear,DocumentMonth,DocumentDate  FROM Document WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)
            If dtResult.Rows.Count > 0 Then
                If IsNumeric(dtResult.Rows(0).Item("MaxNumber")) Then
                    DocumentNumber = dtResult.Rows(0).Item("MaxNumber") + 1000000
                End If

                Dim YearPrint As Integer = CInt(dtResult.Rows(0).Item("DocumentYear"))
                Dim MonthPrint As String
                ' Pads single-digit months, so 3 becomes "03".
                If dtResult.Rows(0).Item("DocumentMonth") < 10 Then
                    MonthPrint = "0" & dtResult.Rows(0).Item("DocumentMonth").ToString
                Else
                    MonthPrint = dtResult.Rows(0).Item("DocumentMonth").ToString
                End If

                If YearType = 1 Then
                    YearPrint = YearPrint + 543
                End If

                ' Types 7, 24 and 30 replace the sequence with the day of DocumentDate, so a date
                ' on the 9th gives "000009". Both branches keep two year digits: 2024 with
                ' YearType 1 gives "67", so month 3 with number 42 gives the header followed by
                ' "0367/000042".
                Select Case DocumentTypeID
                    Case 7, 24, 30
                        Dim dtmDate As DateTime = dtResult.Rows(0).Item("DocumentDate")

                        DocumentNumber = dtmDate.Day + 1000000
                        result = dt.Rows(0).Item("DocumentTypeHeader") + MonthPrint + Right(YearPrint.ToString, 2) + "/" + Right(DocumentNumber.ToString, 6)
                    Case Else
                        result = dt.Rows(0).Item("DocumentTypeHeader") + MonthPrint + Right(YearPrint.ToString, 2) + "/" + Right(DocumentNumber.ToString, 6)
                End Select
            Else
                ' An id with no Document row yields an empty string.
                result = ""
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Adds a filter only for each argument above zero. A zero or negative argument drops that
    ''' condition, so more types can match.
    ''' </summary>
    Private Shared Function GetDocumentType(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer) As DataTable
        Dim DocTypeFilter As String
        DocTypeFilter = ""
        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then DocTypeFilter = DocTypeFilter + " AND DocumentTypeID=" & DocumentTypeID.ToString
        If LangID > 0 And IsNumeric(LangID) Then DocTypeFilter = DocTypeFilter + " AND LangID=" & LangID.ToString
        If ShopID > 0 And IsNumeric(ShopID) Then DocTypeFilter = DocTypeFilter + " AND ShopID=" & ShopID.ToString
        Dim result As DataTable
        ' "0=0" lets every optional filter begin with AND. Ordering by name decides which row
        ' GetDocumentNumber takes as row 0 when several match.
        Dim strSql As String = "SELECT * FROM DocumentType WHERE 0=0 " & DocTypeFilter & " ORDER BY DocumentTypeName"
        result = objDB.List(strSql, objCnn)

        Return result
    End Function

    ''' <summary>
    ''' Writes the report table into resultText. For each row it calls GetDocumentNumber, which runs
    ''' one or two queries per row. An empty table still renders the header and an empty body.
    ''' </summary>
    Sub ShowReport(ByVal dtData As DataTable)
        Dim Str As New StringBuilder
        Str.Append("<table class=""adminlist"">")

        Str.Append("<thead>")
        Str.Append("<tr style=""height:30px;"">")
        Str.Append("<th style=""width:3%;"">#</th>")
        Str.Append("<th style=""width:2%;"">Status</th>")
        Str.Append("<th nowrap=""nowrap"" style=""width:15%;"">Document Number</th>")
        Str.Append("<th nowrap=""nowrap"" style=""width:15%;"">Document Date</th>")
        Str.Append("<th nowrap=""nowrap"" style=""width:15%;"">Inventory</th>")
        Str.Append("<th nowrap=""nowrap"" style=""width:15%;"">File Name</th>")
        Str.Append("<th nowrap=""nowrap"" style=""width:15%;"">Export Date</th>")
        Str.Append("</tr>")
        Str.Append("</thead>")

        Str.Append("<tbody>")
        If dtData.Rows.Count > 0 Then

            For i As Integer = 0 To dtData.Rows.Count - 1
                Dim dtmOrderDate As Date
                Dim dtmInsertDate As Date

                Str.Append("<tr>")
                Str.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")

                ' A null filename means the LEFT JOIN found no mapping row, so the document has
                ' not been exported.
                If Not IsDBNull(dtData.Rows(i).Item("filename")) Then
                    Str.Append("<td style=""text-align:center;""><img src=""../Images/checkbl.gif"" /></td>")
                Else
                    Str.Append("<td style=""text-align:center;"">-</td>")
                End If

                ' Always uses the page language and YearType 1.
                Str.Append("<td>" & GetDocumentNumber(objDB, objCnn, dtData.Rows(i).Item("shopid"), dtData.Rows(i).Item("documenttypeid"), dtData.Rows(i).Item("documentid"), pageLangId, 1) & "</td>")

                dtmOrderDate = dtData.Rows(i).Item("documentdate")
                Str.Append("<td>" & dtmOrderDate.ToString("yyyy-MM-dd", InvC) & "</td>")

                Str.Append("<td>" & Server.HtmlEncode(dtData.Rows(i).Item("productlevelname")) & "</td>")

                ' insertdate is read only when filename is present, because both come from the
                ' same mapping row.
                If Not IsDBNull(dtData.Rows(i).Item("filename")) Then

                    dtmInsertDate = dtData.Rows(i).Item("insertdate")

                    Str.Append("<td>" & dtData.Rows(i).Item("filename") & "</td>")
                    Str.Append("<td>" & dtmInsertDate.ToString("yyyy-MM-dd", InvC) & "</td>")
                Else
                    Str.Append("<td style=""text-align:center;"">-</td>")
                    Str.Append("<td style=""text-align:center;"">-</td>")
                End If

                Str.Append("</tr>")
            Next
        End If
        Str.Append("</tbody>")

        Str.Append("</table>")

        Me.resultText.InnerHtml = Str.ToString
    End Sub
    ''' <summary>
    ''' Loads captions from Resources\Language02.xml under the application path and assigns them by
    ''' position, indexes 0 to 6. Any error is swallowed. With fewer than seven entries, the
    ''' captions assigned before the failing index are kept and the rest keep their markup text.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim columnIndex As Integer = 0
            Dim langFileName As String = "Language02.xml"

            Dim langPath As String = Request.PhysicalApplicationPath
            langPath += "\Resources\"
            langPath += langFileName

            Dim langData As New List(Of pRoMiSeLanguage.Language_Data)
            langData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10020, 2, -1, pageLangId, langPath)

            lbCompany.Text = langData(0).Lang
            lbWhareHouse.Text = langData(1).Lang
            lbFromDate.Text = langData(2).Lang
            lbToDate.Text = langData(3).Lang
            lbStatus.Text = langData(4).Lang

            txtStatus1 = langData(5).Lang
            txtStatus2 = langData(6).Lang
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The values -1, 1 and 2 must match the Select Case branches in getDocument and getData, where
    ''' -1 means all.
    ''' </summary>
    Sub getStatus()
        ddlDocumentStatus.Items.Insert(0, "-- All --")
        ddlDocumentStatus.Items(0).Value = -1
        ddlDocumentStatus.Items.Insert(1, txtStatus1)
        ddlDocumentStatus.Items(1).Value = 1
        ddlDocumentStatus.Items.Insert(2, txtStatus2)
        ddlDocumentStatus.Items(2).Value = 2
    End Sub

    ''' <summary>
    ''' Clearing first prevents duplicate entries when the list is filled again. The Docs lists give
    ''' the from-date and the Doce lists give the to-date in getDocument and getData.
    ''' </summary>
    Sub ShowYear()
        RdoDocs_DdlYear.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Year(pageLangId, 3)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDocs_DdlYear.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the to-date year list from the same source as the from-date list.
    ''' </summary>
    Sub ShowDueYear()
        RdoDoce_DdlYear.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Year(pageLangId, 3)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDoce_DdlYear.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the from-date month list; clearing first avoids duplicates.
    ''' </summary>
    Sub ShowMonth()
        RdoDocs_DdlMonth.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Month(pageLangId)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDocs_DdlMonth.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the to-date month list.
    ''' </summary>
    Sub ShowDueMonth()
        RdoDoce_DdlMonth.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Month(pageLangId)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDoce_DdlMonth.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the from-date day list. A day such as 31 can be chosen for any month, and getDocument
    ''' then fails to build the date.
    ''' </summary>
    Sub ShowDay()
        RdoDocs_DdlDay.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Day(pageLangId)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDocs_DdlDay.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the to-date day list.
    ''' </summary>
    Sub ShowDueDay()
        RdoDoce_DdlDay.Items.Clear()

        Dim result As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Day(pageLangId)

        If result.Count > 0 Then
            For i As Integer = 0 To result.Count - 1
                Dim items As New ListItem
                items.Text = result(i).Text
                items.Value = result(i).Value
                RdoDoce_DdlDay.Items.Add(items)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Lists inventories with ViewFromProductLevelID 1, other than inventory 1, whose id appears as
    ''' a shopid for the company. DataBind replaces the old items, so changing company does not
    ''' duplicate them. "-- All --" is inserted after binding with value -1, which getDocument and
    ''' getData treat as every warehouse of the company.
    ''' </summary>
    Sub getWhareHouse(ByVal companyCode As String)
        Dim dt As New DataTable
        Dim strSql As String = ""
        strSql = "SELECT * FROM inventoryview WHERE ViewFromProductLevelID=1 AND inventoryid <>1 " & _
                 " AND inventoryid IN(SELECT shopid FROM shopextdata WHERE companycode='" & MySqlHelper.EscapeString(companyCode) & "') ORDER BY inventoryname;"
        dt = objDB.List(strSql, objCnn)
        ddlWhareHouse.DataTextField = "inventoryname"
        ddlWhareHouse.DataValueField = "inventoryid"
        ddlWhareHouse.DataSource = dt
        ddlWhareHouse.DataBind()
        ddlWhareHouse.Items.Insert(0, "-- All --")
        ddlWhareHouse.Items(0).Value = -1
    End Sub
    ''' <summary>
    ''' Gives one item per distinct company code, with a fixed prefix in the display text. With no
    ''' rows the list is empty, SelectedValue is an empty string, and the warehouse query then
    ''' matches no company.
    ''' </summary>
    Sub getCompany()
        Dim dt As New DataTable
        Dim strSql As String = ""
        strSql = "SELECT DISTINCT companycode, CONCAT('BRITETIX-',companycode) AS companyname FROM shopextdata"
        dt = objDB.List(strSql, objCnn)
        ddlCompany.DataTextField = "companyname"
        ddlCompany.DataValueField = "companycode"
        ddlCompany.DataSource = dt
        ddlCompany.DataBind()

    End Sub
    ''' <summary>
    ''' Returns one row per matching document header, with its mapping columns when present.
    ''' </summary>
    Function getDocument(ByVal companyCode As String) As DataTable

        Dim dt As New DataTable

        Dim toDate As Date
        Dim FromDate As Date

        Dim strSql As String = ""

        Try
            ' Each SelectedValue string is converted implicitly for the comparison with -1. If any
            ' part is -1, or a date is invalid (day 30 in month 2 throws and the exception is
            ' swallowed), the unset dates keep Date's default value. The range then matches
            ' nothing, or only one bound is set.
            If RdoDocs_DdlYear.SelectedValue > -1 And RdoDocs_DdlMonth.SelectedValue > -1 And RdoDocs_DdlDay.SelectedValue > -1 And RdoDoce_DdlYear.SelectedValue > -1 And RdoDoce_DdlMonth.SelectedValue > -1 And RdoDoce_DdlDay.SelectedValue > -1 Then
                FromDate = New Date(RdoDocs_DdlYear.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlDay.SelectedValue)
                toDate = New Date(RdoDoce_DdlYear.SelectedValue, RdoDoce_DdlMonth.SelectedValue, RdoDoce_DdlDay.SelectedValue)
            End If
        Catch ex As Exception
        End Try

        ' These columns cover what ShowReport and setExportData read: documentid, shopid,
        ' documenttypeid, documentdate, productlevelname, filename and insertdate.
        strSql = "SELECT d.documentid,d.shopid,d.documenttypeid,d.documentyear,d.documentmonth,d.documentnumber,d.documentdate " & _
                   ",sx.companycode,sx.whshopcode,CONCAT('BRITETIX-',sx.companycode) AS storerkey, CONCAT(sx.whshopcode,'-' ,sx.companycode)AS customercode" & _
                   ",pl.productlevelcode,pl.productlevelname" & _
                   ", mpd.filename,mpd.insertdate" & _
                   " FROM document d"
        ' The product level is joined on the shop id, so the Inventory column shows the product
        ' level whose id equals the shop id.
        strSql &= " INNER JOIN shopextdata sx ON d.shopid=sx.shopid" & _
                    " INNER JOIN productlevel pl ON d.shopid=pl.productlevelid"

        ' Status 2 uses an INNER JOIN to keep only documents that have a mapping. The other
        ' statuses use a LEFT JOIN to keep all documents; status 1 narrows this further below.
        Select Case ddlDocumentStatus.SelectedValue
            Case 1 'Export
                strSql &= " LEFT JOIN mapping_exportrequestdocument mpd " & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
            Case 2 'Exported
                strSql &= " INNER JOIN mapping_exportrequestdocument mpd" & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
            Case Else
                strSql &= " LEFT JOIN mapping_exportrequestdocument mpd" & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
        End Select

        ' Both bounds are inclusive, and only document type 17 is selected.
        strSql &= " WHERE d.documenttypeid=17 AND d.documentdate >=" & Utilitys.FormatDate(FromDate) & _
                    " AND d.documentdate <=" & Utilitys.FormatDate(toDate)

        ' A value of -1 keeps every shop of the company; any other value also restricts to that
        ' shop. CLng throws if the value is not numeric.
        If ddlWhareHouse.SelectedValue <> -1 Then
            strSql &= " AND d.shopid IN(SELECT shopid FROM shopextdata WHERE companycode='" & MySqlHelper.EscapeString(companyCode) & "' AND shopid=" & CLng(ddlWhareHouse.SelectedValue) & ")"
        Else
            strSql &= " AND d.shopid IN(SELECT shopid FROM shopextdata WHERE companycode='" & MySqlHelper.EscapeString(companyCode) & "')"
        End If

        ' Status 1 keeps rows where the LEFT JOIN found no mapping, meaning documents not yet
        ' exported. "All" and 2 add no condition here.
        Select Case ddlDocumentStatus.SelectedValue
            Case 1 'Export
                strSql &= " AND mpd.documentid is null"
            Case 2 'Exported
            Case Else
        End Select

        dt = objDB.List(strSql, objCnn)

        Return dt
    End Function
    ''' <summary>
    ''' Returns one row per docdetail line, with material code and name, under the same date,
    ''' company, warehouse and status filters as getDocument. This keeps the exported lines in step
    ''' with the documents that setExportData records. UnitName and ProductAmount, read by
    ''' getWorksheets, come through dd.*.
    ''' </summary>
    Function getData(ByVal companyCode As String) As DataTable
        Dim dt As New DataTable
        Dim toDate As Date
        Dim FromDate As Date

        Dim strSql As String = ""

        Try
            If RdoDocs_DdlYear.SelectedValue > -1 And RdoDocs_DdlMonth.SelectedValue > -1 And RdoDocs_DdlDay.SelectedValue > -1 And RdoDoce_DdlYear.SelectedValue > -1 And RdoDoce_DdlMonth.SelectedValue > -1 And RdoDoce_DdlDay.SelectedValue > -1 Then
                FromDate = New Date(RdoDocs_DdlYear.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlDay.SelectedValue)
                toDate = New Date(RdoDoce_DdlYear.SelectedValue, RdoDoce_DdlMonth.SelectedValue, RdoDoce_DdlDay.SelectedValue)
            End If
        Catch ex As Exception
        End Try

        strSql = "SELECT d.documentid,d.shopid,d.documenttypeid,d.documentyear,d.documentmonth,d.documentnumber,d.documentdate " & _
                   ",dd.*" & _
                   ",sx.companycode,sx.whshopcode,CONCAT('BRITETIX-',sx.companycode) AS storerkey, CONCAT(sx.whshopcode,'-' ,sx.companycode)AS customercode" & _
                   ",pl.productlevelcode,pl.productlevelname" & _
                   "  ,m.materialcode,m.materialname" & _
                   " FROM document d" & _
                   " INNER JOIN docdetail dd " & _
                   " ON d.documentid=dd.documentid AND d.shopid=dd.shopid"

        ' The company and warehouse condition is appended to the ON clause of the docdetail INNER
        ' JOIN rather than to the WHERE clause. For an INNER JOIN this filters the same rows.
        If ddlWhareHouse.SelectedValue <> -1 Then
            strSql &= " AND d.shopid IN(SELECT shopid FROM shopextdata WHERE companycode='" & MySqlHelper.EscapeString(companyCode) & "' AND shopid=" & CLng(ddlWhareHouse.SelectedValue) & ")"
        Else
            strSql &= " AND d.shopid IN(SELECT shopid FROM shopextdata WHERE companycode='" & MySqlHelper.EscapeString(companyCode) & "')"
        End If

        strSql &= " INNER JOIN materials m ON dd.productid=m.materialid" & _
                    " INNER JOIN shopextdata sx ON d.shopid=sx.shopid" & _
                    " INNER JOIN productlevel pl ON d.shopid=pl.productlevelid"

        ' The join choice matches getDocument: INNER JOIN for status 2 and LEFT JOIN otherwise.
        Select Case ddlDocumentStatus.SelectedValue
            Case 1 'Export
                strSql &= " LEFT JOIN mapping_exportrequestdocument mpd " & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
            Case 2 'Exported
                strSql &= " INNER JOIN mapping_exportrequestdocument mpd" & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
            Case Else
                strSql &= " LEFT JOIN mapping_exportrequestdocument mpd" & _
                            " ON d.documentid=mpd.documentid AND d.shopid=mpd.shopid"
        End Select

        strSql &= " WHERE d.documenttypeid=17 AND d.documentdate >=" & Utilitys.FormatDate(FromDate) & _
                    " AND d.documentdate <=" & Utilitys.FormatDate(toDate)

        ' Status 1 keeps only lines of documents with no mapping row.
        Select Case ddlDocumentStatus.SelectedValue
            Case 1 'Export
                strSql &= " AND mpd.documentid is null"
            Case 2 'Exported
            Case Else
        End Select

        dt = objDB.List(strSql, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Builds a worksheet named "Data" with a nine-column header and one row per detail line. Every
    ''' cell is typed String, including the quantity and the date, and the SO# column is left blank.
    ''' Text values pass through SecurityElement.Escape so that XML special characters do not break
    ''' the markup.
    ''' </summary>
    Function getWorksheets(ByVal dtData As DataTable) As String
        Dim ssExcelTemplate As String
        Dim ssExcelWorksheetData As New StringBuilder

        Dim xResult As String

        ssExcelWorksheetData.Append("<Worksheet ss:Name=""Data"">")
        ssExcelWorksheetData.Append(vbCrLf & "<Table>")
        ssExcelWorksheetData.Append(vbCrLf & "<Row>")

        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">Storerkey</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">SO#</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">Customer_code</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">Sku/Code</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">Article</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">UOM</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">QTY ORDER</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">OrderDate</Data></Cell>")
        ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">Costumer Name</Data></Cell>")

        ssExcelWorksheetData.Append("</Row>")

        Try
            If dtData.Rows.Count > 0 Then
                For i As Integer = 0 To dtData.Rows.Count - 1
                    ' A DBNull date, like a DBNull in any escaped column, fails the conversion and
                    ' is rethrown below.
                    Dim dtmOrderDate As Date = dtData.Rows(i).Item("DocumentDate")
                    ssExcelWorksheetData.Append(vbCrLf & "<Row>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("storerkey")) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String""></Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("customercode")) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("MaterialCode")) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("MaterialName")) & "</Data></Cell>")

                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("UnitName")) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & dtData.Rows(i).Item("ProductAmount") & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & dtmOrderDate.ToString("yyyy-MM-dd", InvC) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("<Cell><Data ss:Type=""String"">" & System.Security.SecurityElement.Escape(dtData.Rows(i).Item("productlevelname")) & "</Data></Cell>")
                    ssExcelWorksheetData.Append("</Row>")
                Next

            End If
        Catch ex As Exception
            ' A row that fails stops the export, so no part of the file is sent or recorded.
            Throw
        End Try

        ssExcelWorksheetData.Append(vbCrLf & "</Table>")
        ssExcelWorksheetData.Append(vbCrLf & "</Worksheet>")

        ssExcelTemplate = getWorkbookTemplate()
        ' The worksheet is passed as the format argument, not as part of the format string, so
        ' braces in the data are copied unchanged.
        xResult = String.Format(ssExcelTemplate, ssExcelWorksheetData.ToString)

        Return xResult
    End Function
    ''' <summary>
    ''' Only {0} may appear as a brace sequence in this template, because getWorksheets runs
    ''' String.Format over it. Any literal brace added later must be doubled.
    ''' </summary>
    Private Function getWorkbookTemplate() As String
        ' 818 is only the initial capacity; the builder grows as needed.
        Dim ssTemplate As New Text.StringBuilder(818)

        ' In these AppendFormat calls {0} is filled immediately with a newline.
        ssTemplate.AppendFormat("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("<?mso-application progid=""Excel.Sheet""?>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet""{0}", Environment.NewLine)
        ssTemplate.AppendFormat(" xmlns:o=""urn:schemas-microsoft-com:office:office""{0}", Environment.NewLine)
        ssTemplate.AppendFormat(" xmlns:x=""urn:schemas-microsoft-com:office:excel""{0}", Environment.NewLine)
        ssTemplate.AppendFormat(" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""{0}", Environment.NewLine)
        ssTemplate.AppendFormat(" xmlns:html=""http://www.w3.org/TR/REC-html40"">{0}", Environment.NewLine)

        ssTemplate.AppendFormat(" <Styles>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("  <Style ss:ID=""Default"" ss:Name=""Normal"">{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Alignment ss:Vertical=""Bottom""/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Borders/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Font ss:FontName=""Calibri"" x:Family=""Swiss"" ss:Size=""11"" ss:Color=""#000000""/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Interior/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <NumberFormat/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Protection/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("  </Style>{0}", Environment.NewLine)

        'style ตัวหนา
        ssTemplate.AppendFormat("  <Style ss:ID=""s62"">{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <Font ss:FontName=""Calibri"" x:Family=""Swiss"" ss:Size=""11"" ss:Color=""#000000""{0}", Environment.NewLine)
        ssTemplate.AppendFormat("    ss:Bold=""1""/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("  </Style>{0}", Environment.NewLine)

        ssTemplate.AppendFormat("  <Style ss:ID=""s63"">{0}", Environment.NewLine)
        ssTemplate.AppendFormat("   <NumberFormat ss:Format=""Short Date""/>{0}", Environment.NewLine)
        ssTemplate.AppendFormat("  </Style>{0}", Environment.NewLine)

        ssTemplate.AppendFormat("  <Style ss:ID=""s64""><Font ss:FontName=""Calibri"" x:Family=""Swiss"" ss:Size=""11"" ss:Color=""#FF0000""/></Style>{0}", Environment.NewLine)

        ssTemplate.AppendFormat(" </Styles>{0}", Environment.NewLine)
        ' Append, unlike AppendFormat, leaves "{0}" as a literal placeholder where getWorksheets
        ' inserts the worksheet.
        ssTemplate.Append("{0}</Workbook>")

        Return ssTemplate.ToString()
    End Function

    'Export Excel
    Protected Sub btnExportData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExportData.Click
        ' The export order matters: the workbook is built before any mapping is written, and the
        ' mapping is written before the response.
        Dim dtData As New DataTable
        Dim dtDocument As New DataTable

        Dim strExcel As String = ""

        Dim FileName As String = ""

        Try
            ' getData and getDocument read the same dropdowns, so the detail lines and the
            ' recorded documents cover the same selection.
            dtData = getData(ddlCompany.SelectedValue)

            dtDocument = getDocument(ddlCompany.SelectedValue)

            strExcel = getWorksheets(dtData)

            ' The name is "DeliveryOrder_" followed by fourteen digits (year, month, day, hour,
            ' minute and second). The same name is stored in the mapping rows and, with ".xls"
            ' added, sent as the download name.
            FileName = "DeliveryOrder_" & Now.ToString("yyyyMMddHHmmss", InvC)


            ' Runs before the response is written, so documents are recorded as exported even if
            ' sending the file fails afterward.
            setExportData(dtDocument, FileName)

            Dim Response As System.Web.HttpResponse = System.Web.HttpContext.Current.Response

            Response.ContentType = "text/csv"

            Response.Charset = "utf-8"
            ' UTF-8 here matches the encoding named in the workbook's XML declaration.
            Response.ContentEncoding = System.Text.Encoding.GetEncoding("utf-8")
            ' The name contains only letters, digits and an underscore, so it needs no quoting in
            ' the header.
            Response.AppendHeader("Content-Disposition", "attachment; filename=" & FileName & ".xls")
            Response.Write(strExcel)
            ' Ending the response keeps the page's own HTML out of the downloaded file. Its
            ' ThreadAbortException is left to the page: caught here, Mono does not always raise it
            ' again, and the page's HTML then follows the workbook.
            Response.End()
        Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException
            ' Shows the error in place of the report. Mapping rows written before the failure are
            ' kept.
            Me.resultText.InnerHtml = Server.HtmlEncode(ex.Message)
        End Try
    End Sub

    Protected Sub ddlCompany_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlCompany.SelectedIndexChanged
        ' Reloads only the warehouse list; the report refreshes when Show Report is clicked.
        getWhareHouse(ddlCompany.SelectedValue)
    End Sub

    Protected Sub btnShowReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnShowReport.Click
        Dim dt As New DataTable
        ' Reads the company, warehouse, status and date selections as they stand at the click.
        dt = getDocument(ddlCompany.SelectedValue)
        ShowReport(dt)
    End Sub
End Class
