Imports Xunit

''' <summary>LoadTheatreBooking as the page calls it, for user TU of hospital TH, outlet TO1.</summary>
Public Class BoardTests

    ''' <summary>
    ''' Same-day layout test: it checks the outlet filter, the bookings' and blocks' positions, and
    ''' HTML encoding of names and remarks.
    ''' </summary>
    <Fact>
    Public Sub TheDayShowsTheOutletsTablesWithBookingsAndBlocksInPlace()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 9.5, 11)
        Dim other As Integer = db.Book("TA4", Site.Today, 8, 9)
        ' The remark holds angle brackets so that the board's HTML encoding of block remarks can
        ' be checked.
        db.Block("TA2", Site.Today, 13, 14, "Deep clean <after infection>")
        ' The doubled quote is SQL escaping for O'Neil. The booking remark holds <, & and > to
        ' test encoding in both the title attribute and the text.
        Site.Exec("UPDATE patient SET ptc_ptfullname = 'Test O''Neil' WHERE pt_no = 'TP1'; UPDATE theatre_booking SET th_remark = 'X-rays <A&E>' WHERE tb_slno = @slno", "slno", slno)
        Using client = Site.SignIn()
            Dim board As String = Site.Board(client, Site.DayText(Site.Today))
            Assert.StartsWith("<div id='OuterBookingDiv'", board)
            Assert.Contains("Test Theatre A", board)
            Assert.Contains("Test Theatre B", board)
            Assert.DoesNotContain("Test Theatre Other", board)
            ' 9:30 for 1.5 hours: margin 9.5 * 4.165 and width 1.5 * 4.165, in percent.
            Assert.Contains("style='margin-left:39.6%;width:6.2%' data-tbslno=" & slno & " ", Site.TableRow(board, "TA1"))
            ' 13:00 for one hour gives 13 * 4.165 = 54.145, shown as 54.1%, and a width of 4.165,
            ' shown as 4.2%.
            Assert.Contains("style='margin-left:54.1%;width:4.2%' data-blkslno=", Site.TableRow(board, "TA2"))
            Assert.Contains(">Deep clean &lt;after infection&gt;</span>", Site.TableRow(board, "TA2"))
            ' The apostrophe must come out as &#39; so that it cannot end the single-quoted title
            ' attribute.
            Assert.Contains("title='Test O&#39;Neil'>Test O&#39;Neil</span>", Site.TableRow(board, "TA1"))
            Assert.Contains("title='X-rays &lt;A&amp;E&gt;'>X-rays &lt;A&amp;E&gt;</div>", Site.TableRow(board, "TA1"))
            ' TA4 belongs to a theatre outside the signed-in outlet, so its row is absent while
            ' Alloutlet is N.
            Assert.Null(Site.TableRow(board, "TA4"))

            ' The third argument "Y" asks for all outlets, which brings in Test Theatre Other and
            ' its TA4 booking.
            board = Site.Board(client, Site.DayText(Site.Today), "Y")
            Assert.Contains("Test Theatre Other", board)
            Assert.Contains("data-tbslno=" & other & " ", Site.TableRow(board, "TA4"))
        End Using
    End Sub

    <Fact>
    Public Sub StatusEmergencyAndApprovalGiveClassAndIcons()
        Dim db As New Site()
        ' The status ARD, emergency Y and approval P each map to a mark on the booking's div.
        Dim arrived As Integer = db.Book("TA1", Site.Today, 8, 9, status:="ARD", emergency:="Y", approval:="P")
        Using client = Site.SignIn()
            Dim div As String = Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today)), arrived)
            ' The status class follows NewApp directly, as the first class after it.
            Assert.StartsWith("<div class='NewApp cssArrived ", div)
            Assert.Contains("img/Arrived.png", div)
            Assert.Contains("../img/Emergency.png", div)
            ' Contains matches the icon path whatever prefix precedes it, unlike the emergency
            ' icon, whose check includes "../".
            Assert.Contains("img/PartialyApproved.png", div)
        End Using
    End Sub

    <Fact>
    Public Sub TwoSurgeriesGiveTheMarkAndBothNames()
        Dim db As New Site()
        ' The two-surgery booking should show the M mark and both names, joined with ", " in the
        ' order given here.
        Dim two As Integer = db.Book("TA1", Site.Today, 8, 9, surgeries:={"Hip replacement", "Baker's cyst excision"})
        Dim one As Integer = db.Book("TA1", Site.Today, 10, 11, surgeries:={"Baker's cyst excision"})
        Using client = Site.SignIn()
            Dim board As String = Site.Board(client, Site.DayText(Site.Today))
            Assert.Contains("<b>M</b>", Site.BookingDiv(board, two))
            ' The apostrophe in Baker's is encoded in both the title and the text.
            Assert.Contains("title='Hip replacement, Baker&#39;s cyst excision'>Hip replacement, Baker&#39;s cyst excision</div>", Site.BookingDiv(board, two))
            Assert.DoesNotContain("<b>M</b>", Site.BookingDiv(board, one))
            Assert.Contains("title='Baker&#39;s cyst excision'>Baker&#39;s cyst excision</div>", Site.BookingDiv(board, one))
        End Using
    End Sub

    <Fact>
    Public Sub ABookingAcrossMidnightOverflowsOnBothDays()
        Dim db As New Site()
        ' Hours 22 to 25.5 on tomorrow's date run from 22:00 to 01:30 the day after, so the
        ' booking crosses midnight.
        Dim slno As Integer = db.Book("TA1", Site.Today.AddDays(1), 22, 25.5)
        Using client = Site.SignIn()
            Assert.Contains("cssOverflow-right", Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today.AddDays(1))), slno))
            ' The query for the next day still picks up the booking through its overlap test.
            ' There the booking starts at the row's left edge, margin 0%, with the left-overflow
            ' class.
            Dim nextDay As String = Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today.AddDays(2))), slno)
            Assert.Contains("cssOverflow-left", nextDay)
            Assert.Contains("style='margin-left:0%;", nextDay)
        End Using
    End Sub

    <Fact>
    Public Sub PastTheBackDaysTheBoardIsClosedAndLaterDaysAreFuture()
        ' backDays 2 lets the board edit two days back. Day −3 is past that reach, while day −2 is
        ' just inside it.
        Dim db As New Site(backDays:=2)
        Dim old As Integer = db.Book("TA1", Site.Today.AddDays(-3), 8, 9)
        Dim inReach As Integer = db.Book("TA1", Site.Today.AddDays(-2), 8, 9)
        Dim future As Integer = db.Book("TA1", Site.Today.AddDays(1), 8, 9)
        Using client = Site.SignIn()
            Dim board As String = Site.Board(client, Site.DayText(Site.Today.AddDays(-3)))
            ' Beyond the back days, both the table row and the booking carry NoApp.
            Assert.Contains("<div class='cssTable NoApp' data-table='TA1'", board)
            Assert.StartsWith("<div class='NewApp NoApp ", Site.BookingDiv(board, old))
            ' A day inside reach shows a normal booking with the cssReserved class. A later day
            ' gets FutureApp.
            Assert.StartsWith("<div class='NewApp cssReserved ", Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today.AddDays(-2))), inReach))
            Assert.StartsWith("<div class='NewApp FutureApp ", Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today.AddDays(1))), future))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreadableDateShowsToday()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9)
        Using client = Site.SignIn()
            ' The date is not in the dd/MM/yyyy form that DayText produces, so the board is
            ' expected to fall back to today, where the booking lies.
            Assert.NotNull(Site.BookingDiv(Site.Board(client, "2026-12-01"), slno))
        End Using
    End Sub

End Class
