' Builds two printable patient reports as HTML for the page's PrintAreaDiv: an insurance approval
' history and a list of doctors' orders within a date range. Both methods follow the same path.
' They load the patient named by the CRMPtno session value, read the shared layout file
' PrintReportLayout.html and pass it to HospitalInformationIncReport. They then fetch report rows
' through CrmBLL and replace bracketed placeholders such as [PatientName] and [Details] with
' encoded values. Both rely on the session holding CRMPtno, HoCode and UserName; after the HTML is
' assigned, scripts in the parent window show DivMainPage and hide divPageLoad, and any exception
' is logged and answered with a ShowError script instead.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page

#Region "Reports "

    ''' <summary>
    ''' Renders the insurance history as one table in which consecutive rows sharing policy number,
    ''' company, policy and request date form a group; only a group's first row shows those four
    ''' values and the serial number, while every row shows its own approved date, doctor, procedure
    ''' and type.
    ''' </summary>
    Public Sub InsuranceApprovalHistory()
        Try
            Dim _dt As DataTable = New DataTable()
            Dim Html$ = ""
            Dim _Dal As New CrmBLL()
            Dim sb As New System.Text.StringBuilder()
            Dim slno As Integer = 0
            Dim PTNO$ = ""
            Dim COMPANY$ = "", POLICY$ = "", REQUESTDATE$ = ""
            Dim bool As Boolean = False
            Dim _dt1 As Data.DataTable = New Data.DataTable()
            Dim _patient As CrmPatientInfo = New CrmPatientInfo(), Param As String
            Dim PtMobile As String
            ' The patient block is filled only when CRMPtno is non-blank after trimming; otherwise
            ' the CrmPatientInfo fields stay as constructed when they are encoded into the
            ' template.
            Param = Session("CRMPtno")
            If Param.Trim().Length > 0 Then
                _dt1 = _Dal.GetPatientDetails(Param)
                ' If the lookup returns several rows, each overwrites the fields, so the last
                ' row's values are printed.
                For Each row As Data.DataRow In _dt1.Rows
                    _patient.PtId = row("PtNo")
                    _patient.PtName = row("Salutation") & " " & row("PtFullName")
                    ' Any gender value other than "M" is shown as "Female".
                    _patient.PtGender = If(row("PtGender") = "M", "Male", "Female")
                    _patient.PtDob = If(Not IsDBNull(row("PtDOB")), New GenFunction().GetDateString(CDate(row("PtDOB")), "dd/MM/yyyy"), "")
                    _patient.PtAge = If(Not IsDBNull(row("PtAge")), row("PtAge"), "")
                    _patient.PtAddress = row("AddressAll")
                    ' Combines the contact numbers: phone "0481" with mobile "98" gives "0481
                    ' Mob:98"; when only one is non-blank, that one is used alone.
                    If row("PtPhone").ToString().Trim().Length > 0 And row("PtMobile").ToString().Trim().Length > 0 Then
                        PtMobile = row("PtPhone") & " Mob:" & row("PtMobile")
                    ElseIf row("PtPhone").ToString().Trim().Length <= 0 And row("PtMobile").ToString().Trim().Length > 0 Then
                        PtMobile = row("PtMobile")
                    ElseIf row("PtPhone").ToString().Trim().Length > 0 And row("PtMobile").ToString().Trim().Length <= 0 Then
                        PtMobile = row("PtPhone")
                    Else
                        ' Reached when both trimmed values are empty; a DBNull mobile becomes an
                        ' empty string.
                        PtMobile = If(IsDBNull(row("PtMobile")), "", row("PtMobile"))
                    End If
                    _patient.PtMobile = PtMobile
                Next
            End If

            ' The layout is read whole from the site root's CRM/html folder and HTML-decoded, so
            ' encoded markup in the file becomes real tags before the placeholders are replaced.
            Dim di As String = Server.MapPath("~") + "/CRM/html/"
            Dim fi As New FileInfo(di + "PrintReportLayout.html")
            Dim tr As StreamReader
            tr = fi.OpenText()
            Html = Server.HtmlDecode(tr.ReadToEnd)
            tr.Close()
            ' The layout goes to HospitalInformationIncReport with "P" before any placeholder in
            ' this method is replaced.
            HospitalInformationIncReport(Html, "P")

            ' Rows come back in the order the data layer returns them; the grouping below compares
            ' each row only with the row before it, so it depends on that order.
            _dt = _Dal.GetInsuranceHistory(Session("CRMPtno"), Session("HoCode"))
            If _dt.Rows.Count > 0 Then
                sb.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                sb.AppendLine("<thead>")
                sb.AppendLine("<tr style='height: 32px;'>")
                sb.AppendLine("<th>")
                sb.AppendLine("Sl #")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Policy#")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Company Name")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Policy Name")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Request Date")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Approved Date")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Doctor")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Procedure")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Type")
                sb.AppendLine("</th>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</thead>")
                ' PTNO, COMPANY, POLICY and REQUESTDATE hold the previous row's key values and
                ' start empty, so the first row always opens a new group.
                For i = 0 To _dt.Rows.Count - 1
                    ' A row continues the current group only when all four values match the
                    ' previous row, with the request date compared as its dd/MM/yyyy string, so
                    ' two times on the same day count as equal.
                    If PTNO = _dt.Rows(i)("INS_POLICYNO") AndAlso COMPANY = _dt.Rows(i)("COMPANY").ToString() AndAlso POLICY = _dt.Rows(i)("POLICY").ToString() AndAlso REQUESTDATE = _genfun.GetDateString(CDate(_dt.Rows(i)("REQUESTDATE").ToString()), "dd/MM/yyyy") Then
                        bool = False
                    Else
                        bool = True
                    End If
                    ' A new group adds a horizontal-rule row spanning all nine columns and raises
                    ' the serial number; rows A, A, B give serials 1, blank, 2.
                    If bool = True Then
                        slno = slno + 1
                        sb.AppendLine("<tr style='height:20px;'><td colspan='9'><hr/></td></tr>")
                    End If
                    sb.AppendLine("<tr style='height:20px;'>")
                    sb.AppendLine("<td style='font-size:13px;'>")
                    ' Continuation rows leave the serial, policy number, company, policy and
                    ' request date cells empty, but the cells are still written so the columns
                    ' line up.
                    If bool = True Then sb.AppendLine(slno.ToString)
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align: Right;font-size:13px;'>")
                    If Not IsDBNull(_dt.Rows(i)("INS_POLICYNO")) Then
                        If bool = True Then
                            sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("INS_POLICYNO").ToString()))
                        End If
                        ' The previous policy number is updated only when the column is not
                        ' DBNull; otherwise the earlier value is kept for the next comparison.
                        PTNO = _dt.Rows(i)("INS_POLICYNO")
                    End If

                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align:Left;'>")
                    If bool = True Then sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("COMPANY").ToString()))
                    ' Company, policy and request date are stored for every row, whether or not
                    ' they were printed.
                    COMPANY = _dt.Rows(i)("COMPANY").ToString()

                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    If bool = True Then sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("POLICY").ToString()))
                    POLICY = _dt.Rows(i)("POLICY").ToString()
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align:Left;'>")
                    If bool = True Then sb.AppendLine(_genfun.GetDateString(CDate(_dt.Rows(i)("REQUESTDATE")), "dd/MM/yyyy"))
                    REQUESTDATE = _genfun.GetDateString(CDate(_dt.Rows(i)("REQUESTDATE").ToString()), "dd/MM/yyyy")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align:Left;'>")
                    ' The approved date is printed on every row, including continuation rows,
                    ' because approvals within a group can differ.
                    sb.AppendLine(_genfun.GetDateString(CDate(_dt.Rows(i)("APPROVEDDATE").ToString()), "dd/MM/yyyy"))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("DOCTOR").ToString()))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("PROCEDURE").ToString()))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    sb.AppendLine(Server.HtmlEncode(_dt.Rows(i)("PROCSURG").ToString()))
                    sb.AppendLine("</td>")

                    sb.AppendLine("</tr>")
                Next
                ' A closing rule and a legend for the PROC and SURG codes in the Type column
                ' follow the last row.
                sb.AppendLine("<tr style='height:20px;'><td colspan='9'><hr/></td></tr>")
                sb.AppendLine("<tr><td colspan='9' style='text-align:-webkit-left;'><b style='color:red;'>PROC</b> - <b>Procedure</b>, <b style='color:red;'>SURG</b> - <b>Surgery</b> <td></tr>")
                sb.AppendLine("</table>")

            Else
                ' The no-data message fills [Details] first, so the later [Details] replacement
                ' finds no token and the empty builder adds nothing.
                Html = Html.Replace("[Details]", "<h3 style='text-align:center;'>No Data Found!</h3>")
            End If
            ' Patient values are HTML-encoded before insertion; the report title and the built
            ' table are inserted as markup.
            Html = Html.Replace("[PatientID]", Server.HtmlEncode(_patient.PtId))
            Html = Html.Replace("[PatientName]", Server.HtmlEncode(_patient.PtName))
            Html = Html.Replace("[Gender]", Server.HtmlEncode(_patient.PtGender))
            Html = Html.Replace("[DOB]", Server.HtmlEncode(_patient.PtDob))
            Html = Html.Replace("[Address]", Server.HtmlEncode(_patient.PtAddress))
            Html = Html.Replace("[Mobile]", Server.HtmlEncode(_patient.PtMobile))
            Html = Html.Replace("[AGE]", Server.HtmlEncode(_patient.PtAge))
            Html = Html.Replace("[REPOTITLE]", "Insurance Approval History")
            Html = Html.Replace("[Details]", sb.ToString)
            ' The user name from the session is converted to proper case before encoding.
            Html = Html.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' This report's printed date includes the time in 12-hour form, converted to upper
            ' case.
            Html = Html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            PrintAreaDiv.InnerHtml = Html
            ' The two scripts reveal the main content in the parent window and hide its loading
            ' panel once the print area is filled.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL; the user sees only a generic print failure.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


    ''' <summary>
    ''' Renders one table row per record of doctors' orders for the patient, restricted by the fdate
    ''' and tdate request values, with amounts and quantities printed as the data layer formats
    ''' them.
    ''' </summary>
    Public Sub AllDoctorsordering()
        Try
            Dim _dt As DataTable = New DataTable()
            Dim Html$ = ""
            Dim _Dal As New CrmBLL()
            Dim sb As New System.Text.StringBuilder()
            Dim _dt1 As Data.DataTable = New Data.DataTable()
            Dim _patient As CrmPatientInfo = New CrmPatientInfo(), Param As String
            Dim PtMobile As String
            ' Patient details are loaded and the contact numbers combined exactly as in
            ' InsuranceApprovalHistory.
            Param = Session("CRMPtno")
            If Param.Trim().Length > 0 Then
                _dt1 = _Dal.GetPatientDetails(Param)
                For Each row As Data.DataRow In _dt1.Rows
                    _patient.PtId = row("PtNo")
                    _patient.PtName = row("Salutation") & " " & row("PtFullName")
                    _patient.PtGender = If(row("PtGender") = "M", "Male", "Female")
                    _patient.PtDob = If(Not IsDBNull(row("PtDOB")), New GenFunction().GetDateString(CDate(row("PtDOB")), "dd/MM/yyyy"), "")
                    _patient.PtAge = If(Not IsDBNull(row("PtAge")), row("PtAge"), "")
                    _patient.PtAddress = row("AddressAll")
                    If row("PtPhone").ToString().Trim().Length > 0 And row("PtMobile").ToString().Trim().Length > 0 Then
                        PtMobile = row("PtPhone") & " Mob:" & row("PtMobile")
                    ElseIf row("PtPhone").ToString().Trim().Length <= 0 And row("PtMobile").ToString().Trim().Length > 0 Then
                        PtMobile = row("PtMobile")
                    ElseIf row("PtPhone").ToString().Trim().Length > 0 And row("PtMobile").ToString().Trim().Length <= 0 Then
                        PtMobile = row("PtPhone")
                    Else
                        PtMobile = If(IsDBNull(row("PtMobile")), "", row("PtMobile"))
                    End If
                    _patient.PtMobile = PtMobile
                Next
            End If

            Dim di As String = Server.MapPath("~") + "/CRM/html/"
            Dim fi As New FileInfo(di + "PrintReportLayout.html")
            Dim tr As StreamReader
            tr = fi.OpenText()
            Html = Server.HtmlDecode(tr.ReadToEnd)
            tr.Close()
            Dim fromdate As Date, todate As Date
            ' Both dates are parsed from the query or form values in dd/MM/yyyy form through
            ' ConvertToDate, which writes the results into fromdate and todate.
            _genfun.ConvertToDate(Request("fdate"), fromdate, "dd/MM/yyyy")
            _genfun.ConvertToDate(Request("tdate"), todate, "dd/MM/yyyy")
            HospitalInformationIncReport(Html, "P")
            ' The arguments are passed in the order patient number, todate, fromdate, HoCode.
            _dt = _Dal.GetAllDoctorsOrdering(Session("CRMPtno"), todate, fromdate, Session("HoCode"))


            ' The title is replaced before the data check, so it appears whether or not rows were
            ' found.
            Html = Html.Replace("[REPOTITLE]", "All Doctors Ordering")
            If _dt.Rows.Count > 0 Then
                sb.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                ' The header cells sit directly in thead with no enclosing tr.
                sb.AppendLine("<thead><th style='text-align:right;padding-right:4px;'>Sl No.</th>")
                sb.AppendLine("<th style='text-align:left'>Bill Date </th>")
                sb.AppendLine("<th style='text-align:left'>Doctor</th>")
                sb.AppendLine("<th style='text-align:left'> Procedure</th>")
                sb.AppendLine("<th style='text-align:right'>Gross Amount</th>")
                sb.AppendLine("<th style='text-align:right'>Discount</th>")
                sb.AppendLine("<th style='text-align:right'>Net Amount</th>")
                sb.AppendLine("<th style='text-align:right'>IP Quantity</th>")
                sb.AppendLine("<th style='text-align:right'>OP Quantity</th>")
                sb.AppendLine("</thead>")
                sb.AppendLine("<tbody>")
                For Each row As DataRow In _dt.Rows
                    sb.AppendLine("<tr>")
                    ' The serial number comes from the "Sl No" column of the data rather than
                    ' being counted here.
                    sb.AppendLine("<td style='text-align:right;padding-right:4px;'>" & Server.HtmlEncode(row("Sl No").ToString()) & "</td>")
                    ' A DBNull bill date leaves the cell empty; otherwise it is shown as
                    ' dd/MM/yyyy.
                    sb.AppendLine("<td style='text-align:left'>" & If(Not IsDBNull(row("BMD_DATE")), _genfun.GetDateString(CDate(row("BMD_DATE")), "dd/MM/yyyy"), "") & "</td>")
                    sb.AppendLine("<td style='text-align:left'>" & Server.HtmlEncode(row("Doctor").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:left'>" & Server.HtmlEncode(row("Procedure").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right' >" & Server.HtmlEncode(row("Gross Amount").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right' >" & Server.HtmlEncode(row("Discount").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right' >" & Server.HtmlEncode(row("Net Amount").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right' >" & Server.HtmlEncode(row("IP Qty").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align:right' >" & Server.HtmlEncode(row("OP Qty").ToString()) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</tbody>")
                sb.AppendLine("</table>")
            Else
                ' As in the other report, this message fills [Details] before the empty builder's
                ' text is applied, so the message remains.
                Html = Html.Replace("[Details]", "<h3 style='text-align:center;'>No Data Found!</h3>")
            End If
            Html = Html.Replace("[PatientID]", Server.HtmlEncode(_patient.PtId))
            Html = Html.Replace("[PatientName]", Server.HtmlEncode(_patient.PtName))
            Html = Html.Replace("[Gender]", Server.HtmlEncode(_patient.PtGender))
            Html = Html.Replace("[DOB]", Server.HtmlEncode(_patient.PtDob))
            Html = Html.Replace("[Address]", Server.HtmlEncode(_patient.PtAddress))
            Html = Html.Replace("[Mobile]", Server.HtmlEncode(_patient.PtMobile))
            Html = Html.Replace("[AGE]", Server.HtmlEncode(_patient.PtAge))
            ' Replaces [Details] with the table when rows were found; otherwise the token is
            ' already gone and nothing changes.
            Html = Html.Replace("[Details]", sb.ToString)
            Html = Html.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' Unlike the insurance report, the printed date here shows only the day, in
            ' dd-MMM-yyyy form and upper case.
            Html = Html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            PrintAreaDiv.InnerHtml = Html
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)


        Catch ex As Exception
            ' Failures are logged with method name, message and request URL, and the page shows
            ' the same generic print error.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
