' Undoes the current user's orders of today, after two link buttons steer the user toward the
' invoice page and the grid pages through products. The undo adds today's order totals to the
' user's cridet balance, then walks each order by var_p_id to return its units to branch stock and
' product quantity before deleting the order. Every query opens and closes the page's connection
' around one call, so the connection is closed between steps.
Imports System.Data.SqlClient
Partial Public Class select_products
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Locks Button1 and shows LinkButton2, so the user goes on only through the invoice link.
    ''' </summary>
    Private Sub LinkButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton1.Click
        Session("back") = "select_product.aspx"
        LinkButton2.Visible = True
        Button1.Enabled = False
        LinkButton1.Visible = False
    End Sub

    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click
        Session("back") = "select_product.aspx"
        Response.Redirect("addtoinvoice.aspx")
    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        ' The data set is refilled on each postback so the grid has rows to show at the new page
        ' index.
        da.Fill(ds, "product")
        DataGrid1.DataSource = ds
        DataGrid1.DataBind()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Session.Abandon()
        Response.Redirect("mian.aspx")
    End Sub
    'transfer to pay 
    Private Sub LinkButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton3.Click
        'sub comand for doing more than query
        Dim i As Integer
        Dim subcmd As New SqlCommand("select count(*) from orders where today='yes' and user_id=@user_id")
        ' A missing session value goes in as DBNull, so user_id=NULL matches no rows.
        subcmd.Parameters.Add(New SqlParameter("@user_id", IIf(Session("a") Is Nothing, DBNull.Value, Session("a"))))
        subcmd.Parameters.Add(New SqlParameter("@b_id", IIf(Session("b_id") Is Nothing, DBNull.Value, Session("b_id"))))
        subcmd.Connection = con
        Dim n As Integer
        con.Open()
        n = subcmd.ExecuteScalar()
        con.Close()
        Dim end_order As Integer
        Dim first_ord As Integer
        Dim total As Integer
        Dim credit As Integer
        ' Coalesce turns an empty result into 0, so with no orders today the loop runs only for
        ' var_p_id 0 and skips it.
        subcmd.CommandText = "select coalesce(max(var_p_id),0) from orders where today='yes' and user_id=@user_id" 'for varible order id
        con.Open()
        end_order = subcmd.ExecuteScalar()
        con.Close()
        subcmd.CommandText = "select coalesce(min(var_p_id),0) from orders where today='yes' and user_id=@user_id" 'min order
        con.Open()
        first_ord = subcmd.ExecuteScalar()
        con.Close()
        subcmd.CommandText = "select coalesce(sum(total),0) from orders where today='yes' and user_id=@user_id"
        con.Open()
        total = subcmd.ExecuteScalar()
        con.Close()
        subcmd.CommandText = "select balance from cridet where user_id=@user_id"
        con.Open()
        credit = subcmd.ExecuteScalar()
        con.Close()
        ' The sum is worked out before concatenation: credit 500 and total 250 write a balance of
        ' 750.
        subcmd.CommandText = "update cridet set balance=" & credit + total & "where user_id=@user_id"
        con.Open()
        subcmd.ExecuteNonQuery()
        con.Close()
        ' This visits every var_p_id from the lowest to the highest of today's orders for this
        ' user, and passes over one that has no order of today's, such as one of an earlier invoice.
        For i = first_ord To end_order
            Dim p_id As Integer
            subcmd.CommandText = "select p_id from orders where var_p_id=" & i & "and today='yes' and user_id=@user_id"
            con.Open()
            p_id = subcmd.ExecuteScalar()
            con.Close()
            ' ExecuteScalar gives Nothing when no row matches, which becomes 0 here.
            If p_id = 0 Then Continue For
            Dim price As Integer
            subcmd.CommandText = "select price from product where p_id=" & p_id
            con.Open()
            price = subcmd.ExecuteScalar()
            con.Close()
            '======start to get b_id and min distance
            Dim min_dis_id As Integer
            subcmd.CommandText = "select b_id from orders where var_p_id=" & i & " and today='yes' and user_id=@user_id"
            con.Open()
            min_dis_id = subcmd.ExecuteScalar()
            con.Close()
            '====to return totol if we cant med is without updateing the distanc table 
            subcmd.CommandText = "select total from orders where today='yes' and user_id=@user_id and var_p_id=" & i
            con.Open()
            ' total now holds this order's own amount, not the day's sum already added to cridet.
            total = subcmd.ExecuteScalar()
            con.Close()
            ' An order from the session's branch returns whole units directly: total 250 at price
            ' 100 gives 2.
            If min_dis_id = Session("b_id") Then
                subcmd.CommandText = "update branch_pro set quan=quan+" & (total \ price) & "where b_id=@b_id and p_id=" & p_id
                con.Open()
                subcmd.ExecuteNonQuery()
                con.Close()
            Else
                subcmd.CommandText = "select distance from distance where b_no=@b_id and b_b_no=" & min_dis_id
                con.Open()
                ' The distance value is subtracted first: 250 less 30 leaves 220, still 2 units at
                ' price 100.
                total -= subcmd.ExecuteScalar()
                con.Close()
                ' Whole units only: a remainder of the division is dropped.
                subcmd.CommandText = "update branch_pro set quan=quan+" & (total \ price) & "where b_id=" & min_dis_id & " and p_id=" & p_id
                con.Open()
                subcmd.ExecuteNonQuery()
                con.Close()
            End If
            ' The product's available quantity gets back what its branch got back.
            subcmd.CommandText = "update product set quantity=quantity+" & (total \ price) & " where p_id=" & p_id
            con.Open()
            subcmd.ExecuteNonQuery()
            con.Close()
            ' Each order is deleted after its stock is returned, so a later undo cannot find and
            ' return it again.
            subcmd.CommandText = "delete from orders where var_p_id=" & i & " and today='yes' and user_id=@user_id"
            con.Open()
            subcmd.ExecuteNonQuery()
            con.Close()
        Next i
        ' Disabling the button stops a second undo from this page view.
        LinkButton3.Enabled = False
    End Sub
End Class
