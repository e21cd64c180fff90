Namespace ClsWebInventory
    Public Class Shops
        Public Shared Sub ClearCurrentStaffAccessDocument(ByVal dbUtil As POSMySQL.DBConnection.CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer)
            dbUtil.sqlExecute("DELETE FROM currentstaffaccessdocument WHERE StaffID=@p0", cnn, staffID)
        End Sub

        ''' <summary>
        ''' Same as above for the batch table; the two deletes are separate calls.
        ''' </summary>
        Public Shared Sub ClearCurrentStaffAccessDocumentBatch(ByVal dbUtil As POSMySQL.DBConnection.CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer)
            dbUtil.sqlExecute("DELETE FROM currentstaffaccessdocumentbatch WHERE StaffID=@p0", cnn, staffID)
        End Sub
    End Class
End Namespace
