' Test harness: starts the program as the README does (start.sh, on a fresh database loaded with
' tests/data.sql) and drives its pages over HTTP as a browser would.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Xunit

Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binaries' folder, where start.sh and tests/data.sql are
    ''' expected.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly program As Process
    ''' <summary>
    ''' A new GUID for each Site gives each test run its own database file in the temp folder.
    ''' </summary>
    Private ReadOnly database As String = Path.Combine(Path.GetTempPath(), "shop-tests-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' start.sh is run through bash with the data script as its argument and the database path
        ' in PROJECT_DB.
        Dim start As New ProcessStartInfo("bash")
        start.ArgumentList.Add(Path.Combine(Root, "start.sh"))
        start.ArgumentList.Add(Path.Combine(Root, "tests", "data.sql"))
        start.Environment("PROJECT_DB") = database
        program = Process.Start(start)
        ' The login page is polled every half second until it answers with success; a refused
        ' connection comes out of .Result as an AggregateException and is retried.
        Dim deadline As Date = Date.Now.AddMinutes(5)
        Using probe As New HttpClient()
            Do
                Try
                    If probe.GetAsync("http://127.0.0.1:8080/mian.aspx").Result.IsSuccessStatusCode Then Exit Do
                Catch ex As AggregateException
                End Try
                ' The wait gives up when the started process ends or five minutes pass.
                If program.HasExited OrElse Date.Now > deadline Then Throw New Exception("the program did not start")
                Threading.Thread.Sleep(500)
            Loop
        End Using
    End Sub

    ''' <summary>The rows of a query on the program's database, values joined by |, rows by ;.</summary>
    Public Function Rows(ByVal sql As String) As String
        ' Each call opens its own connection, and the country test runs several statements
        ' separated by semicolons through the same reader.
        Using db As New SqliteConnection("Data Source=" & database), cmd As SqliteCommand = db.CreateCommand()
            db.Open()
            cmd.CommandText = sql
            Dim found As New List(Of String)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' Values are joined in column order, so a row of 1 and Sudan becomes
                    ' "1|Sudan".
                    found.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i))))
                End While
            End Using
            ' No rows give an empty string, which tests compare against "" to prove that rows are
            ' gone.
            Return String.Join(";", found)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, including what start.sh launched, before the
        ' database file is deleted.
        program.Kill(True)
        program.WaitForExit()
        File.Delete(database)
    End Sub
End Class

''' <summary>
''' Every class marked Collection("site") shares this one Site, so the program starts once and those
''' tests run one after another against the same database.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>One browser: its cookies, the page it shows and the form on it.</summary>
Public Class Browser
    ''' <summary>
    ''' The cookie container carries the login's session cookie to every later request of this
    ''' browser, and the handler follows redirects.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    ''' <summary>
    ''' Html, Url and Status describe the last response and are replaced by each Open, Submit or
    ''' Follow.
    ''' </summary>
    Public Html As String
    Public Url As Uri
    Public Status As HttpStatusCode

    Public Function Open(ByVal page As String) As Browser
        Return Take(client.GetAsync("http://127.0.0.1:8080/" & page).Result)
    End Function

    ''' <summary>Posts the form back with its hidden fields, its other inputs' values and the given fields.</summary>
    Public Function Submit(ParamArray fields As String()) As Browser
        Dim form As New Dictionary(Of String, String)
        ' Hidden inputs carry ASP.NET's view state, which a postback needs; an input without a
        ' value is posted empty.
        For Each input As Match In Regex.Matches(Html, "<input[^>]*type=""(?:hidden|text|password)""[^>]*>")
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]*)""")
            Dim value As Match = Regex.Match(input.Value, "value=""([^""]*)""")
            If name.Success Then form(name.Groups(1).Value) = WebUtility.HtmlDecode(value.Groups(1).Value)
        Next
        For Each selected As Match In Regex.Matches(Html, "<select name=""([^""]*)""[\s\S]*?</select>")
            ' A select posts its selected option or, without one, its first option, as a browser
            ' would.
            Dim value As Match = Regex.Match(selected.Value, "<option (?:selected=""selected"" )?value=""([^""]*)""")
            Dim chosen As Match = Regex.Match(selected.Value, "<option selected=""selected"" value=""([^""]*)""")
            form(selected.Groups(1).Value) = If(chosen.Success, chosen, value).Groups(1).Value
        Next
        ' The given fields come in name/value pairs and override what was read from the page.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        ' The form posts back to the current URL, as an ASP.NET page posts to itself.
        Return Take(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>Clicks the link button with this text (the index-th one of that text).</summary>
    Public Function Follow(ByVal text As String, Optional ByVal index As Integer = 0) As Browser
        ' The link text must match exactly between > and <. The __doPostBack target is posted with
        ' an empty argument, which is what a link button click sends, and an index beyond the
        ' matches throws.
        Dim target As String = Regex.Matches(Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Regex.Escape(text) & "<")(index).Groups(1).Value
        Return Submit("__EVENTTARGET", target, "__EVENTARGUMENT", "")
    End Function

    Public Function Text(ByVal id As String) As String
        ' Takes the element's content up to the first closing tag and decodes entities; an id that
        ' is not found gives an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>(.*?)</").Groups(1).Value)
    End Function

    Public Function LogIn(ByVal user As String, ByVal password As String, ByVal key As String) As Browser
        ' The login form takes the user in TextBox1, the password in TextBox2 and the key in
        ' DropDownList1.
        Return Open("mian.aspx").Submit("TextBox1", user, "TextBox2", password, "DropDownList1", key, "Button1", "Log in")
    End Function

    Private Function Take(ByVal response As HttpResponseMessage) As Browser
        Html = response.Content.ReadAsStringAsync().Result
        ' RequestMessage is the last request after redirects, so Url shows where a redirect ended;
        ' tests use this to detect being sent to mian.aspx.
        Url = response.RequestMessage.RequestUri
        Status = response.StatusCode
        Return Me
    End Function
End Class
