''' <summary>
''' Provides a user menu control that greets the signed-in name and sends the visitor to other pages
''' through link buttons. The delete and settings links first store users.aspx in Session("back"),
''' so pages using that value can return there. Another link abandons the session and goes to
''' mian.aspx, and the back link redirects to whatever page Session("back") currently names.
''' </summary>
Public Class adduser1
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LinkButton4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkButton2 As System.Web.UI.WebControls.LinkButton

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Protected WithEvents LinkButton5 As System.Web.UI.WebControls.LinkButton

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' The name is appended only on first load. View state keeps the label text across
            ' postbacks, so appending again would repeat the name.
            Label1.Text = Label1.Text & Session("name")
        End If

    End Sub

    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click
        Session("back") = "users.aspx"
        Response.Redirect("del_users.aspx")
    End Sub

    Private Sub LinkButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton4.Click
        ' Abandoning the session discards every session value, including Session("back").
        Session.Abandon()
        Response.Redirect("mian.aspx")
    End Sub

    Private Sub LinkButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton5.Click
        ' The target comes from whichever page last set Session("back"), such as
        ' select_products.aspx set by the invoice page.
        Response.Redirect(Session("back"))
    End Sub

    Private Sub LinkButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton3.Click
        Session("back") = "users.aspx"
        Response.Redirect("customer_setting.aspx")
    End Sub
End Class
