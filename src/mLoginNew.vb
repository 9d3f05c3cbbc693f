Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration
Imports System.Web

Partial Public Class mLoginNew
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Hold the chosen customer, station and user ID for this request only; they are filled in by
    ''' btnlogin_Click.
    ''' </summary>
    Private pCompanyName As String
    Private pStationName As String
    Private LoginUser As String
    ''' <summary>
    ''' Builds a script that opens a confirm dialog with msg once the browser window has loaded; msg
    ''' goes inside a single-quoted script string. The block is registered under the key "alert", so
    ''' only the first message registered in a request is emitted.
    ''' </summary>
    Public Sub ShowPopUpMsg(ByVal msg As String)
        Dim sb As New StringBuilder()
        sb.Append("<script type = 'text/javascript'>")
        sb.Append("window.onload=function(){")
        sb.Append("return confirm('")
        sb.Append(msg)
        sb.Append("')};")
        sb.Append("</script>")
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "alert", sb.ToString())
    End Sub
    ''' <summary>
    ''' Runs on every request, postbacks included, before any click handler. It sets the shared file
    ''' path and a date string (four-digit year, short month name, two-digit day) before calling
    ''' Main.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        FILE_NAME = Server.MapPath("") + "\Info.Inf"
        Current_Date = Format(Today, "yyyy/MMM/dd")
        Main()
    End Sub
    ''' <summary>
    ''' Checks the user ID and password, then resolves the user's customer and station into the
    ''' lists. On success it saves them in session and transfers to the demand page with the station
    ''' and user encrypted in the query string.
    ''' </summary>
    Protected Sub btnlogin_Click(sender As Object, e As EventArgs) Handles btnlogin.Click

        Dim sdrNew1 As SqlDataReader
        Dim found As Boolean = False
        Dim loginCon As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("connecttoghf").ConnectionString)
        Dim loginCmd As SqlCommand = New SqlCommand("SELECT   top 1  CompanyId, BranchID, UID, Password from        Inst_User_tab where UID= @UID  and Password = @Password", loginCon)
        loginCmd.CommandType = CommandType.Text
        loginCmd.Parameters.AddWithValue("@UID", UserName.Text)
        loginCmd.Parameters.AddWithValue("@Password", pwd.Text)
        loginCon.Open()
        ' CloseConnection makes closing the reader also close loginCon.
        sdrNew1 = loginCmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' TOP 1 means this loop runs at most once.
        Do While sdrNew1.Read
            If sdrNew1("Password") = pwd.Text Then
                found = True
                LoginUser = UserName.Text
                ' The session key is the user ID itself.
                Session.Item(UserName.Text) = UserName.Text

                Call CompanyName(UserName.Text)
                ' CompanyName leaves Customer with no selected item when the lookup finds nothing
                ' or fails.
                If Customer.SelectedItem Is Nothing Then found = False : Exit Do
                pCompanyName = Customer.SelectedItem.ToString
                ' Customer.Text is passed as the company code.
                Call Company_StationName(Customer.Text, UserName.Text)
                If StationName.SelectedItem Is Nothing Then found = False : Exit Do
                pStationName = StationName.SelectedItem.ToString
                HttpContext.Current.Session("CustomerName") = pCompanyName
                HttpContext.Current.Session("Station") = pStationName
                HttpContext.Current.Session("UsrID") = UserName.Text
                If found = True Then
                    ' The reader is closed here because Server.Transfer does not return to this
                    ' method.
                    sdrNew1.Close()
                    Server.Transfer("CustomerDemandNew.aspx?ComingFrom=mLoginNew&STN=" + Encrypt(StationName.SelectedItem.ToString, QueryKey) + "&USR=" + Encrypt(Trim(UserName.Text), QueryKey), True)
                End If
            End If
        Loop
        sdrNew1.Close()
        If found = False Then
            ShowPopUpMsg("Wrong UserID or Password.")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Fills Customer with the company whose card code equals the last four characters of the
    ''' user's CompanyId. Its value is "CL" plus that code, so card code 0123 yields "CL0123".
    ''' </summary>
    Private Sub CompanyName(ByVal _usrid As String)

        Dim con As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("connecttoghf").ConnectionString)
        Dim cmd As SqlCommand
        Dim SQL As String
        SQL = "SELECT cardname as company,'CL'+cardcode as CardCode from [Vw_GetInst] where cardcode=(SELECT     right(CompanyId,4) from        Inst_User_tab where UID= @UID)"
        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@UID", _usrid)
        cmd.Connection = con
        Try

            con.Open()
            ' The reader is bound directly. The catch below swallows any error and clears the data
            ' source, so the caller must check SelectedItem.
            Customer.DataSource = cmd.ExecuteReader
            Customer.DataTextField = "company"
            Customer.DataValueField = "CardCode"
            Customer.DataBind()
            Customer.SelectedIndex = 0

        Catch ex As Exception
            con.Close()
            cmd.Dispose()
            Customer.DataSource = Nothing
        Finally
            con.Close()
            cmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Lists the user's branches whose CompanyId equals the last six characters of _company. For
    ''' "CL0123" that is the whole string "CL0123", matching the value built by CompanyName.
    ''' </summary>
    Private Sub Company_StationName(ByVal _company As String, ByVal _usrid As String)

        Dim myconnect As SqlConnection
        Dim mycommand As SqlCommand
        Dim SQL As String
        SQL = "SELECT    BranchID, CompanyId from        Inst_User_tab where UID= @UID and    CompanyId=right(@Company,6)"
        myconnect = New SqlConnection(ConfigurationManager.ConnectionStrings("connecttoghf").ConnectionString)
        mycommand = New SqlCommand
        mycommand.CommandType = CommandType.Text
        mycommand.CommandText = SQL
        mycommand.Parameters.AddWithValue("@UID", _usrid)
        mycommand.Parameters.AddWithValue("@Company", _company)
        mycommand.Connection = myconnect

        Try
            myconnect.Open()
            StationName.DataSource = mycommand.ExecuteReader
            StationName.DataTextField = "BranchID"
            StationName.DataValueField = "CompanyId"
            StationName.DataBind()

        Catch ex As Exception
            myconnect.Close()
            mycommand.Dispose()

            StationName.DataSource = Nothing
        Finally
            myconnect.Close()
            mycommand.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Empty handler.
    ''' </summary>
    Protected Sub StationName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles StationName.SelectedIndexChanged
    End Sub
End Class
