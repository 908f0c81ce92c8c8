Imports System.Data.SqlClient
Imports System.Web
Public Class addtoinvoice
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' One connection is shared by every handler on the page. Each database step opens it and
    ''' closes it around a single command, and Page_Unload closes it again when the request ends.
    ''' </summary>
    Dim con As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("project").ConnectionString)
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Protected WithEvents Label2 As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        Response.Cache.SetExpires(DateTime.UtcNow.AddMinutes(-1))
        ' Together with the next line, this tells browsers and proxies not to cache or store the
        ' page, so returning to it shows current orders rather than a stale grid.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoStore()
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        con.Close()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Session("a") holds the user id used in every query below. An unset session value
        ' compares equal to zero here, so visitors without a user id are redirected.
        If Session("a") <> 0 Then
            ' Only this user's rows flagged today='yes' are listed. Button1_Click reads grid cells
            ' by position, so reordering these columns changes which values it inserts.
            Dim dap As New SqlDataAdapter("select p_id [product Id],user_id,total [cost],b_id [From branch],order_id [order no],var_p_id [order Id],invoice [invoice id] from orders where   user_id=@user_id and today='yes'", con)
            dap.SelectCommand.Parameters.Add(New SqlParameter("@user_id", Session("a")))
            Dim ds As New DataSet
            dap.Fill(ds, "orders")

            DataGrid1.DataSource = ds
            DataGrid1.DataMember = "orders"
            DataGrid1.DataBind()
            ' This records the page that a shared back link returns to.
            Session("back") = "select_products.aspx"
        Else
            Response.Buffer = True
            Response.ExpiresAbsolute = Now().AddDays(-1)
            Response.Expires = -1500
            Response.CacheControl = "no-cache"
            Response.Redirect("mian.aspx")
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim cmd, cmo As SqlCommand
        Dim outstanding, day, month, year, i, total As Integer
        Dim ddate As String

        day = Date.Today.Day
        month = Date.Today.Month
        year = Date.Today.Year

        ' The month comes first, with no zero padding, so month 3 and day 7 give "3/7/" followed
        ' by the year.
        ddate = month & "/" & day & "/" & year

        ' Each grid row becomes one invoice row. Val turns cell text into a number, so blank or
        ' non-numeric text is inserted as 0.
        For i = 0 To Me.DataGrid1.Items.Count - 1
            cmo = New SqlCommand("insert into invoice values(" & Val(Me.DataGrid1.Items(i).Cells(1).Text) & "," & _
                                Val(Me.DataGrid1.Items(i).Cells(3).Text) & "," & _
                                Val(Me.DataGrid1.Items(i).Cells(2).Text) & "," & _
                                Val(Me.DataGrid1.Items(i).Cells(4).Text) & "," & _
                                Val(Me.DataGrid1.Items(i).Cells(7).Text) & ",'" & ddate & "'," & _
                                Val(Me.DataGrid1.Items(i).Cells(5).Text) & "," & _
                                Val(Me.DataGrid1.Items(i).Cells(6).Text) & ",'" & "no" & "')")
            cmo.Connection = con
            con.Open()
            cmo.ExecuteNonQuery()
            con.Close()
        Next
        ' Coalesce makes the sum 0 when the user has no rows flagged for today. This sum must run
        ' before the flag is cleared further down.
        cmd = New SqlCommand("select coalesce(sum(total),0) from orders where user_id=@user_id and today='yes'")
        cmd.Parameters.Add(New SqlParameter("@user_id", Session("a")))
        cmd.Connection = con
        con.Open()
        total = cmd.ExecuteScalar()
        con.Close()

        ' The command object and its @user_id parameter are reused, and only the SQL text changes.
        cmd.CommandText = "select balance from cridet where user_id=@user_id"
        con.Open()
        outstanding = cmd.ExecuteScalar()
        con.Close()

        ' The new balance is the old balance minus today's total. For example, a balance of 500
        ' and a total of 120 store 380. Both values are held in Integer variables.
        cmd.CommandText = "update cridet set balance=" & outstanding - total & " where user_id=@user_id"
        con.Open()
        cmd.ExecuteScalar()
        con.Close()

        ' Clearing the flag removes these orders from both the grid query and the sum. This step
        ' has to run last.
        cmd.CommandText = "update orders set today='no' where user_id=@user_id"
        con.Open()
        cmd.ExecuteNonQuery()
        con.Close()

    End Sub
End Class
