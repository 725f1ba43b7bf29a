Imports Xunit

''' <summary>The page's script in headless Chromium, signed in through the stand-in as user TU of hospital TH, outlet TO1.</summary>
Public Class ScriptTests

    ''' <summary>
    ''' Signs in through SignIn.axd as TU of TH and outlet TO1, which redirects to today's board. It
    ''' then waits until jQuery has loaded and the board is visible.
    ''' </summary>
    Private Shared Function OpenBoard(browser As Browser) As Boolean
        browser.Eval("location.href = '" & Site.BaseUrl & "/SignIn.axd?UserCode=TU&HoCode=TH&OutletCode=TO1'")
        Return browser.WaitFor("window.jQuery && $('#OuterBookingDiv').is(':visible')")
    End Function

    ''' <summary>Clicks the table's row at the hour, as a user's click there.</summary>
    Private Shared Sub ClickRow(browser As Browser, table As String, hour As Double)
        ' The click's pageX is the row's left edge plus hour/24 of its width. The extra 0.05 hour
        ' lands the click just past the hour asked for; for example, 12.25 clicks at 12.3/24 of
        ' the row.
        browser.Eval("var row = $("".cssTable[data-table='" & table & "']""); row.trigger($.Event('click', { pageX: row.offset().left + row.width() * " & (hour + 0.05).ToString(Globalization.CultureInfo.InvariantCulture) & " / 24 }))")
    End Sub

    <Fact>
    Public Sub TheBoardLoadsAndEnlargeWidensAndNarrowsIt()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9)
        Using browser As New Browser
            Assert.True(OpenBoard(browser))
            ' The booking must sit inside TA1's row exactly once.
            Assert.Equal("1", browser.Eval("$(""#OuterBookingDiv .cssTable[data-table='TA1'] [data-tbslno=" & slno & "]"").length"))
            Dim narrow As Integer = CInt(browser.Eval("$('.cssTheatreDiv').first().width()"))
            ' The first click on the end cell widens the theatre column to more than twice its
            ' width, and a second click restores the exact width.
            browser.Eval("$('.EndCell').first().click()")
            Assert.True(CInt(browser.Eval("$('.cssTheatreDiv').first().width()")) > 2 * narrow)
            browser.Eval("$('.EndCell').first().click()")
            Assert.Equal(narrow, CInt(browser.Eval("$('.cssTheatreDiv').first().width()")))
        End Using
    End Sub

    <Fact>
    Public Sub CancelNeedsTheRemarkTheHospitalAsksFor()
        Dim db As New Site(remarkNeeded:="Y")
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9)
        Using browser As New Browser
            Assert.True(OpenBoard(browser))
            ' Clicking the booking selects it. Cancel with the remark left empty must be refused
            ' because the hospital requires a remark.
            browser.Eval("$('[data-tbslno=" & slno & "]').click(); $('#btnCancel').click()")
            Assert.Equal("Please enter a remark.", browser.Eval("$('#divErrorMessage').text()"))
            ' The refused cancel leaves the booking's status at BKD in the database.
            Assert.Equal("BKD", Site.ExecValue("SELECT tbc_status FROM theatre_booking WHERE tb_slno = @slno", "slno", slno))
            browser.Eval("$('#txtRemark').val('theatre closed'); $('#btnCancel').click()")
            ' With a remark, the cancel goes through and the board redraws without the booking.
            Assert.True(browser.WaitFor("$('[data-tbslno=" & slno & "]').length == 0 && $('#OuterBookingDiv').is(':visible')"))
            Assert.Equal("TU theatre closed", Site.ExecValue("SELECT tbc_cancelledby || ' ' || tbc_cancelremark FROM theatre_booking WHERE tb_slno = @slno", "slno", slno))
        End Using
    End Sub

    <Fact>
    Public Sub AClickOnARowMovesTheSelectedBookingOnceItsResourcesAreFree()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9, resources:={"C-arm"})
        db.Book("TA3", Site.Today, 12, 13, ptNo:="TP2", resources:={"C-arm"})
        Using browser As New Browser
            Assert.True(OpenBoard(browser))
            browser.Eval("$('[data-tbslno=" & slno & "]').click()")
            ' A click at 12:15 on TA2 gives a 12:15–13:15 window, which overlaps the other C-arm
            ' booking at 12:00–13:00, so the resource message appears and nothing moves.
            ClickRow(browser, "TA2", 12.25)
            Assert.True(browser.WaitFor("$('#divResources').is(':visible')"))
            Assert.Equal("Booked elsewhere at that time: C-arm.", browser.Eval("$('#divResources').text()"))
            ' At 14:15 the C-arm is free, so the booking moves to TA2.
            ClickRow(browser, "TA2", 14.25)
            Assert.True(browser.WaitFor("$("".cssTable[data-table='TA2'] [data-tbslno=" & slno & "]"").length == 1"))
            ' The moved booking starts at 14:15 today, and the mover stored is the session's user.
            Assert.Equal("TU", Site.ExecValue("SELECT tbc_movedby FROM theatre_booking WHERE tb_slno = @slno AND tbd_date = @at", "slno", slno, "at", Site.Today.AddHours(14.25)))
        End Using
    End Sub

End Class
