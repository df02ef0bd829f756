Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront
    Public Module POSUtilSQL
        ''' <summary>
        ''' Rows(0) means a langID with no Language row raises an error instead of giving a default
        ''' culture.
        ''' </summary>
        Public Function GetCultureStringFromLanguage(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
            Return objDB.List("SELECT CultureString FROM Language WHERE LangID = @p0", objCnn, langID).Rows(0).Item("CultureString")
        End Function

        Public Function GetServerCurrentDateTime(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As Date
            ' The time comes from the database server's NOW(), not from the web server's clock.
            Return objDB.List("SELECT NOW()", objCnn).Rows(0).Item(0)
        End Function
    End Module
End Namespace
