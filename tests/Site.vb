Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The started site (start.sh) and its database: each test lays hospital TH's rows anew and talks to the site over HTTP.</summary>
Public Class Site
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("THEATRE_URL"), "http://127.0.0.1:8080")
    Public Const PageUrl As String = "/Theatre/TheatreBookingAppointmnets.aspx"
    Public Shared ReadOnly Today As Date = Date.Today

    ''' <summary>Hospital TH with outlets TO1 (theatres TT1: tables TA1 and TA2; TT2: TA3) and TO2 (TT3: TA4), patients TP1 to TP3.</summary>
    Public Sub New(Optional remarkNeeded As String = "N", Optional backDays As Integer = 2)
        Exec("DELETE FROM booking_resource WHERE tb_slno IN (SELECT tb_slno FROM theatre_booking WHERE ot_code LIKE 'TA%');" &
             "DELETE FROM booking_surgery WHERE tb_slno IN (SELECT tb_slno FROM theatre_booking WHERE ot_code LIKE 'TA%');" &
             "DELETE FROM theatre_booking WHERE ot_code LIKE 'TA%'; DELETE FROM theatre_block WHERE ot_code LIKE 'TA%';" &
             "DELETE FROM theatre_table WHERE ot_code LIKE 'TA%'; DELETE FROM theatre WHERE mh_code = 'TH'; DELETE FROM hospital WHERE mh_code = 'TH';" &
             "DELETE FROM patient WHERE pt_no LIKE 'TP%';" &
             "INSERT INTO hospital VALUES ('TH', @remark, @days);" &
             "INSERT INTO theatre VALUES ('TT1', 'Test Theatre A', 'TO1', 'TH'), ('TT2', 'Test Theatre B', 'TO1', 'TH'), ('TT3', 'Test Theatre Other', 'TO2', 'TH');" &
             "INSERT INTO theatre_table VALUES ('TA1', 'TT1', 'Table A1'), ('TA2', 'TT1', 'Table A2'), ('TA3', 'TT2', 'Table B1'), ('TA4', 'TT3', 'Table O1');" &
             "INSERT INTO patient VALUES ('TP1', 'Test One', 'F', '1980-01-01'), ('TP2', 'Test Two', 'M', '1990-01-01'), ('TP3', 'Test Three', 'M', '2000-01-01')",
             "remark", remarkNeeded, "days", backDays)
    End Sub

    Public Shared Sub Exec(sql As String, ParamArray params() As Object)
        ExecValue(sql, params)
    End Sub

    Public Shared Function ExecValue(sql As String, ParamArray params() As Object) As Object
        Using con As New NpgsqlConnection("Host=127.0.0.1;Database=theatre;Username=theatre;Password=theatre"), cmd As New NpgsqlCommand(sql, con)
            con.Open()
            For i As Integer = 0 To params.Length - 1 Step 2
                cmd.Parameters.AddWithValue(params(i), params(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Adds a booking of patient ptNo on the table from hours to hours after midnight of day; returns its number.</summary>
    Public Function Book(table As String, day As Date, fromHour As Double, toHour As Double, Optional ptNo As String = "TP1", Optional status As String = "BKD",
                         Optional emergency As String = "N", Optional approval As String = "N", Optional surgeries As String() = Nothing, Optional resources As String() = Nothing) As Integer
        Dim slno As Integer = CInt(ExecValue("INSERT INTO theatre_booking (ot_code, tbd_date, tbd_enddate, tbc_status, tbc_emergency, tbc_resapprovstatus, pt_no, pat_type) " &
                                             "VALUES (@ot, @from, @to, @status, @emergency, @approval, @pt, 'O') RETURNING tb_slno",
                                             "ot", table, "from", day.AddHours(fromHour), "to", day.AddHours(toHour), "status", status, "emergency", emergency, "approval", approval, "pt", ptNo))
        For Each name In If(surgeries, {"Test surgery"})
            Exec("INSERT INTO booking_surgery VALUES (@slno, @name)", "slno", slno, "name", name)
        Next
        For Each name In If(resources, {})
            Exec("INSERT INTO booking_resource VALUES (@slno, @name)", "slno", slno, "name", name)
        Next
        Return slno
    End Function

    Public Sub Block(table As String, day As Date, fromHour As Double, toHour As Double, remark As String)
        Exec("INSERT INTO theatre_block (ot_code, blk_from, blk_to, blc_blockremarks) VALUES (@ot, @from, @to, @remark)",
             "ot", table, "from", day.AddHours(fromHour), "to", day.AddHours(toHour), "remark", remark)
    End Sub

    ''' <summary>A client signed in through the stand-in as user TU of hospital TH, outlet TO1; its first page is the one the sign-in redirects to.</summary>
    Public Shared Function SignIn(ByRef firstPage As String) As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(BaseUrl)}
        firstPage = client.GetStringAsync("/SignIn.axd?UserCode=TU&HoCode=TH&OutletCode=TO1").Result
        Return client
    End Function

    Public Shared Function SignIn() As HttpClient
        Return SignIn("")
    End Function

    ''' <summary>Calls a page method as the page's script does and gives its answer.</summary>
    Public Shared Function CallMethod(client As HttpClient, method As String, args As Object) As String
        Dim json As New JavaScriptSerializer
        Dim response = client.PostAsync(PageUrl & "/" & method, New StringContent(json.Serialize(args), Encoding.UTF8, "application/json")).Result
        Dim body As String = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, body)
        Return CStr(json.Deserialize(Of Dictionary(Of String, Object))(body)("d"))
    End Function

    Public Shared Function Board(client As HttpClient, day As String, Optional allOutlet As String = "N") As String
        Return CallMethod(client, "LoadTheatreBooking", New With {.data = New Dictionary(Of String, String) From {{"dDate", day}, {"alloutlet", allOutlet}}})
    End Function

    Public Shared Function DayText(day As Date) As String
        Return day.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The part of the board that is the row of that table, up to the next row.</summary>
    Public Shared Function TableRow(board As String, table As String) As String
        Dim start As Integer = board.IndexOf("data-table='" & table & "'")
        If start < 0 Then Return Nothing
        Dim [end] As Integer = board.IndexOf("data-table=", start + 1)
        Return board.Substring(start, If([end] < 0, board.Length, [end]) - start)
    End Function

    ''' <summary>The div that shows booking slno, as far as its surgery.</summary>
    Public Shared Function BookingDiv(board As String, slno As Integer) As String
        Dim at As Integer = board.IndexOf("data-tbslno=" & slno & " ")
        If at < 0 Then Return Nothing
        Dim start As Integer = board.LastIndexOf("<div class='NewApp", at)
        Return board.Substring(start, board.IndexOf("class='cssDate'", at) - start)
    End Function
End Class
