Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Each job of the Mail/Fax receipt, through the running site as a browser uses it.</summary>
Public Class MailFaxReceiptTests
    Implements IClassFixture(Of SiteFixture)

    Private Const Receipt As String = "/Obsalia/User/MailFaxReceipt.aspx"
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>Adds a member (password "secret") whose profile names cart 7 and a new submission of the promotion.</summary>
    Private Function AddMember(ByVal promotion As String, Optional ByVal prefix As String = "member") As String
        ' The Guid suffix makes every member name unique, so tests can count rows by UserName
        ' without seeing other tests' rows. The prefix lets the trigger test pick out its members
        ' with 'refused%'.
        Dim name As String = prefix & Guid.NewGuid().ToString("N")
        Dim userID As String = Guid.NewGuid().ToString(), profileID As String = Guid.NewGuid().ToString()
        ' The next submission ID is one above the current maximum. On an empty table, ifnull turns
        ' the null max into 0, giving 1.
        Dim submissionID As Integer = CInt(site.Sql("SELECT ifnull(max(SubmissionID), 0) + 1 FROM Submissions"))
        site.Sql("INSERT INTO Users (pId, Username, ApplicationName, Email, Password) VALUES (@p0, @p1, '/', @p2, 'secret')", userID, name, name & "@example.com")
        site.Sql("INSERT INTO Profiles (pId, Username, ApplicationName) VALUES (@p0, @p1, '/')", profileID, name)
        For Each value As KeyValuePair(Of String, Integer) In New Dictionary(Of String, Integer) From {{"CartID", 7}, {"SubmissionID", submissionID}}
            Dim stream As New MemoryStream()
            ' Each profile value is stored as the Base64 text of its BinaryFormatter
            ' serialization. CartID 7 matches the CartID of the Submissions row inserted below.
            Call New BinaryFormatter().Serialize(stream, value.Value)
            site.Sql("INSERT INTO ProfileData (pId, Profile, Name, ValueString) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid().ToString(), profileID, value.Key, Convert.ToBase64String(stream.ToArray()))
        Next
        ' LastName 'Lee <b>' carries markup so the receipt test can check that it comes back
        ' HTML-encoded.
        site.Sql("INSERT INTO Submissions (SubmissionID, UserID, CartID, Email, FirstName, LastName, City, TireModel, ObsaliaPromotionNumber, SoccerLeagueName, SoccerRebateCode) " &
                 "VALUES (@p0, @p1, 7, @p2, 'Ann', 'Lee <b>', 'Springfield', 'Touring', @p3, 'Lions', 'R-9')", submissionID, userID, name & "@example.com", promotion)
        Return name
    End Function

    Private Function SignIn(ByVal name As String) As HttpClient
        ' Redirects are not followed, so tests can read Location headers. The cookie container
        ' keeps the cookies the login response sets and sends them on later requests with this
        ' client.
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(site.BaseUrl)}
        ' Loads the login page first so its hidden fields are posted back along with the user
        ' name, password and button.
        PostBack(client, "/Obsalia/Login.aspx", client.GetStringAsync("/Obsalia/Login.aspx").Result, "Login1$UserName", name, "Login1$Password", "secret", "Login1$LoginButton", "Log In")
        Return client
    End Function

    ''' <summary>Posts the page's form back with its hidden fields and the given fields, as name, value, name, value...</summary>
    Private Function PostBack(ByVal client As HttpClient, ByVal url As String, ByVal html As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        ' Matches only hidden inputs whose attributes appear in the order type, name, id, value,
        ' with double quotes.
        For Each field As Match In Regex.Matches(html, "type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(field.Groups(1).Value) = field.Groups(2).Value
        Next
        ' Fields are read in pairs and written after the hidden ones, so a given name overrides a
        ' hidden field of the same name. An odd count fails at fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return client.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    <Fact>
    Public Sub ReceiptShowsTheSubmissionAndStoresOneView()
        Dim name As String = AddMember("10")
        Dim html As String = SignIn(name).GetStringAsync(Receipt).Result
        Assert.Matches("<title>\s*Obsalia Rebates - Mail/Fax Submission Receipt\s*</title>", html)
        Assert.Contains(">" & name & "@example.com</span>", html)
        Assert.Contains(">Ann Lee &lt;b&gt;<br /> <br />Springfield, ", html)
        Assert.Contains(">1-800-555-0134</span>", html)
        Assert.Matches("Submission ID: \d+</span>", html)
        ' One GET of the receipt must store exactly one AdImpressions row for this member: ad 1,
        ' one view, no clicks. count(*) comes back from SQLite as a Long, hence 1L.
        Assert.Equal(1L, site.Sql("SELECT count(*) FROM AdImpressions WHERE UserName = @p0 AND AdID = 1 AND ImageName = 'ObsaliaReview256x163.jpg' AND Views = 1 AND Clicks = 0", name))
    End Sub

    <Fact>
    Public Sub SoccerTableShowsOnlyForPromotion55()
        ' With promotion 55 the soccer label shows the league and code from the Submissions row.
        ' With 10, no tblSoccer markup appears at all.
        Assert.Contains("<span id=""lblSoccerInfo"">Soccer League Name: Lions<br />Rebate Code: R-9</span>", SignIn(AddMember("55")).GetStringAsync(Receipt).Result)
        Assert.DoesNotContain("tblSoccer", SignIn(AddMember("10")).GetStringAsync(Receipt).Result)
    End Sub

    <Fact>
    Public Sub AnonymousVisitorIsSentToLogin()
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            ' Without an authentication cookie the receipt redirects. Location is compared as
            ' sent, a relative path.
            Assert.Equal("/Obsalia/Login.aspx", client.GetAsync(site.BaseUrl & Receipt).Result.Headers.Location.OriginalString)
        End Using
    End Sub

    <Fact>
    Public Sub BannerClickStoresAClickAndGoesToReviews()
        Dim name As String = AddMember("10")
        Dim client As HttpClient = SignIn(name)
        ' Posting btnObsaliaReview.x and .y is how a browser submits a click on an image button;
        ' 5, 5 is a point inside it.
        Dim response As HttpResponseMessage = PostBack(client, Receipt, client.GetStringAsync(Receipt).Result, "btnObsaliaReview.x", "5", "btnObsaliaReview.y", "5")
        Assert.Equal("http://www.tire-brand.example/tirereviews", response.Headers.Location.OriginalString)
        ' The click is stored as its own row, with Views 0 and Clicks 1.
        Assert.Equal(1L, site.Sql("SELECT count(*) FROM AdImpressions WHERE UserName = @p0 AND Views = 0 AND Clicks = 1", name))
    End Sub

    <Fact>
    Public Sub UnstoredImpressionGoesToTheErrorPage()
        ' IF NOT EXISTS lets the statement run again on later runs. The trigger aborts every
        ' AdImpressions insert for a user name starting with 'refused', so only this test's member
        ' has its impression refused.
        site.Sql("CREATE TRIGGER IF NOT EXISTS RefuseImpressions BEFORE INSERT ON AdImpressions WHEN NEW.UserName LIKE 'refused%' BEGIN SELECT RAISE(ABORT, 'refused'); END")
        Dim client As HttpClient = SignIn(AddMember("10", "refused"))
        Dim view As HttpResponseMessage = client.GetAsync(Receipt).Result
        ' Both the view on GET and the click on postback must redirect to the error page when the
        ' impression is not stored.
        Assert.Equal("/Errors/Default.aspx", view.Headers.Location.OriginalString)
        Dim click As HttpResponseMessage = PostBack(client, Receipt, view.Content.ReadAsStringAsync().Result, "btnObsaliaReview.x", "5", "btnObsaliaReview.y", "5")
        Assert.Equal("/Errors/Default.aspx", click.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub UnhandledErrorMailsThePageName()
        Dim client As HttpClient = SignIn(AddMember("10"))
        Dim html As String = client.GetStringAsync(Receipt).Result
        ' Listing the pickup folder before the failing request lets Except find exactly the one
        ' mail file that request wrote.
        Dim before As String() = Directory.GetFiles("/tmp/obsalia-mail")
        ' Replaces the page's hidden __VIEWSTATE with the value 'broken'; the site is expected to
        ' answer 500.
        Assert.Equal(HttpStatusCode.InternalServerError, PostBack(client, Receipt, html, "__VIEWSTATE", "broken").StatusCode)
        Dim mail As String = Assert.Single(Directory.GetFiles("/tmp/obsalia-mail").Except(before))
        ' The subject is "Error on " followed by PageName, so PageName must already hold this
        ' value when the error is mailed.
        Assert.Contains("Subject: Error on Obsalia/User/MailFaxReceipt.aspx", File.ReadAllText(mail))
    End Sub

End Class
