' Builds a back-office web report of prefinish (processing) work by material, filtered by shop,
' material group, material department and either a month or a day range. Page_Load opens the
' database connection, loads language tables and, on first request only, fills the labels and
' combos. The View click turns the selections into a date window and filter values and asks
' BackOfficeReport for the report HTML. It stores header, timestamp and body in
' Session("ReportResult"), which the export click later writes out as an Excel file. The
' connection opened in Page_Load is closed in Page_Unload.
Imports BackOfficeClass.Configuration
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.POSUtilSQL
Imports System.IO
Imports System.Globalization
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil
Imports POSBackOfficeReport
Imports POSBackOfficeReport.BackOfficeReport

Partial Public Class Reports_Report_Prefinish
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboShopInfo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMaterialGroup As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMaterialDept As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tdShopInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents optMonthly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboMonthlyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMonthlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optDateRange As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboRangeStartDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkDisplayByDate As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdDisplayReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Td3 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tbCondition As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents cmdExportData As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents dvPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents HeaderResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents CreateReportDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ResultData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Td4 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents showPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents errorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' objDB and objCnn are per-request; objCnn is replaced by the opened connection in Page_Load
    ''' and shared by every later database call on this page.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' invc (invariant) is used for machine-facing text such as the export file name, displayInvc
    ''' for dates shown to the user in the language's culture.
    ''' </summary>
    Dim invc As CultureInfo
    Dim displayInvc As CultureInfo
    Dim strCultureString As String
    Dim langID As Integer
    Dim getProp As New CPreferences
    Dim getInfo As New CCategory
    Dim Util As New UtilityFunction
    Dim dtLangDefault As DataTable
    Dim dtLangData As DataTable
    ''' <summary>
    ''' Overwritten on each load by SetLanguageDataTable as "lang" plus the session language ID, so
    ''' this initial value is only seen before that call.
    ''' </summary>
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New FormatClass

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' And binds tighter than Or, so the page opens when the user is signed in with the
        ' Report_Prefinish session flag set, or whenever the ForTestData setting is "1".
        If (Me.User.Identity.IsAuthenticated And Session("Report_Prefinish") Or _
            (System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1")) Then
            Try
                ' In test mode a staff role of 1 is forced, which later drives which shops
                ' GetProductLevelAccess returns and the role passed to the report.
                If ConfigurationManager.AppSettings("ForTestData") = 1 Then
                    Session("StaffRole") = 1
                End If

                If (Session("LangID") Is Nothing) Then
                    Session("LangID") = 1
                End If
                ' The connection must be open before the culture lookup below and before any combo
                ' or report query in the handlers.
                objCnn = objDB.EstablishConnection
                langID = CInt(Session("LangID"))
                strCultureString = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(objDB, objCnn, langID)
                displayInvc = New CultureInfo(strCultureString)
                invc = CultureInfo.InvariantCulture

                ' dtLangDefault holds shared captions; the day/month/year combos and the "created
                ' on" caption (row 2) are read from it.
                dtLangDefault = getProp.GetLangData(999, 2, -1, Request)

                SetLanguageDataTable()

                ' Combos and labels are filled only on the first request; on postbacks their
                ' contents and selections come back from view state, so refilling here would
                ' discard the user's choices.
                If Not Me.Page.IsPostBack Then
                    SetTextInLabel() 'นำภาษาจาก database ใส่ label

                    InitialDateCombo()

                    InitialLoadInventoryAndMaterialGroupIntoCombo()

                    HeaderResult.InnerHtml = ""
                    CreateReportDate.InnerHtml = ""
                    ResultData.InnerHtml = ""
                    dvPrint.Visible = False

                    optMonthly.Checked = True
                    chkDisplayByDate.Checked = False
                End If
            Catch ex As Exception
                ' Any setup failure shows the full exception text in errorMsg; the rest of the
                ' page keeps whatever state it had.
                errorMsg.InnerHtml = ex.ToString
            End Try
        Else
            showPage.Visible = False
            errorMsg.InnerHtml = "Access Denied"
        End If
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    Private Sub InitialDateCombo()
        ' The monthly mode needs only month and year; the range mode needs day, month and year for
        ' both ends.
        Call SetDisplayMonthCombo(cboMonthlyMonth, dtLangDefault, langID, strCultureString)
        Call SetDisplayYearCombo(cboMonthlyYear, dtLangDefault, langID, strCultureString)

        Call SetDisplayDayCombo(cboRangeStartDay, dtLangDefault, langID, strCultureString)
        Call SetDisplayMonthCombo(cboRangeStartMonth, dtLangDefault, langID, strCultureString)
        Call SetDisplayYearCombo(cboRangeStartYear, dtLangDefault, langID, strCultureString)

        Call SetDisplayDayCombo(cboRangeEndDay, dtLangDefault, langID, strCultureString)
        Call SetDisplayMonthCombo(cboRangeEndMonth, dtLangDefault, langID, strCultureString)
        Call SetDisplayYearCombo(cboRangeEndYear, dtLangDefault, langID, strCultureString)
    End Sub

    Private Sub SetLanguageDataTable()
        Dim ResourceFile As String = Request.PhysicalApplicationPath
        Dim LanguageFileName As String = "Language01.xml"
        Dim LanguageNodes As Integer = 210

        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If
        ' Builds the column name that GetLanguageText reads, e.g. LangID 2 gives "lang2".
        strLangColumnName = "lang" & Session("LangID").ToString

        dtLangData = GetLanguageDataTable(ResourceFile, LanguageFileName, LanguageNodes, 1) ' ไม่ต้อง Add Node
    End Sub

    Private Sub SetTextInLabel()
        ' Each caption is looked up in dtLangData by its numeric index in the language file, with
        ' an English literal passed alongside.
        lblHeader.Text = GetLanguageText(dtLangData, 1, strLangColumnName, "Prefinish By Material Report")
        cmdDisplayReport.Text = GetLanguageText(dtLangData, 2, strLangColumnName, "View")
        cmdExportData.Text = GetLanguageText(dtLangData, 3, strLangColumnName, "Export To Excel")


        chkDisplayByDate.Text = GetLanguageText(dtLangData, 4, strLangColumnName, "Display Prefnish Material By Date")
    End Sub

    Private Sub InitialLoadInventoryAndMaterialGroupIntoCombo()
        ' Loads the shops this staff role may see; the default selection is the row whose
        ' ProductLevelID is 1, or the first row if none matches.
        Dim dt As DataTable = getInfo.GetProductLevelAccess(-99, Session("StaffRole"), objCnn)

        cboShopInfo.Items.Clear()
        Dim rowPosDefault As Integer = 0
        Dim i As Integer
        Dim itemGroup As ListItem
        For i = 0 To dt.Rows.Count - 1
            itemGroup = New ListItem
            itemGroup.Text = dt.Rows(i).Item("ProductLevelCode") & " - " & dt.Rows(i).Item("ProductLevelName")
            itemGroup.Value = CStr(dt.Rows(i).Item("ProductLevelID"))
            cboShopInfo.Items.Add(itemGroup)

            If dt.Rows(i).Item("ProductLevelID") = 1 Then
                rowPosDefault = i
            End If
        Next

        ' With no accessible shop, the View button is disabled, since the report needs a selected
        ' shop ID.
        If cboShopInfo.Items.Count > 0 Then
            cboShopInfo.SelectedIndex = rowPosDefault
            cmdDisplayReport.Enabled = True
        Else
            cmdDisplayReport.Enabled = False
        End If

        dt = ReportShareSQL.ListPrefinishMaterialGroup(objDB, objCnn, "", False)
        cboMaterialGroup.Items.Clear()

        ' An "All" entry with value 0 is put first; cmdDisplayReport_Click turns 0 into an empty
        ' filter string.
        itemGroup = New ListItem
        itemGroup.Text = GetLanguageText(dtLangData, 5, strLangColumnName, "---- All Group ----")
        itemGroup.Value = CStr(0)
        cboMaterialGroup.Items.Add(itemGroup)

        For i = 0 To dt.Rows.Count - 1
            itemGroup = New ListItem
            itemGroup.Text = dt.Rows(i).Item("MaterialGroupName")
            itemGroup.Value = CStr(dt.Rows(i).Item("MaterialGroupID"))
            cboMaterialGroup.Items.Add(itemGroup)
        Next
        cboMaterialGroup.SelectedIndex = 0

        ' At first load the selected group is "All" (0), so the department list is loaded for that
        ' value.
        Call LoadMaterialDeptIntoCombo(cboMaterialGroup.SelectedValue)
    End Sub

    Private Sub LoadMaterialDeptIntoCombo(ByVal materialGroupID As Integer)
        ' The group ID arrives from SelectedValue as a string and is converted to Integer by the
        ' call.
        Dim dt As DataTable = ReportShareSQL.ListPrefinishMaterialDept(objDB, objCnn, materialGroupID, "", False)
        cboMaterialDept.Items.Clear()

        Dim itemDept As ListItem
        ' Same convention as the group combo: an "All" entry with value 0 comes first and is
        ' mapped to an empty filter later.
        itemDept = New ListItem
        itemDept.Text = GetLanguageText(dtLangData, 6, strLangColumnName, "---- All Dept ----")
        itemDept.Value = CStr(0)
        cboMaterialDept.Items.Add(itemDept)

        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            itemDept = New ListItem
            itemDept.Text = dt.Rows(i).Item("MaterialDeptName")
            itemDept.Value = CStr(dt.Rows(i).Item("MaterialDeptID"))
            cboMaterialDept.Items.Add(itemDept)
        Next
    End Sub

    Protected Sub cboMaterialGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMaterialGroup.SelectedIndexChanged
        ' Clearing and refilling the department list resets its selection to the "All" entry
        ' whenever the group changes.
        Call LoadMaterialDeptIntoCombo(cboMaterialGroup.SelectedValue)
    End Sub

    Protected Sub cmdDisplayReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDisplayReport.Click
        Dim Header As String

        Dim fromDate As Date
        Dim toDate As Date
        Dim shopID As Integer
        Dim materialGroupID, materialDeptID, detailPage As String

        ' Fills FormatObject for this language; its FullDateTimeFormat is used below for the
        ' report timestamp.
        Call Util.FormatParam(FormatObject, langID, objCnn)

        ' Cleared first so that an early exit on a bad date leaves nothing from a previous run for
        ' the export button to write.
        Session("ReportResult") = ""

        Dim rp As BackOfficeReport
        Dim langPath As String
        Dim resultReport As String

        Header = GetLanguageText(dtLangData, 0, strLangColumnName, "รายการแปรรูปสินค้าตามการสั่งผลิต")

        If chkDisplayByDate.Checked = True Then
            Header = Header & GetLanguageText(dtLangData, 7, strLangColumnName, "แสดงตามวัน")
        End If

        ' Uses the visible shop text (code - name) in the title, while the numeric ID is read
        ' separately below.
        Header = Header & " : " & cboShopInfo.Items(cboShopInfo.SelectedIndex).Text & " "

        ' Dates in the query string take precedence over the form controls and are used as given,
        ' without the one-day extension applied to the range mode.
        If (Not Request.QueryString("fromDate") Is Nothing) And (Not Request.QueryString("todate") Is Nothing) Then
            Try
                fromDate = CDate(Request.QueryString("fromdate"))
                toDate = CDate(Request.QueryString("toDate"))
            Catch ex As Exception
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try

            Header = Header & "(" & fromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & toDate.ToString("dd MMMM yyyy", displayInvc) & ")"
        Else
            If optMonthly.Checked = True Then
                Try
                    ' The month mode starts on day 1 and ends on day 1 of the next month, e.g.
                    ' month 3 of a year gives day 1 of month 3 up to day 1 of month 4.
                    fromDate = New DateTime(CInt(cboMonthlyYear.SelectedValue), CInt(cboMonthlyMonth.SelectedValue), 1)
                Catch ex As Exception
                    cboMonthlyMonth.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"
                    Exit Sub
                End Try

                toDate = fromDate.AddMonths(1)
                Header = Header & "(" & fromDate.ToString("MMMM yyyy", displayInvc) & ")"
            Else
                Try
                    ' An impossible combination such as day 31 in a 30-day month makes the
                    ' DateTime constructor throw, which is caught and reported as an invalid date.
                    fromDate = New DateTime(CInt(cboRangeStartYear.SelectedValue), CInt(cboRangeStartMonth.SelectedValue), CInt(cboRangeStartDay.SelectedValue))
                Catch ex As Exception
                    cboRangeStartDay.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"
                    Exit Sub
                End Try

                Try
                    toDate = New DateTime(CInt(cboRangeEndYear.SelectedValue), CInt(cboRangeEndMonth.SelectedValue), CInt(cboRangeEndDay.SelectedValue))
                Catch ex As Exception
                    cboRangeEndDay.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"
                    Exit Sub
                End Try

                ' The title shows the end day chosen by the user; only afterwards is toDate moved
                ' forward.
                Header = Header & "(" & fromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & toDate.ToString("dd MMMM yyyy", displayInvc) & ")"

                ' Moves the end one day past the selected day, e.g. an end day of 10 becomes day
                ' 11 of that month, so the whole last day falls inside the window.
                toDate = toDate.AddDays(1)
            End If
        End If

        shopID = cboShopInfo.SelectedValue

        ' The "All" value 0 becomes an empty string, the form the report call receives for no
        ' group or department filter.
        If cboMaterialGroup.SelectedValue = 0 Then
            materialGroupID = ""
        Else
            materialGroupID = cboMaterialGroup.SelectedValue
        End If

        If cboMaterialDept.SelectedValue = 0 Then
            materialDeptID = ""
        Else
            materialDeptID = cboMaterialDept.SelectedValue
        End If

        detailPage = ""

        HeaderResult.InnerHtml = Header

        rp = New BackOfficeReport

        langPath = Util.GetLangPath(Request.PhysicalApplicationPath)

        ' The report call returns a ready HTML string that is placed directly into ResultData.
        resultReport = rp.PrefinishReport_ByMaterial(objCnn, GrayBGColor, AdminBGColor, _
                        Session("LangID"), fromDate, toDate, shopID, materialGroupID, materialDeptID, _
                         detailPage, chkDisplayByDate.Checked, langPath, Session("StaffRole"))
        ResultData.InnerHtml = resultReport

        Dim lang As String = "lang" & Session("LangID").ToString
        Dim nowDate As Date = GetServerCurrentDateTime(objDB, objCnn)
        ' Row 2 of dtLangDefault, in the column for the current language, supplies the caption
        ' before the server's current date and time taken from the database.
        CreateReportDate.InnerHtml = dtLangDefault.Rows(2).Item(lang) & " " & nowDate.ToString(FormatObject.FullDateTimeFormat, displayInvc)

        ' Packs title, timestamp and report body into one table so the export handler can write
        ' the same content without rerunning the query.
        Session("ReportResult") = "<table>" & _
                                    "<tr>" & _
                                        "<td align=""center"">" & HeaderResult.InnerHtml & "</td>" & _
                                    "</tr>" & _
                                 "<tr>" & _
                                    "<td align=""right"">" & CreateReportDate.InnerHtml & "</td>" & _
                                 "</tr>" & _
                                 "<tr>" & _
                                    "<td>" & ResultData.InnerHtml & "</td>" & _
                                 "</tr>" & "</table>"

        ' The print/export area is shown only after a report has been built.
        dvPrint.Visible = True
    End Sub

    Protected Sub cmdExportData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExportData.Click
        ' Invariant culture keeps the timestamp in the file name in Gregorian digits whatever the
        ' display language, e.g. yyyyMMdd_HHmmss gives an eight-digit date, an underscore and a
        ' six-digit time.
        Dim fileName As String = "PrefinishByMaterial" & Date.Now.ToString("yyyyMMdd_HHmmss", invc) & ".xls"
        ' Takes the page's physical folder, upper-cases it and strips every occurrence of
        ' LINKOTHERSYSTEMREPORTS, so a folder ending in \APP\LINKOTHERSYSTEMREPORTS yields \APP\
        ' plus StyleSheet\admin.css in the parent application.
        Dim stylesheet As String = Replace(UCase(Path.GetDirectoryName(Request.ServerVariables("PATH_TRANSLATED"))), UCase("LinkOtherSystemReports"), "") & "StyleSheet\admin.css"
        Dim CharSet As String = GetExportCharSetWhenExportToExcel()
        ' Exports whatever the last View click stored in the session; before any View click in
        ' this session that value is empty or missing.
        Call Util.ExportData(Session("ReportResult"), fileName, stylesheet, CharSet, -1) 'Export Excel UTF-8 and Export Excel tis-620
    End Sub
End Class
