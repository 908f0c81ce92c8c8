' Provides the navigation menu for the branch-adding area. Each page link first stores
' "Add_new_branch.aspx" in Session("back") and then redirects, so the target page's back link can
' return here. LinkButton6 follows whatever Session("back") currently holds. LinkButton4 ends the
' session and returns to mian.aspx. Page_Load does nothing, so the links are the only behaviour.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Public Class Add_new_branch1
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
    Protected WithEvents LinkButton7 As System.Web.UI.WebControls.LinkButton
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
    End Sub

    Private Sub LinkButton6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton6.Click

        ' Relies on Session("back") having been set earlier; Add_new_branch's Page_Load sets it to
        ' admin.aspx on every allowed request.
        Response.Redirect(Session("back"))
    End Sub

    Private Sub LinkButton7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton7.Click
        ' Must be written before the redirect, since Response.Redirect stops the rest of this
        ' handler from running.
        Session("back") = "Add_new_branch.aspx"
        Response.Redirect("Add_new_credit.aspx")
    End Sub

    ''' <summary>
    ''' Same pattern as the other page links: record this page as the return target, then leave.
    ''' </summary>
    Private Sub LinkButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton5.Click
        Session("back") = "Add_new_branch.aspx"
        Response.Redirect("AddAdv.aspx")
    End Sub

    Private Sub LinkButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton1.Click
        Session("back") = "Add_new_branch.aspx"
        Response.Redirect("users.aspx")
    End Sub

    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click
        Session("back") = "Add_new_branch.aspx"
        Response.Redirect("All_products.aspx")
    End Sub

    Private Sub LinkButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton3.Click
        Session("back") = "Add_new_branch.aspx"
        Response.Redirect("admin_setting.aspx")
    End Sub

    Private Sub LinkButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton4.Click
        ' Abandoning discards the stored user_key. Pages that check it, such as Add_new_branch,
        ' will then send the browser back to mian.aspx.
        Session.Abandon()
        Response.Redirect("mian.aspx")
    End Sub
End Class
