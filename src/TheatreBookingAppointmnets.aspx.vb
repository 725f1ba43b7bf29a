Imports System.IO
Imports System.Text
Imports System.Web.Services
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Linq

Partial Class Theatre_TheatreBookingAppointmnets
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Runs on every request before any rendering. Users without a session get only the text
    ''' "Session Expired.". Otherwise the schedule date and all-outlet flag from the query string
    ''' are copied into hidden fields so the client script can request the day's schedule from
    ''' LoadTheatreBooking.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim GenFun As New GenFunction

        Call GenFun.CheckSession()

        ' Len of a missing session value is 0, so both an absent and an empty UserCode end the
        ' request here with plain text instead of the page.
        If Len(Session("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If
        ' These two copies run outside the Try below, so the dSchedule parameter has to be present
        ' in the request for the page to load.
        hidCurDate.Value = Request.Item("dSchedule").Trim
        hidAlloutlet.Value = Request.Item("Alloutlet")

        Try
            Dim RequestType As String = Request.Item("RequestType")
            ' For RequestType LoadTheatreBooking the same two values are assigned again. Any other
            ' value, or none, keeps what was set just above.
            Select Case RequestType
                Case "LoadTheatreBooking"
                    hidCurDate.Value = Request.Item("dSchedule").Trim
                    hidAlloutlet.Value = Request.Item("Alloutlet")
                Case Else
            End Select
            ' The remark setting is looked up per HoCode only on the first load. Postbacks keep
            ' the value already held in hidRemarkNeeded.
            If Not Page.IsPostBack Then

                Dim objthtr As New Cylaza.Mediware.CAS.Domain.TheaterBLL
                hidRemarkNeeded.Value = objthtr.getRemarkAutomated(Session("HoCode"))
            End If

        Catch ex As Exception
            ' Failures are logged with the method name and raw URL, and the page still renders
            ' with whatever hidden values were set before the error.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML for one day's theatre schedule and returns it as a string. Theatres are
    ''' filtered by HO and outlet. Each theatre gets a 24-hour ruler and then one row per table.
    ''' Each row holds its blocks first and then its appointments, positioned with percentage
    ''' margins and widths. Any exception is logged and the string "ERROR" is returned, which the
    ''' caller must check for.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadTheatreBooking(data As Dictionary(Of String, String)) As String
        Dim GenFunction As New GenFunction
        Dim Appoint As New StringBuilder
        Dim objappo As TheaterBLL
        Dim dt As DataTable
        Dim dtTheatres As DataTable
        Dim dtAppo As DataTable
        Dim dtBlocks As DataTable
        Dim AppointmentEditBackDays As Integer
        Dim CurDate As Date
        ' Number of hourly cells in each ruler; the loops below emit one cell per hour from 0 to
        ' 23.
        Dim Ruler As Integer = 24
        Dim filteExp As String = ""

        Call GenFunction.CheckSession()
        objappo = New TheaterBLL

        Try
            Appoint.Clear()

            ' An empty or unparsable dDate falls back to today, so the schedule never fails just
            ' because of the date.
            If GenFunction.ConvertToDate(data.Item("dDate").ToString, CurDate, "dd/MM/yyyy") = False Then
                CurDate = Date.Now.Date
            End If

            ' If either session value is missing, ToString throws and the outer Catch turns the
            ' request into "ERROR".
            Dim OutletCode As String = HttpContext.Current.Session("OutletCode").ToString.Trim
            Dim HoCode As String = HttpContext.Current.Session("HoCode").ToString.Trim

            ' Theatres, the day's appointments, the day's blocks and the edit-back-days setting
            ' are each fetched once. Blocks and appointments are then filtered in memory per table
            ' with DataTable.Select.
            dtTheatres = New TheaterBLL().GetTheatreDetails("")
            dtAppo = New TheaterBLL().GetAppointmentDetails(CurDate, OutletCode, HoCode)
            dtBlocks = New TheaterBLL().GetBlockDetails(CurDate, OutletCode, HoCode)
            AppointmentEditBackDays = New TheaterBLL().GetBlockEditBackDays(HoCode)
            ' The wrapper starts hidden, and the hidOpenval input appended at the end sits inside
            ' it.
            Appoint.AppendLine("<div id='OuterBookingDiv' style='display:none;'>")
            Dim strExpr As String = ""
            Dim strAllOutlet As String = "N"
            ' Dictionary.Item throws KeyNotFoundException when the key is absent, and the default
            ' comparer is case sensitive. A request without exactly "alloutlet" therefore lands in
            ' the Catch and uses "N".
            Try ''Get All Outlet Info from Request
                If Not IsNothing(data.Item("alloutlet")) Then
                    strAllOutlet = data.Item("alloutlet")
                End If
            Catch ex As Exception
                strAllOutlet = "N"
            End Try
            ' Only the exact value "Y" widens the filter to every outlet under the HO code. Any
            ' other value keeps the current outlet only. The codes are concatenated into a
            ' DataTable filter expression, so they must not contain quotes.
            If strAllOutlet = "Y" Then ''Get all Theatres Appointment Details of Current HO Code with Table Detail Code
                strExpr = " MH_CODE='" & HoCode & "'"
            Else ''Get only Current Outlet Theatres Appointment Details of Current HO Code with Table Detail Code
                strExpr = "OU_CODE='" & OutletCode & "' AND MH_CODE='" & HoCode & "'"
            End If
            Dim drTheatres As DataRow
            ' Theatres are emitted in THC_DESC order, each as one theatre div holding a ruler, an
            ' X-ruler and the table rows.
            For Each drTheatres In dtTheatres.Select(strExpr, "THC_DESC ASC")
                ''Theatre Items
                Appoint.AppendLine("<div class='cssTheatreDiv LGShadow'>") ' start of theatre

                ''Ruler code
                Appoint.AppendLine("<div class='cssRuler LGShadow'>")
                Dim xhour As Integer = 0
                ' Produces 24 labels. For example, hour 0 gives "00 AM", 12 gives "12 PM" and 13
                ' gives 13 - 12, so "01 PM".
                For xhour = 0 To (Ruler - 1)
                    Appoint.AppendLine("<div class='vertical-line w24'><span class='RulerText'>")

                    If xhour < 12 Then
                        Appoint.AppendLine(Format(xhour, "0# AM"))
                    ElseIf xhour = 12 Then
                        Appoint.AppendLine(Format(xhour, "0# PM"))

                    Else
                        Appoint.AppendLine(Format(xhour - 12, "0# PM"))

                    End If
                    Appoint.AppendLine("</span></div>")
                Next
                ' The last ruler cell carries the client Enlarge handler, with data-enlarge
                ' starting at 0.
                Appoint.AppendLine("<div onclick='Enlarge(this);' class='EndCell' data-enlarge='0' title='click here to expand'></div>")
                Appoint.AppendLine("</div>")
                ''Ruler code Ends
                ''X Ruler Code
                Appoint.AppendLine("<div class='cssXRuler'>")
                ' The X-ruler repeats the 24 grid lines and ends with the theatre name in a
                ' rotated title cell.
                For xhour = 0 To (Ruler - 1)
                    Appoint.AppendLine("<div class='verticalXline w24'></div>")
                Next
                Appoint.AppendLine("<div class='EndXCell'><div class='rotate THTitle'>" & drTheatres("THC_DESC").ToString.Trim & "</div></div>")
                Appoint.AppendLine("</div>")
                ''X Ruler Code Ends
                Appoint.AppendLine("<div class='cssTablesHolder'>") ' start of table
                Appoint.AppendLine("<div class='timedivision' style=''></div>")

                ' Table rows are queried once per theatre, so the number of data calls grows with
                ' the number of theatres shown.
                dt = New TheaterBLL().GetTheatreTableDetails("", drTheatres("TH_CODE").ToString.Trim)
                Dim drTheatreTabledetails As DataRow

                For Each drTheatreTabledetails In dt.Select()
                    ' Dates earlier than today minus the back-days setting get the NoApp class.
                    ' With 2 back days on the 10th, the 8th is still editable and the 7th is not.
                    ' The same test marks blocks and appointments below.
                    If CurDate < Date.Now.Date.AddDays(-AppointmentEditBackDays) Then
                        Appoint.AppendLine("<div class='cssTable NoApp' data-table='" & drTheatreTabledetails("OT_CODE").ToString.Trim & "' data-theatre='" & drTheatreTabledetails("TH_CODE").ToString.Trim & "'>")
                    Else
                        Appoint.AppendLine("<div class='cssTable' data-table='" & drTheatreTabledetails("OT_CODE").ToString.Trim & "' data-theatre='" & drTheatreTabledetails("TH_CODE").ToString.Trim & "'>")
                    End If
                    Appoint.AppendLine("<div class='cssTableName'>" & drTheatreTabledetails("OTC_DESC").ToString.Trim & "</div>")

                    ''get Name and tag for first div
                    filteExp = "[TH_CODE]='" & drTheatreTabledetails("TH_CODE").ToString.Trim & "' AND "
                    ' This TH_CODE plus OT_CODE filter is shared by the block and appointment
                    ' selections for this table.
                    filteExp = filteExp & " [OT_CODE]='" & drTheatreTabledetails("OT_CODE").ToString.Trim & "'"
                    Dim strClass As String = ""
                    Dim strStyle As String = ""
                    Dim width As Double = 0
                    Dim right As Double = 0
                    ' An extra percentage added per hour on top of 4% per hour, both for left
                    ' offsets and for widths.
                    Dim timecell As Double = 0.165

                    Dim dtrBlocks As DataRow
                    Dim BlockFrom As Date
                    Dim BlockTo As Date
                    Dim DurationDay As Double
                    Dim CurDiff As Integer
                    Dim ExtDiff As Integer

                    ''-1-------------------------Block Code Starts Here------------------------------------
                    Dim drBlocks() As DataRow = dtBlocks.Select(filteExp)
                    ' Each block on this table becomes one positioned div. strClass is rebuilt for
                    ' every block.
                    If drBlocks.Count() > 0 Then
                        For Each dtrBlocks In drBlocks
                            ''//////////////////////////////////generate class////////////////////////
                            If CurDate < Date.Now.Date.AddDays(-AppointmentEditBackDays) Then
                                strClass = "cssBlock NoApp"
                            Else
                                strClass = "cssBlock"
                            End If
                            ''/////////////////////////////////////////////////////////////
                            BlockFrom = CurDate + New TimeSpan(0, 0, 0)
                            ' The visible day runs from 00:00:00 to 23:59:59 of CurDate. Items
                            ' that cross these bounds are clipped and get overflow classes.
                            BlockTo = CurDate + New TimeSpan(23, 59, 59)

                            ' ExtDiff > 0 means the block ends after the visible day. CurDiff < 0
                            ' means it starts before the visible day.
                            ExtDiff = DateTime.Compare(dtrBlocks("BLK_TO"), BlockTo)
                            CurDiff = DateTime.Compare(dtrBlocks("BLK_FROM"), BlockFrom)

                            '-----current day block------
                            If ExtDiff > 0 Then
                                'block sart date and end datetime comparision same day only
                                width = DateDiff(DateInterval.Minute, dtrBlocks("BLK_FROM"), BlockTo) / 60
                                ' Width is taken in hours from the start to the end of the day. A
                                ' start at 20:00 gives just under 4 hours and only the right
                                ' overflow class. A start at 18:00 the day before gives about 30
                                ' hours, which is more than 24, so it is clamped to 24 and flagged
                                ' on both sides.
                                DurationDay = width / 24
                                ' A DurationDay above 4.15 means the span to the end of the day
                                ' exceeds about 99.6 hours. It gets the same 24-hour clamp and
                                ' both overflow classes as the next branch.
                                If DurationDay > 4.15 Then
                                    width = 24
                                    strClass = strClass & " cssOverflow-left  cssOverflow-right"
                                ElseIf width > 24 Then
                                    width = 24
                                    strClass = strClass & " cssOverflow-left cssOverflow-right"
                                Else
                                    strClass = strClass & " cssOverflow-right"
                                End If
                                ''//////////////////////////////////////end Datediff End Condition Only/////////////////////////////////////
                            ElseIf CurDiff < 0 Then
                                ' The block starts before the day but ends within it. Width runs
                                ' from midnight to the end time, less 0.1 hour, and the block is
                                ' drawn from the left edge.
                                width = Math.Abs(DateDiff(DateInterval.Minute, BlockFrom, dtrBlocks("BLK_TO")) / 60) - 0.1
                                strClass = strClass & " cssOverflow-left"
                            Else
                                ' The block lies wholly inside the day, so its width is its own
                                ' duration in hours.
                                width = DateDiff(DateInterval.Minute, dtrBlocks("BLK_FROM"), dtrBlocks("BLK_TO")) / 60

                            End If
                            ' STHOUR is taken from the block row. Multiplying it by timecell gives
                            ' the extra offset added to the 4% per hour.
                            right = timecell * dtrBlocks("STHOUR")

                            Dim strLeft As String = ""
                            ' Items that began before the day are pinned at margin 0. Otherwise
                            ' the margin is STHOUR times 4 plus the extra offset. For STHOUR 2 and
                            ' width 1.5 this gives a margin of 8 + 0.33, shown as 8.3%, and a
                            ' width of 6 + 0.2475, shown as 6.2%.
                            If CurDiff < 0 Then
                                strLeft = "style='margin-left:0%;width:" & Math.Round((width * 4) + (timecell * Math.Round(width, 2)), 1) & "%'"
                            Else
                                strLeft = "style='margin-left:" & Math.Round((dtrBlocks("STHOUR") * 4) + right, 1) & "%;width:" & Math.Round((width * 4) + (timecell * Math.Round(width, 2)), 1) & "%'"
                            End If
                            Dim slno As String = ""
                            ' The block serial number is exposed to the client script as
                            ' data-blkslno.
                            slno = "data-blkslno=" & dtrBlocks("BLK_SLNO").ToString.Trim & ""
                            Appoint.AppendLine("<div class='" & strClass & "' " & strLeft & " " & slno & " >")

                            ''Block Inner code Starts
                            Appoint.AppendLine("<table class='cssInnerData' width='100%' cellpadding='2'>")
                            Appoint.AppendLine("<tr><td rowspan='3' style='width:5%;'><img src='img/blocked.png' alt='blocked image' title='Blocked' /></td></tr>")
                            ' Remarks are HTML-encoded, so stored text cannot inject markup into
                            ' the schedule.
                            Appoint.AppendLine("<tr><td><span class='cssName'>" & HttpUtility.HtmlEncode(dtrBlocks("BLC_BLOCKREMARKS").ToString) & "</span></td></tr>")
                            ' Start and end times are shown as hh:mm tt. They are formatted from
                            ' the row values themselves, not from the clipped display range.
                            Appoint.AppendLine("<tr><td><span class='cssDate'>" & New GenFunction().GetDateString(dtrBlocks("BLK_FROM"), "hh:mm tt") & " - " & New GenFunction().GetDateString(dtrBlocks("BLK_TO"), "hh:mm tt") & "</span></td></tr>")
                            Appoint.AppendLine("</table>")
                            ''Block Inner code Ends

                            Appoint.AppendLine("</div>")
                        Next
                    End If
                    ''End of Block Code START OF APPOINtment CODE
                    ''########### appointment Code
                    ''-2-------------------------Appointment Code------------------------------------
                    Dim dtrAppo As DataRow
                    ' The table's appointments come from the same filter and are drawn after its
                    ' blocks, inside the same table div.
                    Dim drAppo() As DataRow = dtAppo.Select(filteExp)

                    If drAppo.Count() > 0 Then ''has appointment data
                        For Each dtrAppo In drAppo

                            ' The class is reset for each appointment. Past dates beyond the
                            ' back-days limit get NoApp, dates after today get FutureApp, and
                            ' today and editable past days get NewApp alone.
                            If CurDate < Date.Now.Date.AddDays(-AppointmentEditBackDays) Then
                                strClass = "NewApp NoApp"
                            ElseIf CurDate > Date.Now.Date Then
                                strClass = "NewApp FutureApp"
                            Else
                                strClass = "NewApp"
                            End If

                            '--Status Color Code
                            Select Case dtrAppo("TBC_STATUS").ToString.Trim
                                ' Each known status code adds one colour class. An unrecognised
                                ' status adds no colour class.
                                Case "BKD"
                                    strClass = strClass & " cssReserved "
                                Case "ARD"
                                    strClass = strClass & " cssArrived "
                                Case "POR"
                                    strClass = strClass & " cssPreOperative "
                                Case "ANS"
                                    strClass = strClass & " cssAnaesStarted "
                                Case "SRS"
                                    strClass = strClass & " cssSurStarted "
                                Case "SRC"
                                    strClass = strClass & " cssSurCompleted "
                                Case "POE"
                                    strClass = strClass & " cssPostOperative "
                            End Select

                            BlockFrom = CurDate + New TimeSpan(0, 0, 0)
                            ' Appointments are clipped against the same 00:00:00 to 23:59:59
                            ' window, and they use the same width rules as blocks.
                            BlockTo = CurDate + New TimeSpan(23, 59, 59)

                            ExtDiff = DateTime.Compare(dtrAppo("TBD_ENDDATE"), BlockTo)
                            CurDiff = DateTime.Compare(dtrAppo("TBD_DATE"), BlockFrom)

                            '-----current day appointment------
                            If ExtDiff > 0 Then
                                'appointment sart date and end datetime comparision same day only
                                width = DateDiff(DateInterval.Minute, dtrAppo("TBD_DATE"), BlockTo) / 60
                                DurationDay = width / 24
                                If DurationDay > 4.15 Then
                                    width = 24
                                    strClass = strClass & " cssOverflow-left  cssOverflow-right"
                                ElseIf width > 24 Then
                                    width = 24
                                    strClass = strClass & " cssOverflow-left cssOverflow-right"
                                Else
                                    strClass = strClass & " cssOverflow-right"
                                End If
                                ''//////////////////////////////////////end Datediff End Condition Only/////////////////////////////////////
                            ElseIf CurDiff < 0 Then
                                width = Math.Abs(DateDiff(DateInterval.Minute, BlockFrom, dtrAppo("TBD_ENDDATE")) / 60) - 0.1
                                strClass = strClass & " cssOverflow-left"
                            Else
                                ' Inside the day, the width comes from the THN_HOURS column rather
                                ' than from the gap between the start and end dates.
                                width = dtrAppo("THN_HOURS")
                            End If

                            right = timecell * dtrAppo("STHOUR")

                            Dim strLeft As String = ""
                            If CurDiff < 0 Then
                                strLeft = "style='margin-left:0%;width:" & Math.Round((width * 4) + (timecell * Math.Round(width, 2)), 1) & "%'"
                            Else
                                strLeft = "style='margin-left:" & Math.Round((dtrAppo("STHOUR") * 4) + right, 1) & "%;width:" & Math.Round((width * 4) + (timecell * Math.Round(width, 2)), 1) & "%'"
                            End If


                            Dim slno As String = ""
                            slno = "data-tbslno=" & dtrAppo("TB_SLNO").ToString.Trim & ""
                            ' Fields the client needs for follow-up actions are emitted as data
                            ' attributes. A DBNull value becomes the literal text NULL.
                            slno = slno & " data-ptno=" & If(IsDBNull(dtrAppo("PT_NO")) = False, dtrAppo("PT_NO").ToString.Trim, "NULL")
                            If IsDBNull(dtrAppo("PAT_TYPE")) = False Then
                                ' An IP number is emitted only when the patient type is "I". Every
                                ' other type, including a null type, gets data-ipno=NULL.
                                If dtrAppo("PAT_TYPE") = "I" Then
                                    slno = slno & " data-ipno=" & If(IsDBNull(dtrAppo("IP_NO")) = False, dtrAppo("IP_NO").ToString.Trim, "NULL")
                                Else
                                    slno = slno & " data-ipno=NULL"
                                End If
                            Else
                                slno = slno & " data-ipno=NULL"
                            End If

                            slno = slno & " data-visitno=" & If(IsDBNull(dtrAppo("VSC_SLNOUNIQ")) = False, dtrAppo("VSC_SLNOUNIQ").ToString.Trim, "NULL")
                            slno = slno & " data-docode=" & If(IsDBNull(dtrAppo("DO_CODE")) = False, dtrAppo("DO_CODE").ToString.Trim, "NULL")
                            ' The start time is quoted because its dd/MM/yyyy hh:mm:ss tt format
                            ' contains spaces.
                            slno = slno & " data-sTimes='" & New GenFunction().GetDateString(dtrAppo("TBD_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "'"

                            Appoint.AppendLine("<div class='" & strClass & "' " & strLeft & " " & slno & " >")
                            ''#####################
                            Appoint.AppendLine("<div style='width:100%;' class='cssInnerData' >")
                            Appoint.AppendLine("<div style='width:15%;position:relative;float:left;'>")
                            ''#### 1
                            Select Case dtrAppo("TBC_STATUS").ToString.Trim
                                ' This column shows the status icon, then the emergency icon, then
                                ' the approval icon, for whichever of them apply.
                                Case "BKD"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/booked.png' alt='booked image' title='Booked'  /></div>")
                                Case "ARD"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/Arrived.png' alt='arrived image' title='Arrived'  /></div>")
                                Case "POR"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/preoperative.png' alt='preoperative image' title='Pre Operative'  /></div>")
                                Case "ANS"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/Anesthesia.png' alt='anaesthesia image' title='Anaesthesia'  /></div>")
                                Case "SRS"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/Surgery.png' alt='surgery started image' title='Surgery Started'  /></div>")
                                Case "SRC"
                                    Appoint.AppendLine("<div class='ImageClass'><td rowspan='5' style='width:5%;' ><img src='img/SurgeryCompleted.png' alt='surgery completed image' title='Surgery Completed'  /></div>")
                                Case "POE"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/Postoperative.png' alt='postoperative image' title='Post Operative'  /></div>")
                            End Select

                            ''#### 2
                            If dtrAppo("TBC_EMERGENCY").ToString.Trim = "Y" Then
                                Appoint.AppendLine("<div class='ImageClass'><img src='../img/Emergency.png' alt='Emergency image' title='Emergency Booking '  /></div>")
                            End If

                            ''#### 3
                            Select Case dtrAppo("TBC_RESAPPROVSTATUS").ToString.Trim
                                ' Approval values N, P and F each get an icon. Any other value
                                ' shows none.
                                Case "N"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/NotApproved.png' alt='NotApproved image' title='NotApproved'  /></div>")
                                Case "P"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/PartialyApproved.png' alt='PartialyApproved image' title='PartialyApproved'  /></div>")
                                Case "F"
                                    Appoint.AppendLine("<div class='ImageClass'><img src='img/FullyApproved.png' alt='FullyApproved image' title='FullyApproved'  /></div>")
                            End Select
                            Appoint.AppendLine("</div>")
                            Appoint.AppendLine("<div style='width:55%;position:relative;float:left;margin-left:20%;'>")
                            ' The patient name is HTML-encoded both in the title and in the
                            ' visible text. Gender and age are appended as "gender,ageY".
                            Appoint.AppendLine("<div class='cssName' style='white-space:nowrap;' title='" & HttpUtility.HtmlEncode(dtrAppo("PTC_PTFULLNAME").ToString) & "'>" & HttpUtility.HtmlEncode(dtrAppo("PTC_PTFULLNAME").ToString) & "</span>/<span class='cssGender'>" & dtrAppo("GenderDesc") & "," & dtrAppo("PTN_YEARAGE") & "Y</div>")
                            'Display M if having more than one surgery

                            If Val(dtrAppo("surgerycnt").ToString) > 1 Then
                                ' Val gives 0 for non-numeric text, so only a count above 1
                                ' triggers the extra lookup of all surgery names and the red M
                                ' marker. That lookup is one additional call per such appointment.
                                Dim surgDtls As String = ""
                                surgDtls = objappo.GetMultipleSurName(dtrAppo("tb_slno"))
                                Appoint.AppendLine("<span style='display:inline-block; color:red; margin-top: -2px;padding:2px;'><b>M</b></span>")
                                Appoint.AppendLine("<div class='cssSurgeryName' style='white-space:nowrap;width:auto;overflow:hidden;' title='" & HttpUtility.HtmlEncode(surgDtls) & "'>" & HttpUtility.HtmlEncode(surgDtls) & "</div>")
                            Else
                                Appoint.AppendLine("<div class='cssSurgeryName' style='white-space:nowrap;width:auto;overflow:hidden;' title='" & HttpUtility.HtmlEncode(dtrAppo("SRC_DESC").ToString) & "'>" & HttpUtility.HtmlEncode(dtrAppo("SRC_DESC").ToString) & "</div>")
                            End If

                            ' The same time range is used as the tooltip and as the visible text.
                            Appoint.AppendLine("<div class='cssDate' style='white-space:nowrap;' title='" & New GenFunction().GetDateString(dtrAppo("TBD_DATE"), "hh:mm tt") & " - " & New GenFunction().GetDateString(dtrAppo("TBD_ENDDATE"), "hh:mm tt") & "'>" & New GenFunction().GetDateString(dtrAppo("TBD_DATE"), "hh:mm tt") & " - " & New GenFunction().GetDateString(dtrAppo("TBD_ENDDATE"), "hh:mm tt") & "</div>")
                            Appoint.AppendLine("<div class='cssDate' style='white-space:nowrap;' title='" & HttpUtility.HtmlEncode(dtrAppo("TH_REMARK").ToString) & "'>" & HttpUtility.HtmlEncode(dtrAppo("TH_REMARK").ToString) & "</div>")
                            Appoint.AppendLine("</div>")
                            Appoint.AppendLine("</div>")
                            ''#####################
                            Appoint.AppendLine("</div>")
                        Next
                    End If ''//has appointment
                    ' Closes the current table row. The two closes after the loop end the tables
                    ' holder and then the theatre div.
                    Appoint.AppendLine("</div>")

                Next
                Appoint.AppendLine("</div>")
                Appoint.AppendLine("</div>") ''' end theatre
            Next

            ' Hidden state flag for the client, emitted once per response inside the outer
            ' wrapper.
            Appoint.AppendLine("<input type='hidden' id='hidOpenval' value='0' />")
            Appoint.AppendLine("</div>")

            Dim strApp As String = Appoint.ToString()
            Return strApp
        Catch ex As Exception
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' "ERROR" is a sentinel string the calling script has to test for instead of HTML.
            Return "ERROR"

        End Try

    End Function
    ''' <summary>
    ''' Cancels a booking by its serial number. The user passed in the User parameter is replaced
    ''' with the session UserCode, so the client's value is never used. The method returns "Session
    ''' Expired.", "Success", "Failure", or "Error" when an exception occurs. A non-Boolean result
    ''' from the business layer yields an empty string.
    ''' </summary>
    <WebMethod()>
    Public Shared Function CancelBooking(BookSlno As String, Remark As String, User As String) As String
        Dim Result = ""
        Try
            User = HttpContext.Current.Session("UserCode")
            If Len(User) <= 0 Then Return "Session Expired."
            Dim objblkBLL As New TheaterBLL
            Dim obj As Object = objblkBLL.CancelBooking(BookSlno, Remark, User)
            ' Only a Boolean result is interpreted. Any other return type leaves Result as "".
            If TypeOf obj Is Boolean Then
                If CBool(obj) = True Then
                    Result = "Success"
                Else
                    Result = "Failure"
                End If
            End If
            Return Result
        Catch ex As Exception
            Return "Error"

        End Try
    End Function
    ''' <summary>
    ''' Moves an existing booking (Oldslno) to a new start time, table and theatre while keeping its
    ''' duration. The new start is parsed, the old booking's duration is looked up, the end time is
    ''' derived, and vacancy is checked before anything is rescheduled.
    ''' </summary>
    <WebMethod()>
    Public Shared Function PasteBooking(SchDate As String, tableid As String, Theatre As String, Oldslno As String, PatientNo As String, Remark As String, Users As String) As String
        ' If no rescheduling happens, obj stays this plain Object and falls through to the Else
        ' branch when the result is built.
        Dim obj As New Object
        Dim Result = ""
        Dim BlockFrom As Date
        Dim BlockTo As Date
        Dim GenFunction As New GenFunction
        Dim Duration As Double = 0
        Dim dt As DataTable
        Dim Values As String = ""

        Try
            Dim objdto As New TheatreBlockDTO

            ' The parse result is not checked, so BlockFrom holds whatever ConvertToDate leaves in
            ' it when SchDate does not match dd/MM/yyyy hh:mm tt.
            GenFunction.ConvertToDate(SchDate, BlockFrom, "dd/MM/yyyy hh:mm tt")
            ' The old serial number is wrapped in quotes with embedded single quotes doubled, and
            ' a Nothing value becomes ''.
            Values = "'" & If(Oldslno, "").Replace("'", "''") & "'"
            dt = New TheaterBLL().GetBookingDetailsWithTbslno(Values, System.Web.HttpContext.Current.Session("HoCode").ToString, "", "", "")
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                ' Duration is in hours, because it is passed to AddHours. A start of 09:00 with a
                ' Duration of 1.5 ends at 10:30. With no matching row or non-numeric text the
                ' duration is 0 and the end equals the start.
                Duration = Val(dt.Rows(0).Item("Duration"))
            End If

            BlockTo = BlockFrom.AddHours(Duration)

            objdto.TabCode = tableid
            objdto.ThCode = Theatre
            objdto.BkFrom = BlockFrom
            objdto.BkTo = BlockTo
            objdto.Remark = Remark.Trim
            objdto.UserCode = System.Web.HttpContext.Current.Session("UserCode").ToString.Trim

            ' A String result is a message and goes back to the client unchanged. An Integer 0
            ' means the slot is free and triggers the reschedule. Any other Integer skips it.
            Dim objVacant As Object = New TheaterBLL().GetTheaterVecantDetails(tableid, BlockFrom, BlockTo, Oldslno, PatientNo)
            If TypeOf objVacant Is String Then
                Return objVacant
            End If

            If TypeOf objVacant Is Integer Then
                If objVacant = 0 Then

                    ' The DTO carries the new table, theatre, times, remark and user. The start
                    ' time and old serial number are passed alongside it.
                    obj = New TheaterBLL().RescheduleAppointment(objdto, BlockFrom, Oldslno)
                End If

            End If

            ' A Boolean maps to "Success" or "Failure". Any other object is returned as the result
            ' directly.
            If TypeOf obj Is Boolean Then
                If CBool(obj) = True Then
                    Result = "Success"
                Else
                    Result = "Failure"
                End If
            Else
                Result = obj
            End If
            Return Result
        Catch ex As Exception
            Return "Error"

        End Try
    End Function

    ''' <summary>
    ''' Checks resources for the existing booking OldTbslno at the parsed start time within the
    ''' session HO. A Boolean result maps to "Success" or "Failure", and anything else is returned
    ''' as given. There is no Try here, so exceptions are left to the web method infrastructure.
    ''' </summary>
    <WebMethod()>
    Public Shared Function CheckResourcesAvailability(OldTbslno As String, SchDate As String) As String
        Dim GenFunction As New GenFunction
        Dim CurDate As Date
        ' As in PasteBooking, the parse result is ignored and CurDate keeps whatever ConvertToDate
        ' leaves in it.
        GenFunction.ConvertToDate(SchDate, CurDate, "dd/MM/yyyy hh:mm tt")
        Dim obj As Object = New TheaterBLL().CheckDuplicateResourcesAvailability(CurDate, OldTbslno, System.Web.HttpContext.Current.Session("HoCode"))
        If TypeOf obj Is Boolean Then
            If CBool(obj) = True Then
                Return "Success"
            Else
                Return "Failure"
            End If
        Else
            Return obj
        End If
    End Function


End Class
