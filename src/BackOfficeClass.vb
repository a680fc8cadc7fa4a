' The configuration classes of the back office that stReports calls, written for this project: preferences and document types.
Imports MySql.Data.MySqlClient

Namespace Global.BackOfficeClass.Configuration

    ''' <summary>
    ''' GetDocType sends these values to the database as plain integers through CInt, so each number
    ''' must equal a DocumentTypeID stored in the DocumentType table.
    ''' </summary>
    Public Enum DocumentType
        TaxInvoice = 1
        TaxInvoiceCopy = 2
    End Enum

    Public Class CPreferences

        ''' <summary>
        ''' Returns every column of the Property rows with this id, through a parameter rather than
        ''' pasted text; an unknown id gives an empty table, not an error.
        ''' </summary>
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim objCmd As New MySqlCommand("select * from Property where PropertyID=@PropertyID", objCnn)
            objCmd.Parameters.AddWithValue("@PropertyID", PropertyID)
            Return New POSMySQL.POSControl.CDBUtil().List(objCmd)
        End Function

    End Class

    Public Class CCategory

        ''' <summary>
        ''' All four keys must match, so a type stored under another computer or language is not
        ''' returned and the caller gets an empty table.
        ''' </summary>
        Public Function GetDocType(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As DocumentType, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim objCmd As New MySqlCommand("select * from DocumentType where ShopID=@ShopID AND ComputerID=@ComputerID AND DocumentTypeID=@DocumentTypeID AND LangID=@LangID", objCnn)
            objCmd.Parameters.AddWithValue("@ShopID", ShopID)
            objCmd.Parameters.AddWithValue("@ComputerID", ComputerID)
            objCmd.Parameters.AddWithValue("@DocumentTypeID", CInt(DocumentTypeID))
            objCmd.Parameters.AddWithValue("@LangID", LangID)
            Return New POSMySQL.POSControl.CDBUtil().List(objCmd)
        End Function

    End Class

End Namespace
