Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO.File
Imports System.Text.Encoding
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.UI

Partial Public Class CRM_CRMPrint
    Inherits System.Web.UI.Page

    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DivRightCloseButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DivTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgbtnclose As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' One helper instance serves the whole request: the session check, date formatting, script
    ''' registration and the error log all go through it.
    ''' </summary>
    Private _genfun As New GenFunction
    Private fdate, todate As String

    ''' <summary>
    ''' Chooses one report by the "Page" request value and renders it into PrintAreaDiv. A value
    ''' that matches no branch renders nothing and leaves the close image as the markup sets it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Must run first: without a signed-in UserName in the session, the helper redirects to the
        ' site root and ends the response, so no branch below runs.
        _genfun.CheckCRMSession()
        ' The Request indexer looks in the query string, then form fields, cookies and server
        ' variables, so a form field or cookie named Page can also select the report.
        Dim strPage As String = Request("Page")
        If strPage = "PatientVisit" Then
            PatientVisitPrint()
            imgbtnclose.Visible = True


        ElseIf strPage = "LabortoryTATReport" Then
            ' The table rows come from the PT_NO request value, but the patient header inside the
            ' method is filled from Session("CRMPtno"), so the two can differ.
            LaboratoryTurnAroundTimeReport(Request("PT_NO"))
            imgbtnclose.Visible = False

        ElseIf strPage = "PendingBillsAlert" Then
            GetPendingBill()
            imgbtnclose.Visible = False
        ElseIf strPage = "Insuranceapprovaldetails" Then
            GetInsuranceApproval()
            imgbtnclose.Visible = False
        ElseIf strPage = "PatientInformation" Then
            PatientInsuranceInfo(Request("PT_NO"))
            imgbtnclose.Visible = False
        ElseIf strPage = "InsuranceapprovalHistory" Then
            InsuranceApprovalHistory()
            imgbtnclose.Visible = False
        ElseIf strPage = "AllDoctorsordering" Then
            ' Several branches, from this one to the end of the chain, never set imgbtnclose, so
            ' it keeps its markup visibility for them.
            AllDoctorsordering()
        ElseIf strPage = "PatientWaitingTimeAnalysis" Then
            PatientWiseTimeAnalysisReport()
            imgbtnclose.Visible = True

        ElseIf strPage = "VisitwisebillingOutstanding" Then
            VisitWiseBillingReport()
        ElseIf strPage = "Task" Then
            CRMTaskSummary()
        ElseIf strPage = "Daily" Then
            CRMDailyTickets()
        ElseIf strPage = "Status" Then
            StatusWiseTickets()
        ElseIf strPage = "Group" Then
            GroupwiseTickets()
        ElseIf strPage = "Dept" Then
            DepartmentwiseTickets()
        ElseIf strPage = "Agent" Then
            AgentwiseTicket()
        ElseIf strPage = "Type" Then
            TypeofIssueTicket()
        ElseIf strPage = "Request" Then
            RequestwiseTickets()
        ElseIf strPage = "Priority" Then
            PrioritywiseTickets()
        End If

    End Sub


    ''' <summary>
    ''' Builds the laboratory turnaround report. It fills a patient header from the session, loads
    ''' the shared HTML template, builds a table of bill and test dates for ptno, then swaps the
    ''' template's placeholders for those values. Any exception is logged and the user sees the
    ''' Print Failed message.
    ''' </summary>
    Public Sub LaboratoryTurnAroundTimeReport(ByVal ptno As String)
        Try
            Dim dtReport As New DataTable
            Dim strHTML As String = ""
            Dim objcrm As New CrmBLL
            Dim tabledata As New StringBuilder
            Dim dtpatient As New DataTable
            Dim crmpatientinfo As New CrmPatientInfo
            ' When the session holds no patient number, CType yields Nothing and the Trim below
            ' throws, so the catch block logs the error and shows Print Failed.
            Dim strpatino As String = CType(Session("CRMPtno"), String)
            If strpatino.Trim.Length > 0 Then
                dtpatient = objcrm.GetPatientDetails(strpatino)
                ' Each row overwrites the same object, so if the lookup returns several rows, the
                ' header shows the last one. With no rows, every property stays Nothing.
                For Each dr As DataRow In dtpatient.Rows
                    crmpatientinfo.PtId = CType(dr("PtNo"), String)
                    crmpatientinfo.PtName = dr("Salutation") & " " & dr("PtFullName")
                    ' Only the exact value "M" prints Male; every other value, blank included,
                    ' prints Female.
                    crmpatientinfo.PtGender = If(dr("PtGender") = "M", "Male", "Female")
                    crmpatientinfo.PtDob = If(IsDBNull(dr("PtDOB")) = False, New GenFunction().GetDateString(dr("PtDOB"), "dd/MM/yyyy"), "")
                    crmpatientinfo.PtAge = If(IsDBNull(dr("PtAge")) = False, dr("PtAge"), "")
                    crmpatientinfo.PtAddress = CType(dr("AddressAll"), String)
                    Dim mobile As String
                    ' DBNull.ToString gives "", so a null counts as blank here. Phone "2345" with
                    ' mobile "98" gives "2345 Mob:98". Mobile alone gives "98", phone alone gives
                    ' "2345", and both blank give "".
                    If dr("PtPhone").ToString.Trim.Length > 0 And dr("PtMobile").ToString.Trim.Length > 0 Then
                        mobile = dr("PtPhone") & " Mob:" & dr("PtMobile")
                    ElseIf dr("PtPhone").ToString.Trim.Length <= 0 And dr("PtMobile").ToString.Trim.Length > 0 Then
                        mobile = dr("PtMobile")
                    ElseIf dr("PtPhone").ToString.Trim.Length > 0 And dr("PtMobile").ToString.Trim.Length <= 0 Then
                        mobile = dr("PtPhone")
                    Else
                        mobile = If(IsDBNull(dr("PtMobile")), "", dr("PtMobile"))
                    End If
                    crmpatientinfo.PtMobile = mobile
                Next
            End If
            ' The template is read from disk on every request, relative to the application root,
            ' so the CRM/html folder must be deployed with the site.
            Dim strTemplateLoc As String = Server.MapPath("~") & "/CRM/html/"
            Dim finfo_Temp As New FileInfo(strTemplateLoc & "PrintReportLayout.html")
            Dim str2 As StreamReader = finfo_Temp.OpenText
            ' Decoding turns HTML entities stored in the template file into literal characters
            ' before the placeholders are replaced.
            strHTML = Server.HtmlDecode(str2.ReadToEnd())
            str2.Close()
            ' Called after the template is read and before any placeholder below is replaced.
            HospitalInformationIncReport(strHTML, "P")
            dtReport = objcrm.LaboratoryTatReportData(ptno, "")


            ' With no rows, tabledata stays empty, so [Details] becomes "" and the page prints the
            ' header without a table.
            If dtReport.Rows.Count > 0 Then
                tabledata.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                tabledata.AppendLine("<thead><th style='text-align:rignt;'>Bill No.</th>")
                tabledata.AppendLine("<th style='text-align:Left;'>Bill Date.</th>")
                tabledata.AppendLine("<th style='text-align:Left;'>Sample Accepted Date.</th>")
                tabledata.AppendLine("<th style='text-align:Left;'>Result Entry Date</th>")
                tabledata.AppendLine("<th style='text-align:Left;'>Result Verification Date</th>")
                tabledata.AppendLine("<th style='text-align:Left;'>Result Delivery Date</th>")
                tabledata.AppendLine("<th style='text-align:right; padding-right:20px;'>Turn Around Time(Days)</th></thead>")
                tabledata.AppendLine("<tbody>")

                For Each dr As DataRow In dtReport.Rows

                    tabledata.AppendLine("<tr>")
                    tabledata.AppendLine("<td style='text-align:rignt;'>" & dr("BM_NO") & "</td>")

                    tabledata.AppendLine("<td style='text-align:Left;'>" & If(IsDBNull(dr("BMD_DATE")) = False, _genfun.GetDateString(dr("BMD_DATE"), "dd/MM/yyyy"), "") & "</td>")
                    tabledata.AppendLine("<td style='text-align:Left;'>" & If(IsDBNull(dr("TSD_SMPACCEPTEDDT")) = False, _genfun.GetDateString(dr("TSD_SMPACCEPTEDDT"), "dd/MM/yyyy"), "") & "</td>")

                    tabledata.AppendLine("<td style='text-align:Left;'>" & If(IsDBNull(dr("TSD_ENTDATE")) = False, _genfun.GetDateString(dr("TSD_ENTDATE"), "dd/MM/yyyy"), "") & "</td>")
                    tabledata.AppendLine("<td style='text-align:Left;'>" & If(IsDBNull(dr("TSD_CHECKDATE")) = False, _genfun.GetDateString(dr("TSD_CHECKDATE"), "dd/MM/yyyy"), "") & "</td>")
                    tabledata.AppendLine("<td style='text-align:Left;'>" & If(IsDBNull(dr("DELIVERYDate")) = False, _genfun.GetDateString(dr("DELIVERYDate"), "dd/MM/yyyy"), "") & "</td>")
                    ' Days run from the bill date to the delivery date, or to the verification
                    ' date when there is no delivery yet. A bill on the 1st delivered on the 4th
                    ' at the same time of day gives 3. A null bill date with either later date
                    ' present makes CType throw, and the catch reports the failure.
                    If IsDBNull(dr("DELIVERYDate")) = False Then
                        tabledata.AppendLine("<td style='text-align:Right;  padding-right:20px;'>" & DateDiff(DateInterval.Day, CType(dr("BMD_DATE"), Date), CType(dr("DELIVERYDate"), Date)).ToString & "</td>")
                    ElseIf IsDBNull(dr("DELIVERYDate")) = True And IsDBNull(dr("TSD_CHECKDATE")) = False Then
                        tabledata.AppendLine("<td style='text-align:Right;  padding-right:20px;'>" & DateDiff(DateInterval.Day, CType(dr("BMD_DATE"), Date), CType(dr("TSD_CHECKDATE"), Date)).ToString & "</td>")
                    Else
                        ' A row with neither delivery nor verification date shows 0 days, not a
                        ' blank cell.
                        tabledata.AppendLine("<td style='text-align:Right;  padding-right:20px;'>0</td>")
                    End If
                    tabledata.AppendLine("</tr>")
                Next
                tabledata.AppendLine("</tbody>")
                tabledata.AppendLine("</table>")

            End If
            ' String.Replace removes the placeholder when the new value is Nothing, so a header
            ' with no patient row prints these fields empty.
            strHTML = strHTML.Replace("[PatientID]", crmpatientinfo.PtId)
            strHTML = strHTML.Replace("[PatientName]", crmpatientinfo.PtName)
            strHTML = strHTML.Replace("[Gender]", crmpatientinfo.PtGender)
            strHTML = strHTML.Replace("[DOB]", crmpatientinfo.PtDob)
            strHTML = strHTML.Replace("[Address]", crmpatientinfo.PtAddress)
            strHTML = strHTML.Replace("[Mobile]", crmpatientinfo.PtMobile)
            strHTML = strHTML.Replace("[AGE]", crmpatientinfo.PtAge)
            ' The search text includes two leading spaces, so it matches only where the template
            ' has exactly those spaces before the title placeholder; both spaces are replaced too.
            strHTML = strHTML.Replace("  [REPOTITLE]", "Labortory TAT(Turn Around Time)")
            strHTML = strHTML.Replace("[Details]", tabledata.ToString)
            ' Proper case turns "ADMIN USER" into "Admin User".
            strHTML = strHTML.Replace("[UserName]", StrConv(CType(Session("UserName"), String), VbStrConv.ProperCase))
            ' This report prints the time with the date, and upper-casing turns the month
            ' abbreviation and AM/PM marker into capitals.
            strHTML = strHTML.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' The whole filled template, not only the table, becomes the inner HTML of the print
            ' area.
            PrintAreaDiv.InnerHtml = strHTML


        Catch ex As Exception
            ' The log line holds the method name from reflection and the raw URL, so the failing
            ' report and its query string can be found in App_Data/ErrorLog.txt.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the visit history report with the same header and template steps as the laboratory
    ''' report, then a numbered table of visits. On success it also tells the parent window to show
    ''' its main page and hide its loading panel.
    ''' </summary>
    Public Sub PatientVisitPrint()

        Try
            Dim dtReport As New DataTable
            Dim strHTML As String = ""
            Dim objcrm As New CrmBLL
            Dim tabledata As New StringBuilder
            Dim i As Integer = 0
            Dim dtpatient As New DataTable
            Dim crmpatientinfo As New CrmPatientInfo
            Dim strpatino As String = CType(Session("CRMPtno"), String)
            If strpatino.Trim.Length > 0 Then
                dtpatient = objcrm.GetPatientDetails(strpatino)
                For Each dr As DataRow In dtpatient.Rows
                    crmpatientinfo.PtId = CType(dr("PtNo"), String)
                    crmpatientinfo.PtName = dr("Salutation") & " " & dr("PtFullName")
                    crmpatientinfo.PtGender = If(dr("PtGender") = "M", "Male", "Female")
                    crmpatientinfo.PtDob = If(IsDBNull(dr("PtDOB")) = False, New GenFunction().GetDateString(dr("PtDOB"), "dd/MM/yyyy"), "")
                    crmpatientinfo.PtAge = If(IsDBNull(dr("PtAge")) = False, dr("PtAge"), "")
                    crmpatientinfo.PtAddress = CType(dr("AddressAll"), String)
                    Dim mobile As String
                    If dr("PtPhone").ToString.Trim.Length > 0 And dr("PtMobile").ToString.Trim.Length > 0 Then
                        mobile = dr("PtPhone") & " Mob:" & dr("PtMobile")
                    ElseIf dr("PtPhone").ToString.Trim.Length <= 0 And dr("PtMobile").ToString.Trim.Length > 0 Then
                        mobile = dr("PtMobile")
                    ElseIf dr("PtPhone").ToString.Trim.Length > 0 And dr("PtMobile").ToString.Trim.Length <= 0 Then
                        mobile = dr("PtPhone")
                    Else
                        mobile = If(IsDBNull(dr("PtMobile")), "", dr("PtMobile"))
                    End If
                    crmpatientinfo.PtMobile = mobile
                Next
            End If
            Dim strTemplateLoc As String = Server.MapPath("~") & "/CRM/html/"
            Dim finfo_Temp As New FileInfo(strTemplateLoc & "PrintReportLayout.html")
            Dim str2 As StreamReader = finfo_Temp.OpenText
            strHTML = Server.HtmlDecode(str2.ReadToEnd())
            str2.Close()
            HospitalInformationIncReport(strHTML, "P")
            ' Both the patient and the HoCode value come from the session, not from the request,
            ' so this report always follows the session patient.
            dtReport = objcrm.LoadPatientVisitDetails(Session("CRMPtno"), Session("HoCode"))


            If dtReport.Rows.Count > 0 Then
                tabledata.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                tabledata.AppendLine("<thead>")
                tabledata.AppendLine("<tr style='height: 32px;'>")
                tabledata.AppendLine("<th>")
                tabledata.AppendLine("Sl #")
                tabledata.AppendLine("</th>")
                tabledata.AppendLine("<th style='text-align: left;'>")
                tabledata.AppendLine("Visit Date")
                tabledata.AppendLine("</th>")

                tabledata.AppendLine("<th style='text-align: left;'>")
                tabledata.AppendLine("Doctor Name")
                tabledata.AppendLine("</th>")
                tabledata.AppendLine("<th style='text-align: left;'>")
                tabledata.AppendLine("Department")
                tabledata.AppendLine("</th>")
                tabledata.AppendLine("<th style='text-align: left;'>")
                tabledata.AppendLine("Visit Type")
                tabledata.AppendLine("</th>")
                tabledata.AppendLine("</tr>")
                tabledata.AppendLine("</thead>")



                ' i numbers the printed rows from 1, so the first visit shows serial 1 whatever
                ' order the rows arrive in.
                For idx As Integer = 0 To dtReport.Rows.Count - 1
                    i = i + 1
                    tabledata.AppendLine("<tr>")

                    tabledata.AppendLine("<td style='font-size:13px;'>")
                    tabledata.AppendLine(i.ToString)
                    tabledata.AppendLine("</td>")

                    tabledata.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If IsDBNull(dtReport.Rows(idx)("VisitDate")) = False Then
                        tabledata.AppendLine(_genfun.GetDateString(dtReport.Rows(idx)("VisitDate"), "dd/MM/yyyy"))
                    End If
                    tabledata.AppendLine("</td>")
                    tabledata.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If IsDBNull(dtReport.Rows(idx)("DOCTOR")) = False Then
                        ' A null salutation alias becomes "", which leaves a leading space before
                        ' the name. Both parts are proper-cased, so "DR" and "JOHN DOE" print as
                        ' "Dr John Doe".
                        tabledata.AppendLine(StrConv(CType(IIf(IsDBNull(dtReport.Rows(idx)("SalutAlieas")) = True, "", dtReport.Rows(idx)("SalutAlieas")), String), VbStrConv.ProperCase) & " " & StrConv(CType(dtReport.Rows(idx)("DOCTOR"), String), VbStrConv.ProperCase))
                    End If
                    tabledata.AppendLine("</td>")
                    tabledata.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If IsDBNull(dtReport.Rows(idx)("Speciality")) = False Then
                        tabledata.AppendLine(StrConv(CType(dtReport.Rows(idx)("Speciality"), String), VbStrConv.ProperCase))
                    End If
                    tabledata.AppendLine("</td>")
                    tabledata.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If IsDBNull(dtReport.Rows(idx)("VisitType")) = False Then
                        tabledata.AppendLine(StrConv(CType(dtReport.Rows(idx)("VisitType"), String), VbStrConv.ProperCase))
                    End If
                    tabledata.AppendLine("</td>")

                    tabledata.AppendLine("</tr>")

                Next
                tabledata.AppendLine("</table>")

            End If
            strHTML = strHTML.Replace("[PatientID]", crmpatientinfo.PtId)
            strHTML = strHTML.Replace("[PatientName]", crmpatientinfo.PtName)
            strHTML = strHTML.Replace("[Gender]", crmpatientinfo.PtGender)
            strHTML = strHTML.Replace("[DOB]", crmpatientinfo.PtDob)
            strHTML = strHTML.Replace("[Address]", crmpatientinfo.PtAddress)
            strHTML = strHTML.Replace("[Mobile]", crmpatientinfo.PtMobile)
            strHTML = strHTML.Replace("[AGE]", crmpatientinfo.PtAge)
            strHTML = strHTML.Replace("  [REPOTITLE]", "Patient Visit Details")
            strHTML = strHTML.Replace("[Details]", tabledata.ToString)
            strHTML = strHTML.Replace("[UserName]", StrConv(CType(Session("UserName"), String), VbStrConv.ProperCase))
            ' Unlike the laboratory report, the printed stamp here carries the date only, without
            ' the time.
            strHTML = strHTML.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(DateTime.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            PrintAreaDiv.InnerHtml = strHTML

            ' These scripts reach into window.parent, so they expect the page to be hosted in a
            ' frame of a page that has these elements. They are registered only on success; a
            ' failure registers just the error call.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

        Catch ex As Exception
            ' Same logging as the laboratory report. The parent's loading panel is not hidden on
            ' this path.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


End Class
