Imports System.Data.SqlClient
Imports System.Text
''' <summary>
''' Code-behind for the page where a user picks a sector and a parent document for the working date,
''' then continues to the detail, unsold-return or tray-ledger page. The page instance is rebuilt on
''' every request, so these fields hold values only for the current request, and Page_Load has to
''' fill them again from the query string each time.
''' </summary>
Public Class Masterdata
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the raw ComingFrom query value. It chooses which of the first-load branches in
    ''' Page_Load fills the sector list, so a value that matches none of them leaves the list empty.
    ''' </summary>
    Dim ComingFrom As String
    Dim Unit_ As String = ""

    ''' <summary>
    ''' Usr and LoginUser hold the same decrypted name. LoginUser is also used as a session key:
    ''' every data-loading handler first checks that Session(LoginUser) is set.
    ''' </summary>
    Dim Usr As String
    Dim LoginUser As String
    ''' <summary>
    ''' A SQL list fragment placed inside an IN (...) clause exactly as it is. It must stay a
    ''' comma-separated list of quoted codes. For other units it is one empty quoted item, so the IN
    ''' clause still parses.
    ''' </summary>
    Dim AddBeet As String
    Private Sub Masterdata_InitComplete(sender As Object, e As EventArgs) Handles Me.InitComplete

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal. For example,
    ''' O'Hara becomes O''Hara and the statement's quoting stays balanced.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Registers a script that shows msg in a confirm dialog when the window loads. msg goes into a
    ''' single-quoted JavaScript string as it is, so it must not contain a quote or a line break.
    ''' The key "alert" is fixed, and ASP.NET ignores a second block with the same type and key.
    ''' Only the first message in a request is shown.
    ''' </summary>
    Public Sub ShowPopUpMsg(ByVal msg As String)
        Dim strScript As New StringBuilder
        strScript.Append("<script type = 'text/javascript'>")
        strScript.Append("window.onload=function(){")
        strScript.Append("return confirm('")
        strScript.Append(msg)
        strScript.Append("')};")
        strScript.Append("</script>")
        ClientScript.RegisterClientScriptBlock(Me.GetType, "alert", strScript.ToString())
    End Sub

    ''' <summary>
    ''' Runs on every request, including postbacks. It rebuilds the unit, the user and the extra
    ''' sector codes before any click handler reads them. It fills the sector list only on the first
    ''' request and only for a known ComingFrom.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ComingFrom = Request.QueryString("ComingFrom")
        Unit_ = Decrypt(Request.QueryString("UNT"), QueryKey)
        ' Puts back '+' characters that query-string decoding turned into spaces, before Decrypt
        ' sees the value.
        Usr = Decrypt(Replace(Request.QueryString("USR"), " ", "+"), QueryKey)
        LoginUser = Usr
        ' The user and the unit come from the request, so they are HTML-encoded before they go
        ' into the label.
        lbl_lOGIN.Text = "LOGIN USER :" & Server.HtmlEncode(Usr) & " | UNIT :" & Server.HtmlEncode(Unit_) & " | Date: " & Current_Date & " | IP: " & Request.UserHostAddress

        ' Both sides are upper-cased, so the match ignores case. For example, a unit of "unit b"
        ' still takes the second branch.
        If Unit_.ToUpper = "Unit A".ToUpper Then
            AddBeet = "'209','439'"
        ElseIf Unit_.ToUpper = "UNIT B".ToUpper Then
            AddBeet = "'187','440'"
        ElseIf Unit_.ToUpper = "KD-1".ToUpper Then
            AddBeet = "'437','438'"
        Else
            AddBeet = "''"

        End If
        ' Fills the sector list on the first load from the login page. This branch alone also
        ' accepts the extra sector codes in AddBeet.
        If Not IsPostBack And ComingFrom = "Login" Then
            If Session(LoginUser) <> Nothing Then
                CMB_Sector.Items.Clear()


                ' Picks the distinct sectors that have an Open demand for Current_Date, either in
                ' the user's unit or in the AddBeet codes. The inner cast to varchar(11) cuts the
                ' date text to 11 characters before it becomes a datetime.
                Dim dr As SqlDataReader = RunQry("SELECT  distinct   [@DEMANMASTER].U_SectorCode as code, [@SECTOR].Name " _
                              & "FROM         [@DEMANMASTER] LEFT OUTER JOIN " _
                              & "                       [@SECTOR] ON [@DEMANMASTER].U_SectorCode = [@SECTOR].Code " _
                              & "                       where u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime)" _
                              & " and u_status = 'Open' and ([@sector].u_unit='" & SqlText(Unit_) & "' or [@sector].code in (" & AddBeet & "))  order by [@SECTOR].Name")
                Do While dr.Read()
                    ' Each item text has the form "Name--code", for example "North--12". Later
                    ' queries rebuild the same string with Name + '--' + U_SectorCode to find the
                    ' sector again, so both formats must stay in step.
                    CMB_Sector.Items.Add(dr("Name") + "--" + dr("code"))
                Loop
                dr.Close()
                ' Gives the sector list the same size as the salesman box, and the parent list the
                ' same height.
                CMB_Sector.Height = TXT_Salesman.Height
                CMB_Sector.Width = TXT_Salesman.Width
                CMB_ParentDoc.Height = CMB_Sector.Height
                ' Puts "-" in the parent list until a sector is picked and its documents are
                ' loaded.
                CMB_ParentDoc.Items.Add("-")
                CMB_ParentDoc.Text = "-"
            End If
        End If
        ' Return from the dispatch page. The query matches only sectors of the unit, without the
        ' extra codes. msg=1 shows a save confirmation first.
        If Not IsPostBack And ComingFrom = "Dispatch" Then
            If Request.QueryString("msg") = "1" Then
                ShowPopUpMsg("Save Successfully")
            End If
            If Session(LoginUser) <> Nothing Then
                CMB_Sector.Items.Clear()


                Dim dr As SqlDataReader = RunQry("SELECT    distinct      [@DEMANMASTER].U_SectorCode as code, [@SECTOR].Name " _
                          & "FROM         [@DEMANMASTER] LEFT OUTER JOIN " _
                          & "                       [@SECTOR] ON [@DEMANMASTER].U_SectorCode = [@SECTOR].Code " _
                          & "                       where u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime)" _
                          & " and u_status = 'Open' and [@sector].u_unit='" & SqlText(Unit_) & "'   order by [@SECTOR].Name ")
                Do While dr.Read()
                    CMB_Sector.Items.Add(dr("Name") + "--" + dr("code"))
                Loop
                dr.Close()
                CMB_Sector.Height = TXT_Salesman.Height
                CMB_Sector.Width = TXT_Salesman.Width
                CMB_ParentDoc.Height = CMB_Sector.Height
                CMB_ParentDoc.Items.Add("-")
                CMB_ParentDoc.Text = "-"

            End If

        End If

        ' The literal must match the ComingFrom value the calling page sends, spelling included.
        If Not IsPostBack And ComingFrom = "RetunnUnsold" Then
            If Request.QueryString("msg") = "1" Then
                ShowPopUpMsg("Save Successfully")
            End If
            If Session(LoginUser) <> Nothing Then
                CMB_Sector.Items.Clear()


                Dim dr As SqlDataReader = RunQry("SELECT    distinct      [@DEMANMASTER].U_SectorCode as code, [@SECTOR].Name " _
                          & "FROM         [@DEMANMASTER] LEFT OUTER JOIN " _
                          & "                       [@SECTOR] ON [@DEMANMASTER].U_SectorCode = [@SECTOR].Code " _
                          & "                       where u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime)" _
                          & " and u_status = 'Open' and [@sector].u_unit='" & SqlText(Unit_) & "'  order by [@SECTOR].Name ")
                Do While dr.Read()
                    CMB_Sector.Items.Add(dr("Name") + "--" + dr("code"))
                Loop
                dr.Close()
                CMB_Sector.Height = TXT_Salesman.Height
                CMB_Sector.Width = TXT_Salesman.Width
                CMB_ParentDoc.Height = CMB_Sector.Height
                CMB_ParentDoc.Items.Add("-")
                CMB_ParentDoc.Text = "-"

            End If

        End If
        ' Return from the tray ledger page. It loads the same unit-only sector list and shows no
        ' message.
        If Not IsPostBack And ComingFrom = "TrayLedger" Then
            If Session(LoginUser) <> Nothing Then
                CMB_Sector.Items.Clear()


                Dim dr As SqlDataReader = RunQry("SELECT    distinct      [@DEMANMASTER].U_SectorCode as code, [@SECTOR].Name " _
                          & "FROM         [@DEMANMASTER] LEFT OUTER JOIN " _
                          & "                       [@SECTOR] ON [@DEMANMASTER].U_SectorCode = [@SECTOR].Code " _
                          & "                       where u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime)" _
                          & " and u_status = 'Open' and [@sector].u_unit='" & SqlText(Unit_) & "'  order by [@SECTOR].Name ")
                Do While dr.Read()
                    CMB_Sector.Items.Add(dr("Name") + "--" + dr("code"))
                Loop
                dr.Close()
                CMB_Sector.Height = TXT_Salesman.Height
                CMB_Sector.Width = TXT_Salesman.Width
                CMB_ParentDoc.Height = CMB_Sector.Height
                CMB_ParentDoc.Items.Add("-")
                CMB_ParentDoc.Text = "-"

            End If

        End If

    End Sub



    ''' <summary>
    ''' Saves the current picks in the session and moves to the details page. Page.Session and
    ''' HttpContext.Current.Session are the same session within a request, so each pair of writes
    ''' stores one value. Execution is reset to 0 before the move.
    ''' </summary>
    Protected Sub BTN_Detail_Click(sender As Object, e As EventArgs) Handles BTN_Detail.Click
        Session("Sector") = CMB_Sector.Text
        Session("DocDate") = Current_Date
        System.Web.HttpContext.Current.Session("DocDate") = Current_Date
        System.Web.HttpContext.Current.Session("Sector") = CMB_Sector.Text
        System.Web.HttpContext.Current.Session("CSMCODE") = TXT_Salesman.Text
        System.Web.HttpContext.Current.Session("CDRCODE") = Txt_Driver.Text
        Session("ParentDocnum") = CMB_ParentDoc.Text
        Session("Execution") = 0
        System.Web.HttpContext.Current.Session("UnitID") = Units
        System.Web.HttpContext.Current.Session("UsrID") = LoginUser
        ' Unit and user are encrypted again for the next page's query string. Passing True keeps
        ' the form values, and Server.Transfer ends this page's processing, so nothing after it
        ' runs.
        Server.Transfer("DispatchDetails.aspx?ComingFrom=Login&UNT=" & Encrypt(Unit_, QueryKey) & "&USR=" & Encrypt(Usr, QueryKey), True)

    End Sub



    ''' <summary>
    ''' Sizes the form to the screen size the browser reports. At PreInit, Page_Load has not yet run
    ''' in this request, so LoginUser is still Nothing and UsrID is stored as Nothing here. The
    ''' click handlers store it again later.
    ''' </summary>
    Private Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        Dim screenHeight As Integer = Request.Browser.ScreenPixelsHeight
        Dim screenWidth As Integer = Request.Browser.ScreenPixelsWidth
        form1.Style.Value = "width: " & screenWidth & "px; height: " & screenHeight & "px"
        CMB_ParentDoc.Height = CMB_Sector.Height
        System.Web.HttpContext.Current.Session("UnitID") = Units
        System.Web.HttpContext.Current.Session("UsrID") = LoginUser
    End Sub

    Private Sub Masterdata_PreLoad(sender As Object, e As EventArgs) Handles Me.PreLoad

    End Sub

    ''' <summary>
    ''' No code here; CMB_Sector_TextChanged also handles this event and does the loading.
    ''' </summary>
    Protected Sub CMB_Sector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CMB_Sector.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Handles both the text and the selection change. If both fire in one postback the code runs
    ''' twice, and clearing the parent list first keeps its items from being added twice.
    ''' </summary>
    Private Sub CMB_Sector_TextChanged(sender As Object, e As EventArgs) Handles CMB_Sector.TextChanged, CMB_Sector.SelectedIndexChanged
        If Session(LoginUser) <> Nothing Then
            CMB_ParentDoc.Items.Clear()

            ShowPopUpMsg("user:" & Session(LoginUser) & "  CDate:" & Current_Date)
            ' Finds the Open demands for the chosen "Name--code" item on Current_Date, with the
            ' names of the salesman and the driver. The right outer join keeps demand rows whose
            ' sector is missing, but such rows cannot match the name filter.
            Dim dr As SqlDataReader = RunQry("SELECT U_ParentDocNum ParentDocnum,  [@DEMANMASTER].U_SMCode AS SCode, " _
                              & "Salesman.CardName AS SName, [@DEMANMASTER].U_DrvCode AS Dcode,Driver.CardName AS DName" _
                              & " FROM         [@SECTOR] RIGHT OUTER JOIN" _
                              & " [@DEMANMASTER] LEFT OUTER JOIN" _
                              & " OCRD AS Driver ON [@DEMANMASTER].U_DrvCode = Driver.CardCode LEFT OUTER JOIN" _
                              & " OCRD AS Salesman ON [@DEMANMASTER].U_SMCode = Salesman.CardCode ON" _
                              & " [@SECTOR].Code = [@DEMANMASTER].U_SectorCode " _
                              & " where [@SECTOR].Name  +'--'+ [@DEMANMASTER].U_SectorCode = '" & SqlText(Trim(CMB_Sector.Text)) & "' and u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime) and u_status = 'Open'     order by U_ParentDocNum  ")


            ' Every row overwrites the salesman and driver boxes and the session ParentDocnum.
            ' With the order by U_ParentDocNum, the last row in that order wins. If no row
            ' matches, the parent list stays empty and the buttons keep their state.
            Do While dr.Read()
                TXT_Salesman.Text = dr("SName") + "--" + dr("Scode")
                Txt_Driver.Text = dr("DName") + "--" + dr("Dcode")
                CMB_ParentDoc.Items.Add(dr("ParentDocnum"))
                Session("ParentDocnum") = dr("ParentDocnum")
                System.Web.HttpContext.Current.Session("ParentDocnum") = dr("ParentDocnum")
                BTN_Detail.Enabled = True
                BTN_RetnUnsold.Enabled = True
                BTN_TrayLedger.Enabled = True
            Loop
            dr.Close()
        End If
    End Sub


    ''' <summary>
    ''' a is set to Yes before the test, so the window.close script is written to the response.
    ''' </summary>
    Protected Sub BTN_Exit_Click(sender As Object, e As EventArgs) Handles BTN_Exit.Click
        Dim a As MsgBoxResult
        ShowPopUpMsg("Closing the APP")
        a = MsgBoxResult.Yes

        If a = MsgBoxResult.Yes Then

            Response.Write("<script language='javascript'> { window.close();}</script>")
        ElseIf a = MsgBoxResult.No Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns to the login page and keeps the form values.
    ''' </summary>
    Protected Sub BTN_BACK_Click(sender As Object, e As EventArgs) Handles BTN_BACK.Click
        Server.Transfer("Login.aspx", True)

    End Sub

    ''' <summary>
    ''' Decides whether the unsold-return page may open for the chosen parent document.
    ''' </summary>
    Protected Sub BTN_RetnUnsold_Click(sender As Object, e As EventArgs) Handles BTN_RetnUnsold.Click
        Dim cash As Decimal
        Dim cheque As Decimal
        Dim U_DsrPrnted As Integer = 0
        ' ISNULL turns missing values into 0, so CInt never gets DBNull. If no row matches,
        ' U_DsrPrnted stays 0 and the transfer goes ahead.
        Dim dr1 As SqlDataReader = RunQry("Select ISNULL(U_Cash,0) AS U_Cash, ISNULL(U_Cheque,0) AS U_Cheque,isnull(U_DsrPrnted,0) as U_DsrPrnted From [@DEMANMASTER] where U_Docnum = '" & SqlText(CMB_ParentDoc.Text) & "'   ")
        ' cash and cheque are set to 0 on every row, so only U_DsrPrnted from the last row read
        ' decides the branch below.
        Do While dr1.Read
            cash = 0
            cheque = 0
            U_DsrPrnted = CInt(dr1("U_DsrPrnted"))
        Loop
        dr1.Close()
        ' For the fixed list of login names, compared in lower case, the printed flag is ignored.
        ' For example, U_DsrPrnted = 1 blocks other users with a message, but lets these users
        ' through.
        If LoginUser.ToLower = "mgrone" Or LoginUser.ToLower = "mgrtwo" Or LoginUser.ToLower = "mgrthree" Or LoginUser.ToLower = "mgrfour" Or LoginUser.ToLower = "mgrfive" Then
            U_DsrPrnted = 0
        End If
        ' Both branches store the same session values. Only the else branch goes on to the
        ' unsold-return page.
        If cash > 0 Or cheque > 0 Or U_DsrPrnted > 0 Then

            System.Web.HttpContext.Current.Session("CSMCODE") = TXT_Salesman.Text
            System.Web.HttpContext.Current.Session("CDRCODE") = Txt_Driver.Text

            System.Web.HttpContext.Current.Session("UnitID") = Units
            System.Web.HttpContext.Current.Session("UsrID") = LoginUser
            Session("Sector") = CMB_Sector.Text
            System.Web.HttpContext.Current.Session("Sector") = CMB_Sector.Text
            Session("DocDate") = Current_Date
            System.Web.HttpContext.Current.Session("DocDate") = Current_Date
            Session("Execution") = 0
            ShowPopUpMsg("Return Unsold has been already processed or DSR has been generated")
        Else


            System.Web.HttpContext.Current.Session("CSMCODE") = TXT_Salesman.Text
            System.Web.HttpContext.Current.Session("CDRCODE") = Txt_Driver.Text

            System.Web.HttpContext.Current.Session("UnitID") = Units
            System.Web.HttpContext.Current.Session("UsrID") = LoginUser
            Session("Sector") = CMB_Sector.Text
            System.Web.HttpContext.Current.Session("Sector") = CMB_Sector.Text
            Session("DocDate") = Current_Date
            System.Web.HttpContext.Current.Session("DocDate") = Current_Date
            Session("Execution") = 0
            Server.Transfer("ReturnnUnsold.aspx?ComingFrom=Login&UNT=" & Encrypt(Unit_, QueryKey) & "&USR=" & Encrypt(Usr, QueryKey), True)

        End If


    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Session(LoginUser) <> Nothing Then
            CMB_ParentDoc.Items.Clear()
            Dim dr As SqlDataReader = RunQry("SELECT U_ParentDocNum ParentDocnum,  [@DEMANMASTER].U_SMCode AS SCode, " _
                              & "Salesman.CardName AS SName, [@DEMANMASTER].U_DrvCode AS Dcode,Driver.CardName AS DName" _
                              & " FROM         [@SECTOR] RIGHT OUTER JOIN" _
                              & " [@DEMANMASTER] LEFT OUTER JOIN" _
                              & " OCRD AS Driver ON [@DEMANMASTER].U_DrvCode = Driver.CardCode LEFT OUTER JOIN" _
                              & " OCRD AS Salesman ON [@DEMANMASTER].U_SMCode = Salesman.CardCode ON" _
                              & " [@SECTOR].Code = [@DEMANMASTER].U_SectorCode " _
                              & " where [@SECTOR].Name  +'--'+ [@DEMANMASTER].U_SectorCode = '" & SqlText(CMB_Sector.Text) & "' and u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime) and u_status = 'Open' and [@DEMANMASTER].u_unit='" & SqlText(Units) & "'    order by U_ParentDocNum  ")


            Do While dr.Read()
                TXT_Salesman.Text = dr("SName") + "--" + dr("Scode")
                Txt_Driver.Text = dr("DName") + "--" + dr("Dcode")
                CMB_ParentDoc.Items.Add(dr("ParentDocnum"))
                Session("ParentDocnum") = dr("ParentDocnum")
                System.Web.HttpContext.Current.Session("ParentDocnum") = dr("ParentDocnum")
                BTN_Detail.Enabled = True
                BTN_RetnUnsold.Enabled = True
            Loop
            dr.Close()
        End If
    End Sub

    ''' <summary>
    ''' No code here; CMB_ParentDoc_TextChanged also handles this event.
    ''' </summary>
    Protected Sub CMB_ParentDoc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CMB_ParentDoc.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Runs the sector query again, limited to the chosen parent document. This sets the salesman,
    ''' the driver and the session ParentDocnum for that document.
    ''' </summary>
    Private Sub CMB_ParentDoc_TextChanged(sender As Object, e As EventArgs) Handles CMB_ParentDoc.TextChanged, CMB_ParentDoc.SelectedIndexChanged
        If Session(LoginUser) <> Nothing Then

            Dim dr As SqlDataReader = RunQry("SELECT U_ParentDocNum ParentDocnum,  [@DEMANMASTER].U_SMCode AS SCode, " _
                              & "Salesman.CardName AS SName, [@DEMANMASTER].U_DrvCode AS Dcode,Driver.CardName AS DName" _
                              & " FROM         [@SECTOR] RIGHT OUTER JOIN" _
                              & " [@DEMANMASTER] LEFT OUTER JOIN" _
                              & " OCRD AS Driver ON [@DEMANMASTER].U_DrvCode = Driver.CardCode LEFT OUTER JOIN" _
                              & " OCRD AS Salesman ON [@DEMANMASTER].U_SMCode = Salesman.CardCode ON" _
                              & " [@SECTOR].Code = [@DEMANMASTER].U_SectorCode " _
                              & " where [@SECTOR].Name  +'--'+ [@DEMANMASTER].U_SectorCode = '" & SqlText(CMB_Sector.Text) & "' and u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime) and u_status = 'Open' and u_parentdocnum='" & SqlText(CMB_ParentDoc.Text) & "'    order by U_ParentDocNum  ")


            Do While dr.Read()
                TXT_Salesman.Text = dr("SName") + "--" + dr("Scode")
                Txt_Driver.Text = dr("DName") + "--" + dr("Dcode")
                CMB_ParentDoc.Items.Add(dr("ParentDocnum"))
                Session("ParentDocnum") = dr("ParentDocnum")
                System.Web.HttpContext.Current.Session("ParentDocnum") = dr("ParentDocnum")
                BTN_Detail.Enabled = True
                BTN_RetnUnsold.Enabled = True
            Loop
            dr.Close()
        End If
    End Sub


    ''' <summary>
    ''' Shows the date box and the set-date button and disables the detail and return buttons. One
    ''' of the two branches runs for any login name, and both do the same.
    ''' </summary>
    Protected Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        If LoginUser.ToLower = "SuperUserA".ToLower Or LoginUser.ToLower = "mgrone" Or LoginUser.ToLower = "mgrtwo" Or LoginUser.ToLower = "mgrthree" Or LoginUser.ToLower = "mgrfour" Or LoginUser.ToLower = "mgrfive" Then
            C_Date.Text = Current_Date
            C_Date.Visible = True
            BTN_SETDATE.Visible = True
            BTN_Detail.Enabled = False
            BTN_RetnUnsold.Enabled = False
        Else
            If Not LoginUser.ToLower = "SuperUserA".ToLower And Not LoginUser.ToLower = "mgrone" And Not LoginUser.ToLower = "mgrtwo" And Not LoginUser.ToLower = "mgrthree" And Not LoginUser.ToLower = "mgrfour" And Not LoginUser.ToLower = "mgrfive" Then
                C_Date.Text = Current_Date
                C_Date.Visible = True
                BTN_SETDATE.Visible = True
                BTN_Detail.Enabled = False
                BTN_RetnUnsold.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies a new working date. Users outside the fixed list may pick only today or yesterday.
    ''' Those on the list may pick any date, and their Units is set from the decrypted UNT value.
    ''' </summary>
    Protected Sub BTN_SETDATE_Click(sender As Object, e As EventArgs) Handles BTN_SETDATE.Click
        Dim tmpUnit As String = Decrypt(Request.QueryString("UNT"), QueryKey)
        If Not LoginUser.ToLower = "SuperUserA".ToLower And Not LoginUser.ToLower = "mgrone" And Not LoginUser.ToLower = "mgrtwo" And Not LoginUser.ToLower = "mgrthree" And Not LoginUser.ToLower = "mgrfour" And Not LoginUser.ToLower = "mgrfive" Then
            ShowPopUpMsg("User: " & LoginUser.ToLower & "Unit:" & Units & "  ;Reached for backDate")
            ' IsDate is checked first so CDate cannot throw on bad text. A rejected date returns
            ' before anything changes, so the date box stays visible.
            If Not IsDate(C_Date.Text) Then Exit Sub
            ' Empty branches mean accepted. For example, a date two days back reaches the else
            ' branch and returns.
            If CDate(C_Date.Text) = Date.Today.AddDays(-1) Then
            ElseIf CDate(C_Date.Text) = Date.Today Then
            Else

                Exit Sub
            End If
        Else
            Units = tmpUnit
            ShowPopUpMsg("Jumped for backDate")

        End If
        ' The date text is stored as typed. Each query wraps it in cast(... as datetime), so it
        ' must be in a form SQL Server can parse.
        Current_Date = C_Date.Text
        C_Date.Visible = False
        BTN_SETDATE.Visible = False

            If Session(LoginUser) <> Nothing Then
                CMB_Sector.Items.Clear()


            ' Same sector query as on first load, but filtered by Units instead of the Unit_ value
            ' from the query string.
            Dim dr As SqlDataReader = RunQry("SELECT  distinct   [@DEMANMASTER].U_SectorCode as code, [@SECTOR].Name " _
                               & "FROM         [@DEMANMASTER] LEFT OUTER JOIN " _
                               & "                       [@SECTOR] ON [@DEMANMASTER].U_SectorCode = [@SECTOR].Code " _
                               & "                       where u_demanddate = cast(cast('" & SqlText(Current_Date) & "'as varchar(11)) as datetime)" _
                               & " and u_status = 'Open' and ([@sector].u_unit='" & SqlText(Units) & "' or [@sector].code in (" & AddBeet & ") ) order by [@SECTOR].Name")
                Do While dr.Read()
                    CMB_Sector.Items.Add(dr("Name") + "--" + dr("code"))
                Loop
                dr.Close()
                CMB_Sector.Height = TXT_Salesman.Height
                CMB_Sector.Width = TXT_Salesman.Width
                CMB_ParentDoc.Height = CMB_Sector.Height
                CMB_ParentDoc.Items.Add("-")
                CMB_ParentDoc.Text = "-"
                ' Shows the new date in the header. Unlike Page_Load, this label leaves out the
                ' IP.
                lbl_lOGIN.Text = "LOGIN USER :" + Server.HtmlEncode(LoginUser) + " | UNIT :" & Server.HtmlEncode(Units) & " | Date: " & Current_Date

        End If
        ' These run even when the session check above fails.
        BTN_Detail.Enabled = True
        BTN_RetnUnsold.Enabled = True
        BTN_TrayLedger.Enabled = True
    End Sub

    ''' <summary>
    ''' Users on the fixed list set Current_Date as soon as the text changes. For other users the
    ''' checks only return, and the date is applied later by BTN_SETDATE.
    ''' </summary>
    Protected Sub C_Date_TextChanged(sender As Object, e As EventArgs) Handles C_Date.TextChanged

        If Not LoginUser.ToLower = "SuperUserA".ToLower And Not LoginUser.ToLower = "mgrone" And Not LoginUser.ToLower = "mgrtwo" And Not LoginUser.ToLower = "mgrthree" And Not LoginUser.ToLower = "mgrfour" And Not LoginUser.ToLower = "mgrfive" Then
            If Not IsDate(C_Date.Text) Then Exit Sub
            If CDate(C_Date.Text) = Date.Today.AddDays(-1) Then
            ElseIf CDate(C_Date.Text) = Date.Today Then
            Else

                Exit Sub
            End If
        Else
            If LoginUser.ToLower = "SuperUserA".ToLower Or LoginUser.ToLower = "mgrone" Or LoginUser.ToLower = "mgrtwo" Or LoginUser.ToLower = "mgrthree" Or LoginUser.ToLower = "mgrfour" Or LoginUser.ToLower = "mgrfive" Then
                Current_Date = C_Date.Text

            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves to the tray ledger with the same encrypted unit and user. No ComingFrom is passed, so
    ''' the target page gets none.
    ''' </summary>
    Protected Sub BTN_TrayLedger_Click(sender As Object, e As EventArgs) Handles BTN_TrayLedger.Click
        Session("Sector") = CMB_Sector.Text

        System.Web.HttpContext.Current.Session("Sector") = CMB_Sector.Text
        Usr = Decrypt(Replace(Request.QueryString("USR"), " ", "+"), QueryKey)
        Server.Transfer("TrayLedger.aspx?UNT=" & Encrypt(Unit_, QueryKey) & "&USR=" & Encrypt(Usr, QueryKey), True)

    End Sub

    Protected Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

    End Sub

    Protected Sub BTN_RetnUnsold_Load(sender As Object, e As EventArgs) Handles BTN_RetnUnsold.Load

    End Sub


End Class
