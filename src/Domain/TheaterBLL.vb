Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The theatre booking board's reads and writes, on the database named TheatreDB in web.config.</summary>
    Public Class TheaterBLL

        ' A booking's columns as the board reads them: b is the booking, t its table, h its theatre, p its patient.
        Private Const BookingColumns As String =
            "SELECT b.*, t.th_code, (extract(hour FROM b.tbd_date) + extract(minute FROM b.tbd_date) / 60.0)::float8 AS sthour, " &
            "(extract(epoch FROM b.tbd_enddate - b.tbd_date) / 3600.0)::float8 AS thn_hours, (extract(epoch FROM b.tbd_enddate - b.tbd_date) / 3600.0)::float8 AS duration, " &
            "p.ptc_ptfullname, CASE p.ptc_gender WHEN 'M' THEN 'Male' WHEN 'F' THEN 'Female' END AS genderdesc, " &
            "date_part('year', age(b.tbd_date, p.ptd_dob)) AS ptn_yearage, " &
            "(SELECT count(*) FROM booking_surgery s WHERE s.tb_slno = b.tb_slno) AS surgerycnt, " &
            "(SELECT min(s.src_desc) FROM booking_surgery s WHERE s.tb_slno = b.tb_slno) AS src_desc " &
            "FROM theatre_booking b JOIN theatre_table t ON t.ot_code = b.ot_code JOIN theatre h ON h.th_code = t.th_code " &
            "LEFT JOIN patient p ON p.pt_no = b.pt_no "

        ''' <summary>
        ''' Opens a new connection on the TheatreDB connection string on each call; the caller owns
        ''' it and must dispose it, as GetTable and Execute do through Using.
        ''' </summary>
        Private Shared Function OpenConnection() As NpgsqlConnection
            Dim objCon As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("TheatreDB").ConnectionString)
            objCon.Open()
            Return objCon
        End Function

        ''' <summary>A command for sSql with its parameters given as name, value, name, value...</summary>
        Private Shared Function NewCommand(ByVal objCon As NpgsqlConnection, ByVal sSql As String, ByVal params() As Object) As NpgsqlCommand
            ' Parameters must come in name, value pairs, so params needs an even length. For
            ' example {"ho", "TH", "th", ""} binds @ho to "TH" and @th to an empty string.
            Dim objCmd As New NpgsqlCommand(sSql, objCon)
            For i As Integer = 0 To params.Length - 1 Step 2
                objCmd.Parameters.AddWithValue(params(i), params(i + 1))
            Next
            Return objCmd
        End Function

        ''' <summary>
        ''' The reader is loaded in full into the DataTable before the Using block closes the
        ''' command and connection, so the returned table outlives both.
        ''' </summary>
        Private Shared Function GetTable(ByVal sSql As String, ParamArray params() As Object) As DataTable
            Dim dt As New DataTable
            Using objCon = OpenConnection(), objCmd = NewCommand(objCon, sSql, params)
                dt.Load(objCmd.ExecuteReader())
            End Using
            Return dt
        End Function

        ''' <summary>Runs sSql and gives the number of rows it changed.</summary>
        Private Shared Function Execute(ByVal sSql As String, ParamArray params() As Object) As Integer
            ' The Return inside Using still disposes the command and connection once
            ' ExecuteNonQuery has finished.
            Using objCon = OpenConnection(), objCmd = NewCommand(objCon, sSql, params)
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Gives Nothing when the query returns no rows. A row whose first column is SQL NULL comes
        ''' back as DBNull instead, so callers have to tell the two apart.
        ''' </summary>
        Private Shared Function GetValue(ByVal sSql As String, ParamArray params() As Object) As Object
            Dim dt As DataTable = GetTable(sSql, params)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0)
        End Function

        ''' <summary>
        ''' A hospital with no row gives "N". A row holding NULL gives an empty string, because
        ''' DBNull.ToString is empty.
        ''' </summary>
        Public Function getRemarkAutomated(ByVal HoCode As String) As String
            Dim obj As Object = GetValue("SELECT remark_automated FROM hospital WHERE mh_code = @ho", "ho", HoCode)
            Return If(obj Is Nothing, "N", obj.ToString)
        End Function

        ''' <summary>
        ''' A hospital with no row gives 0 back days.
        ''' </summary>
        Public Function GetBlockEditBackDays(ByVal HoCode As String) As Integer
            Dim obj As Object = GetValue("SELECT block_edit_back_days FROM hospital WHERE mh_code = @ho", "ho", HoCode)
            Return If(obj Is Nothing, 0, CInt(obj))
        End Function

        ''' <summary>The theatre with that code; an empty code gives all.</summary>
        Public Function GetTheatreDetails(ByVal ThCode As String) As DataTable
            ' The test "@th = ''" makes the WHERE true for every theatre when ThCode is empty.
            ' Otherwise only the exact code matches.
            Return GetTable("SELECT th_code, thc_desc, ou_code, mh_code FROM theatre WHERE @th = '' OR th_code = @th", "th", ThCode)
        End Function

        ''' <summary>Theatre tables; an empty code narrows nothing.</summary>
        Public Function GetTheatreTableDetails(ByVal OtCode As String, ByVal ThCode As String) As DataTable
            ' Each filter is switched off on its own by an empty value. With OtCode "" and ThCode
            ' "TT1", all of TT1's tables come back, ordered by table code.
            Return GetTable("SELECT ot_code, th_code, otc_desc FROM theatre_table WHERE (@ot = '' OR ot_code = @ot) AND (@th = '' OR th_code = @th) ORDER BY ot_code",
                            "ot", OtCode, "th", ThCode)
        End Function

        ''' <summary>The hospital's blocks that overlap the day, every outlet's.</summary>
        Public Function GetBlockDetails(ByVal dDate As Date, ByVal OutletCode As String, ByVal HoCode As String) As DataTable
            ' A block counts when it starts before the next midnight and ends after this midnight.
            ' Because the comparison is strict, a block ending exactly at 00:00 of the day is left
            ' out. sthour is the start as decimal hours, so 13:30 gives 13.5.
            Return GetTable("SELECT k.*, t.th_code, (extract(hour FROM k.blk_from) + extract(minute FROM k.blk_from) / 60.0)::float8 AS sthour " &
                            "FROM theatre_block k JOIN theatre_table t ON t.ot_code = k.ot_code JOIN theatre h ON h.th_code = t.th_code " &
                            "WHERE h.mh_code = @ho AND k.blk_from < @to AND k.blk_to > @from",
                            "ho", HoCode, "from", dDate.Date, "to", dDate.Date.AddDays(1))
        End Function

        ''' <summary>The hospital's bookings, cancelled ones left out, that overlap the day, every outlet's.</summary>
        Public Function GetAppointmentDetails(ByVal dDate As Date, ByVal OutletCode As String, ByVal HoCode As String) As DataTable
            ' The same overlap test is used, so a booking from 22:00 to 01:30 comes back on both
            ' calendar days it touches. The rows are ordered by start time.
            Return GetTable(BookingColumns & "WHERE h.mh_code = @ho AND b.tbc_status <> 'CAN' AND b.tbd_date < @to AND b.tbd_enddate > @from ORDER BY b.tbd_date",
                            "ho", HoCode, "from", dDate.Date, "to", dDate.Date.AddDays(1))
        End Function

        Public Function GetMultipleSurName(ByVal TbSlno As Integer) As String
            ' string_agg returns one row even when no surgery matches, with NULL as its value.
            ' That NULL arrives as DBNull, so the result is then an empty string.
            Return GetValue("SELECT string_agg(src_desc, ', ') FROM booking_surgery WHERE tb_slno = @slno", "slno", TbSlno).ToString
        End Function

        ''' <summary>True when the booking was cancelled, False when there was none to cancel.</summary>
        Public Function CancelBooking(ByVal BookSlno As String, ByVal Remark As String, ByVal User As String) As Object
            ' The status condition makes a second cancel of the same booking change no rows, so it
            ' answers False. A number that matches no booking also answers False. BookSlno must be
            ' numeric for CInt.
            Return Execute("UPDATE theatre_booking SET tbc_status = 'CAN', tbc_cancelremark = @remark, tbc_cancelledby = @user, tbd_cancelledon = now() " &
                           "WHERE tb_slno = @slno AND tbc_status <> 'CAN'", "slno", CInt(BookSlno), "remark", If(Remark, ""), "user", If(User, "")) > 0
        End Function

        ''' <summary>The bookings in sValues, a quoted list such as '12','13', with their Duration in hours. The page passes three empty filters after HoCode; they narrow nothing.</summary>
        Public Function GetBookingDetailsWithTbslno(ByVal sValues As String, ByVal HoCode As String, ParamArray filters() As String) As DataTable
            ' The parameter list starts with the hospital pair. Each value then adds the pair "vN"
            ' and its value.
            Dim lstParams As New List(Of Object) From {"ho", HoCode}
            Dim lstNames As New List(Of String)
            ' Each quoted item is unquoted, with doubled quotes undone, and bound as its own
            ' parameter rather than pasted into the SQL. For example "'12', '13'" gives @v0 = "12"
            ' and @v1 = "13". An empty sValues still yields one item, "", which matches no
            ' booking.
            For Each sValue As String In sValues.Split(","c)
                sValue = sValue.Trim
                If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
                Dim sName As String = "v" & lstNames.Count
                lstNames.Add("@" & sName)
                lstParams.AddRange({sName, sValue})
            Next
            ' tb_slno is compared as text because every bound value is a string.
            Return GetTable(BookingColumns & "WHERE h.mh_code = @ho AND b.tb_slno::text IN (" & String.Join(", ", lstNames) & ")", lstParams.ToArray)
        End Function

        ''' <summary>0 when the table is free from dFrom to dTo; otherwise why not. The booking being moved does not count against itself.</summary>
        Public Function GetTheaterVecantDetails(ByVal TableCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal OldSlno As String, ByVal PatientNo As String) As Object
            ' Overlap is strict at both ends, so a move that starts exactly when another booking
            ' ends is not a clash. For example, an existing booking from 10:00 to 12:00 and a move
            ' from 12:00 to 13:00 gives 10 < 13 but 12 > 12 is false. Leaving out OldSlno stops
            ' the booking from clashing with its own current time.
            Dim dt As DataTable = GetTable("SELECT tbd_date, tbd_enddate FROM theatre_booking WHERE ot_code = @ot AND tbc_status <> 'CAN' AND tb_slno <> @slno AND tbd_date < @to AND tbd_enddate > @from",
                                           "ot", TableCode, "slno", CInt(OldSlno), "from", dFrom, "to", dTo)
            ' The three checks run in a fixed order: another booking on the table, then a block on
            ' the table, then the patient's other booking anywhere. Only the first clash found is
            ' reported, and for a booking clash only the first row's times are shown.
            If dt.Rows.Count > 0 Then
                Return "The table is already booked from " & CDate(dt.Rows(0)("tbd_date")).ToString("dd/MM/yyyy hh:mm tt") & " to " & CDate(dt.Rows(0)("tbd_enddate")).ToString("dd/MM/yyyy hh:mm tt") & "."
            End If
            dt = GetTable("SELECT blc_blockremarks FROM theatre_block WHERE ot_code = @ot AND blk_from < @to AND blk_to > @from", "ot", TableCode, "from", dFrom, "to", dTo)
            If dt.Rows.Count > 0 Then
                Return "The table is blocked at that time: " & dt.Rows(0)("blc_blockremarks").ToString & "."
            End If
            ' This check looks at the patient's bookings on any table.
            dt = GetTable("SELECT tb_slno FROM theatre_booking WHERE pt_no = @pt AND tbc_status <> 'CAN' AND tb_slno <> @slno AND tbd_date < @to AND tbd_enddate > @from",
                          "pt", If(PatientNo, ""), "slno", CInt(OldSlno), "from", dFrom, "to", dTo)
            If dt.Rows.Count > 0 Then
                Return "The patient has another booking at that time."
            End If
            ' 0 is returned as an Integer, while each clash is returned as a String, so callers
            ' must check the type or value.
            Return 0
        End Function

        ''' <summary>Moves the booking to the DTO's table, start and end, keeping the remark and user of the move.</summary>
        Public Function RescheduleAppointment(ByVal objDto As TheatreBlockDTO, ByVal dFrom As Date, ByVal OldSlno As String) As Object
            ' The start comes from dFrom, but the end comes from objDto.BkTo, so the caller must
            ' already have added the booking's length. A cancelled booking is not moved, and the
            ' result is then False.
            Return Execute("UPDATE theatre_booking SET ot_code = @ot, tbd_date = @from, tbd_enddate = @to, tbc_moveremark = @remark, tbc_movedby = @user, tbd_movedon = now() " &
                           "WHERE tb_slno = @slno AND tbc_status <> 'CAN'", "ot", objDto.TabCode, "from", dFrom, "to", objDto.BkTo,
                           "remark", If(objDto.Remark, ""), "user", If(objDto.UserCode, ""), "slno", CInt(OldSlno)) > 0
        End Function

        ''' <summary>True when every resource of the booking is free for its length from dFrom; otherwise the resources that another booking holds then.</summary>
        Public Function CheckDuplicateResourcesAvailability(ByVal dFrom As Date, ByVal OldSlno As String, ByVal HoCode As String) As Object
            ' o is the booking being moved and mine its resources. r holds the same resource names
            ' on other bookings, and b is each such booking, limited to the hospital and to
            ' bookings not cancelled. The window runs from dFrom for o's own length. For example,
            ' an 8:00–9:00 booking checked at 11:30 looks at 11:30–12:30, which clashes with a
            ' 12:00–13:00 booking of the same resource.
            Dim dt As DataTable = GetTable("SELECT DISTINCT r.rs_name FROM theatre_booking o JOIN booking_resource mine ON mine.tb_slno = o.tb_slno " &
                                           "JOIN booking_resource r ON r.rs_name = mine.rs_name AND r.tb_slno <> o.tb_slno JOIN theatre_booking b ON b.tb_slno = r.tb_slno " &
                                           "JOIN theatre_table t ON t.ot_code = b.ot_code JOIN theatre h ON h.th_code = t.th_code " &
                                           "WHERE o.tb_slno = @slno AND h.mh_code = @ho AND b.tbc_status <> 'CAN' AND b.tbd_date < @from + (o.tbd_enddate - o.tbd_date) AND b.tbd_enddate > @from ORDER BY r.rs_name",
                                           "slno", CInt(OldSlno), "ho", HoCode, "from", dFrom)
            ' True comes back boxed as a Boolean, and the clash message comes back as a String.
            If dt.Rows.Count = 0 Then Return True
            Dim lstNames As New List(Of String)
            For Each dr As DataRow In dt.Rows
                lstNames.Add(dr("rs_name").ToString)
            Next
            Return "Booked elsewhere at that time: " & String.Join(", ", lstNames) & "."
        End Function

    End Class

End Namespace
