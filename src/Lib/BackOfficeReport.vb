Imports System.Globalization
Imports System.Text
Imports System.Web
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil

Namespace POSBackOfficeReport
    ''' <summary>
    ''' Query helpers for the material group and department filters of the reports. Both public
    ''' methods run ListPrefinishMaterial and differ only in the pair of columns it selects and in
    ''' the group they pass.
    ''' </summary>
    Public Class ReportShareSQL
        Public Shared Function ListPrefinishMaterialGroup(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal otherCondition As String, ByVal showDeleted As Boolean) As DataTable
            Return ListPrefinishMaterial(objDB, objCnn, "g.MaterialGroupID, g.MaterialGroupName", 0, otherCondition, showDeleted)
        End Function

        ''' <summary>
        ''' The departments of that group that hold prefinish materials; group 0 means every group.
        ''' </summary>
        Public Shared Function ListPrefinishMaterialDept(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialGroupID As Integer, ByVal otherCondition As String, ByVal showDeleted As Boolean) As DataTable
            Return ListPrefinishMaterial(objDB, objCnn, "d.MaterialDeptID, d.MaterialDeptName", materialGroupID, otherCondition, showDeleted)
        End Function

        ''' <summary>
        ''' otherCondition "" adds no filter; showDeleted False leaves deleted rows out.
        ''' </summary>
        Private Shared Function ListPrefinishMaterial(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal columns As String, ByVal materialGroupID As Integer, ByVal otherCondition As String, ByVal showDeleted As Boolean) As DataTable
            ' The joins keep only groups and departments that have at least one material with
            ' IsPrefinish = 1, and DISTINCT folds their many materials into one row. The single
            ' bound value serves both uses of @p0: for example 901 keeps group 901 only, and 0
            ' keeps every group.
            Dim sql As String = "SELECT DISTINCT " & columns & " FROM MaterialGroup g JOIN MaterialDept d ON d.MaterialGroupID = g.MaterialGroupID " & _
                "JOIN Materials m ON m.MaterialDeptID = d.MaterialDeptID WHERE m.IsPrefinish = 1 AND (@p0 = 0 OR g.MaterialGroupID = @p0)"
            ' The Deleted flag is tested on all three tables, so a live department under a deleted
            ' group drops out, and so does a group whose prefinish materials are all deleted.
            If Not showDeleted Then sql &= " AND g.Deleted = 0 AND d.Deleted = 0 AND m.Deleted = 0"
            ' otherCondition goes in verbatim after AND, so it must be a whole boolean expression
            ' over the aliases g, d and m.
            If otherCondition <> "" Then sql &= " AND " & otherCondition
            ' ORDER BY 2 sorts on the second selected column, which is the name for either column
            ' pair. materialGroupID is the only value bound, as @p0.
            Return objDB.List(sql & " ORDER BY 2", objCnn, materialGroupID)
        End Function
    End Class

    ''' <summary>
    ''' Builds report output as HTML table strings from the database and the language files.
    ''' </summary>
    Public Class BackOfficeReport
        Public Const GrayBGColor As String = "#EEEEEE"
        Public Const AdminBGColor As String = "#C6D9F1"

        ''' <summary>
        ''' The shop's prefinish totals of each material with fromDate &lt;= date &lt; toDate, by date
        ''' where displayByDate; materialGroupID and materialDeptID "" mean all.
        ''' </summary>
        Public Function PrefinishReport_ByMaterial(ByVal objCnn As MySqlConnection, ByVal grayColor As String, ByVal adminColor As String, _
                ByVal langID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal shopID As Integer, ByVal materialGroupID As String, _
                ByVal materialDeptID As String, ByVal detailPage As String, ByVal displayByDate As Boolean, ByVal langPath As String, ByVal staffRole As Object) As String
            ' If shopID is not among the shops staffRole may access, the result is an empty string
            ' instead of a table.
            If New CCategory().GetProductLevelAccess(shopID, staffRole, objCnn).Rows.Count = 0 Then Return ""

            ' Amount is summed once per material, and also per calendar day when displayByDate.
            ' Otherwise the NULL first column gives all rows one value, and GROUP BY 1 groups on
            ' that column. The range is half-open, so March with toDate April 1 00:00 counts 23:59
            ' on March 31 but not April 1 00:00. Group and department are bound as strings, so ""
            ' skips that filter. Rows run by date, group, department, then code.
            Dim dt As DataTable = New CDBUtil().List("SELECT " & If(displayByDate, "DATE(p.PrefinishDate)", "NULL") & " AS PrefinishDate, " & _
                "m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitName, SUM(p.Amount) AS Amount FROM Prefinish p " & _
                "JOIN Materials m ON m.MaterialID = p.MaterialID JOIN MaterialDept d ON d.MaterialDeptID = m.MaterialDeptID " & _
                "WHERE p.ProductLevelID = @p0 AND p.PrefinishDate >= @p1 AND p.PrefinishDate < @p2 " & _
                "AND (@p3 = '' OR d.MaterialGroupID = @p3) AND (@p4 = '' OR m.MaterialDeptID = @p4) " & _
                "GROUP BY 1, d.MaterialGroupID, m.MaterialDeptID, m.MaterialCode, m.MaterialID, m.MaterialName, m.UnitName ORDER BY 1, d.MaterialGroupID, m.MaterialDeptID, m.MaterialCode", _
                objCnn, shopID, fromDate, toDate, materialGroupID, materialDeptID)

            ' Caption texts with IDs 0 to 4 come from PrefinishReport.xml under langPath.
            Dim dtLang As DataTable = GetLanguageDataTable(langPath, "PrefinishReport.xml", 0, 1)
            ' The language column is Lang plus the ID; langID 2, for example, reads Lang2. A
            ' missing column or text falls back to the English default given with each caption.
            Dim column As String = "Lang" & langID
            Dim html As New StringBuilder("<table class=""report""><tr bgcolor=""" & adminColor & """>")
            ' The Date heading is added only under the same condition as each row's date cell, so
            ' the header and body keep the same column count.
            If displayByDate Then html.Append("<th>" & GetLanguageText(dtLang, 0, column, "Date") & "</th>")
            html.Append("<th>" & GetLanguageText(dtLang, 1, column, "Code") & "</th><th>" & GetLanguageText(dtLang, 2, column, "Material") & _
                "</th><th>" & GetLanguageText(dtLang, 3, column, "Unit") & "</th><th>" & GetLanguageText(dtLang, 4, column, "Amount") & "</th></tr>")

            ' Odd indexes, that is the second, fourth and later rows, get grayColor; the others
            ' get no bgcolor.
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim row As DataRow = dt.Rows(i)
                Dim name As String = HttpUtility.HtmlEncode(row.Item("MaterialName"))
                ' With a detailPage, the material name links there carrying the row's MaterialID.
                ' An empty detailPage leaves the name as plain encoded text.
                If detailPage <> "" Then name = "<a href=""" & detailPage & "?MaterialID=" & row.Item("MaterialID") & """>" & name & "</a>"
                html.Append("<tr" & If(i Mod 2 = 1, " bgcolor=""" & grayColor & """", "") & ">")
                ' PrefinishDate holds a date only when displayByDate; otherwise the column is NULL
                ' and is never read here.
                If displayByDate Then html.Append("<td>" & CDate(row.Item("PrefinishDate")).ToString("yyyy-MM-dd") & "</td>")
                ' Under the invariant culture, Amount always shows comma thousands and two
                ' decimals, whatever the page culture: 1234.5 gives 1,234.50.
                html.Append("<td>" & HttpUtility.HtmlEncode(row.Item("MaterialCode")) & "</td><td>" & name & "</td><td>" & _
                    HttpUtility.HtmlEncode(row.Item("UnitName")) & "</td><td align=""right"">" & _
                    CDec(row.Item("Amount")).ToString("#,##0.00", CultureInfo.InvariantCulture) & "</td></tr>")
            Next
            ' When no rows are found, the header row and the closing tag are still returned.
            Return html.Append("</table>").ToString
        End Function
    End Class
End Namespace
