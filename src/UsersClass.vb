Namespace POSMySQL.UsersClass
    Public Class CStaffs
        ''' <summary>
        ''' An empty table means no login and password match; the password is compared verbatim with
        ''' StaffPassword, so it must be in the stored form.
        ''' </summary>
        Public Function CheckStaff(ByVal userName As String, ByVal hashedPassword As String, ByVal cnn As MySqlConnection) As DataTable
            Return New POSMySQL.DBConnection.CDBUtil().List("SELECT StaffID, StaffFirstName, StaffLastName, StaffRoleID, LangID FROM staffs WHERE StaffLogin=@p0 AND StaffPassword=@p1", cnn, userName, hashedPassword)
        End Function
    End Class

    Public Class CStaffRole
    End Class
End Namespace
