Imports System.Net
Imports Xunit

<Collection("site")>
Public Class CustomerTests
    Private ReadOnly site As Site

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    ''' <summary>Logs the customer in, selects the product in that grid row and orders the quantity.</summary>
    Private Function Order(ByVal user As String, ByVal password As String, ByVal row As Integer, ByVal quantity As String) As Browser
        ' Follow picks the row-th Select link of the product grid, then the quantity is posted
        ' with the Order button; the browser is left on the page that answers the order.
        Return New Browser().LogIn(user, password, "1").Follow("Select", row).Submit("TextBox1", quantity, "Button1", "Order")
    End Function

    <Fact>
    Public Sub ACustomerWithoutCreditCannotBuy()
        ' Bob has no credit, so the page both says so and disables the order button.
        Dim browser As Browser = New Browser().LogIn("2", "bob", "1")
        Assert.Equal("you are not have balane to parchase any product go to add new balance", browser.Text("Label4"))
        Assert.Contains("disabled=""disabled"" id=""Button1""", browser.Html)
    End Sub

    <Fact>
    Public Sub SelectingAProductShowsItsPicture()
        ' Select on the first grid row puts that product's picture into Image1.
        Assert.Contains("<img id=""Image1"" src=""ink.png"" />", New Browser().LogIn("1", "alice", "1").Follow("Select", 1).Html)
    End Sub

    <Fact>
    Public Sub TheGridPagesThroughTheProducts()
        ' The &gt; link is the HTML-encoded > pager link; the second page shows Cap and no longer
        ' Pen.
        Dim browser As Browser = New Browser().LogIn("1", "alice", "1").Follow("&gt;")
        Assert.Contains("<td>Cap</td>", browser.Html)
        Assert.DoesNotContain("<td>Pen</td>", browser.Html)
    End Sub

    <Fact>
    Public Sub AnOrderFromTheOwnBranchIsInvoicedAndPaidFromTheBalance()
        ' Two of product 1 come from the customer's own branch 0: the order row has total 20 and
        ' today 'yes', and that branch's stock drops to 3.
        Dim browser As Browser = Order("1", "alice", 0, "2")
        Assert.Equal("1|1|1|20|0|1|1|yes", site.Rows("select * from orders where user_id=1"))
        Assert.Equal("3", site.Rows("select quan from branch_pro where b_id=0 and p_id=1"))

        ' The invoice page lists today's orders as grid rows before anything is paid.
        browser.Follow("Finish ordering").Follow("Go to the invoice")
        Assert.EndsWith("/addtoinvoice.aspx", browser.Url.AbsolutePath)
        Assert.Contains("<td>&nbsp;</td><td>1</td><td>1</td><td>20</td><td>0</td><td>1</td><td>1</td><td>1</td>", browser.Html)

        ' Confirming writes the invoice with paid 'no', takes its total of 20 from the balance,
        ' leaving 480, and marks the order as no longer today's.
        browser.Submit("Button1", "Confirm the invoice")
        Assert.Equal("1|20|1|0|1|1|1|no", site.Rows("select p_id,total,user_id,b_id,invoice,order_id,var_p_id,paid from invoice where user_id=1"))
        Assert.Equal("480", site.Rows("select balance from cridet where user_id=1"))
        Assert.Equal("no", site.Rows("select today from orders where user_id=1"))

        ' With none of today's orders left, confirming again changes nothing.
        Assert.Equal(HttpStatusCode.OK, browser.Submit("Button1", "Confirm the invoice").Status)
        Assert.Equal("480", site.Rows("select balance from cridet where user_id=1"))
    End Sub

    <Fact>
    Public Sub TodaysOrdersOfOtherCustomersLeaveACustomersNumbersAlone()
        ' Hana orders the same product first, so another customer has orders today while Ivan's
        ' are numbered.
        Order("8", "hana", 3, "1")
        Dim browser As Browser = Order("10", "ivan", 3, "1")
        Assert.Equal("1|4|10|30|0|1|1|yes", site.Rows("select * from orders where user_id=10"))
        ' Ivan's first order is invoiced, so his next order starts a new one.
        browser.Follow("Finish ordering").Follow("Go to the invoice").Submit("Button1", "Confirm the invoice")
        Order("10", "ivan", 3, "1")
        ' The seventh field goes from 1 to 2 for Ivan alone; Hana's open order today does not
        ' shift it.
        Assert.Equal("1|4|10|30|0|1|2|yes", site.Rows("select * from orders where user_id=10 and today='yes'"))
    End Sub

    <Fact>
    Public Sub WhatTheOwnBranchLacksComesFromTheNearestOtherBranches()
        ' Ink: one in branch 0, two in branch 2 (10 away), five in branch 1 (30 away, 15 through 2).
        Dim browser As Browser = Order("4", "dave", 1, "4")
        ' Of the four asked for, branch 0 gives one, branch 2 its two, and branch 1 the last one;
        ' the label shows the route of that farthest one, from 1 through 2 to 0.
        Assert.Equal("The path is: 1 <- 2 <- 0", browser.Text("Label3"))
        ' The totals fit units times the price of 10 plus the route's distance: 1×10 from branch
        ' 0, 2×10+10 from branch 2 and 1×10+15 from branch 1, and the sixth field numbers the
        ' orders 1, 2 and 3.
        Assert.Equal("1|2|4|10|0|1|1|yes;1|2|4|30|2|2|1|yes;1|2|4|25|1|3|1|yes", site.Rows("select * from orders where user_id=4"))
        ' Only the two orders from other branches get track and path rows; branch 1's path records
        ' the route through 2.
        Assert.Equal("1|2|0|4|30|1|2|1;1|1|0|4|25|1|3|1", site.Rows("select * from track where user_id=4"))
        Assert.Equal("2|2|1|2|4|The path is: 2 <- 0;3|1|1|2|4|The path is: 1 <- 2 <- 0", site.Rows("select * from path where user_id=4"))
        ' Ink stock per branch 0, 1 and 2: branches 0 and 2 are emptied and branch 1 keeps 4 of
        ' its 5.
        Assert.Equal("0|4|0", site.Rows("select group_concat(quan, '|') from branch_pro where p_id=2"))
        browser.Follow("Cancel today's orders")
        ' Cancelling restores the quantities, and typeof checks that they are stored back as
        ' integers, not text.
        Assert.Equal("integer|integer|integer", site.Rows("select group_concat(typeof(quan), '|') from branch_pro where p_id=2"))
    End Sub

    <Fact>
    Public Sub BranchesAtTheSameDistanceAreBothUsedAndEachIsChargedForWhatItGives()
        ' Lamp at 5: one in branch 0, one in branch 2 and twenty in branch 3, both 10 away; Gus has 100.
        Dim browser As Browser = New Browser().LogIn("7", "gus", "1").Follow("&gt;").Follow("Select", 2).Submit("TextBox1", "3", "Button1", "Order")
        ' The Lamp costs 5: one unit from branch 0 costs 5, and branches 2 and 3, both 10 away,
        ' each give one unit for 5+10 = 15, so branch 3's twenty drop only to 19.
        Assert.Equal("The path is: 3 <- 0", browser.Text("Label3"))
        Assert.Equal("0|5;2|15;3|15", site.Rows("select b_id, total from orders where user_id=7"))
        Assert.Equal("0|0|19", site.Rows("select group_concat(quan, '|') from branch_pro where p_id=8"))
    End Sub

    <Fact>
    Public Sub EachOrderFromOtherBranchesGetsItsOwnOrderIdAndIsCancelled()
        ' Vase: none in branch 2, three in branch 1 (5 away), two in branch 0 (7 away).
        Dim browser As Browser = New Browser().LogIn("6", "fay", "1").Follow("&gt;").Follow("Select", 1).Submit("TextBox1", "4", "Button1", "Order")
        ' Branch 1, the nearer at 5, gives all three and gets var_p_id 1; branch 0 gives the last
        ' one under var_p_id 2.
        Assert.Equal("1|1;2|0", site.Rows("select var_p_id, b_id from orders where user_id=6"))
        browser.Follow("Cancel today's orders")
        ' After cancelling, branches 0, 1 and 2 hold 2, 3 and 0 again, so both orders were
        ' reversed.
        Assert.Equal("2|3|0", site.Rows("select group_concat(quan, '|') from branch_pro where p_id=7"))
    End Sub

    <Fact>
    Public Sub CancellingPassesOverOrderIdsOfAnEarlierInvoice()
        ' Two Caps make invoice 1; on invoice 2 one Rug comes from branch 0 (Id 1) and one from branch 2 (Id 3).
        Dim browser As Browser = New Browser().LogIn("11", "jill", "1").Follow("&gt;").Follow("Select", 0)
        ' Both one-Cap orders are posted from the same product page before the invoice is
        ' confirmed.
        browser.Submit("TextBox1", "1", "Button1", "Order").Submit("TextBox1", "1", "Button1", "Order")
        browser.Follow("Finish ordering").Follow("Go to the invoice").Submit("Button1", "Confirm the invoice")
        ' Back on the product list, two Rugs are ordered from grid row 3 of the second page:
        ' branch 0 gives one and branch 2 the other.
        browser.Open("select_products.aspx").Follow("&gt;").Follow("Select", 3).Submit("TextBox1", "2", "Button1", "Order")
        ' Today's Rug orders carry Ids 1 and 3, with 2 unused today; cancelling them must still
        ' answer 200 and bring the stock back to 1 and 5.
        Assert.Equal("1|0;3|2", site.Rows("select var_p_id, b_id from orders where user_id=11 and today='yes'"))
        Assert.Equal(HttpStatusCode.OK, browser.Follow("Cancel today's orders").Status)
        Assert.Equal("1|5", site.Rows("select group_concat(quan, '|') from branch_pro where p_id=9"))
    End Sub

    <Fact>
    Public Sub CancellingTodaysOrdersRestoresTheStockAndCreditsTheBalance()
        ' Erin orders two of the product in grid row 2 and cancels at once.
        Order("5", "erin", 2, "2").Follow("Cancel today's orders")
        ' The order rows are deleted outright, and Rows gives an empty string when nothing
        ' matches.
        Assert.Equal("", site.Rows("select * from orders where user_id=5"))
        Assert.Equal("3", site.Rows("select quan from branch_pro where b_id=0 and p_id=3"))
        ' Cancelling restores two stock counts, the branch's and the product's own quantity.
        Assert.Equal("3", site.Rows("select quantity from product where p_id=3"))
        Assert.Equal("540", site.Rows("select balance from cridet where user_id=5"))
    End Sub

    <Fact>
    Public Sub TooLargeAQuantityOrTooSmallABalanceIsRefused()
        ' Four of the product in grid row 4 are more than the stock.
        Assert.Equal("The quantity not enaugh", Order("1", "alice", 4, "4").Text("Label4"))
        ' Carol's balance of 5 is below the price of one unit of the first product, which costs
        ' 10.
        Dim browser As Browser = Order("3", "carol", 0, "1")
        Assert.Equal("Your balance is not enough for this order", browser.Text("Label4"))
        ' Neither refusal leaves an order row.
        Assert.Equal("", site.Rows("select * from orders where p_id=5 or user_id=3"))
        ' Cancelling with no orders today still answers 200 and leaves the balance at 5.
        Assert.Equal(HttpStatusCode.OK, browser.Follow("Cancel today's orders").Status)
        Assert.Equal("5", site.Rows("select balance from cridet where user_id=3"))
    End Sub

    <Fact>
    Public Sub TodaysOrdersAreForCustomersOnly()
        ' Without a session the invoice page redirects to the login page.
        Assert.EndsWith("/mian.aspx", New Browser().Open("addtoinvoice.aspx").Url.AbsolutePath)
        Assert.EndsWith("/addtoinvoice.aspx", New Browser().LogIn("1", "alice", "1").Open("addtoinvoice.aspx").Url.AbsolutePath)
    End Sub
End Class
