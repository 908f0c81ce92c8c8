Imports System.Data.SqlClient
''' <summary>
''' Login page, where the program starts. UserLogin.LOGIN checks user id, password and user key; the
''' session then holds the user, the user's name and branch, and admins go to admin.aspx.
''' </summary>
Public Class mian
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used only for the name and branch lookup below; SqlDataAdapter.Fill opens the connection and
    ''' closes it again.
    ''' </summary>
    Dim con As New SqlConnection(ConfigurationManager.ConnectionStrings("project").ConnectionString)

#Region " Web Form Designer Generated Code "

    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

#End Region

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim user As New UserLogin
        ' Val takes the leading number of the text, so "12ab" gives 12 and text with no leading
        ' digits gives 0.
        user.ID = Val(TextBox1.Text)
        user.PASS = TextBox2.Text
        user.u_key = DropDownList1.SelectedValue
        ' OrElse skips the database query when the id box is empty; otherwise LOGIN must match id,
        ' password and key together.
        If TextBox1.Text = "" OrElse Not user.LOGIN() Then
            Label1.Text = "Wrong user id, password or user key"
            Exit Sub
        End If
        Dim da As New SqlDataAdapter("select user_name,b_id from users where user_id=@user_id", con)
        da.SelectCommand.Parameters.Add(New SqlParameter("@user_id", user.ID))
        Dim ds As New DataSet
        da.Fill(ds, "users")
        Session("a") = user.ID
        ' Rows(0) exists because LOGIN has just matched this user_id.
        Session("name") = ds.Tables("users").Rows(0)("user_name")
        Session("b_id") = ds.Tables("users").Rows(0)("b_id")
        Session("user_key") = CInt(user.u_key)
        ' Key 0 sends the user to admin.aspx; any other key goes to select_products.aspx, and
        ' Session("back") keeps the chosen page.
        If Session("user_key") = 0 Then
            Session("back") = "admin.aspx"
        Else
            Session("back") = "select_products.aspx"
        End If
        Response.Redirect(Session("back"))
    End Sub
End Class
