Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Builds the printable "Status Wise" ticket report for the submitted date range and puts the
    ''' finished HTML into PrintAreaDiv. It loads the same template file as the request-type report,
    ''' gets rows through CrmBLL.GetTicketDetailsReports, and fills the template's bracketed
    ''' placeholders with the dates, title, user, print time and generated table. When ddlValue is
    ''' "ALL", rows are grouped by TSC_ID under a "Ticket Status" heading. Any other value limits
    ''' the report to one TSC_ID, whose status is named once above the table.
    ''' </summary>
    Private Sub StatusWiseTickets()

        Try
            Dim dt As DataTable = New DataTable()
            Dim PrintStringTemplate As String = ""
            Dim EndDate As DateTime
            Dim StartDate As DateTime
            Dim crmBLL As CrmBLL = New CrmBLL
            Dim sbTask As StringBuilder = New StringBuilder()
            ' Serial number for the Sl# column. It keeps counting across status headings instead
            ' of restarting at 1 for each group.
            Dim ir As Integer = 0
            ' TSC_ID of the previously written row. Starting empty means the first row with a
            ' non-empty id always opens a heading.
            Dim TskId As String = ""
            Dim Condition As String = ""
            Dim AgentCode As String = ""
            ' The raw date strings are kept for the report header. StartDate and EndDate, parsed
            ' just below, are what the query receives.
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            Dim FilePath As String
            ' Dates are parsed day-first with dd/MM/yyyy, the same pattern the request-type report
            ' uses.
            _genfun.ConvertToDate(fdate, StartDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, EndDate, "dd/MM/yyyy")
            Dim Type As String
            Type = Request("Type")
            ' Same template file as the request-type report: PrintCRMReport.html under CRM/html
            ' below the application root.
            FilePath = Server.MapPath("~") + "/CRM/html/"
            Dim file As FileInfo = New FileInfo(FilePath + "PrintCRMReport.html")
            Dim stream As StreamReader = file.OpenText()
            ' HtmlDecode runs over the whole file, so entity-encoded markup in the template
            ' becomes literal markup before any placeholder is replaced.
            PrintStringTemplate = Server.HtmlDecode(stream.ReadToEnd())
            stream.Close()
            ' The grouped layout needs Type to be exactly "Status" and ddlValue to be exactly
            ' "ALL". Any other pair goes to the single-status branch, which uses ddlValue as a
            ' TSC_ID filter.
            If Request("Type") = "Status" And Request("ddlValue") = "ALL" Then
                ' HospitalInformationIncReport gets the template and "P" before the query runs.
                ' The single-status branch makes the same call.
                HospitalInformationIncReport(PrintStringTemplate, "P")
                ' No extra filter, so the query returns tickets of every status within the date
                ' range.
                Condition = ""
                dt = crmBLL.GetTicketDetailsReports(StartDate, EndDate, AgentCode, Condition, Type)
                ' An empty result leaves sbTask empty, so [Details] is later replaced with an
                ' empty string.
                If dt.Rows.Count > 0 Then
                    ' This table has nine columns and no Status column, because the status appears
                    ' in the group headings. The headings use colspan='9' to match, so adding a
                    ' column here means raising that value too.
                    sbTask.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sbTask.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    sbTask.AppendLine("<tr style='height:32px'>")
                    sbTask.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    sbTask.AppendLine("    <b>Sl#</b>")
                    sbTask.AppendLine("  </td>")
                    sbTask.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    sbTask.AppendLine("     <b>Ticket#</b>")
                    sbTask.AppendLine("  </td>")
                    sbTask.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sbTask.AppendLine("  <b> Date</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    sbTask.AppendLine(" <b>Name</b>")
                    sbTask.AppendLine("   </td>")
                    sbTask.AppendLine("     <td style='width:43%;padding-left:7px' >")
                    sbTask.AppendLine("<b>Tickets</b>")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("  <td style='width:10%;padding-left:7px' >")
                    sbTask.AppendLine("        <b>Department</b>")
                    sbTask.AppendLine("    </td>")
                    sbTask.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    sbTask.AppendLine("    <b>Group</b> ")
                    sbTask.AppendLine("    </td> ")
                    sbTask.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    sbTask.AppendLine("  <b> Nature of Issue</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    ' The Attachment Count cells are filled from TICKETCOUNT.
                    sbTask.AppendLine("  <b>Attachment Count</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("   </tr>")
                    sbTask.Append("</thead>")

                    ' A heading is written whenever a row's TSC_ID differs from the previous
                    ' row's, but the heading shows TSC_STATUS. For ids 1, 1, 2 the output is one
                    ' heading, two rows, a second heading and one row. Rows with the same id reach
                    ' the same heading only if they arrive next to each other.
                    For Each dr As DataRow In dt.Rows

                        ' A null TSC_ID becomes an empty string through ToString. If it comes
                        ' first it equals the initial TskId, so that row gets no heading.
                        If TskId <> dr("TSC_ID").ToString Then
                            sbTask.AppendLine("<tr style='font-weight:bold' >")
                            ' When TSC_STATUS is null, the heading row is written with no cell
                            ' inside it.
                            If Not IsDBNull(dr("TSC_STATUS")) Then
                                sbTask.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='9'><h3>Ticket Status : " & HtmlText(dr("TSC_STATUS")) & "</h3></td>")
                            End If
                            sbTask.AppendLine("</tr>")
                            ' First row of a group. Its cells match those in the Else branch
                            ' below, so an edit to any data column has to be repeated there.
                            ir = ir + 1
                            sbTask.AppendLine("<tr  >")
                            sbTask.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            sbTask.AppendLine(ir.ToString())
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                ' The ticket number goes through HtmlText into the data-slno
                                ' attribute of an IdCtslno anchor that has no href, and again as
                                ' the anchor's text.
                                sbTask.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                sbTask.AppendLine(HtmlText(dr("CT_SLNO")))
                                sbTask.AppendLine("</a>")
                            End If
                            sbTask.AppendLine("  </td>")
                            sbTask.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                            ' The null test here is applied to the formatted string rather than to
                            ' the raw TSD_DATE column. GetDateString is called once for the test
                            ' and once more for the output.
                            If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                                sbTask.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                sbTask.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            sbTask.AppendLine("   </td>")
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine(" <td style='width:43%;padding-left:7px' class='TdBorder'>")
                            ' When ChkStatus is "Y", the cell holds a bold subject div followed by
                            ' a detail div. Any other value shows only the bare subject.
                            If Request("ChkStatus") = "Y" Then
                                sbTask.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                                sbTask.AppendLine("</div>")
                                sbTask.AppendLine("<div style='padding-bottom:2px'>")
                                If Not IsDBNull(dr("TSC_DETAIL")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                End If
                                sbTask.AppendLine("</div>")
                            Else
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                            End If
                            sbTask.AppendLine("    </td>")
                            sbTask.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("GRC_DESC")) Then
                                sbTask.AppendLine(HtmlText(dr("GRC_DESC")))
                            End If
                            sbTask.AppendLine("    </td> ")
                            sbTask.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder'  >")

                            If Not IsDBNull(dr("SGC_DESC")) Then
                                sbTask.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            sbTask.AppendLine("</td>")

                            sbTask.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")

                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                sbTask.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            sbTask.AppendLine("   </td>")
                            sbTask.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            ' TICKETCOUNT appears right-aligned in the Attachment Count column.
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                sbTask.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine("</tr>")
                        Else
                            ' Continuation row within the current status group. It uses the same
                            ' cell layout as the first row but has no heading.
                            ir = ir + 1
                            sbTask.AppendLine("<tr  >")
                            sbTask.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            sbTask.AppendLine(ir.ToString())
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                sbTask.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                sbTask.AppendLine(HtmlText(dr("CT_SLNO")))
                                sbTask.AppendLine("</a>")
                            End If
                            sbTask.AppendLine("  </td>")
                            sbTask.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                                sbTask.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                sbTask.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            sbTask.AppendLine("   </td>")
                            sbTask.AppendLine(" <td style='width:43%;padding-left:7px' class='TdBorder'>")

                            If Request("ChkStatus") = "Y" Then
                                sbTask.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                                sbTask.AppendLine("</div>")
                                sbTask.AppendLine("<div style='padding-bottom:2px' >")

                                If Not IsDBNull(dr("TSC_DETAIL")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                End If
                                sbTask.AppendLine("</div>")
                            Else
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                            End If
                            sbTask.AppendLine("    </td>")
                            sbTask.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("GRC_DESC")) Then
                                sbTask.AppendLine(HtmlText(dr("GRC_DESC")))
                            End If
                            sbTask.AppendLine("    </td> ")
                            sbTask.AppendLine("    <td style='width:8%;padding-left:7px'  class='TdBorder'>")

                            If Not IsDBNull(dr("SGC_DESC")) Then
                                sbTask.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")

                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                sbTask.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            sbTask.AppendLine("   </td>")
                            sbTask.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                sbTask.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            sbTask.AppendLine("</td>")
                            sbTask.AppendLine("</tr>")
                        End If
                        ' TskId is set after the row is written, so the next iteration compares
                        ' against this row's id.
                        TskId = dr("TSC_ID").ToString
                    Next
                    sbTask.AppendLine("</table>")
                End If
            Else
                ' The TSC_ID filter is built as SQL text. Single quotes in ddlValue are doubled
                ' before the value is quoted, so a'b becomes 'a''b'. Condition is a local value
                ' that HospitalInformationIncReport does not take, so building it first does not
                ' affect that call.
                Condition = "AND CRMTICKETS.TSC_ID ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                HospitalInformationIncReport(PrintStringTemplate, "P")
                ' Same query call as the grouped branch; only Condition differs.
                dt = crmBLL.GetTicketDetailsReports(StartDate, EndDate, AgentCode, Condition, Type)
                If dt.Rows.Count > 0 Then
                    sbTask.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    sbTask.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")

                    sbTask.AppendLine(" <td style='width:8%'>Ticket Status :</td>")
                    sbTask.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' The status caption is read from the first row only. The TSC_ID filter is
                    ' expected to make all returned rows share it.
                    If Not IsDBNull(dt.Rows(0)("TSC_STATUS")) Then
                        sbTask.AppendLine(HtmlText(dt.Rows(0)("TSC_STATUS")))
                    End If
                    sbTask.AppendLine("</b></td>")
                    sbTask.AppendLine("</table></div>")
                    ' Same nine-column header as the grouped table, without any heading rows.
                    sbTask.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sbTask.AppendLine("<thead id='thead1' style='background: #e3e2e2;height:32px'>")
                    sbTask.AppendLine("<tr style='height:32px'>")
                    sbTask.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    sbTask.AppendLine("    <b>Sl#</b>")
                    sbTask.AppendLine("  </td>")
                    sbTask.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    sbTask.AppendLine("     <b>Ticket#</b>")
                    sbTask.AppendLine("  </td>")
                    sbTask.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sbTask.AppendLine("  <b> Date</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    sbTask.AppendLine(" <b>Name</b>")
                    sbTask.AppendLine("   </td>")
                    sbTask.AppendLine("     <td style='width:43%;padding-left:7px' >")
                    sbTask.AppendLine("<b>Tickets</b>")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("  <td style='width:10%;padding-left:7px' >")
                    sbTask.AppendLine("        <b>Department</b>")
                    sbTask.AppendLine("    </td>")
                    sbTask.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    sbTask.AppendLine("    <b>Group</b> ")
                    sbTask.AppendLine("    </td> ")
                    sbTask.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    sbTask.AppendLine("  <b> Nature of Issue</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    sbTask.AppendLine("  <b>Attachment Count</b> ")
                    sbTask.AppendLine("</td>")
                    sbTask.AppendLine("   </tr>")
                    sbTask.Append("</thead>")


                    ' Rows are numbered in the order they arrive, and there is no id comparison in
                    ' this branch.
                    For Each dr As DataRow In dt.Rows

                        ir = ir + 1
                        sbTask.AppendLine("<tr  >")
                        sbTask.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                        sbTask.AppendLine(ir.ToString())
                        sbTask.AppendLine("</td>")
                        sbTask.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(dr("CT_SLNO")) Then
                            sbTask.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                            sbTask.AppendLine(HtmlText(dr("CT_SLNO")))
                            sbTask.AppendLine("</a>")
                        End If
                        sbTask.AppendLine("  </td>")
                        sbTask.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                            sbTask.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        sbTask.AppendLine("</td>")
                        sbTask.AppendLine("  <td style='width:11%;padding-left:7px'  class='TdBorder'  >")
                        If Not IsDBNull(dr("CTC_NAME")) Then
                            sbTask.AppendLine(HtmlText(dr("CTC_NAME")))
                        End If
                        sbTask.AppendLine("   </td>")
                        sbTask.AppendLine(" <td style='width:44%;padding-left:7px' class='TdBorder'>")
                        If Request("ChkStatus") = "Y" Then
                            sbTask.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If
                            sbTask.AppendLine("</div>")
                            sbTask.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(dr("TSC_DETAIL")) Then
                                sbTask.AppendLine(HtmlText(dr("TSC_DETAIL")))
                            End If
                            sbTask.AppendLine("</div>")
                        Else
                            If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                sbTask.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If
                        End If
                        sbTask.AppendLine("    </td>")
                        sbTask.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder'>")

                        If Not IsDBNull(dr("GRC_DESC")) Then
                            sbTask.AppendLine(HtmlText(dr("GRC_DESC")))
                        End If
                        sbTask.AppendLine("    </td> ")
                        sbTask.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")

                        If Not IsDBNull(dr("SGC_DESC")) Then
                            sbTask.AppendLine(HtmlText(dr("SGC_DESC")))
                        End If
                        sbTask.AppendLine("</td>")
                        sbTask.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")

                        If Not IsDBNull(dr("PFC_OPTION")) Then
                            sbTask.AppendLine(HtmlText(dr("PFC_OPTION")))
                        End If
                        sbTask.AppendLine("   </td>")
                        sbTask.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        If Not IsDBNull(dr("TICKETCOUNT")) Then
                            sbTask.AppendLine(HtmlText(dr("TICKETCOUNT")))
                        End If
                        sbTask.AppendLine("</td>")
                        sbTask.AppendLine("</tr>")
                        TskId = dr("TSC_STATUS")
                    Next
                    sbTask.AppendLine("</table>")
                End If
            End If
            ' The header shows the submitted date strings through HtmlText, not the parsed
            ' DateTime values.
            PrintStringTemplate = PrintStringTemplate.Replace("[FromDate]", HtmlText(fdate))
            PrintStringTemplate = PrintStringTemplate.Replace("[ToDate]", HtmlText(todate))
            _genfun.ConvertToDate(fdate, StartDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, EndDate, "dd/MM/yyyy")

            PrintStringTemplate = PrintStringTemplate.Replace("[REPOTITLE]", "Status Wise")
            ' The session user name is put into proper case and then passed through HtmlText
            ' before it enters the template.
            PrintStringTemplate = PrintStringTemplate.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), vbProperCase)))
            ' The print time comes from a new GenFunction instance with pattern dd-MMM-yyyy hh:mm
            ' tt, and the whole string is then upper-cased.
            PrintStringTemplate = PrintStringTemplate.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), vbUpperCase))
            ' [Details] is replaced last, so bracketed tokens that appear inside ticket text are
            ' not touched by the earlier Replace calls.
            PrintStringTemplate = PrintStringTemplate.Replace("[Details]", sbTask.ToString())
            ' PrintAreaDiv is assigned only if nothing above threw an exception. On failure the
            ' page gets only the error script.
            PrintAreaDiv.InnerHtml = PrintStringTemplate
        Catch ex As Exception
            ' Logs the method name, the exception message and the raw request URL together with
            ' the exception object.
            _genfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
            ' The user sees a generic "Print Failed" message from the client-side ShowError
            ' function. The exception details go only to the log.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');")
        End Try
    End Sub


End Class
