Imports Xunit

<Collection("site")>
Public Class AdminTests
    ''' <summary>
    ''' The one Site shared by the "site" collection; these tests read the program's database
    ''' through its Rows function.
    ''' </summary>
    Private ReadOnly site As Site

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Each call starts a fresh browser with its own cookies and logs in with key "0", which
    ''' LoginTests shows leads to admin.aspx, while customers log in with key "1".
    ''' </summary>
    Private Function Admin() As Browser
        Return New Browser().LogIn("9", "admin", "0")
    End Function

    ''' <summary>
    ''' Clicking an ASP.NET image button posts its name with .x and .y click coordinates, so both
    ''' are sent to trigger the add; the returned browser holds the page that answered.
    ''' </summary>
    Private Function AddBranch(ByVal browser As Browser, ByVal name As String, ByVal country As String) As Browser
        Return browser.Open("Add_new_branch.aspx").Submit("TextBox1", name, "TextBox2", country, "ImageButton1.x", "1", "ImageButton1.y", "1")
    End Function

    <Fact>
    Public Sub TheBranchPageIsForAdminsOnly()
        ' A customer's session is redirected from the branch page to mian.aspx, while the admin's
        ' stays on it.
        Assert.EndsWith("/mian.aspx", New Browser().LogIn("1", "alice", "1").Open("Add_new_branch.aspx").Url.AbsolutePath)
        Assert.EndsWith("/Add_new_branch.aspx", Admin().Open("Add_new_branch.aspx").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub AddsABranchWithANewOrAKnownCountryAndRefusesADuplicateName()
        ' Sudan is not yet a country, so this add creates it; the new branch is the one with the
        ' highest branch_id.
        Dim browser As Browser = AddBranch(Admin(), "Luxor", "Sudan")
        Assert.Contains("alert(""The Oparation Done Succesfully"")", browser.Html)
        Dim id As String = site.Rows("select max(branch_id) from branch")
        ' The third field of the branch row is the country Id, here the 1 just given to Sudan.
        Assert.Equal(id & "|Luxor|1", site.Rows("select * from branch where branch_name='Luxor'"))
        Assert.Equal("1|Sudan", site.Rows("select * from country where coun_name='Sudan'"))
        Assert.Equal(id & "|1", site.Rows("select * from cun_to_branch where branch_id=" & id))

        ' Egypt already exists with Id 0, so Aswan points at it and no country is added: the table
        ' still holds two rows.
        AddBranch(browser, "Aswan", "Egypt")
        ' The + binds tighter than &, so the Id string is added to 1 as a number before the text
        ' is appended; for an id of "5" the expected row is "6|Aswan|0".
        Assert.Equal(id + 1 & "|Aswan|0", site.Rows("select * from branch where branch_name='Aswan'"))
        Assert.Equal("2", site.Rows("select count(*) from country"))

        ' A branch named Cairo is already in the test data; adding it again shows the refusal and
        ' leaves a single row.
        Assert.Contains("alert(""This Branch availabe"")", AddBranch(browser, "Cairo", "Egypt").Html)
        Assert.Equal("1", site.Rows("select count(*) from branch where branch_name='Cairo'"))

        ' The first country of an empty country table gets Id 0.
        site.Rows("create table country_kept as select * from country where country_id<>0; delete from country")
        ' Countries with a nonzero Id are set aside and the table emptied before Egypt is added
        ' again; Finally puts them back even when an assertion fails, so later tests see the same
        ' countries.
        Try
            AddBranch(browser, "Siwa", "Egypt")
            Assert.Equal("0|Egypt", site.Rows("select * from country"))
            Assert.Equal("Siwa|0", site.Rows("select branch_name, country_id from branch where branch_name='Siwa'"))
        Finally
            ' Only Ids other than 0 are cleared, so the Egypt row re-created with Id 0 stays and
            ' the set-aside rows join it.
            site.Rows("delete from country where country_id<>0; insert into country select * from country_kept; drop table country_kept")
        End Try
    End Sub

    <Fact>
    Public Sub RecordsADistanceFromTheNewBranch()
        ' After a branch is added the page shows a distance form whose disabled TextBox3 names the
        ' new branch.
        Dim browser As Browser = AddBranch(Admin(), "Qena", "Egypt")
        Assert.Contains("value=""Qena"" name=""TextBox3"" disabled=""disabled""", browser.Html)
        ' DropDownList1 picks the other branch and TextBox4 the distance; the stored row is new
        ' branch Id, other branch, distance.
        browser.Submit("DropDownList1", "2", "TextBox4", "7", "Button1", "Save distance")
        Assert.Contains("alert(""The Oparation Done Succesfully"")", browser.Html)
        Assert.Equal(site.Rows("select branch_id from branch where branch_name='Qena'") & "|2|7", site.Rows("select * from distance where b_b_no=2 and distance=7"))

        ' The form stays for the distances to the other branches.
        Assert.Contains("value=""Qena"" name=""TextBox3"" disabled=""disabled""", browser.Html)
        ' A second distance, to branch 0, is saved from the same form without adding Qena again.
        browser.Submit("DropDownList1", "0", "TextBox4", "9", "Button1", "Save distance")
        Assert.Equal(site.Rows("select branch_id from branch where branch_name='Qena'") & "|0|9", site.Rows("select * from distance where b_b_no=0 and distance=9"))
    End Sub

    <Fact>
    Public Sub TheBranchMenuStoresTheBranchPageForTheBackLinks()
        ' Users and Add credit opened from the branch page lead Back to it, and Back from the
        ' branch page itself goes to admin.aspx.
        Dim browser As Browser = Admin().Open("Add_new_branch.aspx").Follow("Users")
        Assert.EndsWith("/users.aspx", browser.Url.AbsolutePath)
        Assert.EndsWith("/Add_new_branch.aspx", browser.Follow("Back").Url.AbsolutePath)
        Assert.EndsWith("/Add_new_credit.aspx", browser.Follow("Add credit").Url.AbsolutePath)
        Assert.EndsWith("/Add_new_branch.aspx", browser.Follow("Back").Url.AbsolutePath)
        Assert.EndsWith("/admin.aspx", browser.Follow("Back").Url.AbsolutePath)
        ' Log out ends the session, so opening the branch page afterwards is redirected to the
        ' login page.
        Assert.EndsWith("/mian.aspx", browser.Open("Add_new_branch.aspx").Follow("Log out").Url.AbsolutePath)
        Assert.EndsWith("/mian.aspx", browser.Open("Add_new_branch.aspx").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub TheAdminMenuWelcomesTheAdminAndStoresTheAdminPage()
        Dim browser As Browser = Admin()
        ' The greeting is read by the label's rendered client id.
        Assert.Equal("Welcome Admin", browser.Text("Add_new_credit11_Label1"))
        Assert.EndsWith("/users.aspx", browser.Follow("Users").Url.AbsolutePath)
        Assert.EndsWith("/admin.aspx", browser.Follow("Back").Url.AbsolutePath)
        Assert.EndsWith("/Add_new_branch.aspx", browser.Follow("Add branch").Url.AbsolutePath)
        ' Log out from the admin page ends the session too, as the redirect on the next open
        ' shows.
        Assert.EndsWith("/mian.aspx", browser.Open("admin.aspx").Follow("Log out").Url.AbsolutePath)
        Assert.EndsWith("/mian.aspx", browser.Open("Add_new_branch.aspx").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub TheUsersMenuWelcomesTheUserAndGoesBack()
        ' The users page is reached from the admin page, so its Back link leads to admin.aspx.
        Dim browser As Browser = Admin().Follow("Users")
        Assert.Equal("Welcome Admin", browser.Text("adduser1_Label1"))
        Assert.EndsWith("/admin.aspx", browser.Follow("Back").Url.AbsolutePath)
        ' Users is followed again from admin.aspx so that Log out is clicked on the users page.
        Assert.EndsWith("/mian.aspx", browser.Follow("Users").Follow("Log out").Url.AbsolutePath)
        Assert.EndsWith("/mian.aspx", browser.Open("Add_new_branch.aspx").Url.AbsolutePath)
    End Sub
End Class
