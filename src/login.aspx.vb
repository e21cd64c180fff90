Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports MySql.Data.MySqlClient

Imports System.Data
Imports System.Configuration
Imports POSMySQL.POSControl
Imports POSMySQL.DBConnection
Imports POSMySQL.UsersClass
Imports POSMySQL.HotelClass
Imports System.Web.Security
Imports BackOfficeClass.Configuration

Imports BackOfficeClass.Parameters
Imports ClsWebInventory

''' <summary>
''' A login page that checks a staff user's name and password against the database, stores the staff
''' details in session and sends the user on with a forms-authentication cookie. Page_Load opens one
''' MySQL connection per request, and GetInventoryName, GetLanguage and btnLogIn_Click all use it
''' before Page_Unload closes it. On the first request the page fills the language list and looks up
''' the shop from the DBShopId app setting. The hidden shopid value posts back with the form, and
''' the login handler refuses to continue while it is 0.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Replaced in Page_Load and closed in Page_Unload, so every query in the request goes through
    ''' this one connection.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim getCnn As New CDBUtil
    Dim getData As New CStaffs
    Dim getInfo As New CStaffRole
    ''' <summary>
    ''' Filled only after a successful login, then added to the redirect URL as its query string.
    ''' </summary>
    Dim pms_url As String = ""
    Protected WithEvents txtUsr As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPwd As System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents ddlLanguage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkPersist As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Tr1 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents btnLogIn As System.Web.UI.WebControls.Button
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents outMessage As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtShop As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents shopid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents showLogin As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents RegisterText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return DirectCast(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' Runs on every request, postbacks included, so the click handler also has an open
            ' connection. Any failure is shown in outMessage and does not stop the page.
            objCnn = getCnn.EstablishConnection()
            RegisterText.Visible = False
            showLogin.Visible = True
            ' Only the first request loads the dropdown and shop fields. On later postbacks their
            ' values come back with the posted form.
            If Not Page.IsPostBack Then
                GetLanguage()
                GetInventoryName()

            End If
        Catch ex As Exception
            outMessage.InnerHtml = ex.Message
        End Try


    End Sub
    Public Sub GetInventoryName()
        Dim dt As New DataTable
        Dim strCon As String = ""
        ' Both conditions use the same setting, so with DBShopId=5 the filter becomes "WHERE
        ' a.ViewFromProductLevelID=5 AND a.InventoryID=5".
        strCon = strCon & " WHERE  a.ViewFromProductLevelID=" & ConfigurationSettings.AppSettings.Item("DBShopId") & " AND a.InventoryID=" & ConfigurationSettings.AppSettings.Item("DBShopId")
        ' The inner join drops inventories that have no staffroleaccessinventory rows. DISTINCT
        ' merges the repeats the join makes for each role.
        dt = getCnn.List("SELECT DISTINCT inventoryid,inventoryname FROM inventoryview a INNER JOIN staffroleaccessinventory b ON a.inventoryid=b.ProductLevelID  " & strCon, objCnn)
        If dt.Rows.Count > 0 Then
            If IsDBNull(dt.Rows(0)("inventoryname")) = False Then
                txtShop.Value = dt.Rows(0)("inventoryname")
                shopid.Value = dt.Rows(0)("inventoryid")

            Else
                ' A shopid of 0 marks "no shop", and btnLogIn_Click then blocks the login.
                txtShop.Value = "Shop Name"
                shopid.Value = 0
            End If


        Else
            shopid.Value = 0
            txtShop.Value = "Shop Name"
        End If

    End Sub
    Protected Sub btnLogIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogIn.Click
        Try
            Response.Clear()
            ' The session is emptied before the credentials are checked, so a failed attempt also
            ' loses any earlier session values.
            Session.Clear()

            Dim uName As String = txtUsr.Value
            Dim passWd As String = txtPwd.Value
            ' The hidden field's string is converted to a number for this check, so "0" blocks the
            ' login.
            If shopid.Value = 0 Then
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!!.. Shop not found. Please check ShopID in web.config');", True)
                Exit Sub
            End If

            ' Only this hash reaches CheckStaff; the plain password is never passed on.
            Dim passHashed As String = FormsAuthentication.HashPasswordForStoringInConfigFile(passWd, "SHA1")
            Dim isValid As Boolean = False, lang As Integer = 0, staffID As Integer, roleID As Integer
            Dim FULLName As String = "", redirectUrl As String = ""
            Dim dtStaff As New DataTable, dt As New DataTable
            Dim currDate As Date = Now.Date, EstimateDate As Date
            ' Errors in this cleanup are swallowed, so the login still goes ahead when the table
            ' or its date is missing.
            Try
                dt = getCnn.List("SELECT * FROM Zenvovex_ConfigEstimateDate", objCnn)
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0)("EstimateDate")) Then
                        EstimateDate = dt.Rows(0)("EstimateDate")
                        ' Only whole days are compared. On the estimate day itself the data stays,
                        ' and from the next day on the three tables are emptied at each login.
                        If currDate > EstimateDate Then
                            getCnn.sqlExecute("DELETE FROM Zenvovex_forecast;", objCnn)
                            getCnn.sqlExecute("DELETE FROM Zenvovex_EstimatePurchase;", objCnn)
                            getCnn.sqlExecute("DELETE FROM Zenvovex_EstimatePurchaseByUnitSetting;", objCnn)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Only the first returned row supplies the name, role, language and ID.
            dtStaff = getData.CheckStaff(uName, passHashed, objCnn)
            If dtStaff.Rows.Count > 0 Then
                isValid = True
                FULLName = dtStaff.Rows(0)("StaffFirstName") & " " & dtStaff.Rows(0)("StaffLastName")
                roleID = CInt(dtStaff.Rows(0)("StaffRoleID"))
                lang = CInt(dtStaff.Rows(0)("LangID"))
                staffID = CInt(dtStaff.Rows(0)("StaffID"))
            End If
            ' These run whether or not the user is valid. When no staff row was found, staffID is
            ' still the Integer default of 0.
            Shops.ClearCurrentStaffAccessDocument(getCnn, objCnn, staffID)
            Shops.ClearCurrentStaffAccessDocumentBatch(getCnn, objCnn, staffID)
            If isValid = True Then
                Session("StaffName") = FULLName
                Session("StaffRole") = roleID

                ' A choice of 1 or 2 overrides the staff's stored language. "Default" (0), or any
                ' other value, keeps the LangID read from the staff row.
                If ddlLanguage.SelectedValue = 1 Then
                    Session("LangID") = 1
                    lang = 1
                ElseIf ddlLanguage.SelectedValue = 2 Then
                    Session("LangID") = 2
                    lang = 2
                Else
                    Session("LangID") = lang
                End If
                Session("StaffID") = staffID

                FormsAuthentication.SetAuthCookie(uName, chkPersist.Checked)
                ' The cookie is persistent only when chkPersist is ticked, and the same flag is
                ' passed to GetRedirectUrl.
                redirectUrl = FormsAuthentication.GetRedirectUrl(uName, chkPersist.Checked)
                ' With lang 1, role 3, staff 7 and DBShopId 5, this gives
                ' "LangID=1&StaffRoleID=3&StaffID=7&InvenID=5".
                pms_url = "LangID=" & lang.ToString & "&StaffRoleID=" & roleID.ToString & "&StaffID=" & staffID.ToString & "&InvenID=" & ConfigurationSettings.AppSettings.Item("DBShopId")
                ' Uses "&" when the redirect already has a query string and "?" otherwise.
                redirectUrl = redirectUrl & If(redirectUrl.Contains("?"), "&", "?") & pms_url

                ' Passing False lets the page lifecycle finish, so Page_Unload still closes the
                ' connection.
                Response.Redirect(redirectUrl, False)
            Else
                outMessage.InnerHtml = "<b>Invalid credentials</b> please re-enter..."
            End If
        Catch ex As Exception
            outMessage.InnerHtml = ex.Message
        End Try
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' Runs at the end of every request and closes the connection that Page_Load opened.
        objCnn.Close()
    End Sub
    Sub GetLanguage()
        Dim dt As New DataTable
        dt = getCnn.List("select * from language where IsAvailable=1", objCnn)
        ddlLanguage.Items.Clear()
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim item As New ListItem
                item.Value = dt.Rows(i)("LangID")
                item.Text = dt.Rows(i)("LangName")
                ddlLanguage.Items.Add(item)
            Next
        End If
        ' Inserted after the loop so it sits first and is selected by default. Its value of 0
        ' tells the login to use the staff's own language.
        ddlLanguage.Items.Insert(0, "Default")
        ddlLanguage.Items(0).Value = 0
    End Sub

End Class
