Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web.UI.WebControls

Namespace BackOfficeSettingSQL
    Public Module BackOfficeSettingWebUtil
        ''' <summary>
        ''' Reads a language file: one Text element a row, with its ID and one element a language
        ''' (Lang1, Lang2). The file holds its nodes as they are; noAddNode 1 leaves it unchanged.
        ''' </summary>
        Public Function GetLanguageDataTable(ByVal folder As String, ByVal fileName As String, ByVal nodes As Integer, ByVal noAddNode As Integer) As DataTable
            Dim ds As New DataSet
            ds.ReadXml(Path.Combine(folder, fileName))
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' The text of that ID in that language column, or defaultText where the file has none.
        ''' </summary>
        Public Function GetLanguageText(ByVal dtLang As DataTable, ByVal textID As Integer, ByVal column As String, ByVal defaultText As String) As String
            If dtLang.Columns.Contains(column) Then
                For Each row As DataRow In dtLang.Select("ID = '" & textID & "'")
                    If Not IsDBNull(row.Item(column)) Then Return row.Item(column)
                Next
            End If
            Return defaultText
        End Function

        Public Sub SetDisplayDayCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            FillCombo(cbo, 1, 31, Today.Day, Function(i) i.ToString)
        End Sub

        Public Sub SetDisplayMonthCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            Dim months As DateTimeFormatInfo = New CultureInfo(cultureString).DateTimeFormat
            FillCombo(cbo, 1, 12, Today.Month, Function(i) months.GetMonthName(i))
        End Sub

        Public Sub SetDisplayYearCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            FillCombo(cbo, Today.Year - 5, Today.Year + 5, Today.Year, Function(i) i.ToString)
        End Sub

        Private Sub FillCombo(ByVal cbo As DropDownList, ByVal first As Integer, ByVal last As Integer, ByVal selected As Integer, ByVal text As Func(Of Integer, String))
            cbo.Items.Clear()
            For i As Integer = first To last
                cbo.Items.Add(New ListItem(text(i), i.ToString))
            Next
            cbo.SelectedValue = selected.ToString
        End Sub

        Public Function GetExportCharSetWhenExportToExcel() As String
            Return ConfigurationManager.AppSettings("ExportCharSet")
        End Function
    End Module
End Namespace
