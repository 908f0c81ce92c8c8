' Adds a new branch in two steps for an administrator session. ImageButton1_Click rejects a name
' that already exists, picks the next branch id, finds or creates the country, and writes rows to
' branch and cun_to_branch. It then hides Table1, shows Table2, and fills DropDownList1 with every
' branch. Button1_Click finds the new branch by the name kept in TextBox3 and stores one distance
' to the selected branch per click. One SqlConnection and one SqlCommand are shared by all
' handlers of a request, and each query opens and closes the connection around itself.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Public Class Add_new_branch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The connection string is read from the "project" entry in configuration, and a new
    ''' connection is built for each page instance, so each request gets its own.
    ''' </summary>
    Dim con As New SqlConnection(ConfigurationManager.ConnectionStrings("project").ConnectionString)
    Dim com As New SqlCommand
    ''' <summary>
    ''' This is set in ImageButton1_Click but does not survive to the next postback, because every
    ''' request builds a new page instance.
    ''' </summary>
    Dim b_id As Integer

#Region " Web Form Designer Generated Code "

    Protected WithEvents TextBox3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TextBox4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Table2 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents MsgBox1 As BunnyBear.msgBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        Response.Cache.SetExpires(DateTime.UtcNow.AddMinutes(-1))
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoStore()
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        con.Close()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session("user_key") Is Nothing OrElse (Session("user_key")) <> 0 Then
            ' Only a session whose user_key equals 0 reaches the Else branch; a missing key or any
            ' other value gets an expired, no-cache response and a redirect to mian.aspx.
            Response.Buffer = True
            Response.ExpiresAbsolute = Now().AddDays(-1)
            Response.Expires = -1500
            Response.CacheControl = "no-cache"
            Response.Redirect("mian.aspx")
        Else
            ' The distance form stays hidden until a branch has been added, then stays for the
            ' distances to the other branches.
            If Me.IsPostBack = False Then Table2.Visible = False
            ' The menu control's back link (LinkButton6) redirects to whatever is stored here.
            Session("back") = "admin.aspx"
        End If
    End Sub

    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click

        ' Both parameters are added once here and reused by every later query in this handler,
        ' including the inserts.
        com.Parameters.Clear()
        com.Parameters.Add(New SqlParameter("@branch_name", TextBox1.Text))
        com.Parameters.Add(New SqlParameter("@coun_name", TextBox2.Text))
        com.CommandText = "select count(*) from branch where branch_name=@branch_name"
        com.Connection = con
        con.Open()
        Dim c As Integer
        c = com.ExecuteScalar
        con.Close()
        ' A duplicate name only shows the alert; nothing is inserted and the form stays on Table1.
        If c <> 0 Then
            MsgBox1.alert("This Branch availabe")
        Else
            com.CommandText = "select count(*) from branch"
            con.Open()
            c = com.ExecuteScalar
            con.Close()
            ' The id is max+1, or 0 for an empty table; for example, existing ids 0, 1 and 4 give
            ' max 4, so the new branch gets 5.
            If c = 0 Then
                b_id = 0
            Else
                com.CommandText = "select max(branch_id) from branch"
                con.Open()
                b_id = com.ExecuteScalar + 1
                con.Close()
            End If

            com.CommandText = "select count(*) from country where coun_name=@coun_name"
            con.Open()
            c = com.ExecuteScalar
            con.Close()

            ' From here on, c holds a country id, not a count. An unknown country is inserted with
            ' max(country_id)+1, or 0 when it is the first country.
            If c = 0 Then
                ' MAX over an empty table yields NULL, which coalesce turns into 0; existing ids 0
                ' to 2 give 3.
                com.CommandText = "select coalesce(max(country_id)+1,0) from country"
                con.Open()
                c = com.ExecuteScalar
                con.Close()
                ' The values are positional, so they must match the table's column order: id, then
                ' name.
                com.CommandText = "insert into country values(" + CStr(c) + ",@coun_name)"
                con.Open()
                com.ExecuteNonQuery()
                con.Close()

            Else
                com.CommandText = "select country_id from country where coun_name=@coun_name"
                con.Open()
                c = com.ExecuteScalar
                con.Close()
            End If

            ' The branch row is (id, name, country id), also positional; c is the existing or
            ' newly created country id at this point.
            com.CommandText = "insert into branch values(" + CStr(b_id) + ",@branch_name," + CStr(c) + ")"
            con.Open()
            com.ExecuteNonQuery()
            con.Close()

            ' This link row repeats the same branch/country pair.
            com.CommandText = "insert into cun_to_branch values(" + CStr(b_id) + "," + CStr(c) + ")"
            con.Open()
            com.ExecuteNonQuery()
            con.Close()
            MsgBox1.alert("The Oparation Done Succesfully")
            ' Swaps to the distance form and copies the name into the disabled TextBox3, which
            ' Button1_Click uses to find the branch again.
            Table2.Visible = True
            Table1.Visible = False
            TextBox3.Text = TextBox1.Text
            TextBox3.Enabled = False
            ' DataAdapter.Fill opens the closed connection itself and closes it afterwards. The
            ' list includes the new branch, and each item's value is branch_id, which
            ' Button1_Click sends as @other_branch.
            Dim da1 As New SqlDataAdapter("select branch_id,branch_name from branch", con)
            Dim ds As New DataSet
            da1.Fill(ds, "branch")
            DropDownList1.DataSource = ds
            DropDownList1.DataMember = "branch"
            DropDownList1.DataTextField = "branch_name"
            DropDownList1.DataValueField = "branch_id"
            DropDownList1.DataBind()
        End If

    End Sub



    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The new branch is the one whose name TextBox3 shows; branch names are unique.
        com.CommandText = "select branch_id from branch where branch_name=@branch_name"
        com.Parameters.Add(New SqlParameter("@branch_name", TextBox3.Text))
        com.Connection = con
        con.Open()
        ' Re-queried because b_id from the add step is lost between postbacks.
        b_id = com.ExecuteScalar
        con.Close()
        ' Clearing before the insert drops @branch_name, which the insert does not use.
        com.Parameters.Clear()
        com.Parameters.Add(New SqlParameter("@other_branch", DropDownList1.SelectedValue))
        com.Parameters.Add(New SqlParameter("@distance", TextBox4.Text))
        ' Each click inserts one row (new branch, chosen branch, distance), so distances to
        ' several branches are entered one at a time while Table2 stays visible.
        com.CommandText = "insert into distance values(" + CStr(b_id) + ",@other_branch,@distance)"
        con.Open()
        com.ExecuteNonQuery()
        con.Close()

        MsgBox1.alert("The Oparation Done Succesfully")

    End Sub
End Class
