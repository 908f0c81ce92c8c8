' Provides a variant of the admin navigation menu. On first load it also greets the user by
' appending Session("name") to Label1. Its page links store "admin.aspx" in Session("back") rather
' than the current page, so back links on the target pages lead to the admin page. LinkButton6
' follows Session("back"), and LinkButton4 ends the session. LinkButton8 opens the branch-adding
' page.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Public Class Add_new_credit1
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LinkButton4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton5 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton8 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton6 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' This runs only on the first request, because Label1 keeps its text across postbacks.
            ' Appending again on each postback would repeat the name.
            Label1.Text = Label1.Text & Session("name")
        End If
    End Sub

    Private Sub LinkButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton1.Click
        ' Each target page's back link will lead to admin.aspx rather than to this menu's host
        ' page.
        Session("back") = "admin.aspx"
        Response.Redirect("users.aspx")
    End Sub


    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click
        Session("back") = "admin.aspx"
        Response.Redirect("All_products.aspx")
    End Sub

    Private Sub LinkButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton3.Click
        Session("back") = "admin.aspx"
        Response.Redirect("admin_setting.aspx")
    End Sub

    Private Sub LinkButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton4.Click
        ' This clears every session value, including user_key and back, before sending the browser
        ' to mian.aspx.
        Session.Abandon()
        Response.Redirect("mian.aspx")
    End Sub

    Private Sub LinkButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton5.Click
        Session("back") = "admin.aspx"
        Response.Redirect("AddAdv.aspx")
    End Sub

    Private Sub LinkButton6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton6.Click
        ' Uses whatever return target the last page or link stored; this control itself only ever
        ' stores admin.aspx.
        Response.Redirect(Session("back"))
    End Sub

    Private Sub LinkButton8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton8.Click
        Session("back") = "admin.aspx"
        ' Add_new_branch's Page_Load overwrites Session("back") with admin.aspx for an allowed
        ' user, so the value stored here matters only until that page loads.
        Response.Redirect("Add_new_branch.aspx")
    End Sub
End Class
