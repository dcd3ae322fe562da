' Builds a printable waiting-time report for the patient held in session. It loads that patient's
' details, reads an HTML layout file, fetches visit rows for the requested date range, and renders
' them as an HTML table grouped by visit day, with an average row closing each day. Each printed
' row times one visit: every timestamp is rounded to the nearest minute, then E (visit to
' consultation), F (consultation to outcome) and G (their combination) are derived. Day totals
' build up across rows and are flushed whenever the visit date changes, and once more after the
' loop. Placeholders in the layout are then replaced, and the result goes into PrintAreaDiv while
' parent-page scripts swap the loading display.
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Imports System
Imports System.DateTime
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Everything runs inside one Try block. On any exception the partly built report is discarded,
    ''' the error is logged with the method name and request URL, and a client-side error message is
    ''' shown instead.
    ''' </summary>
    Public Sub PatientWiseTimeAnalysisReport()
        Try
            Dim dtReport As New DataTable
            Dim strHTML As String = ""
            Dim cr As New CrmBLL
            Dim ssb As New System.Text.StringBuilder
            ' This flag is never reassigned, so every ComputeTime call below receives False as its
            ' second argument.
            Dim IsDateDiff As Boolean = False
            Dim dtPatientDetail As New DataTable
            Dim patientInfo As New CrmPatientInfo

            ' The same session key is read again for the report query, so the header details and
            ' the table rows follow the same patient. Details are looked up only when the trimmed
            ' id is non-empty; otherwise patientInfo keeps its defaults, and those defaults fill
            ' the placeholders.
            Dim strPatient As String = CStr(Session("CRMPtno"))
            If strPatient.Trim.Length > 0 Then
                dtPatientDetail = cr.GetPatientDetails(strPatient)
                ' Each returned row overwrites the same patientInfo fields, so when there are
                ' several rows the last one is what prints.
                For Each drDet As DataRow In dtPatientDetail.Rows
                    patientInfo.PtId = CStr(drDet("PtNo"))
                    patientInfo.PtName = drDet("Salutation") & " " & drDet("PtFullName")
                    ' Any gender code other than "M" prints as "Female".
                    patientInfo.PtGender = If(drDet("PtGender") = "M", "Male", "Female")
                    patientInfo.PtDob = If(Not IsDBNull(drDet("PtDOB")), New GenFunction().GetDateString(CDate(drDet("PtDOB")), "dd/MM/yyyy"), "")
                    patientInfo.PtAge = If(Not IsDBNull(drDet("PtAge")), drDet("PtAge"), "")
                    patientInfo.PtAddress = drDet("AddressAll")
                    Dim strPhone As String
                    ' Builds the contact text. With both numbers set it prints the phone, then "
                    ' Mob:", then the mobile, so 1234 and 5678 give "1234 Mob:5678". With only one
                    ' set it prints that one. With neither it falls back to the mobile value, or
                    ' to an empty string when that value is DBNull.
                    If drDet("PtPhone").ToString.Trim.Length > 0 And drDet("PtMobile").ToString.Trim.Length > 0 Then strPhone = drDet("PtPhone") & " Mob:" & drDet("PtMobile") Else If drDet("PtPhone").ToString.Trim.Length <= 0 And drDet("PtMobile").ToString.Trim.Length > 0 Then strPhone = drDet("PtMobile") Else If drDet("PtPhone").ToString.Trim.Length > 0 And drDet("PtMobile").ToString.Trim.Length <= 0 Then strPhone = drDet("PtPhone") Else strPhone = If(IsDBNull(drDet("PtMobile")), "", drDet("PtMobile"))
                    patientInfo.PtMobile = strPhone
                Next
            End If
            ' The template is read from CRM/html under the application root. Its bracketed
            ' placeholders are filled at the end of the method.
            Dim filepath As String = Server.MapPath("~") & "/CRM/html/"
            Dim fi As New FileInfo(filepath & "PrintReportLayout.html")
            Dim reader As StreamReader = fi.OpenText()
            ' HtmlDecode is applied to the whole template text before any placeholder is replaced.
            strHTML = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            ' Receives the loaded template before any placeholder substitution, with "P" as the
            ' second argument.
            HospitalInformationIncReport(strHTML, "P")

            Dim strPatientId As String = CStr(Session("CRMPtno"))

            Dim fdate1 As Date
            Dim tdate1 As Date
            ' Both request values are read in dd/MM/yyyy form; they bound the rows fetched next.
            _genfun.ConvertToDate(Request("fdate"), fdate1, "dd/MM/yyyy")
            _genfun.ConvertToDate(Request("tdate"), tdate1, "dd/MM/yyyy")

            ' Rows are processed in the order returned and grouped by VSD_DATE as they come. A day
            ' forms a single group only if its rows arrive next to each other.
            dtReport = cr.GetPatientWiseItemAnalysis(fdate1, tdate1, strPatientId, Session("HoCode"))
            ' These are day-level accumulators. intVisitCount counts the current day's printed
            ' rows, and inttotalVtime, inttotalctime and dblttWaitTime sum their E, F and G hours;
            ' all four are cleared when the day changes. intRCount, the serial number, runs across
            ' the whole report and is never reset.
            Dim intVisitCount As Integer = 0
            Dim intConsultCount As Double = 0
            Dim inttotalVtime As Double = 0
            Dim inttotalctime As Double = 0
            Dim dblttWaitTime As Double
            Dim dblAvgWaitTime As Double = 0
            Dim intV As Double = 0
            Dim IsQueueFirstTime As Boolean = False
            Dim intRCount As Integer = 0
            ' With no rows, ssb stays empty and [Details] is replaced by an empty string.
            If dtReport.Rows.Count > 0 Then
                ' The header fixes eleven columns. Every data row and average row below writes
                ' exactly eleven cells so they line up with it.
                ssb.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                ssb.AppendLine("<thead>")
                ssb.AppendLine("<tr style='height: 32px;'>")
                ssb.AppendLine("<th>")
                ssb.AppendLine("Sl #")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("PatientId#")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Patient Name")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Visit[A]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Vitals")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Conslt.[B]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Pharmacy [C]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left;'>")
                ssb.AppendLine("Lab [D]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left; width: 10%;'>")
                ssb.AppendLine("Time Spent (Bef.Conslt.)[E]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left; width: 10%;'>")
                ssb.AppendLine("Time Spent (Aft.Conslt.)[F]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("<th style='text-align:Left; width: 10%;'>")
                ssb.AppendLine("Waiting Time HH:MM [G]")
                ssb.AppendLine("</th>")
                ssb.AppendLine("</tr>")
                ssb.AppendLine("</thead>")
                Dim strCurrentDate As String
                Dim strPreviousDate As Date
                Dim strCurrentVisitStartDate As String
                Dim strCurrentConsultStartDate As String
                Dim strCurrentBilldate As String
                Dim strBilldate As String
                Dim strpharmaDate As String
                Dim strCurrentLabDate As String
                Dim strOutComeDate As Date
                Dim strOutComeTime As Date
                Dim strVSDDate As Date
                Dim strVSDTime As Date
                Dim strQueueStartDate As Date
                Dim strQueueAuthDate As Date
                Dim datePharmaStart As Date

                Dim strGrpQueueDate As Date

                For i As Integer = 0 To dtReport.Rows.Count - 1
                    ' A DBNull VSD_DATE leaves strVSDDate holding the previous row's date, so that
                    ' row stays in the current day group.
                    If Not IsDBNull(dtReport.Rows(i)("VSD_DATE")) Then strCurrentDate = _genfun.GetDateString(CDate(dtReport.Rows(i)("VSD_DATE")), "dd/MM/yyyy") Else strCurrentDate = ""
                    If strCurrentDate <> "" Then _genfun.ConvertToDate(strCurrentDate, strVSDDate, "dd/MM/yyyy")
                    ' Dates are compared as dd/MM/yyyy strings, so the time of day is ignored.
                    ' strPreviousDate starts at Date's default value, so the first row always
                    ' opens a new group.
                    If _genfun.GetDateString(strVSDDate, "dd/MM/yyyy") <> _genfun.GetDateString(strPreviousDate, "dd/MM/yyyy") Then
                        ' The closing day's average row is written only when the day printed a
                        ' visit. The day counters are cleared inside this same branch.
                        If intVisitCount > 0 Then
                            ssb.AppendLine("<tr style='height:20px;font-weight: bold;'>")
                            ssb.AppendLine("<td style='font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:12px;'>")
                            ssb.AppendLine("Average Time For Day")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                            ssb.AppendLine("</td>")
                            If intVisitCount > 0 Then
                                If inttotalVtime > 0 Then
                                    ' Each average divides a day total by the number of printed
                                    ' rows. For example, E values of 0.5 and 0.25 hours give 0.75
                                    ' / 2 = 0.375 hours passed to ComputeTime. A zero total prints
                                    ' the literal 0.00 instead of calling ComputeTime.
                                    intV = inttotalVtime / intVisitCount
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine(ComputeTime(intV, IsDateDiff))
                                    ssb.AppendLine("</td>")
                                Else
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine("0.00")
                                    ssb.AppendLine("</td>")
                                End If
                                If inttotalctime > 0 Then
                                    intConsultCount = inttotalctime / intVisitCount
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine(ComputeTime(intConsultCount, IsDateDiff))
                                    ssb.AppendLine("</td>")
                                Else
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine("0.00")
                                    ssb.AppendLine("</td>")
                                End If
                                If dblttWaitTime > 0 Then
                                    dblAvgWaitTime = dblttWaitTime / intVisitCount
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine(ComputeTime(dblAvgWaitTime, IsDateDiff))
                                    ssb.AppendLine("</td>")
                                Else
                                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                                    ssb.AppendLine("0.00")
                                    ssb.AppendLine("</td>")
                                End If
                            End If
                            ssb.AppendLine("</tr>")
                            ' The totals are reset only after the averages are written, so each
                            ' set of totals belongs to exactly one day.
                            intVisitCount = 0
                            inttotalVtime = 0
                            inttotalctime = 0
                            dblttWaitTime = 0
                        End If
                        ' The new day's date header is deferred. IsQueueFirstTime makes the day's
                        ' first printed row emit it, so a day whose rows are all skipped shows
                        ' neither a header nor an average.
                        strGrpQueueDate = strVSDDate
                        IsQueueFirstTime = True
                        strPreviousDate = strVSDDate
                    End If
                    ' Formatting to dd/MM/yyyy hh:mm:ss tt and parsing back with the same pattern
                    ' drops any fraction of a second before the rounding below.
                    If Not IsDBNull(dtReport.Rows(i)("CONSULT_START_DATE")) Then strCurrentConsultStartDate = _genfun.GetDateString(CDate(dtReport.Rows(i)("CONSULT_START_DATE")), "dd/MM/yyyy hh:mm:ss tt") Else strCurrentConsultStartDate = ""
                    If strCurrentConsultStartDate <> "" Then
                        _genfun.ConvertToDate(strCurrentConsultStartDate, strQueueStartDate, "dd/MM/yyyy hh:mm:ss tt")
                        ' Rounds to the nearest minute, with exactly 30 seconds going down:
                        ' 10:15:31 becomes 10:16:00, while 10:15:30 becomes 10:15:00. Every
                        ' timestamp below uses the same rule, so all differences come out in whole
                        ' minutes.
                        If strQueueStartDate.Second > 30 Then
                            strQueueStartDate = strQueueStartDate.AddSeconds(60 - CInt(strQueueStartDate.Second))
                        Else
                            strQueueStartDate = strQueueStartDate.AddSeconds(-CInt(strQueueStartDate.Second))
                        End If
                    End If

                    ' When VSD_TIME is DBNull, the visit time is set to a fixed constant and
                    ' strCurrentVisitStartDate stays empty. The empty string is what blanks the
                    ' Visit cell and holds E at 0.00.
                    If Not IsDBNull(dtReport.Rows(i)("VSD_TIME")) Then strCurrentVisitStartDate = _genfun.GetDateString(CDate(dtReport.Rows(i)("VSD_TIME")), "dd/MM/yyyy hh:mm:ss tt") Else strCurrentVisitStartDate = "" : strVSDTime = CDate("#12:00:00 AM#")

                    If strCurrentVisitStartDate <> "" Then
                        _genfun.ConvertToDate(strCurrentVisitStartDate, strVSDTime, "dd/MM/yyyy hh:mm:ss tt")
                        If strVSDTime.Second > 30 Then
                            strVSDTime = strVSDTime.AddSeconds(60 - CInt(strVSDTime.Second))
                        Else
                            strVSDTime = strVSDTime.AddSeconds(-CInt(strVSDTime.Second))
                        End If
                    End If

                    ' Ent_Date is parsed into strQueueAuthDate. It is only displayed, in the
                    ' column headed Vitals, and enters none of E, F or G.
                    If Not IsDBNull(dtReport.Rows(i)("Ent_Date")) Then strCurrentLabDate = _genfun.GetDateString(CDate(dtReport.Rows(i)("Ent_Date")), "dd/MM/yyyy hh:mm:ss tt") Else strCurrentLabDate = "" : strQueueAuthDate = CDate("#12:00:00 AM#")
                    If strCurrentLabDate <> "" Then
                        _genfun.ConvertToDate(strCurrentLabDate, strQueueAuthDate, "dd/MM/yyyy hh:mm:ss tt")
                        If strQueueAuthDate.Second > 30 Then
                            strQueueAuthDate = strQueueAuthDate.AddSeconds(60 - CInt(strQueueAuthDate.Second))
                        Else
                            strQueueAuthDate = strQueueAuthDate.AddSeconds(-CInt(strQueueAuthDate.Second))
                        End If
                    End If
                    ' A row is printed only when it has a consultation start on the same calendar
                    ' day as its visit time. Any other row is skipped entirely: it gets no serial
                    ' number and adds nothing to the day's count or totals.
                    If strCurrentConsultStartDate <> "" And strVSDTime.Date = strQueueStartDate.Date Then
                        ' BMD_DATE becomes strOutComeTime, the outcome time behind F. A DBNull
                        ' value sets the constant and empties strCurrentBilldate, which keeps F at
                        ' 0.00.
                        If Not IsDBNull(dtReport.Rows(i)("BMD_DATE")) Then strCurrentBilldate = _genfun.GetDateString(CDate(dtReport.Rows(i)("BMD_DATE")), "dd/MM/yyyy hh:mm:ss tt") Else strCurrentBilldate = "" : strOutComeTime = CDate("#12:00:00 AM#")
                        If strCurrentBilldate <> "" Then
                            _genfun.ConvertToDate(strCurrentBilldate, strOutComeTime, "dd/MM/yyyy hh:mm:ss tt")
                            If strOutComeTime.Second > 30 Then
                                strOutComeTime = strOutComeTime.AddSeconds(60 - CInt(strOutComeTime.Second))
                            Else
                                strOutComeTime = strOutComeTime.AddSeconds(-CInt(strOutComeTime.Second))
                            End If
                        End If
                        ' billdate is used only for display in the column headed Lab [D]; it takes
                        ' no part in the timing columns.
                        If Not IsDBNull(dtReport.Rows(i)("billdate")) Then strBilldate = _genfun.GetDateString(CDate(dtReport.Rows(i)("billdate")), "dd/MM/yyyy hh:mm:ss tt") Else strBilldate = "" : strOutComeDate = CDate("#12:00:00 AM#")
                        If strBilldate <> "" Then
                            _genfun.ConvertToDate(strBilldate, strOutComeDate, "dd/MM/yyyy hh:mm:ss tt")
                            If strOutComeDate.Second > 30 Then
                                strOutComeDate = strOutComeDate.AddSeconds(60 - CInt(strOutComeDate.Second))
                            Else
                                strOutComeDate = strOutComeDate.AddSeconds(-CInt(strOutComeDate.Second))
                            End If
                        End If

                        ' pharmdate is used only for the Pharmacy column.
                        If Not IsDBNull(dtReport.Rows(i)("pharmdate")) Then strpharmaDate = _genfun.GetDateString(CDate(dtReport.Rows(i)("pharmdate")), "dd/MM/yyyy hh:mm:ss tt") Else strpharmaDate = "" : datePharmaStart = CDate("#12:00:00 AM#")
                        If strpharmaDate <> "" Then
                            _genfun.ConvertToDate(strpharmaDate, datePharmaStart, "dd/MM/yyyy hh:mm:ss tt")
                            If datePharmaStart.Second > 30 Then
                                datePharmaStart = datePharmaStart.AddSeconds(60 - CInt(datePharmaStart.Second))
                            Else
                                datePharmaStart = datePharmaStart.AddSeconds(-CInt(datePharmaStart.Second))
                            End If
                        End If
                        ' The first printed row of a day is preceded by a shaded row showing the
                        ' group date, spanning the ten columns after the serial column.
                        If IsQueueFirstTime Then
                            ssb.AppendLine("<tr style='height:20px;'>")
                            ssb.AppendLine("<td style='font-size:13px;background-color: #F5EEE3;'>")
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("<td style='font-size:13px;background-color: #F5EEE3;text-align: left;' colspan='10'>")
                            ssb.AppendLine(_genfun.GetDateString(strGrpQueueDate, "dd/MM/yyyy"))
                            ssb.AppendLine("</td>")
                            ssb.AppendLine("</tr>")
                            IsQueueFirstTime = False
                        End If
                        ssb.AppendLine("<tr style='height:20px;'>")
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ' The counter is bumped only for printed rows, so skipped rows leave no
                        ' gaps in the numbering.
                        intRCount = intRCount + 1
                        ssb.AppendLine(intRCount)
                        ssb.AppendLine("</td>")
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ' Database text is HTML-encoded here because ssb is inserted into the
                        ' template without further encoding.
                        ssb.AppendLine(Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtReport.Rows(i)("PT_NO")), "", dtReport.Rows(i)("PT_NO")))))
                        ssb.AppendLine("</td>")
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine(Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(dtReport.Rows(i)("PTC_NAME")), "", dtReport.Rows(i)("PTC_NAME")))))
                        ssb.AppendLine("</td>")
                        If strCurrentVisitStartDate = "" Then
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine("")
                            ssb.AppendLine("</td>")
                        Else
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(_genfun.GetDateString(strVSDTime, "hh:mm tt"))
                            ssb.AppendLine("</td>")
                        End If
                        If strCurrentLabDate = "" Then
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine("")
                            ssb.AppendLine("</td>")
                        Else
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(_genfun.GetDateString(strQueueAuthDate, "hh:mm tt"))
                            ssb.AppendLine("</td>")
                        End If
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine(_genfun.GetDateString(strQueueStartDate, "hh:mm tt"))
                        ssb.AppendLine("</td>")
                        If strpharmaDate = "" Then
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine("")
                            ssb.AppendLine("</td>")
                        Else
                            ' A pharmacy time earlier than the consultation or the visit prints as
                            ' a blank cell and clears strpharmaDate. For example, a 10:30
                            ' consultation with a 10:10 pharmacy time gives an empty cell.
                            If (strQueueStartDate > datePharmaStart) Or (strVSDTime > datePharmaStart) Then
                                strpharmaDate = ""
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine("")
                                ssb.AppendLine("</td>")
                            Else
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine(_genfun.GetDateString(datePharmaStart, "hh:mm tt"))
                                ssb.AppendLine("</td>")
                            End If
                        End If
                        If strBilldate = "" Then
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine("")
                            ssb.AppendLine("</td>")
                        Else
                            ' The billdate cell follows the same rule: a time before the
                            ' consultation or the visit prints blank and clears strBilldate.
                            If (strQueueStartDate > strOutComeDate) Or (strVSDTime > strOutComeDate) Then
                                strBilldate = ""
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine("")
                                ssb.AppendLine("</td>")
                            Else
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine(_genfun.GetDateString(strOutComeDate, "hh:mm tt"))
                                ssb.AppendLine("</td>")
                            End If

                        End If
                        Dim ctimeInNumeric As String = ""
                        Dim strQueueWaitTime As String = ""
                        ' E is consultation minus visit in hours; a visit at 10:00 and a
                        ' consultation at 10:45 give 0.75 hours. A consultation before the visit,
                        ' or a missing visit time, prints 0.00.
                        If strQueueStartDate >= strVSDTime And strCurrentVisitStartDate <> "" Then
                            strQueueWaitTime = ComputeTime(strQueueStartDate.Subtract(strVSDTime).TotalHours, IsDateDiff)
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(strQueueWaitTime)
                            ssb.AppendLine("</td>")
                        Else
                            strQueueWaitTime = "0.00"
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(strQueueWaitTime)
                            ssb.AppendLine("</td>")
                        End If
                        ' F is outcome minus consultation. A 10:45 consultation and an 11:15
                        ' outcome give 0.5 hours. F needs BMD_DATE present and not earlier than
                        ' the consultation.
                        If strOutComeTime >= strQueueStartDate And strCurrentBilldate <> "" Then
                            ctimeInNumeric = ComputeTime(strOutComeTime.Subtract(strQueueStartDate).TotalHours, IsDateDiff)
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(ctimeInNumeric)
                            ssb.AppendLine("</td>")
                        Else
                            ctimeInNumeric = "0.00"
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(ctimeInNumeric)
                            ssb.AppendLine("</td>")

                        End If

                        ' If the consultation comes before the visit time, or the outcome comes
                        ' before the consultation, G takes whichever single leg is still valid,
                        ' or 0.00 when neither is.
                        ' That same leg is what gets added to the day totals.
                        If strQueueStartDate < strVSDTime Or strOutComeTime < strQueueStartDate Then
                            ' For example, take a visit at 10:00, a consultation at 09:50 and an
                            ' outcome at 10:20. The consultation precedes the visit but F is
                            ' valid, so G shows F's 30 minutes and 0.5 hours is added to
                            ' dblttWaitTime.
                            If strOutComeTime >= strQueueStartDate And strCurrentBilldate <> "" Then
                                dblttWaitTime = dblttWaitTime + strOutComeTime.Subtract(strQueueStartDate).TotalHours
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine(ctimeInNumeric)
                                ssb.AppendLine("</td>")
                            ElseIf strQueueStartDate >= strVSDTime And strCurrentVisitStartDate <> "" Then
                                dblttWaitTime = dblttWaitTime + strQueueStartDate.Subtract(strVSDTime).TotalHours
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine(strQueueWaitTime)
                                ssb.AppendLine("</td>")
                            Else
                                ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                                ssb.AppendLine("0.00")
                                ssb.AppendLine("</td>")
                            End If
                        Else
                            ' When both legs are in order, G is E + F, which equals outcome minus
                            ' visit. A visit at 10:00, consultation at 10:45 and outcome at 11:15
                            ' give 0.75 + 0.5 = 1.25 hours, shown and added to the day total.
                            ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                            ssb.AppendLine(ComputeTime((strQueueStartDate.Subtract(strVSDTime).TotalHours + strOutComeTime.Subtract(strQueueStartDate).TotalHours), IsDateDiff))
                            ssb.AppendLine("</td>")
                            dblttWaitTime = dblttWaitTime + (strQueueStartDate.Subtract(strVSDTime).TotalHours + strOutComeTime.Subtract(strQueueStartDate).TotalHours)
                        End If

                        ' E and F are added to the day totals under the same conditions that
                        ' printed a non-zero E and F, so the averages agree with the row values.
                        ' intV also accumulates here, but the average overwrites it before it is
                        ' printed.
                        If strQueueStartDate >= strVSDTime And strCurrentVisitStartDate <> "" Then
                            inttotalVtime = inttotalVtime + strQueueStartDate.Subtract(strVSDTime).TotalHours
                            intV = intV + strQueueStartDate.Subtract(strVSDTime).TotalHours
                        End If
                        If strOutComeTime >= strQueueStartDate And strCurrentBilldate <> "" Then
                            inttotalctime = inttotalctime + strOutComeTime.Subtract(strQueueStartDate).TotalHours
                        End If
                        ' intVisitCount divides all three averages and counts every printed row,
                        ' including rows whose E, F or G showed 0.00, so such rows pull the
                        ' averages down.
                        intConsultCount = intConsultCount + 1
                        intVisitCount = intVisitCount + 1
                        ssb.AppendLine("</tr>")
                    End If
                Next
                ' Flushes the last day, which no later date change would close. It writes the same
                ' eleven-cell layout as the in-loop average row.
                If intVisitCount > 0 Then
                    ssb.AppendLine("<tr style='height:20px;font-weight: bold; '>")
                    ssb.AppendLine("<td style='font-size:12px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:12px;'>")
                    ssb.AppendLine("Average Time For Day")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    ssb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    ssb.AppendLine("</td>")
                    If inttotalVtime > 0 Then
                        intV = inttotalVtime / intVisitCount
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine(ComputeTime(intV, IsDateDiff))
                        ssb.AppendLine("</td>")
                    Else
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine("0.00")
                        ssb.AppendLine("</td>")
                    End If
                    If inttotalctime > 0 Then
                        intConsultCount = inttotalctime / intVisitCount
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine(ComputeTime(intConsultCount, IsDateDiff))
                        ssb.AppendLine("</td>")
                    Else
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine("0.00")
                        ssb.AppendLine("</td>")
                    End If
                    If dblttWaitTime > 0 Then
                        dblAvgWaitTime = dblttWaitTime / intVisitCount
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine(ComputeTime(dblAvgWaitTime, IsDateDiff))
                        ssb.AppendLine("</td>")
                    Else
                        ssb.AppendLine("<td style='font-size:13px;text-align: left;'>")
                        ssb.AppendLine("0.00")
                        ssb.AppendLine("</td>")
                    End If
                    ssb.AppendLine("</tr>")
                End If
                ssb.AppendLine("</table>")
            End If
            ' Patient fields are HTML-encoded, while [Details] receives the table markup built
            ' above as is.
            strHTML = strHTML.Replace("[PatientID]", Server.HtmlEncode(patientInfo.PtId))
            strHTML = strHTML.Replace("[PatientName]", Server.HtmlEncode(patientInfo.PtName))
            strHTML = strHTML.Replace("[Gender]", Server.HtmlEncode(patientInfo.PtGender))
            strHTML = strHTML.Replace("[DOB]", Server.HtmlEncode(patientInfo.PtDob))
            strHTML = strHTML.Replace("[Address]", Server.HtmlEncode(patientInfo.PtAddress))
            strHTML = strHTML.Replace("[Mobile]", Server.HtmlEncode(patientInfo.PtMobile))
            strHTML = strHTML.Replace("[AGE]", Server.HtmlEncode(patientInfo.PtAge))
            strHTML = strHTML.Replace("[REPOTITLE]", "Patient Waiting Time Analysis")
            strHTML = strHTML.Replace("[Details]", ssb.ToString)
            ' The session user name is converted to proper case, then encoded.
            strHTML = strHTML.Replace("[UserName]", Server.HtmlEncode(StrConv(CStr(Session("UserName")), VbStrConv.ProperCase)))
            ' The print time uses an abbreviated month, and the whole string is uppercased.
            strHTML = strHTML.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            PrintAreaDiv.InnerHtml = strHTML
            ' These scripts show the parent page's main div and hide its loading div. They run
            ' only on success; the catch path shows an error message instead.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
        Catch ex As Exception

            ' The log entry combines the method name, the exception message and the raw request
            ' URL, and also passes the exception itself.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

End Class
