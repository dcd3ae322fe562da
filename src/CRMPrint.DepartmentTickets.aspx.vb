Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web.UI.MasterPage
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Class CRM_CRMPrint : Inherits System.Web.UI.Page

#Region "Department wise Tickets"
    ''' <summary>
    ''' To show Department wise Task Details
    ''' </summary>

    Private Sub DepartmentwiseTickets()
        ' Builds the printable Department wise Tasks report. It loads the HTML template, reads the
        ' date range and filters from the request, fetches ticket rows through CrmBLL and renders
        ' them as a nine column table. It then fills the template placeholders and writes the
        ' result into PrintAreaDiv. If any exception is raised, it is logged and reported through
        ' a client-side ShowError call instead of filling the div.
        Try
            Dim pdtdata As New DataTable
            Dim prnthtm As String = ""
            Dim bll As New CrmBLL()
            Dim strbuild As New StringBuilder
            Dim i As Integer = 0
            Dim groupcodestr, condition, agentCode As String
            Dim path As String
            Dim reportType As String = ""

            ' agentCode stays empty for the whole method and is passed unchanged to
            ' GetTicketDetailsReports in both branches. condition starts empty and gets a value
            ' only in the single-department branch.
            groupcodestr = ""
            condition = ""
            agentCode = ""
            ' Server.MapPath("~") gives the physical application root, so the template is always
            ' read from CRM/html under that root, whichever page path the request came through.
            path = Server.MapPath("~") & "/CRM/html/"
            Dim fInfo As New FileInfo(path & "PrintCRMReport.html")
            Dim r As StreamReader = fInfo.OpenText()
            ' The template text is HTML-decoded once, before any placeholder is replaced. Encoded
            ' sequences in the file become literal markup, while values inserted later are not
            ' decoded again. An exception during reading skips Close and jumps to the Catch.
            prnthtm = Server.HtmlDecode(r.ReadToEnd())
            r.Close()
            Dim fd As New Date
            Dim td As New Date

            ' The raw FrmDt and ToDt strings stay in fdate and todate so the same text can be
            ' printed in the header later. fd and td start as default Date values and are handed
            ' to ConvertToDate with the dd/MM/yyyy pattern before the query uses them.
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            _genfun.ConvertToDate(fdate, fd, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, td, "dd/MM/yyyy")
            reportType = Request("Type")
            ' The all-departments layout is chosen only when Type is exactly "Dept" and ddlValue
            ' is exactly "ALL". Any other combination falls to the filtered branch below, for
            ' example Type "Dept" with a specific code, or another Type with "ALL".
            If Request("Type") = "Dept" And Request("ddlValue") = "ALL" Then
                ' Both branches hand the template to HospitalInformationIncReport with "P" before
                ' the data query runs.
                HospitalInformationIncReport(prnthtm, "P")

                ' An empty condition adds no department filter, so the result covers every
                ' department in the date range.
                condition = ""

                pdtdata = bll.GetTicketDetailsReports(fd, td, agentCode, condition, reportType)
                ' With no rows nothing is appended, strbuild stays empty, and [Details] is later
                ' replaced by an empty string, leaving only the template header.
                If pdtdata.Rows.Count > 0 Then
                    ' The header widths 2+6+5+11+47+8+10+6+5 add up to 100%, one per column. The
                    ' department heading rows below use colspan 9 to span exactly these columns.
                    ' Adding or removing a column therefore means changing the widths, the colspan
                    ' and all three copies of the row markup together.
                    strbuild.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    strbuild.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    strbuild.AppendLine("<tr style='height:32px'>")
                    strbuild.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    strbuild.AppendLine("    <b>Sl#</b>")
                    strbuild.AppendLine("  </td>")
                    strbuild.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    strbuild.AppendLine("     <b>Ticket#</b>")
                    strbuild.AppendLine("  </td>")
                    strbuild.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strbuild.AppendLine("  <b> Date</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    strbuild.AppendLine(" <b>Name</b>")
                    strbuild.AppendLine("   </td>")
                    strbuild.AppendLine("     <td style='width:47%;padding-left:7px' >")
                    strbuild.AppendLine("<b>Tickets</b>")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    strbuild.AppendLine("    <b>Group</b> ")
                    strbuild.AppendLine("    </td> ")
                    strbuild.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    strbuild.AppendLine("  <b> Nature of Issue</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("  <td style='width:6%;padding-left:7px' >")
                    strbuild.AppendLine("        <b>Status</b>")
                    strbuild.AppendLine("    </td>")
                    strbuild.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strbuild.AppendLine("  <b>Attachment Count</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("   </tr>")
                    strbuild.Append("</thead>")


                    ' Grouping works by watching GR_CODE change. groupcodestr holds the previous
                    ' row's code, and a department heading row is emitted whenever the current
                    ' code differs. For codes A, A, B the heading appears before rows 1 and 3.
                    ' Rows must arrive contiguous per department: a sequence A, B, A prints the A
                    ' heading twice.
                    For Each dr As DataRow In pdtdata.Rows

                        ' A null GR_CODE converts to an empty string, which matches the initial
                        ' value of groupcodestr, so a first row without a code gets no heading.
                        If groupcodestr <> dr("GR_CODE").ToString() Then
                            strbuild.AppendLine("<tr style='font-weight:bold' >")
                            ' When GRC_DESC is null, the bold heading row is still written, but it
                            ' has no cell.
                            If Not IsDBNull(dr("GRC_DESC")) Then
                                strbuild.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='9'><h3>Department : " & HtmlText(dr("GRC_DESC")) & "</h3></td>")
                            End If
                            strbuild.AppendLine("</tr>")

                            ' The serial number i is shared across departments and never reset.
                            ' With 3 rows in the first department and 2 in the second, the second
                            ' group is numbered 4 and 5.
                            i = i + 1
                            strbuild.AppendLine("<tr  >")
                            strbuild.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            strbuild.AppendLine(i.ToString)
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                ' The ticket number is written twice: as the link text, and in the
                                ' data-slno attribute of an anchor with class IdCtslno. Both
                                ' copies pass through HtmlText.
                                strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                strbuild.AppendLine(HtmlText(dr("CT_SLNO")))
                                strbuild.AppendLine("</a>")
                            End If
                            strbuild.AppendLine("  </td>")
                            strbuild.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                            ' TSD_DATE is rendered through GetDateString in dd/MM/yyyy form, the
                            ' same pattern used to read the request dates.
                            If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                                strbuild.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder'  >")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                strbuild.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            strbuild.AppendLine("   </td>")
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine(" <td style='width:47%;padding-left:7px' class='TdBorder'>")
                            ' ChkStatus "Y" switches the Tickets cell to a detailed form: the
                            ' subject in a bold div, followed by TSC_DETAIL in a second div. Any
                            ' other value, including a missing parameter, shows only the subject
                            ' as plain text.
                            If Request("ChkStatus") = "Y" Then

                                strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                                strbuild.AppendLine("</div>")
                                strbuild.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(dr("TSC_DETAIL")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                End If
                                strbuild.AppendLine("</div>")
                            Else
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder'  >")
                            If Not IsDBNull(dr("SGC_DESC")) Then
                                strbuild.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                strbuild.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            strbuild.AppendLine("   </td>")
                            strbuild.AppendLine("    <td style='width:6%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(dr("TSC_STATUS")) Then
                                strbuild.AppendLine(HtmlText(dr("TSC_STATUS")))
                            End If
                            strbuild.AppendLine("    </td> ")
                            ' TICKETCOUNT is right aligned under the Attachment Count heading and
                            ' is written through HtmlText like the text columns.
                            strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                strbuild.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("</tr>")
                        Else
                            i = i + 1
                            strbuild.AppendLine("<tr  >")
                            strbuild.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            strbuild.AppendLine(i.ToString)
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                strbuild.AppendLine(HtmlText(dr("CT_SLNO")))
                                strbuild.AppendLine("</a>")
                            End If
                            strbuild.AppendLine("  </td>")
                            strbuild.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                                strbuild.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                strbuild.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            strbuild.AppendLine("   </td>")
                            strbuild.AppendLine(" <td style='width:47%;padding-left:7px' class='TdBorder'>")
                            If Request("ChkStatus") = "Y" Then

                                strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                                strbuild.AppendLine("</div>")
                                strbuild.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(dr("TSC_DETAIL")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                End If
                                strbuild.AppendLine("</div>")
                            Else
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                    strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                End If
                            End If
                            strbuild.AppendLine("    </td>")
                            strbuild.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(dr("SGC_DESC")) Then
                                strbuild.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                strbuild.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            strbuild.AppendLine("   </td>")
                            strbuild.AppendLine("    <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(dr("TSC_STATUS")) Then
                                strbuild.AppendLine(HtmlText(dr("TSC_STATUS")))
                            End If
                            strbuild.AppendLine("    </td> ")
                            strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                strbuild.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            strbuild.AppendLine("</td>")
                            strbuild.AppendLine("</tr>")
                        End If

                        ' groupcodestr is updated after the row is written, so the next iteration
                        ' compares against this row's department.
                        groupcodestr = dr("GR_CODE").ToString
                    Next
                    ' The closing tag is written inside the row-count check, so the table's
                    ' opening and closing tags are emitted together or not at all.
                    strbuild.AppendLine("</table>")
                End If


            Else

                ' The specific-department branch filters through a SQL fragment passed to the data
                ' layer. The ddlValue text is embedded in single quotes with each quote doubled,
                ' so O'X becomes 'O''X'. The fragment starts with AND, so it has to follow an
                ' existing condition in the query it is joined to.
                condition = "AND CRMTICKETS.GR_CODE ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                HospitalInformationIncReport(prnthtm, "P")
                pdtdata = bll.GetTicketDetailsReports(fd, td, agentCode, condition, reportType)
                If pdtdata.Rows.Count > 0 Then
                    ' Every row here belongs to one department, so the department name is printed
                    ' once above the table instead of as heading rows inside it.
                    strbuild.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    strbuild.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    strbuild.AppendLine(" <td style='width:7%'>Department :</td>")
                    strbuild.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' This line is reached only when at least one row exists, and the name is
                    ' taken from the first row's GRC_DESC.
                    If Not IsDBNull(pdtdata.Rows(0)("GRC_DESC")) Then
                        strbuild.AppendLine(HtmlText(pdtdata.Rows(0)("GRC_DESC")))
                    End If
                    strbuild.AppendLine("</b></td>")
                    strbuild.AppendLine("</table></div>")



                    strbuild.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    strbuild.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    strbuild.AppendLine("<tr style='height:32px'>")
                    strbuild.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    strbuild.AppendLine("    <b>Sl#</b>")
                    strbuild.AppendLine("  </td>")
                    strbuild.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    strbuild.AppendLine("     <b>Ticket#</b>")
                    strbuild.AppendLine("  </td>")
                    strbuild.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strbuild.AppendLine("  <b> Date</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    strbuild.AppendLine(" <b>Name</b>")
                    strbuild.AppendLine("   </td>")
                    strbuild.AppendLine("     <td style='width:47%;padding-left:7px' >")
                    strbuild.AppendLine("<b>Tickets</b>")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    strbuild.AppendLine("    <b>Group</b> ")
                    strbuild.AppendLine("    </td> ")
                    strbuild.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    strbuild.AppendLine("  <b> Nature of Issue</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("  <td style='width:6%;padding-left:7px' >")
                    strbuild.AppendLine("        <b>Status</b>")
                    strbuild.AppendLine("    </td>")
                    strbuild.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strbuild.AppendLine("  <b>Attachment Count</b> ")
                    strbuild.AppendLine("</td>")
                    strbuild.AppendLine("   </tr>")
                    strbuild.Append("</thead>")
                    ' No grouping is done here: every row gets a serial number counting up from 1
                    ' and the same nine cells as the all-departments layout.
                    For Each dr As DataRow In pdtdata.Rows

                        i = i + 1
                        strbuild.AppendLine("<tr  >")
                        strbuild.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                        strbuild.AppendLine(i.ToString)
                        strbuild.AppendLine("</td>")
                        strbuild.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(dr("CT_SLNO")) Then
                            strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                            strbuild.AppendLine(HtmlText(dr("CT_SLNO")))
                            strbuild.AppendLine("</a>")
                        End If
                        strbuild.AppendLine("  </td>")
                        strbuild.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                        ' The date cell uses the same dd/MM/yyyy formatting as the grouped layout,
                        ' so both report variants print dates identically.
                        If Not IsDBNull(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy")) Then
                            strbuild.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        strbuild.AppendLine("</td>")
                        strbuild.AppendLine("  <td style='width:11%;padding-left:7px'  class='TdBorder'>")
                        If Not IsDBNull(dr("CTC_NAME")) Then
                            strbuild.AppendLine(HtmlText(dr("CTC_NAME")))
                        End If
                        strbuild.AppendLine("   </td>")
                        strbuild.AppendLine(" <td style='width:47%;padding-left:7px' class='TdBorder'>")
                        ' The ChkStatus switch behaves as in the grouped layout: "Y" adds the bold
                        ' subject and the detail divs, and anything else prints the subject alone.
                        If Request("ChkStatus") = "Y" Then
                            strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If
                            strbuild.AppendLine("</div>")
                            strbuild.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(dr("TSC_DETAIL")) Then
                                strbuild.AppendLine(HtmlText(dr("TSC_DETAIL")))
                            End If
                            strbuild.AppendLine("</div>")
                        Else
                            If Not IsDBNull(dr("TSC_SUBJECT")) Then
                                strbuild.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If
                        End If
                        strbuild.AppendLine("    </td>")
                        strbuild.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(dr("SGC_DESC")) Then
                            strbuild.AppendLine(HtmlText(dr("SGC_DESC")))
                        End If
                        strbuild.AppendLine("</td>")
                        strbuild.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(dr("PFC_OPTION")) Then
                            strbuild.AppendLine(HtmlText(dr("PFC_OPTION")))
                        End If
                        strbuild.AppendLine("   </td>")
                        strbuild.AppendLine("    <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(dr("TSC_STATUS")) Then
                            strbuild.AppendLine(HtmlText(dr("TSC_STATUS")))
                        End If
                        strbuild.AppendLine("    </td> ")
                        strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                        If Not IsDBNull(dr("TICKETCOUNT")) Then
                            strbuild.AppendLine(HtmlText(dr("TICKETCOUNT")))
                        End If
                        strbuild.AppendLine("</td>")
                        strbuild.AppendLine("</tr>")

                    Next
                    ' The table is closed after the loop inside the same row-count check that
                    ' opened it.
                    strbuild.AppendLine("</table>")

                End If

            End If

            ' Placeholders are replaced in the decoded template. [FromDate] and [ToDate] show the
            ' request strings as the user sent them, not the converted dates.
            prnthtm = prnthtm.Replace("[FromDate]", HtmlText(fdate))
            prnthtm = prnthtm.Replace("[ToDate]", HtmlText(todate))
            _genfun.ConvertToDate(fdate, fd, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, td, "dd/MM/yyyy")
            ' The report title is fixed text, whichever branch produced the body.
            prnthtm = prnthtm.Replace("[REPOTITLE]", "Department wise Tasks")
            ' The session user name is converted to proper case, so "ADMIN USER" prints as "Admin
            ' User", and then passed through HtmlText.
            prnthtm = prnthtm.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), vbProperCase)))
            ' The printed timestamp uses the server's current time in dd-MMM-yyyy hh:mm tt and is
            ' upper-cased, so a month abbreviation such as Mar becomes MAR and the am/pm marker
            ' prints in capitals.
            prnthtm = prnthtm.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), vbUpperCase))
            ' [Details] is replaced last with the report body. An empty body leaves a page that
            ' holds only the header values already filled in.
            prnthtm = prnthtm.Replace("[Details]", strbuild.ToString)
            ' The page shows the report only when this assignment runs. An exception anywhere
            ' earlier leaves PrintAreaDiv unchanged.
            PrintAreaDiv.InnerHtml = prnthtm
        Catch ex As Exception
            ' The log entry combines the method name obtained by reflection, the exception message
            ' and the raw request URL, and passes the exception object along with it.
            _genfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only the generic Print Failed message through client script. The
            ' exception details go only to the log call above.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
