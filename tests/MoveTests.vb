Imports Xunit

''' <summary>CancelBooking, CheckResourcesAvailability and PasteBooking as the page calls them.</summary>
Public Class MoveTests

    ''' <summary>
    ''' SchDate is the day text plus a time such as "02:00 PM". Users "XX" lets the tests show that
    ''' the server records the signed-in user instead.
    ''' </summary>
    Private Shared Function Paste(client As Net.Http.HttpClient, at As String, table As String, theatre As String, slno As Integer, ptNo As String) As String
        Return Site.CallMethod(client, "PasteBooking", New With {.SchDate = Site.DayText(Site.Today) & " " & at, .tableid = table, .Theatre = theatre,
                                                                 .Oldslno = slno.ToString, .PatientNo = ptNo, .Remark = "moved by test", .Users = "XX"})
    End Function

    <Fact>
    Public Sub CancellingTakesTheBookingOffTheBoard()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9)
        Using anonymous As New Net.Http.HttpClient With {.BaseAddress = New Uri(Site.BaseUrl)}
            ' A client with no sign-in has no session, so the call answers "Session Expired." and
            ' cancels nothing.
            Assert.Equal("Session Expired.", Site.CallMethod(anonymous, "CancelBooking", New With {.BookSlno = slno.ToString, .Remark = "", .User = "TU"}))
        End Using
        Using client = Site.SignIn()
            Assert.Equal("Success", Site.CallMethod(client, "CancelBooking", New With {.BookSlno = slno.ToString, .Remark = "patient unwell", .User = "XX"}))
            ' The user named in the call, XX, is ignored, and the session's TU is stored.
            Assert.Equal("TU", Site.ExecValue("SELECT tbc_cancelledby FROM theatre_booking WHERE tb_slno = @slno", "slno", slno))
            Assert.Null(Site.BookingDiv(Site.Board(client, Site.DayText(Site.Today)), slno))
            ' A number with no booking changes no rows, so the call answers Failure.
            Assert.Equal("Failure", Site.CallMethod(client, "CancelBooking", New With {.BookSlno = "999999", .Remark = "", .User = "TU"}))
        End Using
    End Sub

    <Fact>
    Public Sub MovingToAFreeTimeOnAnotherTableKeepsTheLength()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9.5)
        Using client = Site.SignIn()
            ' The 8:00–9:30 booking moves to TA3 at 14:00 and keeps its 1.5 hours, so it ends at
            ' 15:30.
            Assert.Equal("Success", Paste(client, "02:00 PM", "TA3", "TT2", slno, "TP1"))
            Dim board As String = Site.Board(client, Site.DayText(Site.Today))
            Assert.DoesNotContain("data-tbslno=" & slno & " ", Site.TableRow(board, "TA1"))
            ' 14:00 for 1.5 hours
            Assert.Contains("style='margin-left:58.3%;width:6.2%' data-tbslno=" & slno & " ", Site.TableRow(board, "TA3"))
            Assert.Contains("02:00 PM - 03:30 PM", Site.TableRow(board, "TA3"))
            ' The mover is the signed-in user, whatever the call names.
            Assert.Equal("TU", Site.ExecValue("SELECT tbc_movedby FROM theatre_booking WHERE tb_slno = @slno", "slno", slno))
        End Using
    End Sub

    <Fact>
    Public Sub MovingOntoABookingABlockOrThePatientsOtherBookingIsRefused()
        Dim db As New Site()
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9, ptNo:="TP1")
        db.Book("TA2", Site.Today, 10, 12, ptNo:="TP2")
        db.Block("TA3", Site.Today, 13, 15, "Deep clean")
        db.Book("TA3", Site.Today, 16, 17, ptNo:="TP1")
        Using client = Site.SignIn()
            ' TA2 is booked 10:00–12:00, and the move to 11:00–12:00 overlaps it. The message goes
            ' on to give the clashing times.
            Assert.StartsWith("The table is already booked from", Paste(client, "11:00 AM", "TA2", "TT1", slno, "TP1"))
            ' The move to 14:00–15:00 falls inside TA3's 13:00–15:00 block. TA3's booking at
            ' 16:00–17:00 does not overlap, so the block is reported.
            Assert.Equal("The table is blocked at that time: Deep clean.", Paste(client, "02:00 PM", "TA3", "TT2", slno, "TP1"))
            ' On TA2, 16:30–17:30 is free, but TP1 has TA3 booked 16:00–17:00, so the patient
            ' check refuses the move.
            Assert.Equal("The patient has another booking at that time.", Paste(client, "04:30 PM", "TA2", "TT1", slno, "TP1"))
            ' Its own time does not count against it.
            Assert.Equal("Success", Paste(client, "08:30 AM", "TA1", "TT1", slno, "TP1"))
        End Using
    End Sub

    <Fact>
    Public Sub TheResourceCheckNamesAResourceHeldElsewhere()
        Dim db As New Site()
        ' The booking holds two resources, and only C-arm is also held by the other booking at
        ' 12:00–13:00.
        Dim slno As Integer = db.Book("TA1", Site.Today, 8, 9, resources:={"Dr Test", "C-arm"})
        db.Book("TA3", Site.Today, 12, 13, ptNo:="TP2", resources:={"C-arm"})
        Using client = Site.SignIn()
            Dim check = Function(at As String) Site.CallMethod(client, "CheckResourcesAvailability", New With {.OldTbslno = slno.ToString, .SchDate = Site.DayText(Site.Today) & " " & at})
            Assert.Equal("Success", check("10:00 AM"))
            ' At 11:30 the one-hour window runs to 12:30 and overlaps the other C-arm booking. At
            ' 10:00 the window ends at 11:00, which is clear.
            Assert.Equal("Booked elsewhere at that time: C-arm.", check("11:30 AM"))
        End Using
    End Sub

End Class
