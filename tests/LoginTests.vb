Imports Xunit

<Collection("site")>
Public Class LoginTests
    ''' <summary>
    ''' The shared Site is taken but not kept, because these tests check only pages and redirects.
    ''' </summary>
    Public Sub New(ByVal site As Site)
    End Sub

    <Fact>
    Public Sub PagesSendAVisitorWithoutLoginToTheLoginPage()
        ' Each page is opened with a fresh browser, so no session cookie exists.
        For Each page As String In {"select_products.aspx", "addtoinvoice.aspx", "Add_new_branch.aspx"}
            Assert.EndsWith("/mian.aspx", New Browser().Open(page).Url.AbsolutePath)
        Next
    End Sub

    <Fact>
    Public Sub ACustomerLandsOnTheProductPage()
        Dim browser As Browser = New Browser().LogIn("1", "alice", "1")
        Assert.EndsWith("/select_products.aspx", browser.Url.AbsolutePath)
        Assert.Contains("<td>Pen</td>", browser.Html)
    End Sub

    <Fact>
    Public Sub AnAdminLandsOnTheAdminPage()
        Assert.EndsWith("/admin.aspx", New Browser().LogIn("9", "admin", "0").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub AWrongPasswordOrKeyStaysOnTheLoginPage()
        ' A wrong password, a customer trying the admin key "0", and empty credentials all stay on
        ' the login page with the same message.
        For Each attempt As String() In {New String() {"1", "wrong", "1"}, New String() {"1", "alice", "0"}, New String() {"", "", "1"}}
            Dim browser As Browser = New Browser().LogIn(attempt(0), attempt(1), attempt(2))
            Assert.EndsWith("/mian.aspx", browser.Url.AbsolutePath)
            Assert.Equal("Wrong user id, password or user key", browser.Text("Label1"))
        Next
    End Sub
End Class
