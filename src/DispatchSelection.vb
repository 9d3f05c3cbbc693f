' DispatchDetails.aspx, ReturnnUnsold.aspx and TrayLedger.aspx: what these pages do in the full
' program is not in this code. Each shows the selection that Masterdata hands on and goes back to
' Masterdata by the ComingFrom that its markup names.
Public Class DispatchSelection
    Inherits System.Web.UI.Page
    Protected WithEvents form1 As HtmlForm
    Protected WithEvents lblSector, lblDate, lblSalesman, lblDriver, lblParentDoc, lblUnit, lblUser As Label
    Protected WithEvents ComingFrom As HiddenField
    Protected WithEvents btnBack As Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblSector.Text = CType(Session("Sector"), String)
        lblDate.Text = CType(Session("DocDate"), String)
        lblSalesman.Text = CType(Session("CSMCODE"), String)
        lblDriver.Text = CType(Session("CDRCODE"), String)
        lblParentDoc.Text = CType(Session("ParentDocnum"), String)
        lblUnit.Text = Decrypt(Request.QueryString("UNT"), QueryKey)
        lblUser.Text = Decrypt(Request.QueryString("USR"), QueryKey)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Server.Transfer("Masterdata.aspx?ComingFrom=" & ComingFrom.Value & "&UNT=" & Encrypt(lblUnit.Text, QueryKey) & "&USR=" & Encrypt(lblUser.Text, QueryKey), True)
    End Sub
End Class
