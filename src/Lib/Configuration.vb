Imports System.IO
Imports System.Text
Imports System.Web
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil

Namespace BackOfficeClass.Configuration
    Public Class CPreferences
        ''' <summary>
        ''' The texts of page pageID (999: those that every page shares) from Language&lt;pageID&gt;.xml
        ''' in the application folder, with columns lang1 to lang&lt;langCount&gt;; textID -1: all of them.
        ''' </summary>
        Public Function GetLangData(ByVal pageID As Integer, ByVal langCount As Integer, ByVal textID As Integer, ByVal request As HttpRequest) As DataTable
            Return GetLanguageDataTable(request.PhysicalApplicationPath, "Language" & pageID & ".xml", 0, 1)
        End Function
    End Class

    Public Class CCategory
        ''' <summary>
        ''' The shops that staffRole may access; productLevelID -99 asks for all of them.
        ''' </summary>
        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Object, ByVal objCnn As MySqlConnection) As DataTable
            Return New CDBUtil().List("SELECT p.ProductLevelID, p.ProductLevelCode, p.ProductLevelName FROM ProductLevel p " & _
                "JOIN StaffRoleAccess a ON a.ProductLevelID = p.ProductLevelID WHERE a.StaffRoleID = @p0 AND (@p1 = -99 OR p.ProductLevelID = @p1) " & _
                "ORDER BY p.ProductLevelCode", objCnn, staffRole, productLevelID)
        End Function
    End Class

    Public Class FormatClass
        Public CultureString As String
        Public FullDateTimeFormat As String
    End Class

    Public Class UtilityFunction
        ''' <summary>
        ''' Fills format from the Language row of langID.
        ''' </summary>
        Public Sub FormatParam(ByVal format As FormatClass, ByVal langID As Integer, ByVal objCnn As MySqlConnection)
            Dim dt As DataTable = New CDBUtil().List("SELECT * FROM Language WHERE LangID = @p0", objCnn, langID)
            format.CultureString = dt.Rows(0).Item("CultureString")
            format.FullDateTimeFormat = dt.Rows(0).Item("FullDateTimeFormat")
        End Sub

        ''' <summary>
        ''' The folder of the reports' own language files.
        ''' </summary>
        Public Function GetLangPath(ByVal appPath As String) As String
            Return Path.Combine(appPath, "Lang")
        End Function

        ''' <summary>
        ''' Sends html as an Excel file (.xls holding HTML) named fileName, encoded in charSet, with the
        ''' rules of the stylesheet file inlined. codePage -1: charSet alone names the encoding.
        ''' </summary>
        Public Sub ExportData(ByVal html As String, ByVal fileName As String, ByVal stylesheet As String, ByVal charSet As String, ByVal codePage As Integer)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.Charset = charSet
            response.ContentEncoding = Encoding.GetEncoding(charSet)
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=" & charSet & """><style>" & _
                File.ReadAllText(stylesheet) & "</style></head><body>" & html & "</body></html>")
            response.End()
        End Sub
    End Class
End Namespace
