Imports System.Data.SqlClient

' The dispatch start: checks the user as mLoginNew does and opens Masterdata for the unit.
Partial Public Class Login
    Inherits System.Web.UI.Page
    Protected WithEvents form1 As HtmlForm
    Protected WithEvents UserName, pwd, Unit As TextBox
    Protected WithEvents btnlogin As Button

    ''' <summary>
    ''' Runs on every request, postbacks included, so FILE_NAME and Current_Date are set and Main()
    ''' is called before btnlogin_Click runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        FILE_NAME = Server.MapPath("") + "\Info.Inf"
        Current_Date = Format(Today, "yyyy/MMM/dd")
        Main()
    End Sub

    Protected Sub btnlogin_Click(sender As Object, e As EventArgs) Handles btnlogin.Click
        Dim loginCon As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("connecttoghf").ConnectionString)
        Dim loginCmd As SqlCommand = New SqlCommand("SELECT top 1 Password from Inst_User_tab where UID= @UID and Password = @Password", loginCon)
        loginCmd.Parameters.AddWithValue("@UID", UserName.Text)
        loginCmd.Parameters.AddWithValue("@Password", pwd.Text)
        loginCon.Open()
        ' ExecuteScalar gives Nothing when no row matches, so found is False; a match also needs
        ' the stored Password to equal pwd.Text as text.
        Dim found As Boolean = Equals(loginCmd.ExecuteScalar(), pwd.Text)
        loginCon.Close()
        If found = False Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "alert", "<script type = 'text/javascript'>window.onload=function(){return confirm('Wrong UserID or Password.')};</script>")
            Exit Sub
        End If
        ' Reached only after a match. The session entry is keyed by the user name itself.
        ' Masterdata receives the unit and the user encrypted with QueryKey, and the form values
        ' are kept (True).
        Units = Unit.Text
        Session.Item(UserName.Text) = UserName.Text
        Server.Transfer("Masterdata.aspx?ComingFrom=Login&UNT=" + Encrypt(Unit.Text, QueryKey) + "&USR=" + Encrypt(Trim(UserName.Text), QueryKey), True)
    End Sub
End Class
