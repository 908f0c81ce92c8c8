Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Partial Public Class select_products
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles the order button for the product selected in DataGrid1. It compares the quantity
    ''' typed in TextBox1 with the grid row and with the session branch's stock in branch_pro. It
    ''' then picks one of nine cases from three facts: whether the user has today='yes' orders
    ''' (count_today), whether the user has any orders (count_pro), and whether local stock covers
    ''' all, part or none of the request (quan1). Local-only cases write one orders row. The other
    ''' cases take local stock first and then fill the rest from other branches, lowest B(1, i)
    ''' first, writing track, orders and path rows for each branch used.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' LinkButton3 is enabled on every click, even when the stock check below rejects the
        ' request.
        LinkButton3.Enabled = True
        ' Only the cases that draw from other branches rebind quan, so after any other case the
        ' list stays empty rather than showing branches from an earlier click.
        quan.Items.Clear()
        ' Val reads the leading number of the text, so a blank or non-numeric TextBox1 counts as
        ' 0. Cells(4) holds the quantity shown for the selected row; a row must be selected or
        ' SelectedItem is Nothing. Example: a request of 12 against a row showing 10 stops here
        ' with the message, while a request of 10 goes on.
        If Val(TextBox1.Text) > Val(DataGrid1.SelectedItem.Cells(4).Text) Then
            Label4.Text = "The quantity not enaugh"
            Label4.Visible = True
        Else
            ' count_today counts the user's rows flagged today='yes' with a positive var_p_id. The
            ' @user_id parameter stays in cmd.Parameters for the life of cmd, so later CommandText
            ' values that mention @user_id reuse Session("a") without adding it again. The rest of
            ' the queries concatenate Session("a") directly.
            Dim cmd As SqlCommand = New SqlCommand("select count(*) from orders where var_p_id>0 and today ='yes' and user_id=@user_id")
            cmd.Parameters.Add(New SqlParameter("@user_id", Session("a")))
            cmd.Connection = con
            Dim count_today As Integer
            Dim count_pro As Integer
            Dim quan1 As Integer
            Dim quan2 As Integer
            Dim quan3 As Integer
            Dim balance As Integer
            Dim cont_cridet As Integer
            Dim min As Integer
            Dim countb As Integer

            ' Each command opens and closes the shared connection around its own call. con must be
            ' closed when the handler starts, because SqlConnection.Open throws on a connection
            ' that is already open.
            con.Open()
            count_today = cmd.ExecuteScalar
            con.Close()

            ' var_p_id takes the user's highest var_p_id only when today rows exist. The
            ' partial-local branch for today orders later looks up its order number with this
            ' value, which guarantees that at least one matching row exists there.
            If count_today <> 0 Then

                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                con.Open()
                var_p_id = cmd.ExecuteScalar
                con.Close()
            End If

            ' count_pro counts all of the user's orders whatever their today flag. Together with
            ' count_today it splits callers into three groups: orders today, earlier orders but
            ' none today, and no orders at all.
            cmd.CommandText = "select count(*) from orders where user_id=" & Session("a")
            con.Open()
            count_pro = cmd.ExecuteScalar
            con.Close()

            ' A user with no orders starts at invoice 1. Otherwise invoice is the current highest,
            ' and the cases without today orders later replace it with that highest plus one.
            If count_pro = 0 Then


                invoice = 1

            Else
                cmd.CommandText = "select max(invoice) from orders where user_id=" & Session("a")
                con.Open()
                invoice = cmd.ExecuteScalar
                con.Close()
            End If

            ' quan1 becomes the stock of the selected product (Cells(1)) at the session branch. If
            ' branch_pro has no such row, ExecuteScalar returns Nothing, which converts to 0 with
            ' Option Strict Off, so the request then follows the zero-local-stock cases.
            cmd.CommandText = "select quan from branch_pro where b_id=" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
            con.Open()
            quan1 = cmd.ExecuteScalar
            con.Close()

            ' Today orders exist, and both the grid quantity and local stock cover the whole
            ' request, so the item joins the current invoice from the session branch only.
            ' Example: a request of 3, local stock 5 and a grid quantity of 8 leave local stock at
            ' 2 and product quantity at 5.
            If count_today <> 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) >= Val(TextBox1.Text) And quan1 >= Val(TextBox1.Text) Then


                ' order is one above the highest order_id in the current invoice; for example,
                ' order_ids 1 and 2 in that invoice give 3. Rows for this user and invoice exist
                ' because count_today is non-zero, so max() returns a value rather than DBNull.
                cmd.CommandText = "select max(order_id) from orders where invoice=" & invoice & " and user_id=@user_id"
                con.Open()
                order = cmd.ExecuteScalar + 1
                con.Close()

                ' var_p_id here counts only within the current invoice, unlike the loops further
                ' down, which use the maximum over all of the user's orders.
                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a") & "and invoice=" & invoice
                con.Open()
                var_p_id = cmd.ExecuteScalar + 1
                con.Close()

                ' One open serves both scalar queries on cridet before the connection is closed
                ' again.
                con.Open()

                cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                balance = cmd.ExecuteScalar

                cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                cont_cridet = cmd.ExecuteScalar

                con.Close()
                ' The credit rule is that the count of the user's cridet rows plus the line amount
                ' (Cells(3) times the request) must not exceed balance. Example: balance 500, one
                ' cridet row, price 120 and quantity 4 give 481, which is allowed; quantity 5
                ' gives 601 and stops here. With no cridet row, balance converts to 0, so any
                ' positive amount stops. Label4 is shown with whatever text it already holds,
                ' because only the stock check sets its text.
                If cont_cridet + (Val(TextBox1.Text) * Val(DataGrid1.SelectedItem.Cells(3).Text)) > balance Then
                    Label4.Visible = True
                    Exit Sub
                End If
                ' The column order of orders rows is order, product id, user, amount, branch,
                ' var_p_id, invoice, today flag. The insert runs before the stock updates, and
                ' nothing here undoes it if a later update throws.
                cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * Val(TextBox1.Text) & "," & Session("b_id") & "," & var_p_id & "," & invoice & ",'yes')"
                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()
                ' quan1 is reused to hold the new local stock, which is written back just below.
                quan1 = quan1 - Val(TextBox1.Text)

                cmd.CommandText = "update branch_pro set quan=" & quan1 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")
                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()

                ' The new product total comes from the grid's Cells(4) minus the request, not from
                ' a fresh read of the product table. The stored value therefore depends on the
                ' quantity the page showed.
                quan1 = Val(DataGrid1.SelectedItem.Cells(4).Text) - Val(TextBox1.Text)


                cmd.CommandText = "update product set quantity=" & quan1 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()

            Else

                ' Today orders exist, and local stock covers only part of the request (0 < quan1 <
                ' request), with the grid quantity strictly above the request. The whole local
                ' stock becomes one orders row, and the rest comes from other branches. Example: a
                ' request of 10 with local stock 4 writes 4 locally and leaves 6 for the loop.
                If count_pro <> 0 And count_today <> 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 > 0 And quan1 < Val(TextBox1.Text) Then

                    ' quan1 is read again from the same row as above, so it still holds the local
                    ' stock that this branch empties.
                    cmd.CommandText = "select quan from branch_pro where b_id=" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    quan1 = cmd.ExecuteScalar
                    con.Close()

                    ' order comes from the rows that share the var_p_id found at the top, which is
                    ' the highest over all of the user's orders, plus one. The @user_id parameter
                    ' added at the start supplies the user filter.
                    cmd.CommandText = "select max(order_id) from orders where var_p_id=" & var_p_id & " and user_id=@user_id"
                    con.Open()
                    order = cmd.ExecuteScalar + 1
                    con.Close()
                    cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a") & "and invoice=" & invoice
                    con.Open()
                    var_p_id = cmd.ExecuteScalar + 1
                    con.Close()

                    con.Open()
                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                    balance = cmd.ExecuteScalar
                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                    cont_cridet = cmd.ExecuteScalar
                    con.Close()

                    ' The amount here is priced on the local stock quan1, not on the full request,
                    ' because only that much is sold from the session branch.
                    If cont_cridet + (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) > balance Then
                        Label4.Visible = True
                        Exit Sub
                    End If
                    cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," _
                    & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1 & "," & Session("b_id") & "," _
                    & var_p_id & "," & invoice & ",'yes')"
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()

                    ' The product total is reduced only by the local portion at this point; each
                    ' branch portion taken in the loop subtracts its own share later.
                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    quan3 = cmd.ExecuteScalar

                    con.Close()

                    quan3 = quan3 - quan1

                    ' quan1 now holds what is still needed from other branches; for example, 10
                    ' requested minus 4 local leaves 6.
                    quan1 = Val(TextBox1.Text) - quan1

                    ' The session branch is set straight to 0, since its whole stock went into the
                    ' local row.
                    cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()

                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()

                    Dim adp1 As SqlDataAdapter
                    cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    countb = cmd.ExecuteScalar
                    con.Close()

                    ' The candidates are the other branches that hold a positive quantity of this
                    ' product. Binding them to quan makes each quan.Items(i).Text a branch id, and
                    ' the index i later ties each id to its column in B.
                    adp1 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                    Dim b_id As Integer

                    adp1.Fill(ds, "branch_pro")

                    quan.DataSource = ds
                    quan.DataMember = "branch_pro"
                    quan.DataTextField = "b_id"
                    quan.DataValueField = "b_id"
                    quan.DataBind()

                    ' Row 0 of B receives each candidate branch id in quan order. ReDim takes
                    ' upper bounds, so B has indexes 0 to 2 by 0 to quan.Items.Count.
                    ReDim A1(quan.Items.Count)

                    For i = 0 To quan.Items.Count - 1

                        A1(i) = CInt(quan.Items(i).Text)
                    Next
                    ReDim B(2, quan.Items.Count)

                    For i = 0 To quan.Items.Count - 1

                        B(0, i) = CInt(quan.Items(i).Text)
                    Next

                    Dim adp As SqlDataAdapter


                    ' dp1 is bound to every branch_id in branch, and a is indexed by position in
                    ' dp1, not by the branch id value.
                    adp = New SqlDataAdapter("select branch_id from branch", con)


                    adp.Fill(ds, "branch")


                    dp1.DataSource = ds
                    dp1.DataMember = "branch"
                    dp1.DataTextField = "branch_id"
                    dp1.DataValueField = "branch_id"
                    dp1.DataBind()


                    ' a is filled with one distance query per ordered pair of dp1 items, each with
                    ' its own open and close; six branches therefore mean 36 round trips before
                    ' any order row is written.
                    ReDim a(dp1.Items.Count, dp1.Items.Count)

                    For i = 0 To dp1.Items.Count - 1
                        For j = 0 To dp1.Items.Count - 1

                            Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                            cmd3.Connection = con
                            con.Open()
                            a(i, j) = cmd3.ExecuteScalar
                            con.Close()
                        Next
                    Next

                    ' For each candidate, shortestpath is called from the session branch to that
                    ' candidate, and the value of shortest right after the call is stored in B(1,
                    ' i) for the same index as the id in B(0, i).
                    For i = 0 To quan.Items.Count - 1

                        shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                        B(1, i) = shortest
                    Next

                    ' Each pass picks the candidate with the lowest B(1, i) below inf, keeping the
                    ' first on ties because the test is strict. The loop leaves only through Exit
                    ' Sub: the branch that covers the remainder sets quan1 to 0 and exits, and the
                    ' other branch leaves quan1 positive because quan2 < quan1. Example: with 6
                    ' still needed, a nearest branch holding 4 is emptied, leaving 2; a next
                    ' branch holding 5 then gives 2 and keeps 3.
                    While quan1 <> 0

                        min = inf
                        For i = 0 To quan.Items.Count - 1
                            If B(1, i) < min Then
                                min = B(1, i)
                                b_id = B(0, i)
                            End If
                        Next

                        ' quan2 is read fresh from branch_pro for the chosen branch rather than
                        ' taken from the candidate list, which held only ids.
                        cmd.CommandText = "select quan from branch_pro where b_id=" & b_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                        con.Open()
                        quan2 = cmd.ExecuteScalar
                        con.Close()

                        ''========== if min quan enough

                        If quan2 >= quan1 Then
                            ' Each branch portion gets its own var_p_id, one above the user's
                            ' highest over all invoices, while order stays the same for every
                            ' portion of this request.
                            cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                            con.Open()
                            var_p_id = cmd.ExecuteScalar
                            con.Close()
                            var_p_id += 1

                            con.Open()
                            cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                            balance = cmd.ExecuteScalar
                            cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                            cont_cridet = cmd.ExecuteScalar
                            con.Close()

                            ' The portion amount adds min, the B(1, i) value that won this pass,
                            ' to price times quantity. Example: price 20, 2 units and min 7 give
                            ' 47, which is then checked against balance together with the cridet
                            ' row count.
                            If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                Label4.Visible = True
                                Exit Sub
                            End If
                            ' The track row holds order, the chosen branch, the session branch,
                            ' the user, the portion amount, the units taken, var_p_id and invoice.
                            cmd.CommandText = "insert into track values(" & order & "," & b_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                            con.Open()
                            cmd.ExecuteScalar()
                            con.Close()

                            ' Unlike the local row, this orders row records the chosen branch in
                            ' its branch column.
                            cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & b_id & "," & var_p_id & "," & invoice & ",'yes')"
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan3 = cmd.ExecuteScalar

                            con.Close()

                            quan3 = quan3 - quan1

                            quan2 = quan2 - quan1

                            quan1 = 0

                            ' The chosen branch keeps quan2 minus what was taken; for example, 5
                            ' minus 2 leaves 3.
                            cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & b_id
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            ' shortestpath is called again for this one pair right before
                            ' Label3.Text is copied into the path row as its last, quoted value.
                            shortestpath(Session("b_id"), b_id)
                            cmd.CommandText = "insert into path values(" & var_p_id & "," & b_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            ' Exit Sub ends the handler here, so none of the later case checks or
                            ' the Session("back") assignment run after a completed order.
                            Exit Sub
                        ElseIf quan2 < quan1 Then

                            ' Here the chosen branch holds less than is still needed, so all of
                            ' its stock is taken and the loop continues with the remainder.
                            cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan3 = cmd.ExecuteScalar
                            con.Close()


                            ' Example: product quantity 50 and a branch holding 4 give 46, and a
                            ' need of 6 drops to 2.
                            quan3 = quan3 - quan2
                            quan1 = quan1 - quan2

                            cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                            con.Open()
                            var_p_id = cmd.ExecuteScalar + 1
                            con.Close()


                            con.Open()
                            cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                            balance = cmd.ExecuteScalar
                            cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                            cont_cridet = cmd.ExecuteScalar
                            con.Close()

                            ' The amount is priced on quan2, the units this branch supplies, plus
                            ' min.
                            If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                Label4.Visible = True
                                Exit Sub
                            End If


                            ' The track row's quantity column receives quan1, which was already
                            ' reduced to what is still needed, while the amount uses quan2. Taking
                            ' 4 of 6 therefore prices 4 units and stores 2 as the quantity.
                            cmd.CommandText = "insert into track values(" & order & "," & b_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                            con.Open()
                            cmd.ExecuteScalar()
                            con.Close()

                            cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & b_id & "," & var_p_id & "," & invoice & ",'yes')"
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            ' The chosen branch is emptied, because every unit it held went into
                            ' this portion.
                            cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & b_id
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            shortestpath(Session("b_id"), b_id)
                            cmd.CommandText = "insert into path values(" & var_p_id & "," & b_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                        End If

                        ' Setting the used branch's B(1, i) to inf keeps later passes from
                        ' choosing it again, because only values below inf can win.
                        For i = 0 To quan.Items.Count - 1
                            If B(0, i) = b_id Then
                                B(1, i) = inf
                            End If
                        Next
                    End While

                End If

                ' Today orders exist, the grid quantity exceeds the request, and the session
                ' branch has no stock, so the whole request comes from other branches. The loop in
                ' the partial-local branch above always ends with Exit Sub, so this check runs
                ' only when that branch did not.
                If count_pro <> 0 And count_today <> 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 = 0 Then

                    ' var_p_id still holds the user's highest var_p_id from the top of the
                    ' handler, so order is one above the highest order_id among those rows.
                    cmd.CommandText = "select max(order_id) from orders where var_p_id=" & var_p_id & " and user_id=@user_id"
                    con.Open()
                    order = cmd.ExecuteScalar + 1
                    con.Close()
                    cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a") & "and invoice=" & invoice
                    con.Open()
                    var_p_id = cmd.ExecuteScalar + 1
                    con.Close()


                    cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    countb = cmd.ExecuteScalar
                    con.Close()

                    Dim adp1 As SqlDataAdapter

                    ' The same candidate query as the partial case applies: other branches with
                    ' positive stock, excluding the session branch, which here has none to give.
                    adp1 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                    Dim b_id As Integer

                    adp1.Fill(ds, "branch_pro")

                    quan.DataSource = ds
                    quan.DataMember = "branch_pro"
                    quan.DataTextField = "b_id"
                    quan.DataValueField = "b_id"
                    quan.DataBind()

                    ReDim A1(quan.Items.Count)

                    For i = 0 To quan.Items.Count - 1

                        A1(i) = CInt(quan.Items(i).Text)
                    Next
                    ReDim B(2, quan.Items.Count)

                    For i = 0 To quan.Items.Count - 1

                        B(0, i) = CInt(quan.Items(i).Text)
                    Next



                    Dim adp2 As SqlDataAdapter


                    adp2 = New SqlDataAdapter("select branch_id from branch", con)


                    adp2.Fill(ds, "branch")


                    dp1.DataSource = ds
                    dp1.DataMember = "branch"
                    dp1.DataTextField = "branch_id"
                    dp1.DataValueField = "branch_id"
                    dp1.DataBind()


                    ' The distance table is rebuilt from scratch on every request, with one query
                    ' per ordered pair of branches, just as in the partial case.
                    ReDim a(dp1.Items.Count, dp1.Items.Count)

                    For i = 0 To dp1.Items.Count - 1
                        For j = 0 To dp1.Items.Count - 1

                            Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                            cmd3.Connection = con
                            con.Open()
                            a(i, j) = cmd3.ExecuteScalar
                            con.Close()
                        Next
                    Next

                    ' Each candidate's B(1, i) is filled from shortest after a call from the
                    ' session branch, before any candidate is chosen.
                    For i = 0 To quan.Items.Count - 1

                        shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                        B(1, i) = shortest
                    Next





                    ' Nothing was taken locally, so the amount still needed starts at the full
                    ' request. Example: a request of 5 with branches holding 2 and then 4 writes a
                    ' 2-unit portion and then a 3-unit portion.
                    quan1 = Val(TextBox1.Text)

                    While quan1 <> 0

                        ' Within one request, b_id is not reset between passes, so when no B(1, i)
                        ' is below inf it keeps the previous pass's choice.
                        min = inf
                        For i = 0 To quan.Items.Count - 1
                            If B(1, i) < min Then
                                min = B(1, i)

                                b_id = B(0, i)

                            End If
                        Next

                        cmd.CommandText = "select quan from branch_pro where b_id=" & b_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                        con.Open()
                        quan2 = cmd.ExecuteScalar
                        con.Close()

                        ''========== if min quan enough

                        If quan2 >= quan1 Then
                            ' The new var_p_id is taken over all of the user's orders, so it stays
                            ' unique even across earlier invoices.
                            cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                            con.Open()
                            var_p_id = cmd.ExecuteScalar
                            con.Close()
                            var_p_id += 1
                            con.Open()
                            cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                            balance = cmd.ExecuteScalar
                            cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                            cont_cridet = cmd.ExecuteScalar
                            con.Close()


                            ' The credit test is repeated before every portion, so an earlier
                            ' portion of the same request is already written when a later one
                            ' stops here.
                            If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                Label4.Visible = True
                                Exit Sub
                            End If
                            cmd.CommandText = "insert into track values(" & order & "," & b_id & "," & Session("b_id") & "," & Session("a") & "," & ((Val(DataGrid1.SelectedItem.Cells(3).Text)) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                            con.Open()
                            cmd.ExecuteScalar()
                            con.Close()

                            cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & b_id & "," & var_p_id & "," & invoice & ",'yes')"
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan3 = cmd.ExecuteScalar
                            con.Close()


                            ' The product total and the branch stock both drop by the units taken,
                            ' and quan1 is set to 0 because the request is now covered.
                            quan3 = quan3 - quan1

                            quan2 = quan2 - quan1

                            quan1 = 0

                            cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & b_id
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            shortestpath(Session("b_id"), b_id)
                            cmd.CommandText = "insert into path values(" & var_p_id & "," & b_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            Exit Sub
                        ElseIf quan2 < quan1 Then

                            ' quan1 is reduced before the track insert, so the track row's
                            ' quantity column holds the remaining need rather than the units taken
                            ' from this branch.
                            quan1 = quan1 - quan2

                            cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                            con.Open()
                            var_p_id = cmd.ExecuteScalar + 1
                            con.Close()


                            con.Open()
                            cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                            balance = cmd.ExecuteScalar
                            cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                            cont_cridet = cmd.ExecuteScalar
                            con.Close()

                            ' Only the units this branch can supply (quan2) plus min are checked
                            ' against balance.
                            If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                Label4.Visible = True
                                Exit Sub
                            End If


                            cmd.CommandText = "insert into track values(" & order & "," & b_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                            con.Open()
                            cmd.ExecuteScalar()
                            con.Close()

                            cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & b_id & "," & var_p_id & "," & invoice & ",'yes')"
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & b_id
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            ' In this variant the product quantity is read after the branch row is
                            ' emptied, but the result is the same: the current total minus quan2.
                            cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan3 = cmd.ExecuteScalar
                            con.Close()

                            quan3 = quan3 - quan2

                            cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                            ' The path row repeats var_p_id, the chosen branch, order, product and
                            ' user, and adds Label3.Text as read right after this shortestpath
                            ' call.
                            shortestpath(Session("b_id"), b_id)
                            cmd.CommandText = "insert into path values(" & var_p_id & "," & b_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                        End If

                        ' The branch just emptied is marked inf so that the next pass moves on to
                        ' the next lowest B(1, i).
                        For i = 0 To quan.Items.Count - 1
                            If B(0, i) = b_id Then
                                B(1, i) = inf
                            End If
                        Next
                    End While

                End If

                ' The user has earlier orders but none today, and local stock covers the request,
                ' so a new invoice is started from the session branch. Example: a highest invoice
                ' of 3 gives invoice 4, with order and var_p_id both 1.
                If count_pro <> 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) >= Val(TextBox1.Text) And quan1 >= Val(TextBox1.Text) Then

                    cmd.CommandText = "select max(invoice) from orders where  user_id=" & Session("a")
                    con.Open()
                    invoice = cmd.ExecuteScalar + 1
                    con.Close()
                    order = 1
                    var_p_id = 1

                    con.Open()
                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                    balance = cmd.ExecuteScalar

                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                    cont_cridet = cmd.ExecuteScalar
                    con.Close()

                    ' The same credit rule applies: cridet row count plus price times request must
                    ' not exceed balance, or Label4 is shown and nothing is written.
                    If cont_cridet + (Val(DataGrid1.SelectedItem.Cells(3).Text) * Val(TextBox1.Text)) > balance Then
                        Label4.Visible = True
                        Exit Sub
                    End If

                    cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * Val(TextBox1.Text) & "," & Session("b_id") & "," & var_p_id & "," & invoice & ",'yes')"
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()
                    ' The session branch's new stock is its old stock minus the full request.
                    quan1 = quan1 - Val(TextBox1.Text)

                    cmd.CommandText = "update branch_pro set quan=" & quan1 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")

                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()

                    ' Unlike the local-only branch for today orders, this branch reads the product
                    ' total from the table and subtracts the request, rather than using the grid
                    ' value.
                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    quan3 = cmd.ExecuteScalar
                    con.Close()


                    quan3 = quan3 - Val(TextBox1.Text)

                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()

                Else

                    ' There are no orders today and local stock covers only part of the request,
                    ' so a new invoice takes the whole local stock as its first row and the rest
                    ' comes from other branches.
                    If count_pro <> 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 > 0 And quan1 < Val(TextBox1.Text) Then

                        cmd.CommandText = "select quan from branch_pro where b_id=" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        quan1 = cmd.ExecuteScalar
                        con.Close()

                        ' The new invoice is one above the user's highest, and the local row opens
                        ' it with order 1 and var_p_id 1.
                        cmd.CommandText = "select max(invoice) from orders where user_id=" & Session("a")
                        con.Open()
                        invoice = cmd.ExecuteScalar + 1
                        con.Close()
                        order = 1
                        var_p_id = 1

                        con.Open()
                        cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                        balance = cmd.ExecuteScalar

                        cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                        cont_cridet = cmd.ExecuteScalar
                        con.Close()

                        ' Only the local portion quan1 is priced and checked against balance at
                        ' this point.
                        If cont_cridet + (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) > balance Then
                            Label4.Visible = True
                            Exit Sub
                        End If
                        cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1 & "," & Session("b_id") & "," & var_p_id & "," & invoice & ",'yes')"
                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()

                        cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        quan3 = cmd.ExecuteScalar
                        con.Close()

                        quan3 = quan3 - quan1

                        ' quan1 switches from local stock to remaining need; for example, a
                        ' request of 9 with local stock 3 leaves 6.
                        quan1 = Val(TextBox1.Text) - quan1

                        ' The session branch is emptied, because all of its stock went into the
                        ' first row of the new invoice.
                        cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")
                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()

                        cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()

                        Dim adp5 As SqlDataAdapter
                        cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        countb = cmd.ExecuteScalar
                        con.Close()

                        ' The candidate list again excludes the session branch, which now holds 0
                        ' of this product.
                        adp5 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                        Dim minb_id As Integer

                        adp5.Fill(ds, "branch_pro")

                        quan.DataSource = ds
                        quan.DataMember = "branch_pro"
                        quan.DataTextField = "b_id"
                        quan.DataValueField = "b_id"
                        quan.DataBind()

                        ReDim A1(quan.Items.Count)

                        For i = 0 To quan.Items.Count - 1

                            A1(i) = CInt(quan.Items(i).Text)
                        Next
                        ReDim B(2, quan.Items.Count)

                        For i = 0 To quan.Items.Count - 1

                            B(0, i) = CInt(quan.Items(i).Text)
                        Next

                        Dim adp6 As SqlDataAdapter


                        adp6 = New SqlDataAdapter("select branch_id from branch", con)


                        adp6.Fill(ds, "branch")


                        dp1.DataSource = ds
                        dp1.DataMember = "branch"
                        dp1.DataTextField = "branch_id"
                        dp1.DataValueField = "branch_id"
                        dp1.DataBind()


                        ReDim a(dp1.Items.Count, dp1.Items.Count)

                        For i = 0 To dp1.Items.Count - 1
                            For j = 0 To dp1.Items.Count - 1

                                Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                                cmd3.Connection = con
                                con.Open()
                                a(i, j) = cmd3.ExecuteScalar
                                con.Close()
                            Next
                        Next

                        For i = 0 To quan.Items.Count - 1

                            shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                            B(1, i) = shortest
                        Next
                        While quan1 <> 0

                            ' minb_id starts each pass at the first candidate, so when no B(1, i)
                            ' is below inf that first candidate's branch is the one read and used.
                            minb_id = Val(quan.Items(0).Text)

                            min = inf
                            For i = 0 To quan.Items.Count - 1
                                If B(1, i) < min Then
                                    min = B(1, i)
                                    minb_id = B(0, i)
                                End If
                            Next

                            cmd.CommandText = "select quan from branch_pro where b_id=" & minb_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                            con.Open()
                            quan2 = cmd.ExecuteScalar
                            con.Close()

                            ''========== if min quan enough

                            If quan2 >= quan1 Then
                                ' The local row already used var_p_id 1, and this portion takes
                                ' the user's highest plus one, which is at least 2.
                                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                con.Open()
                                var_p_id = cmd.ExecuteScalar
                                con.Close()
                                var_p_id += 1

                                con.Open()
                                cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                balance = cmd.ExecuteScalar
                                cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                cont_cridet = cmd.ExecuteScalar
                                con.Close()

                                ' The portion amount priced with min added must fit within balance
                                ' together with the cridet row count, or the handler stops with
                                ' earlier rows already written.
                                If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                    Label4.Visible = True
                                    Exit Sub
                                End If
                                ' The track row ties this portion to order 1 of the new invoice,
                                ' with the chosen branch ahead of the session branch.
                                cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & ((Val(DataGrid1.SelectedItem.Cells(3).Text)) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                                con.Open()
                                cmd.ExecuteScalar()
                                con.Close()

                                cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                                cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                quan3 = cmd.ExecuteScalar

                                con.Close()

                                ' Example: product quantity 40 with 6 taken gives 34, and a branch
                                ' holding 8 keeps 2.
                                quan3 = quan3 - quan1

                                quan2 = quan2 - quan1

                                quan1 = 0

                                cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()

                                cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                                shortestpath(Session("b_id"), minb_id)
                                cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                                ' The request is fully covered, so the handler ends without
                                ' checking the remaining cases.
                                Exit Sub
                            ElseIf quan2 < quan1 Then

                                ' The chosen branch holds less than the remaining need, so its
                                ' whole stock becomes this portion.
                                cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                quan3 = cmd.ExecuteScalar
                                con.Close()


                                quan3 = quan3 - quan2
                                quan1 = quan1 - quan2

                                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                con.Open()
                                var_p_id = cmd.ExecuteScalar + 1
                                con.Close()


                                con.Open()
                                cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                balance = cmd.ExecuteScalar
                                cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                cont_cridet = cmd.ExecuteScalar
                                con.Close()

                                ' quan2 units plus min are priced here, matching the units taken
                                ' from this branch.
                                If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                    Label4.Visible = True
                                    Exit Sub
                                End If
                                ' The quantity column gets the remaining need after this branch,
                                ' not the quan2 units taken.
                                cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                                con.Open()
                                cmd.ExecuteScalar()
                                con.Close()

                                cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()

                                ' The chosen branch is set to 0, because all of its stock went
                                ' into this portion.
                                cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                                cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                                shortestpath(Session("b_id"), minb_id)
                                cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()

                            End If

                            ' The emptied branch is marked inf so the next pass picks the next
                            ' candidate.
                            For i = 0 To quan.Items.Count - 1
                                If B(0, i) = minb_id Then
                                    B(1, i) = inf
                                End If
                            Next
                        End While

                    End If

                    ' There are no orders today, the session branch has no stock, and the grid
                    ' exceeds the request, so a new invoice is filled entirely from other
                    ' branches. The var_p_id set to 1 here is replaced by the user's highest plus
                    ' one before each portion is written.
                    If count_pro <> 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 = 0 Then
                        cmd.CommandText = "select max(invoice) from orders where user_id=" & Session("a")
                        con.Open()
                        invoice = cmd.ExecuteScalar + 1
                        con.Close()

                        order = 1
                        var_p_id = 1

                        ' countb receives the number of branches holding this product, the session
                        ' branch included.
                        cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        countb = cmd.ExecuteScalar
                        con.Close()

                        Dim adp7 As SqlDataAdapter

                        ' Candidates are the other branches with positive stock; if none qualify,
                        ' quan ends up empty and the arrays get only their index 0 columns.
                        adp7 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                        Dim minb_id As Integer

                        adp7.Fill(ds, "branch_pro")

                        quan.DataSource = ds
                        quan.DataMember = "branch_pro"
                        quan.DataTextField = "b_id"
                        quan.DataValueField = "b_id"
                        quan.DataBind()

                        ReDim A1(quan.Items.Count)

                        For i = 0 To quan.Items.Count - 1

                            A1(i) = CInt(quan.Items(i).Text)
                        Next
                        ReDim B(2, quan.Items.Count)

                        For i = 0 To quan.Items.Count - 1

                            B(0, i) = CInt(quan.Items(i).Text)
                        Next


                        Dim adp8 As SqlDataAdapter


                        adp8 = New SqlDataAdapter("select branch_id from branch", con)


                        adp8.Fill(ds, "branch")


                        dp1.DataSource = ds
                        dp1.DataMember = "branch"
                        dp1.DataTextField = "branch_id"
                        dp1.DataValueField = "branch_id"
                        dp1.DataBind()


                        ReDim a(dp1.Items.Count, dp1.Items.Count)

                        For i = 0 To dp1.Items.Count - 1
                            For j = 0 To dp1.Items.Count - 1

                                Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                                cmd3.Connection = con
                                con.Open()
                                a(i, j) = cmd3.ExecuteScalar
                                con.Close()
                            Next
                        Next

                        For i = 0 To quan.Items.Count - 1

                            shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                            B(1, i) = shortest
                        Next

                        ' The remaining need starts at the full request, because nothing was taken
                        ' locally.
                        quan1 = Val(TextBox1.Text)

                        While quan1 <> 0

                            ' This resets the default choice each pass to the first candidate in
                            ' quan order.
                            minb_id = Val(quan.Items(0).Text)

                            min = inf
                            For i = 0 To quan.Items.Count - 1
                                If B(1, i) < min Then
                                    min = B(1, i)
                                    minb_id = B(0, i)
                                End If
                            Next

                            cmd.CommandText = "select quan from branch_pro where b_id=" & minb_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                            con.Open()
                            quan2 = cmd.ExecuteScalar
                            con.Close()

                            ''========== if min quan enough

                            If quan2 >= quan1 Then
                                ' In this variant the product total is read before the credit
                                ' check, and only the in-memory copy is reduced after the rows are
                                ' written.
                                cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                quan3 = cmd.ExecuteScalar

                                con.Close()

                                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                con.Open()
                                var_p_id = cmd.ExecuteScalar
                                con.Close()
                                var_p_id += 1

                                con.Open()
                                cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                balance = cmd.ExecuteScalar
                                cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                cont_cridet = cmd.ExecuteScalar
                                con.Close()
                                ' If the portion would push the cridet row count plus amount over
                                ' balance, Label4 is shown and the handler stops; the Else holds
                                ' the writes.
                                If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                    Label4.Visible = True
                                    Exit Sub
                                Else
                                    ' The track row records the units taken, because this portion
                                    ' covers everything still needed.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()


                                    ' quan3 comes from the read before the credit check, so a
                                    ' change made to the product row in between would be
                                    ' overwritten.
                                    quan3 = quan3 - quan1

                                    quan2 = quan2 - quan1

                                    quan1 = 0

                                    cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    ' The request is complete, so the handler stops here.
                                    Exit Sub
                                End If

                            ElseIf quan2 < quan1 Then

                                cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                con.Open()
                                quan3 = cmd.ExecuteScalar
                                con.Close()

                                ' Example: a remaining need of 7 from a branch holding 3 leaves 4,
                                ' and product quantity drops by 3.
                                quan3 = quan3 - quan2
                                quan1 = quan1 - quan2

                                cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                con.Open()
                                var_p_id = cmd.ExecuteScalar + 1
                                con.Close()

                                con.Open()
                                cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                balance = cmd.ExecuteScalar
                                cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                cont_cridet = cmd.ExecuteScalar
                                con.Close()
                                ' If the credit test fails, the handler stops; earlier portions of
                                ' this request have already been written.
                                If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                    Label4.Visible = True
                                    Exit Sub
                                Else


                                    ' The track quantity column holds the remaining need after
                                    ' this branch, and the amount covers quan2 units plus min.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    ' The chosen branch is emptied before the product total is
                                    ' updated.
                                    cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()

                                End If

                            End If

                            ' Marking the branch inf keeps it out of later passes of this request.
                            For i = 0 To quan.Items.Count - 1
                                If B(0, i) = minb_id Then
                                    B(1, i) = inf
                                End If
                            Next
                        End While

                    End If

                    ' The user has no orders at all and local stock covers the request, so
                    ' invoice, order and var_p_id all start at 1.
                    If count_pro = 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) >= Val(TextBox1.Text) And quan1 >= Val(TextBox1.Text) Then


                        invoice = 1
                        order = 1
                        var_p_id = 1

                        con.Open()
                        cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                        balance = cmd.ExecuteScalar

                        cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                        cont_cridet = cmd.ExecuteScalar
                        con.Close()

                        ' Credit is checked before any write; on failure nothing for this request
                        ' reaches the database.
                        If cont_cridet + (Val(DataGrid1.SelectedItem.Cells(3).Text) * Val(TextBox1.Text)) > balance Then
                            Label4.Visible = True
                            Exit Sub
                        End If

                        cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * Val(TextBox1.Text) & "," & Session("b_id") & "," & var_p_id & "," & invoice & ",'yes')"
                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()
                        ' Example: local stock 8 and a request of 3 store 5 back to branch_pro.
                        quan1 = quan1 - Val(TextBox1.Text)
                        cmd.CommandText = "update branch_pro set quan=" & quan1 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")

                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()

                        cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                        con.Open()
                        quan3 = cmd.ExecuteScalar
                        con.Close()

                        ' The product total is re-read and reduced by the full request.
                        quan3 = quan3 - Val(TextBox1.Text)

                        cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)

                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()

                    Else

                        ' This is the user's first order and local stock covers only part of the
                        ' request, so the local row opens invoice 1 and other branches supply the
                        ' rest.
                        If count_pro = 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 > 0 And quan1 < Val(TextBox1.Text) Then

                            cmd.CommandText = "select quan from branch_pro where b_id=" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan1 = cmd.ExecuteScalar
                            con.Close()

                            invoice = 1
                            order = 1
                            var_p_id = 1

                            con.Open()
                            cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                            balance = cmd.ExecuteScalar

                            cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                            cont_cridet = cmd.ExecuteScalar
                            con.Close()

                            ' The local portion quan1 is priced and must fit within balance
                            ' together with the cridet row count.
                            If cont_cridet + (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) > balance Then
                                Label4.Visible = True
                                Exit Sub
                            End If
                            cmd.CommandText = "insert into orders values(" & order & "," & DataGrid1.SelectedItem.Cells(1).Text & "," & Session("a") & "," & Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1 & "," & Session("b_id") & "," & var_p_id & "," & invoice & ",'yes')"
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            quan3 = cmd.ExecuteScalar
                            con.Close()

                            quan3 = quan3 - quan1
                            ' quan1 now holds what the other branches must supply; for example, a
                            ' request of 5 with local stock 2 leaves 3.
                            quan1 = Val(TextBox1.Text) - quan1

                            cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & Session("b_id")
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()

                            ' flag is False, so each portion in the loop below takes the user's
                            ' highest var_p_id plus one, after the local row's 1.
                            flag = False
                            Dim adp2 As SqlDataAdapter
                            cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            countb = cmd.ExecuteScalar
                            con.Close()

                            ' The candidate query excludes the session branch, which was just set
                            ' to 0.
                            adp2 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                            Dim minb_id As Integer

                            adp2.Fill(ds, "branch_pro")

                            quan.DataSource = ds
                            quan.DataMember = "branch_pro"
                            quan.DataTextField = "b_id"
                            quan.DataValueField = "b_id"
                            quan.DataBind()

                            ReDim A1(quan.Items.Count)

                            For i = 0 To quan.Items.Count - 1

                                A1(i) = CInt(quan.Items(i).Text)
                            Next
                            ReDim B(2, quan.Items.Count)

                            For i = 0 To quan.Items.Count - 1

                                B(0, i) = CInt(quan.Items(i).Text)
                            Next

                            Dim adp3 As SqlDataAdapter


                            adp3 = New SqlDataAdapter("select branch_id from branch", con)


                            adp3.Fill(ds, "branch")


                            dp1.DataSource = ds
                            dp1.DataMember = "branch"
                            dp1.DataTextField = "branch_id"
                            dp1.DataValueField = "branch_id"
                            dp1.DataBind()


                            ' The distance array is sized from dp1's item count, one slot per
                            ' branch in both dimensions plus the extra upper-bound slot that ReDim
                            ' adds.
                            ReDim a(dp1.Items.Count, dp1.Items.Count)

                            For i = 0 To dp1.Items.Count - 1
                                For j = 0 To dp1.Items.Count - 1

                                    Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                                    cmd3.Connection = con
                                    con.Open()
                                    a(i, j) = cmd3.ExecuteScalar
                                    con.Close()
                                Next
                            Next

                            ' Each candidate's B(1, i) is filled from shortest after its own
                            ' shortestpath call from the session branch.
                            For i = 0 To quan.Items.Count - 1

                                shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                                B(1, i) = shortest
                            Next
                            While quan1 <> 0


                                ' Each pass resets the default choice to the first candidate in
                                ' quan.
                                minb_id = Val(quan.Items(0).Text)


                                min = inf
                                For i = 0 To quan.Items.Count - 1
                                    If B(1, i) < min Then
                                        min = B(1, i)
                                        minb_id = B(0, i)
                                    End If
                                Next

                                cmd.CommandText = "select quan from branch_pro where b_id=" & minb_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                                con.Open()
                                quan2 = cmd.ExecuteScalar
                                con.Close()

                                ''========== if min quan enough

                                If quan2 >= quan1 Then

                                    ' flag stays False in this case, so the query runs on every
                                    ' pass.
                                    If flag = False Then
                                        cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                        con.Open()
                                        var_p_id = cmd.ExecuteScalar
                                        con.Close()
                                        var_p_id += 1
                                    End If
                                    con.Open()
                                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                    balance = cmd.ExecuteScalar
                                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                    cont_cridet = cmd.ExecuteScalar
                                    con.Close()

                                    ' The portion amount is price times the remaining need plus
                                    ' min, checked together with the cridet row count against
                                    ' balance.
                                    If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                        Label4.Visible = True
                                        Exit Sub
                                    End If
                                    ' The track row uses order 1 and invoice 1, because this is
                                    ' the user's first invoice.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    quan3 = cmd.ExecuteScalar

                                    con.Close()


                                    quan3 = quan3 - quan1

                                    quan2 = quan2 - quan1

                                    quan1 = 0

                                    ' The chosen branch keeps its stock minus the units taken.
                                    cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    ' The request is fully covered, so the handler ends.
                                    Exit Sub
                                ElseIf quan2 < quan1 Then

                                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    quan3 = cmd.ExecuteScalar
                                    con.Close()


                                    ' Example: product quantity 20 with a branch holding 2 gives
                                    ' 18, and a need of 3 drops to 1.
                                    quan3 = quan3 - quan2
                                    quan1 = quan1 - quan2

                                    ' This guard is always passed in this case, so the portion
                                    ' gets the user's highest var_p_id plus one.
                                    If flag = False Then
                                        cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                        con.Open()
                                        var_p_id = cmd.ExecuteScalar + 1
                                        con.Close()
                                    End If
                                    con.Open()
                                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                    balance = cmd.ExecuteScalar
                                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                    cont_cridet = cmd.ExecuteScalar
                                    con.Close()

                                    If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                        Label4.Visible = True
                                        Exit Sub
                                    End If
                                    ' The quantity column holds what is still needed after this
                                    ' branch.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()

                                    ' The chosen branch is emptied before the product total is
                                    ' written.
                                    cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()

                                End If

                                ' The emptied branch is excluded from later passes.
                                For i = 0 To quan.Items.Count - 1
                                    If B(0, i) = minb_id Then
                                        B(1, i) = inf
                                    End If
                                Next
                            End While
                        End If

                        ' This is the user's first order and the session branch has none of the
                        ' product, so invoice 1 is filled entirely from other branches.
                        If count_pro = 0 And count_today = 0 And Val(DataGrid1.SelectedItem.Cells(4).Text) > Val(TextBox1.Text) And quan1 = 0 Then


                            invoice = 1
                            order = 1
                            var_p_id = 1

                            ' countb counts every branch with stock for this product, the session
                            ' branch included.
                            cmd.CommandText = "select count(*) from branch_pro where quan > 0 and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                            con.Open()
                            countb = cmd.ExecuteScalar
                            con.Close()

                            Dim adp4 As SqlDataAdapter

                            adp4 = New SqlDataAdapter("select b_id from branch_pro where quan > 0 and b_id <>" & Session("b_id") & " and p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text), con)

                            Dim minb_id As Integer

                            adp4.Fill(ds, "branch_pro")

                            quan.DataSource = ds
                            quan.DataMember = "branch_pro"
                            quan.DataTextField = "b_id"
                            quan.DataValueField = "b_id"
                            quan.DataBind()

                            ReDim A1(quan.Items.Count)

                            For i = 0 To quan.Items.Count - 1

                                A1(i) = CInt(quan.Items(i).Text)
                            Next
                            ReDim B(2, quan.Items.Count)

                            For i = 0 To quan.Items.Count - 1

                                B(0, i) = CInt(quan.Items(i).Text)
                            Next
                            Dim adp5 As SqlDataAdapter


                            adp5 = New SqlDataAdapter("select branch_id from branch", con)


                            adp5.Fill(ds, "branch")


                            dp1.DataSource = ds
                            dp1.DataMember = "branch"
                            dp1.DataTextField = "branch_id"
                            dp1.DataValueField = "branch_id"
                            dp1.DataBind()


                            ReDim a(dp1.Items.Count, dp1.Items.Count)

                            For i = 0 To dp1.Items.Count - 1
                                For j = 0 To dp1.Items.Count - 1

                                    Dim cmd3 As SqlCommand = New SqlCommand("select distance from distance where b_no=" & Val(dp1.Items(i).Text) & "and b_b_no=" & dp1.Items(j).Text)
                                    cmd3.Connection = con
                                    con.Open()
                                    a(i, j) = cmd3.ExecuteScalar
                                    con.Close()
                                Next
                            Next

                            For i = 0 To quan.Items.Count - 1

                                shortestpath(Session("b_id"), CInt(quan.Items(i).Text))
                                B(1, i) = shortest
                            Next

                            ' The remaining need starts at the full request.
                            quan1 = Val(TextBox1.Text)
                            ' With flag True, the first portion keeps var_p_id 1. After a partial
                            ' portion, flag turns False, so later portions use the user's highest
                            ' plus one. Example: a request of 7 with branches holding 3 and then 6
                            ' writes portions with var_p_id 1 and 2.
                            flag = True

                            While quan1 <> 0
                                ' Unlike the other loops, minb_id is not reset to the first
                                ' candidate each pass, so with no B(1, i) below inf it keeps the
                                ' previous choice.
                                min = inf

                                For i = 0 To quan.Items.Count - 1
                                    If B(1, i) < min Then
                                        min = B(1, i)

                                        minb_id = B(0, i)

                                    End If
                                Next

                                cmd.CommandText = "select quan from branch_pro where b_id=" & minb_id & " and p_id=" & DataGrid1.SelectedItem.Cells(1).Text
                                con.Open()
                                quan2 = cmd.ExecuteScalar
                                con.Close()

                                ''========== if min quan enough

                                If quan2 >= quan1 Then

                                    ' The first portion skips this query while flag is True; this
                                    ' branch ends with Exit Sub, so it never sets flag.
                                    If flag = False Then
                                        cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                        con.Open()
                                        var_p_id = cmd.ExecuteScalar + 1
                                        con.Close()
                                    End If
                                    con.Open()
                                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                    balance = cmd.ExecuteScalar
                                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                    cont_cridet = cmd.ExecuteScalar
                                    con.Close()

                                    ' If the portion fails the credit rule, the handler stops, and
                                    ' earlier portions of this first invoice remain written.
                                    If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min) > balance Then
                                        Label4.Visible = True
                                        Exit Sub
                                    End If
                                    ' The track row for the first portion carries var_p_id 1 when
                                    ' flag was still True.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"
                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan1) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    quan3 = cmd.ExecuteScalar

                                    con.Close()


                                    quan3 = quan3 - quan1

                                    quan2 = quan2 - quan1

                                    quan1 = 0

                                    cmd.CommandText = "update branch_pro set quan=" & quan2 & " where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    ' The request is covered, so the handler stops.
                                    Exit Sub
                                ElseIf quan2 < quan1 Then

                                    cmd.CommandText = "select quantity from product where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    quan3 = cmd.ExecuteScalar
                                    con.Close()


                                    quan3 = quan3 - quan2
                                    quan1 = quan1 - quan2

                                    ' This is skipped on the first pass while flag is True, so a
                                    ' partial first portion also uses var_p_id 1.
                                    If flag = False Then
                                        cmd.CommandText = "select max(var_p_id) from orders where user_id=" & Session("a")
                                        con.Open()
                                        var_p_id = cmd.ExecuteScalar + 1
                                        con.Close()
                                    End If
                                    con.Open()
                                    cmd.CommandText = "select balance from cridet where user_id=" & Session("a")
                                    balance = cmd.ExecuteScalar
                                    cmd.CommandText = "select count(*) from cridet where user_id=" & Session("a")
                                    cont_cridet = cmd.ExecuteScalar
                                    con.Close()

                                    If cont_cridet + ((Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min) > balance Then
                                        Label4.Visible = True
                                        Exit Sub
                                    End If
                                    ' The quantity column holds the remaining need, and the amount
                                    ' covers quan2 units plus min.
                                    cmd.CommandText = "insert into track values(" & order & "," & minb_id & "," & Session("b_id") & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & quan1 & "," & var_p_id & "," & invoice & ")"

                                    con.Open()
                                    cmd.ExecuteScalar()
                                    con.Close()

                                    cmd.CommandText = "insert into orders values(" & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & "," & (Val(DataGrid1.SelectedItem.Cells(3).Text) * quan2) + min & "," & minb_id & "," & var_p_id & "," & invoice & ",'yes')"
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()

                                    cmd.CommandText = "update branch_pro set quan=0 where p_id=" & DataGrid1.SelectedItem.Cells(1).Text & " and b_id=" & minb_id
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    cmd.CommandText = "update product set quantity=" & quan3 & " where p_id=" & Val(DataGrid1.SelectedItem.Cells(1).Text)
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    shortestpath(Session("b_id"), minb_id)
                                    cmd.CommandText = "insert into path values(" & var_p_id & "," & minb_id & "," & order & "," & Val(DataGrid1.SelectedItem.Cells(1).Text) & "," & Session("a") & ",'" & Label3.Text & "') "
                                    con.Open()
                                    cmd.ExecuteNonQuery()
                                    con.Close()
                                    ' From here on, each portion computes its own var_p_id from
                                    ' the user's highest.
                                    flag = False

                                End If

                                ' The used branch is marked inf for the rest of this request.
                                For i = 0 To quan.Items.Count - 1
                                    If B(0, i) = minb_id Then
                                        B(1, i) = inf
                                    End If
                                Next
                            End While
                        End If


                        ' This line is reached only when the stock check passed and no case above
                        ' ran, because each case either exits or lies on another branch of the If.
                        ' Example: a request of 10, a grid quantity of 10, local stock 4 and
                        ' orders today match none of the nine conditions, so nothing is written
                        ' and only Session("back") is set.
                        Session("back") = "select_product.aspx"
                    End If
                End If
            End If
        End If
    End Sub
End Class
