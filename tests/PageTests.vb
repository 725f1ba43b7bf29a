Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Requests here use a plain client or the signed-in client; neither runs the page's script.
''' </summary>
Public Class PageTests

    <Fact>
    Public Sub WithoutSessionThePageSaysSessionExpired()
        Using client As New HttpClient With {.BaseAddress = New Uri(Site.BaseUrl)}
            ' With no session cookie, the page body starts with "Session Expired." instead of the
            ' board.
            Assert.StartsWith("Session Expired.", client.GetStringAsync(Site.PageUrl & "?dSchedule=01/12/2026&Alloutlet=N").Result)
        End Using
    End Sub

    <Fact>
    Public Sub SignedInThePageCarriesItsValuesAndItsMarkupWhole()
        ' remarkNeeded Y should be echoed into the hidRemarkNeeded hidden field.
        Dim db As New Site(remarkNeeded:="Y")
        Dim firstPage As String = ""
        Using client = Site.SignIn(firstPage)
            ' The page the sign-in redirect lands on carries today's date, as the handler puts it
            ' in dSchedule.
            Assert.Contains("id=""hidCurDate"" type=""hidden"" value=""" & Site.DayText(Site.Today) & """", firstPage)
            ' An explicit date and Alloutlet Y must be echoed unchanged into the hidden fields.
            Dim page As String = client.GetStringAsync(Site.PageUrl & "?dSchedule=03/11/2026&Alloutlet=Y").Result
            Assert.Contains("id=""hidCurDate"" type=""hidden"" value=""03/11/2026""", page)
            Assert.Contains("id=""hidAlloutlet"" type=""hidden"" value=""Y""", page)
            Assert.Contains("id=""hidRemarkNeeded"" type=""hidden"" value=""Y""", page)
            ' The two pieces of the string resource: the head's end, and the body between hidAlloutlet and hidRemarkNeeded.
            Dim head As String = Regex.Match(page, "<link href=""../CSS/bluestyle.css"" rel=""stylesheet"" />(.*)</head>", RegexOptions.Singleline).Groups(1).Value
            Dim body As String = Regex.Match(page, "id=""hidAlloutlet""[^>]*/>(.*)<input name=""hidRemarkNeeded""", RegexOptions.Singleline).Groups(1).Value
            ' page.markup, copied beside the test assembly, must equal the two extracted pieces
            ' joined with nothing between them.
            Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "page.markup")), head & body)
        End Using
    End Sub

End Class
