' The POS database layer that PromoReport rests on: it runs SQL on the caller's open ODBC connection.
Namespace POSControl

    Public Class CDBUtil

        Sub sqlExecute(ByVal sql As String, ByVal objCnn As Odbc.OdbcConnection)
            Dim objCmd As New Odbc.OdbcCommand(sql, objCnn)
            objCmd.ExecuteNonQuery()
        End Sub

        ' Values fill the ? markers of sql in order.
        Function List(ByVal sql As String, ByVal objCnn As Odbc.OdbcConnection, ByVal ParamArray Values() As Object) As DataTable
            Dim objCmd As New Odbc.OdbcCommand(sql, objCnn)
            For Each Value As Object In Values
                objCmd.Parameters.AddWithValue("", Value)
            Next
            List = New DataTable
            Dim objAdapter As New Odbc.OdbcDataAdapter(objCmd)
            objAdapter.Fill(List)
        End Function

    End Class

    Public Class CPreferences

        Private objDB As New CDBUtil

        ' The shop's property row, such as its ImportDataToCopyTable setting.
        Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
            PropertyInfo = objDB.List("select * from property where PropertyID=?", objCnn, PropertyID)
        End Function

    End Class

    Public Class GenReports

        ' The products column that holds the product name in the report's language.
        Function ProductNameForReport(ByVal LangID As Integer, ByVal objCnn As Odbc.OdbcConnection) As String
            If LangID = 2 Then
                ProductNameForReport = "ProductName1"
            Else
                ProductNameForReport = "ProductName"
            End If
        End Function

    End Class

End Namespace
