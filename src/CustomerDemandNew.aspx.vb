Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Each request gets a new instance of this page, so its fields start over every time. Anything
''' that must survive a round trip is kept in Session, in the query string or in the controls.
''' </summary>
Public Class CustomerDemandPage
    Inherits System.Web.UI.Page
    Protected WithEvents CustomerDemandNew As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents login_user As Global.System.Web.UI.WebControls.Label
    Protected WithEvents login_Company As Global.System.Web.UI.WebControls.Label
    Protected WithEvents login_Station As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dtp_DocDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dtp_DeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnlogout As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents txtFind As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnFind As Global.System.Web.UI.WebControls.Button
    Protected WithEvents LBLMsg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents GridView2 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lt_msg As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A ComingFrom value of "SaleOrder" marks a return from the preview page. LoadItem then binds
    ''' dtItem instead of querying the item catalog.
    ''' </summary>
    Dim ComingFrom, station, usr, BusPat As String
    ''' <summary>
    ''' This stays "#" until Mastertable sets it. Detailtable writes every detail row under this
    ''' value, so Mastertable must run first.
    ''' </summary>
    Dim OrderNo As String = "#"
    Dim IsnotFirstTimeLoad As Boolean
    Dim LoadReport As Boolean = False
    ''' <summary>
    ''' The customer's card code, taken from the "---" suffix of CustomerName or looked up by name.
    ''' It filters the catalog and goes into each master row.
    ''' </summary>
    Dim StrCardcode As String = ""
    ''' <summary>
    ''' Only CheckDemandPending sets this; together with IsPostBack it picks the Page_Load branch.
    ''' </summary>
    Dim IsPendingDemand As Boolean = False
    Dim pCompanyName As String
    ''' <summary>
    ''' Grid rows, either rebuilt from Session("Grid") by DrawDatatableProgrammatically or filled
    ''' from the catalog by LoadItem.
    ''' </summary>
    Dim dtItem As New DataTable
    Dim grd As String = ""
    ''' <summary>
    ''' Runs before any click handler. It resolves the company and card code, runs
    ''' CheckDemandPending, and then takes one of four first-load or postback branches.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Page.Session.Timeout = 20
        'region Decleration

        login_Station.Text = CType(Session("Station"), String)
        ' Session values fill these labels first. CheckDemandPending matches on them, because the
        ' decrypted STN and USR values are only put in later.
        login_user.Text = CType(Session("UsrID"), String)
        pCompanyName = CType(Session("CustomerName"), String)
        ComingFrom = Request.QueryString("ComingFrom")
        ' Returning from the preview: the order number was kept in Session("ONum").
        If ComingFrom = "SaleOrder" Then
            txtFind.Text = CType(Web.HttpContext.Current.Session("ONum"), String)
        End If

        ' End Region
        'region Fill Company and Company.Cardcode

        Dim sArray() As String = New String(2) {}
        ' Nothing compares equal to String.Empty here. On this path login_Company stays unset and
        ' CheckDemandPending never runs, so IsPendingDemand stays False.
        If pCompanyName = String.Empty Then
            StrCardcode = RunScalare("select top 1 companyid from [Inst_User_tab] where [BranchID]='" & SqlText(login_Station.Text) & "'")
            pCompanyName = RunScalare("select [CardName] from [dbo].[OCRD] where CardCode='" & SqlText(StrCardcode) & "'")
            sArray(0) = pCompanyName
            sArray(1) = StrCardcode
        Else
            ' The "NAME---CODE" form: for "ACME---C001", Split gives sArray(0) = "ACME" and
            ' sArray(1) = "C001".
            If pCompanyName.IndexOf("---") <> -1 Then
                sArray = Split(pCompanyName, "---")
            Else
                sArray(0) = pCompanyName
                ' Only a name is present: the code comes from an exact CardName match, or is ""
                ' when no row matches.
                sArray(1) = RunScalare("select CardCode from [dbo].[OCRD] where CardName='" & SqlText(pCompanyName.Trim) & "'")
            End If
            login_Company.Text = sArray(0)
            StrCardcode = sArray(1)
            If LoadReport = True Then
                Exit Sub
            End If
            ' This must follow the assignment to login_Company, since its queries match on that
            ' label.
            CheckDemandPending()
        End If
        ''Endregion
        If Not IsPostBack And IsPendingDemand = False Then ''For Normal Load First Time with Grid.
            dtp_DocDate.Text = Date.Now.ToString("yyyy-MM-dd")
            dtp_DeliveryDate.Text = Date.Now.AddDays(1).ToString("yyyy-MM-dd")
            ComingFrom = Request.QueryString("ComingFrom")
            ' Expects STN and USR in the query string, produced by Encrypt with the same QueryKey.
            login_Station.Text = Decrypt(Request.QueryString("STN"), QueryKey)
            login_user.Text = Decrypt(Request.QueryString("USR"), QueryKey)
            If Not txtFind.Text = String.Empty Then
                Web.HttpContext.Current.Session("ONum") = txtFind.Text
            End If
            login_Company.Text = sArray(0)
            StrCardcode = sArray(1)
            If Web.HttpContext.Current.Session("Grid") <> "" Then
                DrawDatatableProgrammatically()
            End If

            ' Binds dtItem when ComingFrom is "SaleOrder"; otherwise refills it from the catalog
            ' with zero quantities.
            LoadItem()
        ElseIf Not IsPostBack And IsPendingDemand = True And Request.QueryString("ComingFrom") <> "SaleOrder" Then
            If Not txtFind.Text = String.Empty Then
                Web.HttpContext.Current.Session("ONum") = txtFind.Text
            End If
            dtp_DocDate.Text = Date.Now.ToString("yyyy-MM-dd")
            dtp_DeliveryDate.Text = Date.Now.AddDays(1).ToString("yyyy-MM-dd")
            ComingFrom = Request.QueryString("ComingFrom")

            login_Station.Text = Decrypt(Request.QueryString("STN"), QueryKey)
            login_user.Text = Decrypt(Request.QueryString("USR"), QueryKey)
            login_Company.Text = sArray(0)
            StrCardcode = sArray(1)
            ' GetOrderNumber matches on the labels set just above, so they must be set first.
            GetOrderNumber(txtFind.Text)

        ElseIf Not IsPostBack And IsPendingDemand = True And Request.QueryString("ComingFrom") = "SaleOrder" Then

            ' First load with a pending order, coming back from the preview: the grid comes from
            ' the session rather than the database.
            dtp_DocDate.Text = Date.Now.ToString("yyyy-MM-dd")
            dtp_DeliveryDate.Text = Date.Now.AddDays(1).ToString("yyyy-MM-dd")
            ComingFrom = Request.QueryString("ComingFrom")

            login_Station.Text = Decrypt(Request.QueryString("STN"), QueryKey)
            login_user.Text = Decrypt(Request.QueryString("USR"), QueryKey)
            ' The ONum value sent by the preview's back button replaces the number
            ' CheckDemandPending found.
            If (Request.QueryString("ONum") <> vbNullString) Then
                txtFind.Text = Decrypt(Request.QueryString("ONum"), QueryKey)
            End If

            If Not txtFind.Text = String.Empty Then
                Web.HttpContext.Current.Session("ONum") = txtFind.Text
            End If
            login_Company.Text = sArray(0)
            StrCardcode = sArray(1)
            ' Session("Grid") must hold the string that Button1 stored; LoadItem then binds the
            ' rebuilt dtItem.
            DrawDatatableProgrammatically()
            LoadItem()
        ElseIf IsPostBack And IsPendingDemand = True Then
            ' Load runs before the click event, so btnSave and Button1 see these reset dates, not
            ' the posted ones.
            dtp_DocDate.Text = Date.Now.ToString("yyyy-MM-dd")
            dtp_DeliveryDate.Text = Date.Now.AddDays(1).ToString("yyyy-MM-dd")
            ComingFrom = Request.QueryString("ComingFrom")
            login_Station.Text = Decrypt(Request.QueryString("STN"), QueryKey)
            login_user.Text = Decrypt(Request.QueryString("USR"), QueryKey)
            txtFind.Text = Session("ONum")
            login_Company.Text = sArray(0)
            StrCardcode = sArray(1)
        End If
        If IsPostBack = True And IsPendingDemand = False Then
            login_Station.Text = Decrypt(Request.QueryString("STN"), QueryKey)
            login_user.Text = Decrypt(Request.QueryString("USR"), QueryKey)
            If Not txtFind.Text = String.Empty Then
                ShowPopUpMsg("Need to Produce Current Order")
            Else
                ShowPopUpMsg("Select Correct OrderNumber")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Queues a confirm() box that appears once the browser page loads. msg goes unchanged into a
    ''' single-quoted script string, so it must hold no single quote or line break.
    ''' </summary>
    Public Sub ShowPopUpMsg(ByVal msg As String)
        Dim stb As New StringBuilder()
        stb.Append("<script type = 'text/javascript'>")
        stb.Append("window.onload=function(){")
        stb.Append("return confirm('")
        stb.Append(msg)
        stb.Append("')};")
        stb.Append("</script>")
        ' A block already registered under this type and key is kept, so only the first message of
        ' a request is shown.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "alert", stb.ToString())
    End Sub
    ''' <summary>
    ''' Master before detail: on Add, Mastertable sets OrderNo, which every detail row needs.
    ''' </summary>
    Private Sub SaveData(ByVal action As String)
        Mastertable(action)
        Detailtable(action)
    End Sub
    ''' <summary>
    ''' Builds one EXEC text for SP_Inst_Master_Trans per action: 'I' for Add, 'U' for Edit, 'D' for
    ''' Del. The dates written are Date.Now in the server's culture format.
    ''' </summary>
    Private Sub Mastertable(ByVal action As String)
        Dim strstation As String = login_Station.Text
        If action = "Add" Then
            Dim strQuery As String = ""
            Using command As New SqlCommand()
                command.CommandType = CommandType.Text
                command.CommandText = "SP_Inst_Master_Trans"

                strQuery &= " exec SP_Inst_Master_Trans @TrandsType='I', @OrderNo=0,@ODate='" & SqlText(dtp_DocDate.Text) & "',@DeliveryDate='" & SqlText(dtp_DeliveryDate.Text) & "',@CardCode='" & SqlText(StrCardcode) & "',@CardName='" & SqlText(login_Company.Text) & "',@Station='" & SqlText(login_Station.Text) & "',@Downloaded=0,@UserId='" & SqlText(login_user.Text) & "',@CreateDate='" & Date.Now & "',@UpdateDate='" & Date.Now & "'"
                strQuery += vbCrLf
            End Using
            ' The procedure's result rows carry the new OrderNo. The last row read wins, and with
            ' no rows OrderNo stays "#".
            Dim rdr As SqlDataReader = RunQry(strQuery)
            If (rdr.HasRows) Then

                While rdr.Read
                    OrderNo = rdr.Item("OrderNo")

                End While
            End If

            ' RunQry opens the reader with CloseConnection, so closing the reader also frees the
            ' connection.
            rdr.Close()

        ElseIf action = "Edit" Then
            Dim strQuery As String = ""
            OrderNo = txtFind.Text
            ' Reads the stored header of the order in txtFind; the stored dates replace the ones
            ' on the page.
            Dim rdr As SqlDataReader = RunQry(" SELECT ODate,DeliveryDate,CardCode ,CardName,Station,UserId  FROM [Inst_Order_Master]where OrderNo='" & SqlText(OrderNo) & "'")
            While rdr.Read
                dtp_DocDate.Text = Format(rdr.Item("ODate"), "yyyy-MM-dd")
                dtp_DeliveryDate.Text = Format(rdr.Item("DeliveryDate"), "yyyy-MM-dd")
                ' The labels get prefixes of 10, 14 and 13 characters, which the update below cuts
                ' off again.
                login_Company.Text = "Company : " & rdr.Item("CardName")
                pCompanyName = login_Company.Text
                login_Station.Text = "WorkStation : " & rdr.Item("Station")
                strstation = login_Station.Text
                login_user.Text = "LogIn User : " & rdr.Item("UserId")
                usr = login_user.Text
            End While
            rdr.Close()


            Using command As New SqlCommand()
                command.CommandType = CommandType.Text
                command.CommandText = "SP_Inst_Master_Trans"
                ' For example, "Company : ACME" has length 14, so Substring(10, 14 - 10) gives
                ' "ACME". This requires the read above to have found the order.
                strQuery &= " exec SP_Inst_Master_Trans @TrandsType='U', @OrderNo='" & SqlText(OrderNo) & "',@ODate='" & SqlText(dtp_DocDate.Text) & "',@DeliveryDate='" & SqlText(dtp_DeliveryDate.Text) & "',@CardCode='" & SqlText(StrCardcode) & "',@CardName='" & SqlText(login_Company.Text.Substring(10, Len(pCompanyName) - 10)) & "',@Station='" & SqlText(login_Station.Text.Substring(14, Len(strstation) - 14)) & "',@Downloaded=0,@UserId='" & SqlText(login_user.Text.Substring(13, Len(usr) - 13)) & "',@CreateDate='" & Date.Now & "',@UpdateDate='" & Date.Now & "'"
                strQuery += vbCrLf
            End Using
            RunSP(strQuery)

        ElseIf action = "Del" Then
            Dim strQuery As String = ""
            OrderNo = txtFind.Text

            Using command As New SqlCommand()
                command.CommandType = CommandType.Text
                command.CommandText = "SP_Inst_Master_Trans"

                ' The card code sent here is the last six characters of the company label.
                strQuery &= " exec SP_Inst_Master_Trans  @TrandsType ='D',OrderNo='" & SqlText(OrderNo) & "',@ODate='" & SqlText(dtp_DocDate.Text) & "',@DeliveryDate='" & SqlText(dtp_DeliveryDate.Text) & "',@CardCode='" & SqlText(Right(login_Company.Text.Trim, 6)) & "',@CardName='" & SqlText(login_Company.Text.Substring(9, Len(pCompanyName) - 9)) & "',@Station='" & SqlText(login_Station.Text.Substring(14, Len(strstation) - 14)) & "',@Downloaded=0,@UserId='" & SqlText(login_user.Text.Substring(13, Len(usr) - 13)) & "',@CreateDate='" & Date.Now & "',@UpdateDate='" & Date.Now & "'"
                strQuery += vbCrLf
            End Using
            RunSP(strQuery)
        End If

    End Sub
    ''' <summary>
    ''' Turns every grid row into one EXEC line for SP_Inst_Detail_Trans and sends them all as one
    ''' batch through a single RunSP call.
    ''' </summary>
    Private Sub Detailtable(ByVal action As String)

        If action = "Add" Then
            Dim strQuery As String = ""
            For j = 0 To GridView2.Rows.Count - 1
                Dim field As TextBox
                ' Quantity comes from the row's Qty text box; cells 0, 1 and 3 hold the item code,
                ' the name and the price.
                field = DirectCast(GridView2.Rows(j).FindControl("Qty"), TextBox)
                Using command As New SqlCommand()
                    command.CommandType = CommandType.Text

                    ' Quantity passes through SqlNumber and goes in unquoted; the rate is the
                    ' price cell's text as displayed.
                    strQuery &= "exec SP_Inst_Detail_Trans  @TrandsType='I',@OrderNo='" & SqlText(OrderNo) & "', @ItemCode='" & SqlText(GridView2.Rows(j).Cells(0).Text) & "',@ItemName='" & SqlText(GridView2.Rows(j).Cells(1).Text) & "',@Quantity=" & SqlNumber(field.Text) & ",@Rate=" & GridView2.Rows(j).Cells(3).Text & ", @CreateDate='" & Date.Now & "',@UpdateDate='" & Date.Now & "'"
                    strQuery += vbCrLf
                End Using


            Next
            RunSP(strQuery)
            ' txtFind now holds the new number, so the next Save takes the Edit path.
            txtFind.Text = OrderNo
        ElseIf action = "Edit" Then
            Dim strQuery As String = ""
            For j = 0 To GridView2.Rows.Count - 1
                Dim field As TextBox = DirectCast(GridView2.Rows(j).FindControl("Qty"), TextBox)
                Using command As New SqlCommand()
                    command.CommandType = CommandType.Text

                    strQuery &= "exec SP_Inst_Detail_Trans  @TrandsType='U',@OrderNo='" & SqlText(OrderNo) & "', @ItemCode='" & SqlText(GridView2.Rows(j).Cells(0).Text) & "',@ItemName='" & SqlText(GridView2.Rows(j).Cells(1).Text) & "',@Quantity=" & SqlNumber(field.Text) & ",@Rate=" & GridView2.Rows(j).Cells(3).Text & ", @CreateDate='" & Date.Now & "', @UpdateDate='" & Date.Now & "'"
                    strQuery += vbCrLf
                End Using

            Next

            RunSP(strQuery)
        ElseIf action = "Del" Then

            Dim strQuery As String = ""
            For j = 0 To GridView2.Rows.Count - 1
                Dim field As TextBox = DirectCast(GridView2.Rows(j).FindControl("Qty"), TextBox)
                Using command As New SqlCommand()
                    command.CommandType = CommandType.Text

                    strQuery &= "exec SP_Inst_Detail_Trans  @TrandsType='D',@OrderNo='" & SqlText(OrderNo) & "', @ItemCode='" & SqlText(GridView2.Rows(j).Cells(0).Text) & "',@ItemName='" & SqlText(GridView2.Rows(j).Cells(1).Text) & "',@Quantity=" & SqlNumber(field.Text) & ",@Rate=" & GridView2.Rows(j).Cells(3).Text & ", @CreateDate='" & Date.Now & "',@UpdateDate='" & Date.Now & "'"
                    strQuery += vbCrLf
                End Using

            Next

            RunSP(strQuery)
        End If
    End Sub
    ''' <summary>
    ''' From the preview, this binds dtItem as it stands: the session rebuild if
    ''' DrawDatatableProgrammatically ran in this request, otherwise an empty table.
    ''' </summary>
    Sub LoadItem()
        If ComingFrom = "SaleOrder" Then

            GridView2.DataSource = dtItem
            GridView2.DataBind()
        Else
            If Not ComingFrom = "SaleOrder" Then
                Dim connection As New SqlConnection()
                dtItem.Rows.Clear()

                ' Selects the items listed for this card code in OSCN, with upper-cased names and
                ' '--' as the default unit. Prices come from price list 1 as money text, quantity
                ' is 0, and rows are ordered by numeric Substitute.
                Using command As New SqlCommand("SELECT     OSCN.ItemCode, UPPER(REPLACE(dbo.OITM.ItemName, NCHAR(34), '')) AS ItemName, UPPER(isnull(dbo.OITM.SalUnitMsr,'--')) as SKU, CONVERT(varchar, CAST((ITM1.Price) AS money), 1) as Price,0 as Quantity  FROM  ITM1 RIGHT OUTER JOIN OITM ON ITM1.ItemCode = OITM.ItemCode RIGHT OUTER JOIN OSCN ON OITM.ItemCode = OSCN.ItemCode and pricelist = 1 where oscn.cardcode=@CardCode  order by cast(Substitute as int)", connection)
                    command.Parameters.AddWithValue("@CardCode", StrCardcode.Trim)
                    ' This only sets the connection string; Fill opens the closed connection and
                    ' closes it again.
                    BuildConnectionFor(connection)
                    command.CommandType = CommandType.Text
                    Using adapter As New SqlDataAdapter(command)
                        adapter.Fill(dtItem)
                        GridView2.DataSource = dtItem
                        GridView2.DataBind()
                    End Using
                    connection.Close()
                    command.Dispose()
                End Using
            End If
        End If
    End Sub
    ''' <summary>
    ''' Page_Load has already run for this postback. Here the station comes from the session and the
    ''' user from USR.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        login_Station.Text = CType(Web.HttpContext.Current.Session("Station"), String)
        ' Query-string decoding turns '+' in Base64 text into spaces, so they are put back before
        ' decryption.
        login_user.Text = Decrypt(Replace(Request.QueryString("USR"), " ", "+"), QueryKey)

        ' An empty order number means a new order (Add); otherwise Edit runs when btnFind has a
        ' caption.
        If txtFind.Text = String.Empty Or txtFind.Text = "" Then
            SaveData("Add")
            ShowPopUpMsg("Saved Successfully.")
        ElseIf Not btnFind.Text = String.Empty Then
            SaveData("Edit")
            ShowPopUpMsg("Update Successfully.")
        End If
    End Sub
    ''' <summary>
    ''' Loads an order into the form. Only a header row whose user matches the label, compared
    ''' upper-cased, replaces the dates and labels and sets btnSave by Downloaded. The detail lines
    ''' are then bound to the grid.
    ''' </summary>
    Private Sub GetOrderNumber(ByVal OrdNo As String)

        Dim rdr As SqlDataReader = RunQry(" SELECT ODate,DeliveryDate,CardCode ,CardName,Station,upper(UserId)UserId,Downloaded  FROM [Inst_Order_Master]where OrderNo='" & SqlText(OrdNo) & "' and cardName='" & SqlText(login_Company.Text) & "' and Station='" & SqlText(login_Station.Text) & "' and UserId='" & SqlText(login_user.Text) & "' /*and Downloaded=1 and cast(ODate as date)=DATEADD(day,-1, cast(getdate() as date))*/")
        While rdr.Read

            If login_user.Text.ToUpper = rdr.Item("UserId") Then
                dtp_DocDate.Text = Format(rdr.Item("ODate"), "yyyy-MM-dd")
                dtp_DeliveryDate.Text = Format(rdr.Item("DeliveryDate"), "yyyy-MM-dd")
                login_Company.Text = rdr.Item("CardName")
                login_Station.Text = rdr.Item("Station")
                login_user.Text = rdr.Item("UserId")

                ' Downloaded = 1 switches saving off and shows the notice; any other value
                ' switches saving on and hides the notice.
                If rdr.Item("Downloaded") = 1 Then
                    btnSave.Enabled = False
                    lt_msg.Visible = True
                    lt_msg.Text = "<font size=6 color=red> Order Number: " + Me.txtFind.Text + " is now proceed to production unable to change the quantity of previous demand." & vbCrLf & " Please contact to our represntative Mr. Daniel (CRO) +00-000-0000001. OR Mr. Robert (OE) +00-000-0000002.  </font>"
                Else
                    btnSave.Enabled = True
                    lt_msg.Visible = False
                End If

            End If
        End While

        rdr.Close()
        Dim connection As New SqlConnection()
        ' Uses the labels as rewritten above. An order with no matching rows leaves the grid
        ' empty.
        Using command As New SqlCommand("select   ODate,DeliveryDate,ItemCode,ItemName,UoM as SKU,Rate as Price,Quantity as Quantity from [Inst_Order_Master] t1 inner join [Inst_Order_Detail] t2 on t1.OrderNo=t2.OrderNo where t1.OrderNo=@OrderNo and cardName=@CardName and t1.Station=@Station and UserId=@UserId/* and Downloaded=0 and cast(ODate asdate)=DATEADD(day,-1,cast(getdate() as date))*/", connection)
            command.Parameters.AddWithValue("@OrderNo", If(OrdNo, String.Empty))
            command.Parameters.AddWithValue("@CardName", login_Company.Text)
            command.Parameters.AddWithValue("@Station", login_Station.Text)
            command.Parameters.AddWithValue("@UserId", login_user.Text)
            command.CommandType = CommandType.Text
            BuildConnectionFor(connection)
            Using adapter As New SqlDataAdapter(command)
                Using ds As New DataSet()
                    adapter.Fill(ds)
                    GridView2.DataSource = ds.Tables(0)
                    GridView2.DataBind()
                End Using
            End Using
            connection.Close()
            command.Dispose()
        End Using

    End Sub
    Protected Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        Page.Session.Timeout = 20
        GetOrderNumber(txtFind.Text)

    End Sub

    ''' <summary>
    ''' Hands the order to the preview: the header values go to the session keys that
    ''' InvoiceReportNew reads.
    ''' </summary>
    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Page.Session.Timeout = 20
        Web.HttpContext.Current.Session("orderdate") = dtp_DocDate.Text
        Web.HttpContext.Current.Session("deliverydate") = dtp_DeliveryDate.Text
        Web.HttpContext.Current.Session("usr") = login_user.Text
        Web.HttpContext.Current.Session("company") = login_Company.Text
        Web.HttpContext.Current.Session("station") = login_Station.Text
        ' Today's order for this company and station, or "" when none exists.
        txtFind.Text = RunScalare("SELECT  [OrderNo] FROM [OnlineSalesOrders].[dbo].[Inst_Order_Master]  where [CardName]='" & SqlText(login_Company.Text) & "' and [Station]='" & SqlText(login_Station.Text) & "' and cast(ODate as date)=cast(getdate() as date)")
        If txtFind.Text.Length = 0 Then
            txtFind.Text = String.Empty
        End If
        Web.HttpContext.Current.Session("OrderNum") = txtFind.Text
        ' This fills grd, so it must run before the assignment to Session("Grid").
        GetDataFromGridView()
        Web.HttpContext.Current.Session("Grid") = grd
        ' With True, Server.Transfer keeps the posted form values for the target page.
        Server.Transfer("InvoiceReportNew.aspx?ComingFrom=OrdrFrm&OrderNo=" + txtFind.Text, True)
    End Sub
    Private Sub IsOrderConfirmd(ByVal LoadReport As Boolean)

    End Sub

    ''' <summary>
    ''' Appends "code,name,sku,price,qty;" for each row, e.g. "A1,BREAD,PCS,12.50,3;". Readers split
    ''' on ',' and ';', so no field may contain them.
    ''' </summary>
    Private Sub GetDataFromGridView()
        Dim itemcode As String
        Dim itemName As String
        Dim sku As String
        Dim qty As Integer
        For Each row As GridViewRow In GridView2.Rows
            itemcode = row.Cells(0).Text
            itemName = row.Cells(1).Text
            sku = row.Cells(2).Text
            ' Val reads the leading number, and Integer conversion rounds half to even: "2.5"
            ' gives 2, "3.5" gives 4, "" gives 0.
            qty = Val(TryCast(row.FindControl("Qty"), TextBox).Text)
            ' The price is read again from the catalog for each row, not taken from the grid cell.
            grd = grd & itemcode & "," & itemName & "," & sku & "," & GetItemprice(itemcode) & "," & qty & ";"
        Next
    End Sub
    ''' <summary>
    ''' Converts the money text, such as "1,234.00", to Decimal in the server's culture. The last
    ''' row wins, and the result is 0 when no row comes back.
    ''' </summary>
    Private Function GetItemprice(ByVal itemcode As String) As Decimal
        Dim itemprice As Decimal = 0.0
        Dim rdr As SqlDataReader = RunQry(" SELECT     OSCN.ItemCode,  CONVERT(varchar, CAST((ITM1.Price) AS money), 1) as Price  FROM  ITM1 RIGHT OUTER JOIN OITM ON ITM1.ItemCode = OITM.ItemCode RIGHT OUTER JOIN OSCN ON OITM.ItemCode = OSCN.ItemCode and pricelist = 1 where OSCN.ItemCode='" & SqlText(itemcode) & "'")

        While rdr.Read
            itemprice = rdr("price")
        End While
        rdr.Close()
        Return itemprice
    End Function
    ''' <summary>
    ''' Matches a display name of the form upper-cased name, three spaces, then the unit in
    ''' brackets, e.g. "BREAD   (PCS)". Returns "" when nothing matches.
    ''' </summary>
    Private Function GetItemCode(ByVal itemName As String) As String
        Dim ItemCode As String = ""
        Dim rdr As SqlDataReader = RunQry("SELECT     OSCN.ItemCode,  CONVERT(varchar, CAST((ITM1.Price) AS money), 1) as Price  FROM  ITM1 RIGHT OUTER JOIN OITM ON ITM1.ItemCode = OITM.ItemCode RIGHT OUTER JOIN OSCN ON OITM.ItemCode = OSCN.ItemCode and pricelist = 1 where UPPER(REPLACE(dbo.OITM.ItemName, NCHAR(34), ''))+'   ('+upper(isnull(SalUnitMsr,',,'))+')'='" & SqlText(itemName) & "'")
        While rdr.Read
            ItemCode = rdr("ItemCode")
        End While
        rdr.Close()
        Return ItemCode
    End Function
    Protected Sub btnlogout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnlogout.Click
        Server.Transfer("mLoginNew.aspx?", True)
    End Sub

    ''' <summary>
    ''' Looks for today's order created between '12:01' and '23:59'. Style 14 with char(5) keeps the
    ''' 24-hour hh:mi, compared as text: 15:45 falls inside, 09:30 does not. A header without detail
    ''' lines is deleted and does not count.
    ''' </summary>
    Private Function CheckDemandPending() As Boolean
        Dim success As Boolean = False
        Dim rdr As SqlDataReader = RunQry("select OrderNo from Inst_Order_Master where  CardCode=(select  top 1 CardCode  from OCRD where CardName='" & SqlText(login_Company.Text.Trim) & "') and UserId='" & SqlText(login_user.Text.Trim) & "' and Station='" & SqlText(login_Station.Text.Trim) & "' and cast(ODate as date) = cast(getdate() as date) and convert(char(5),createdate,14)  between  '12:01' and '23:59' /*'11:00' and '23:59'*/ ")
        While rdr.Read
            txtFind.Text = rdr("OrderNo").ToString
            success = True
        End While
        rdr.Close()
        If success Then
            If Not CheckDemandDetailIsExist() Then
                success = False
            End If
        End If
        IsPendingDemand = success
        Return success
    End Function
    ''' <summary>
    ''' The 1=0 condition returns the columns with no rows, giving an empty but shaped table.
    ''' </summary>
    Private Function GetTableItem(ByVal orderNum As String) As DataTable
        Dim DTT As New DataTable
        Dim connection As New SqlConnection()

        Using command As New SqlCommand("select   ItemCode,ItemName,Rate as Price,Quantity as Quantity from [Inst_Order_Master] t1 inner join [Inst_Order_Detail] t2 on t1.OrderNo=t2.OrderNo where   t1.OrderNo=@OrderNo and 1=0", connection)
            command.Parameters.AddWithValue("@OrderNo", If(orderNum, String.Empty))
            command.CommandType = CommandType.Text
            BuildConnectionFor(connection)
            Using adapter As New SqlDataAdapter(command)
                adapter.Fill(DTT)
            End Using
            connection.Close()
            command.Dispose()
        End Using
        Return DTT
    End Function
    ''' <summary>
    ''' With "A1,X,P,1.5,2;B2,Y,Q,3,1;", Split gives three parts, the last one empty, so the loop to
    ''' Length - 2 adds two rows.
    ''' </summary>
    Private Sub DrawDatatableProgrammatically()

        dtItem = New DataTable("dtItem")
        'DataColumn(s)
        Dim dcItemCode As New DataColumn("Itemcode")
        dcItemCode.DataType = System.Type.GetType("System.String")
        Dim dcItemName As New DataColumn("ItemName")
        dcItemName.DataType = System.Type.GetType("System.String")
        Dim dcSku As New DataColumn("SKU")
        dcSku.DataType = System.Type.GetType("System.String")
        Dim dcPrice As New DataColumn("Price")
        dcPrice.DataType = System.Type.GetType("System.Decimal")
        Dim dcQty As New DataColumn("Quantity")
        dcQty.DataType = System.Type.GetType("System.Int32")

        'Add columns to the table
        dtItem.Columns.Add(dcItemCode)
        dtItem.Columns.Add(dcItemName)
        dtItem.Columns.Add(dcSku)
        dtItem.Columns.Add(dcPrice)
        dtItem.Columns.Add(dcQty)
        'Create a new row
        Dim gridText As String = Web.HttpContext.Current.Session("Grid")
        Dim strgrd() As String = gridText.Split(New Char() {";"c})

        For i As Integer = 0 To strgrd.Length - 2
            Dim drw As DataRow = dtItem.NewRow
            Dim fields() As String = strgrd(i).Split(New Char() {","c})

            For m As Integer = 0 To fields.Length - 1

                drw("Itemcode") = fields(0)
                drw("ItemName") = fields(1)
                drw("SKU") = fields(2)
                drw("price") = fields(3)
                drw("Quantity") = fields(4)

            Next
            dtItem.Rows.Add(drw)
        Next
    End Sub
    ''' <summary>
    ''' Returns False after deleting the header when the order in txtFind has no detail lines.
    ''' </summary>
    Private Function CheckDemandDetailIsExist() As Boolean
        Dim success As Boolean = True
        Dim rdr As SqlDataReader = RunQry("select distinct OrderNo from Inst_Order_Detail where  CardCode=(select  top 1 CardCode  from OCRD where CardName='" & SqlText(login_Company.Text.Trim) & "') and OrderNo='" & SqlText(txtFind.Text.Trim) & "' /*and UserId='" & SqlText(login_user.Text.Trim) & "' and Station='" & SqlText(login_Station.Text.Trim) & "' and cast(ODate as date) = cast(getdate() as date) and convert(char(5),createdate,14)  between  '12:01' and '23:59'*/ /*'11:00' and '23:59'*/ ")

        If Not rdr.HasRows Then
            ' Deleting the header means an order without lines is not found as pending again.
            RunSP("Delete From [Inst_Order_Master] where CardCode=(select  top 1 CardCode  from OCRD where CardName='" & SqlText(login_Company.Text.Trim) & "') and orderNo='" & SqlText(txtFind.Text.Trim) & "'")
            success = False
        End If
        rdr.Close()
        Return success
    End Function
    ''' <summary>
    ''' Doubles single quotes for a quoted SQL literal, so it's becomes it''s. Nothing comes back as
    ''' Nothing, which &amp; joins as "".
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Val takes the leading number ("12abc" gives 12), and the invariant culture writes '.' as the
    ''' decimal point.
    ''' </summary>
    Private Function SqlNumber(ByVal value As String) As String
        Return Val(value).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
