' Web Forms page that shows the product list and, when a grid row is selected, that product's
' picture. On first load it checks two session values and redirects to mian.aspx unless both pass.
' It then runs several queries for the user through one shared connection, opening and closing it
' around each call, and binds the product query to DataGrid1. Purchase controls are disabled when
' the user has no cridet row. A separate shortest-path search over matrix a writes the route and
' distance into labels, with add_to_path collecting a value for each node on the route.
Imports System.Data.SqlClient
Imports System.Web
Partial Public Class select_products
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' One connection is shared by every handler in a request; Page_Unload closes it again, which
    ''' does nothing if it is already closed.
    ''' </summary>
    Dim con As New SqlConnection(ConfigurationManager.ConnectionStrings("project").ConnectionString)
    Dim ds As New DataSet
    Dim b_id As Integer

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' Expiry in the past, no-cache and no-store together make the browser fetch a fresh copy
        ' instead of showing a stored one.
        Response.Cache.SetExpires(DateTime.UtcNow.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoStore()
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        con.Close()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Me.Page.IsPostBack = False Then
            ' Both session checks must hold; any other case goes to the redirect branch below.
            If (Session("a") <> 0) And (Session("b_id") <> 5000) Then
                Dim balance As Integer
                Session("back") = "mian.aspx"
                Dim cm As New SqlCommand("select balance from cridet where user_id=@user_id")
                cm.Parameters.Add(New SqlParameter("@user_id", Session("a")))
                cm.Connection = con
                con.Open()
                balance = cm.ExecuteScalar
                con.Close()
                ' This sets the class-level flag, not the local one declared inside shortestpath.
                flag = False
                Dim c As New SqlCommand("select c_id from users where user_id=@user_id")
                c.Parameters.Add(New SqlParameter("@user_id", Session("a")))
                c.Connection = con
                con.Open()
                Session("c_id") = c.ExecuteScalar
                con.Close()
                ' Fill opens the closed connection itself and closes it afterwards, so no Open
                ' call is needed here.
                da.Fill(ds, "product")
                DataGrid1.DataSource = ds
                DataGrid1.DataBind()
                Dim cr As Integer
                ' The command is reused with its @user_id parameter still attached, so only the
                ' text changes.
                c.CommandText = "select count(*) from cridet where user_id=@user_id"
                con.Open()
                cr = c.ExecuteScalar
                con.Close()
                ' A count of zero means the user has no cridet row, so purchasing is switched off
                ' and Label4 explains why.
                If cr = 0 Then 'there is no balance at all in the cridet account 
                    Button1.Enabled = False
                    TextBox1.Enabled = False
                    LinkButton1.Enabled = False
                    Label4.Visible = True
                    Label4.Text = "you are not have balane to parchase any product go to add new balance"
                Else
                    Dim min As Integer
                    Dim max As Integer

                    c.CommandText = "select min(p_id) from product"
                    con.Open()
                    min = c.ExecuteScalar
                    con.Close()
                    c.CommandText = "select max(p_id) from product"
                    con.Open()
                    max = c.ExecuteScalar
                    con.Close()

                End If
            Else
                Response.Buffer = True
                Response.ExpiresAbsolute = DateTime.Now.AddDays(-1)
                Response.Expires = -1500
                Response.CacheControl = "no-cache"
                ' Response.Redirect ends processing of this request, so nothing after it runs.
                Response.Redirect("mian.aspx")
            End If
        End If
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        Dim command As New SqlCommand("select pictures from product where p_id=@p_id")
        ' The text of the second cell in the selected row is used as the product id.
        command.Parameters.Add(New SqlParameter("@p_id", DataGrid1.SelectedItem.Cells(1).Text))
        command.Connection = con
        con.Open()
        Image1.ImageUrl = command.ExecuteScalar
        con.Close()
    End Sub

    ''' <summary>
    ''' Shortest path over matrix a, where a(u, j) = 0 means no edge. Row 1 of dist holds distances,
    ''' row 1 of previous holds predecessors, and row 1 of settled marks settled nodes.
    ''' </summary>
    Private Sub shortestpath(ByVal src As Integer, ByVal dest As Integer)
        'initialize
        Label3.Text = ""
        Dim flag As Boolean = True
        Dim count As Integer = 0
        ' Row 0 holds each node's own index and row 1 holds 0 or 1 for unsettled or settled.
        Dim settled(2, dp1.Items.Count) As Integer
        For i As Integer = 0 To dp1.Items.Count - 1
            settled(1, i) = 0
            settled(0, i) = i
        Next
        Dim previous(2, dp1.Items.Count) As Integer
        ReDim dist(2, dp1.Items.Count)
        For i As Integer = 0 To dp1.Items.Count - 1
            dist(0, i) = i
            dist(1, i) = inf
        Next
        For i As Integer = 0 To dp1.Items.Count - 1
            previous(0, i) = i
            ' 50 marks a node with no predecessor, and the path walk below checks for it.
            previous(1, i) = 50
        Next
        If (src = -1 Or dest = -1) Then
            MsgBox("something wrong!!!")
            Exit Sub
        End If
        flag = True
        Dim minin, u As Integer
        u = src
        count = 0

        settled(1, u) = 1
        dist(1, u) = 0
        ' count is the final distance of the node u being expanded. For example, with src 0 and
        ' a(0,1)=4, a(0,2)=1, a(2,1)=2, the first pass sets dist 4 and 1. Node 2 is then picked
        ' with count 1 and lowers dist(1,1) to 3 with predecessor 2.
        Do While (flag)
            For j As Integer = 0 To dp1.Items.Count - 1
                If ((a(u, j) <> 0) And (dist(1, j) > a(u, j) + count)) Then
                    dist(1, j) = a(u, j) + count
                    previous(1, j) = u
                End If
            Next
            minin = inf
            For i As Integer = 0 To dp1.Items.Count - 1
                If (dist(1, i) < minin And settled(1, i) = 0) Then
                    minin = dist(1, i)
                    u = i
                    count = dist(1, i)
                End If
            Next
            settled(1, u) = 1
            ' If no unsettled node is below inf, minin stays inf and the search stops, so any
            ' distance of 32000 or more is treated as unreached.
            If minin = inf Then
                flag = False
            End If
        Loop
        path_length = 0
        Label1.Text = "The path is: "
        Dim nodeindex As Integer
        nodeindex = dest
        ' The walk goes backward from dest. The example above prints "1 <- 2 <- 0" with distance
        ' 3, because row 0 of dist holds each node's own index.
        While nodeindex <> src
            If (previous(1, nodeindex) = 50) Then
                Label1.Text = "NO PATH FROM " & a(0, src) & " TO " & a(0, dest) & "!"
                Exit Sub
            End If
            Label1.Text = Label1.Text & dist(0, nodeindex)
            add_to_path(nodeindex)
            Label1.Text = Label1.Text & " <- "
            nodeindex = previous(1, nodeindex)
        End While
        Label1.Text = Label1.Text & dist(0, src)
        add_to_path(src)
        Label2.Text = "The distance is: " & dist(1, dest)
        shortest = dist(1, dest)
        Label3.Text = Label1.Text
    End Sub
    Dim dist(,) As Integer
    Const inf As Integer = 32000
    Dim a(,) As Integer
    Dim i, j As Integer
    Dim path_nodes(100) As Integer
    Dim path_length As Integer
    Dim shortest As Integer
    Dim flag As Boolean

    Dim a1() As Integer
    Dim b(,) As Integer
    Dim path As String
    Dim invoice, order, var_p_id As Integer
    Dim da As New SqlDataAdapter("select product.p_id [product_id],product_name,price,quantity [available Quantity] from product  ", con)

    ''' <summary>
    ''' path_nodes holds indices 1 to 100, so a path with more than 100 nodes overflows it.
    ''' </summary>
    Private Sub add_to_path(ByVal index As Integer)
        path_length = path_length + 1
        ' path_nodes starts at index 1, and the value stored is row 0 of a for that node, not the
        ' node index.
        path_nodes(path_length) = a(0, index)
    End Sub

End Class
