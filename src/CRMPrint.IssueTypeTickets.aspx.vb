' Builds a printable HTML report of CRM tickets for a date range, either for every issue type
' grouped under "Nature of Issue" headings or for one selected type. TypeofIssueTicket reads an
' HTML template from disk and takes its dates, type, filter and display options from the request.
' It fetches rows through CrmBLL.GetTicketDetailsReports and then builds the ticket table with a
' StringBuilder. The fetched table must go through HtmlEncodeTextColumns before the loops run,
' because the loops paste cell values into markup without further encoding. At the end the
' template placeholders are filled and the result is written into PrintAreaDiv; a failure is
' logged and reported to the browser by script rather than rethrown.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.IO
Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Produces the whole printed page in one pass: template, then data, then table markup, then
    ''' placeholder substitution. Request inputs are "FrmDt", "ToDt", "Type", "ddlValue" and
    ''' "ChkStatus". Any exception inside stops the build before PrintAreaDiv is assigned, so the
    ''' div keeps whatever it held before.
    ''' </summary>
    Private Sub TypeofIssueTicket()
        Try
            Dim objcrmbll As CrmBLL
            Dim Dt As New DataTable
            Dim frmDt As DateTime
            Dim ToDt As DateTime
            Dim StrHtml As String = ""
            objcrmbll = New CrmBLL
            Dim sb As New System.Text.StringBuilder
            ' Running serial number for the Sl# column. It is not reset when a new issue-type
            ' heading starts, so numbering runs 1..n across all groups.
            Dim Count As Integer = 0
            ' Holds the previous row's PFOP_SLNO so the loop can tell when a new issue type
            ' begins; starting empty makes the first row open a heading.
            Dim StrTicketType As String = ""
            ' Text shaped as an extra AND condition that is handed to GetTicketDetailsReports. An
            ' empty value applies no type restriction.
            Dim StrFilter As String = ""
            ' Never assigned after this, so every call sends an empty agent code.
            Dim AgentCode As String = ""
            Dim ReportType As String
            Dim file As String
            Dim sr As StreamReader
            ' The template is resolved from the application root, giving
            ' "<root>/CRM/html/PrintCRMReport.html".
            file = Server.MapPath("~") & "/CRM/html/"
            Dim info As New FileInfo(file & "PrintCRMReport.html")
            sr = info.OpenText()

            ' Entity-escaped text in the file is decoded back into markup, e.g. "&lt;div&gt;"
            ' becomes "<div>", so the placeholders below are searched in real markup.
            StrHtml = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            ' The raw request strings are parsed with a day/month/year pattern for the query. The
            ' unparsed strings in fdate and todate are what later appear on the page.
            _genfun.ConvertToDate(fdate, frmDt, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, ToDt, "dd/MM/yyyy")
            ReportType = Request("Type")
            ' Only the exact pair Type="Type" and ddlValue="ALL" gives the grouped all-types
            ' report. Any other combination goes to the filtered branch, which restricts rows to
            ' the ddlValue type.
            If Request("Type") = "Type" And Request("ddlValue") = "ALL" Then
                HospitalInformationIncReport(StrHtml, "P")
                StrFilter = ""
                ' ReportType is forwarded exactly as it came from the request.
                Dt = objcrmbll.GetTicketDetailsReports(frmDt, ToDt, AgentCode, StrFilter, ReportType)
                ' Encoding happens here, between the fetch and the loops, so each string cell the
                ' loops insert is already safe to show as text.
                HtmlEncodeTextColumns(Dt)
                ' With no rows nothing is appended, so sb stays empty and [Details] is later
                ' replaced by an empty string.
                If Dt.Rows.Count > 0 Then
                    ' Header of nine columns. The colspan='9' on the group heading row below
                    ' depends on this count, so adding or removing a column means changing both.
                    sb.AppendLine("<table id='tblIssuSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sb.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    sb.AppendLine("<tr style='height:32px'>")
                    sb.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    sb.AppendLine("    <b>Sl#</b>")
                    sb.AppendLine("  </td>")

                    sb.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    sb.AppendLine("     <b>Ticket#</b>")
                    sb.AppendLine("  </td>")

                    sb.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("  <b> Date</b> ")
                    sb.AppendLine("</td>")
                    sb.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    sb.AppendLine(" <b>Name</b>")
                    sb.AppendLine("   </td>")
                    sb.AppendLine("     <td style='width:48%;padding-left:7px' >")
                    sb.AppendLine("<b>Tickets</b>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    sb.AppendLine("    <b>Department</b> ")
                    sb.AppendLine("    </td> ")

                    sb.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    sb.AppendLine("  <b> Group</b> ")
                    sb.AppendLine("</td>")

                    sb.AppendLine("  <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("        <b>Status</b>")
                    sb.AppendLine("    </td>")

                    sb.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("  <b>Attachment Count</b> ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("   </tr>")
                    sb.Append("</thead>")
                    For Each pr As DataRow In Dt.Rows
                        ' A heading row is written whenever PFOP_SLNO differs from the previous
                        ' row. Rows of one type must therefore arrive next to each other. For
                        ' example, the sequence 3,3,5 gives heading, row 1, row 2, heading, row 3;
                        ' a sequence 3,5,3 would give three headings.
                        If Not StrTicketType = pr("PFOP_SLNO").ToString Then
                            sb.AppendLine("<tr style='font-weight:bold' >")
                            ' If PFC_OPTION is null the heading row is still written, but it
                            ' contains no cell.
                            If Not IsDBNull(pr("PFC_OPTION")) Then
                                sb.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='9'><h3>Nature of Issue : " & pr("PFC_OPTION") & "</h3></td>")
                            End If
                            sb.AppendLine("</tr>")
                            ' The heading row itself is not counted; only the ticket row that
                            ' follows it gets a number.
                            Count += 1
                            sb.AppendLine("<tr  >")
                            sb.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            sb.AppendLine(Count.ToString)
                            sb.AppendLine("</td>")
                            sb.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(pr("CT_SLNO")) Then
                                ' The ticket number is written twice, once in a data-slno
                                ' attribute and once as link text. The anchor has no href, so any
                                ' action on it has to come from client code that selects the
                                ' IdCtslno class.
                                sb.AppendLine("<a class='IdCtslno' data-slno='" & pr("CT_SLNO") & "' >")
                                sb.AppendLine(pr("CT_SLNO"))
                                sb.AppendLine("</a>")
                            End If
                            sb.AppendLine("  </td>")
                            sb.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy")) Then
                                sb.AppendLine(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder'  >")
                            If Not IsDBNull(pr("CTC_NAME")) Then
                                sb.AppendLine(pr("CTC_NAME"))
                            End If
                            sb.AppendLine("   </td>")

                            sb.AppendLine("</td>")
                            sb.AppendLine(" <td style='width:48%;padding-left:5px' class='TdBorder'>")
                            ' When ChkStatus is "Y" the cell shows the subject in bold followed by
                            ' the full detail. For any other value it shows only the subject.
                            If Request("ChkStatus") = "Y" Then
                                sb.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                    sb.AppendLine(pr("TSC_SUBJECT"))
                                End If
                                sb.AppendLine("</div>")
                                sb.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(pr("TSC_DETAIL")) Then
                                    sb.AppendLine(pr("TSC_DETAIL"))
                                End If
                                sb.AppendLine("</div>")
                            Else
                                If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                    sb.AppendLine(pr("TSC_SUBJECT"))
                                End If
                            End If

                            sb.AppendLine("    </td>")
                            sb.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(pr("GRC_DESC")) Then
                                sb.AppendLine(pr("GRC_DESC"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(pr("SGC_DESC")) Then
                                sb.AppendLine(pr("SGC_DESC"))
                            End If
                            sb.AppendLine("   </td>")
                            sb.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(pr("TSC_STATUS")) Then
                                sb.AppendLine(pr("TSC_STATUS"))
                            End If
                            sb.AppendLine("    </td> ")
                            sb.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            ' The column headed "Attachment Count" is filled from TICKETCOUNT and
                            ' right-aligned.
                            If Not IsDBNull(pr("TICKETCOUNT")) Then
                                sb.AppendLine(pr("TICKETCOUNT"))
                            End If

                            sb.AppendLine("</td>")
                            sb.AppendLine("</tr>")
                        Else
                            Count += 1

                            sb.AppendLine("<tr  >")
                            sb.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            sb.AppendLine(Count.ToString)
                            sb.AppendLine("</td>")
                            sb.AppendLine(" <td style='width:6%;padding-left:7px'class='TdBorder'>")
                            If Not IsDBNull(pr("CT_SLNO")) Then
                                sb.AppendLine("<a class='IdCtslno' data-slno='" & pr("CT_SLNO") & "' >")
                                sb.AppendLine(pr("CT_SLNO"))
                                sb.AppendLine("</a>")
                            End If
                            sb.AppendLine("  </td>")
                            sb.AppendLine("    <td style='width:5%;padding-left:7px'class='TdBorder' >")
                            If Not IsDBNull(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy")) Then
                                sb.AppendLine(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(pr("CTC_NAME")) Then
                                sb.AppendLine(pr("CTC_NAME"))
                            End If
                            sb.AppendLine("   </td>")
                            sb.AppendLine("</td>")

                            sb.AppendLine(" <td style='width:48%;padding-left:7px' class='TdBorder'>")
                            If Request("ChkStatus") = "Y" Then
                                sb.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                    sb.AppendLine(pr("TSC_SUBJECT"))
                                End If
                                sb.AppendLine("</div>")
                                sb.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(pr("TSC_DETAIL")) Then
                                    sb.AppendLine(pr("TSC_DETAIL"))
                                End If
                                sb.AppendLine("</div>")
                            Else
                                If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                    sb.AppendLine(pr("TSC_SUBJECT"))
                                End If
                            End If

                            sb.AppendLine("    </td>")
                            sb.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(pr("GRC_DESC")) Then
                                sb.AppendLine(pr("GRC_DESC"))
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(pr("SGC_DESC")) Then
                                sb.AppendLine(pr("SGC_DESC"))
                            End If
                            sb.AppendLine("   </td>")
                            sb.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(pr("TSC_STATUS")) Then
                                sb.AppendLine(pr("TSC_STATUS"))
                            End If
                            sb.AppendLine("    </td> ")
                            sb.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            If Not IsDBNull(pr("TICKETCOUNT")) Then
                                sb.AppendLine(pr("TICKETCOUNT"))
                            End If

                            sb.AppendLine("</td>")
                            sb.AppendLine("</tr>")


                        End If
                        ' Updated after every row in both branches, so the comparison at the top
                        ' of the loop always sees the row just written.
                        StrTicketType = pr("PFOP_SLNO").ToString
                    Next
                    sb.AppendLine("</table>")

                End If
            Else
                ' Filtered branch: one type only, so there are no group headings and a single
                ' caption is shown above the table instead.
                HospitalInformationIncReport(StrHtml, "P")
                ' Single quotes in the selected value are doubled so the value stays inside the
                ' quoted literal, e.g. O'Neil becomes O''Neil.
                StrFilter = "AND CRMTICKETS.PFOP_SLNO ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                Dt = objcrmbll.GetTicketDetailsReports(frmDt, ToDt, AgentCode, StrFilter, ReportType)
                HtmlEncodeTextColumns(Dt)
                If Dt.Rows.Count > 0 Then

                    sb.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    sb.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    sb.AppendLine(" <td style='width:7%'>Group :</td>")
                    sb.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' The caption is read from the first row only. Every row shares the filtered
                    ' PFOP_SLNO, so one row is enough to name the group.
                    If Not IsDBNull(Dt.Rows(0).Item("PFC_OPTION")) Then
                        sb.AppendLine(Dt.Rows(0).Item("PFC_OPTION"))
                    End If
                    sb.AppendLine("</b></td>")
                    sb.AppendLine("</table></div>")
                    sb.AppendLine("<table id='tblIssuSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sb.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    sb.AppendLine("<tr style='height:32px'>")
                    sb.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    sb.AppendLine("    <b>Sl#</b>")
                    sb.AppendLine("  </td>")

                    sb.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    sb.AppendLine("     <b>Ticket#</b>")
                    sb.AppendLine("  </td>")

                    sb.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("  <b> Date</b> ")
                    sb.AppendLine("</td>")
                    sb.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    sb.AppendLine(" <b>Name</b>")
                    sb.AppendLine("   </td>")
                    sb.AppendLine("     <td style='width:48%;padding-left:7px' >")
                    sb.AppendLine("<b>Tickets</b>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    sb.AppendLine("    <b>Department</b> ")
                    sb.AppendLine("    </td> ")

                    sb.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    sb.AppendLine("  <b> Group</b> ")
                    sb.AppendLine("</td>")

                    sb.AppendLine("  <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("        <b>Status</b>")
                    sb.AppendLine("    </td>")

                    sb.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sb.AppendLine("  <b>Attachment Count</b> ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("   </tr>")
                    sb.Append("</thead>")
                    ' The loop writes one numbered row per ticket without checking PFOP_SLNO. The
                    ' columns match the grouped loop above.
                    For Each pr As DataRow In Dt.Rows
                        ' Numbering restarts at 1 for this report because Count was never touched
                        ' in the other branch.
                        Count = Count + 1
                        sb.AppendLine("<tr  >")
                        sb.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                        sb.AppendLine(Count.ToString)
                        sb.AppendLine("</td>")
                        sb.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(pr("CT_SLNO")) Then
                            sb.AppendLine("<a class='IdCtslno' data-slno='" & pr("CT_SLNO") & "' >")
                            sb.AppendLine(pr("CT_SLNO"))
                            sb.AppendLine("</a>")
                        End If
                        sb.AppendLine("  </td>")


                        sb.AppendLine("   </td>")
                        sb.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy")) Then
                            sb.AppendLine(_genfun.GetDateString(pr("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder'  >")
                        If Not IsDBNull(pr("CTC_NAME")) Then
                            sb.AppendLine(pr("CTC_NAME"))
                        End If
                        sb.AppendLine(" <td style='width:48%;padding-left:7px' class='TdBorder'>")
                        If Request("ChkStatus") = "Y" Then
                            sb.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                sb.AppendLine(pr("TSC_SUBJECT"))
                            End If
                            sb.AppendLine("</div>")
                            sb.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(pr("TSC_DETAIL")) Then
                                sb.AppendLine(pr("TSC_DETAIL"))
                            End If
                            sb.AppendLine("</div>")
                        Else
                            If Not IsDBNull(pr("TSC_SUBJECT")) Then
                                sb.AppendLine(pr("TSC_SUBJECT"))
                            End If
                        End If

                        sb.AppendLine("    </td>")
                        sb.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(pr("GRC_DESC")) Then
                            sb.AppendLine(pr("GRC_DESC"))
                        End If
                        sb.AppendLine("</td>")
                        sb.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(pr("SGC_DESC")) Then
                            sb.AppendLine(pr("SGC_DESC"))
                        End If
                        sb.AppendLine("   </td>")
                        sb.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(pr("TSC_STATUS")) Then
                            sb.AppendLine(pr("TSC_STATUS"))
                        End If
                        sb.AppendLine("    </td> ")
                        sb.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        If Not IsDBNull(pr("TICKETCOUNT")) Then
                            sb.AppendLine(pr("TICKETCOUNT"))
                        End If

                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    Next
                    sb.AppendLine("</table>")
                End If
            End If
            ' The dates are shown exactly as typed in the request, encoded so that their
            ' characters appear as text in the page.
            StrHtml = StrHtml.Replace("[FromDate]", Server.HtmlEncode(fdate))
            StrHtml = StrHtml.Replace("[ToDate]", Server.HtmlEncode(todate))
            ' The dates are parsed a second time here; frmDt and ToDt are not used after this
            ' point.
            _genfun.ConvertToDate(fdate, frmDt, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, ToDt, "dd/MM/yyyy")
            ' The title is fixed and does not depend on whether the grouped or the filtered branch
            ' ran.
            StrHtml = StrHtml.Replace("[REPOTITLE]", "Task Summary")
            ' The session user name is shown with each word capitalised, e.g. "ADMIN USER" becomes
            ' "Admin User".
            StrHtml = StrHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            ' The whole stamp is upper-cased, which also affects the month abbreviation.
            StrHtml = StrHtml.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' All table markup is inserted last, after the other placeholders are replaced. The
            ' table text itself is therefore never scanned for placeholder tokens.
            StrHtml = StrHtml.Replace("[Details]", sb.ToString())
            ' The finished page is assigned to the server-side div in one step, so a partly built
            ' page is never shown.
            PrintAreaDiv.InnerHtml = StrHtml
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, which identifies which report options were requested.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                      " , Exception: " & ex.Message & " Exception Path : " & _
                      System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The browser is told about the failure through a script call instead of an error
            ' page. The exception is not rethrown, so the request completes normally.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try

    End Sub
    ''' <summary>
    ''' HTML-encodes, in place, every non-null value of each plain string column, so the report
    ''' loops can concatenate cell values directly into markup. A null table is ignored.
    ''' </summary>
    Private Sub HtmlEncodeTextColumns(ByVal table As DataTable)
        If table Is Nothing Then Return
        For Each col As DataColumn In table.Columns
            ' Computed columns (non-empty Expression) are skipped because their values are derived
            ' and cannot be assigned. Non-string columns are left as they are.
            If col.DataType Is GetType(String) AndAlso String.IsNullOrEmpty(col.Expression) Then
                ' Columns loaded from a data source can be read-only, and that would make the
                ' assignment below throw.
                col.ReadOnly = False
                ' Encoding lengthens text, so the length limit is lifted before writing. For
                ' example, "a&b" (3 characters) becomes "a&amp;b" (7) and could otherwise exceed a
                ' column limit loaded from the source.
                col.MaxLength = -1
                For Each row As DataRow In table.Rows
                    ' DBNull cells are left unchanged so the IsDBNull checks in the report loops
                    ' still tell missing values apart from empty text.
                    If Not IsDBNull(row(col)) Then
                        ' Each value is replaced by its encoded form, e.g. "<b>" becomes
                        ' "&lt;b&gt;", so the report shows the characters instead of treating them
                        ' as tags.
                        row(col) = Server.HtmlEncode(CStr(row(col)))
                    End If
                Next
            End If
        Next
    End Sub
End Class
