' The database, date and receipt-number helpers of the POSMySQL library that stReports calls, written for this project.
Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(New MySqlCommand(strSQL, objCnn))
        End Function

        Public Function List(ByVal objCmd As MySqlCommand) As DataTable
            Dim dtTable As New DataTable
            Dim objAdapter As New MySqlDataAdapter(objCmd)
            objAdapter.Fill(dtTable)
            Return dtTable
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Dim objCmd As New MySqlCommand(strSQL, objCnn)
            objCmd.ExecuteNonQuery()
        End Sub

    End Class

End Namespace

Namespace Global.POSMySQL.GlobalFunctions

    Public Class MyDateTime

        Public Function FormatDateTime(ByVal DateValue As Object, ByVal FormatType As String) As String
            If FormatType = "DateOnly" Then
                Return Format(DateValue, "yyyy-MM-dd")
            End If
            Return Format(DateValue, "yyyy-MM-dd HH:mm:ss")
        End Function

    End Class

    Public Class FormatText

        ' The printed receipt number: document-type header, year, two-digit month, "/" and the receipt id in six digits.
        Public Function GetReceiptHeader(ByVal Header As String, ByVal ReceiptYear As Integer, ByVal ReceiptMonth As Integer, ByVal ReceiptID As Integer) As String
            Return Header & ReceiptYear.ToString & Format(ReceiptMonth, "00") & "/" & Format(ReceiptID, "000000")
        End Function

    End Class

End Namespace
