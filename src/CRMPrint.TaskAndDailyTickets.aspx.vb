Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "TASKSUMMARY"
    ''' <summary>
    ''' Builds the "Task Summary" print: one table with a bold date header row before each run of
    ''' rows that share a ticket date.
    ''' </summary>
    Private Sub CRMTaskSummary()
        ' Any exception in the steps below, such as a missing template file, a date that cannot be
        ' converted, a failed query or a row without one of the expected columns, jumps to the
        ' Catch block. PrintAreaDiv.InnerHtml is assigned only as the last step of the Try, so
        ' this method writes nothing to the page when it fails.
        Try

            ' This empty table is replaced by the query result further down; until then it only
            ' keeps the variable non-Nothing.
            Dim DtTickets As New DataTable
            Dim _report_html As String = ""
            Dim _crmbll As New CrmBLL()
            Dim strsub As New StringBuilder()
            ' Running serial number for the Sl# column. It is incremented in both branches of the
            ' loop, once per data row, and never for a date header row.
            Dim Ticketcount As Integer = 0
            ' Holds the previous row's date as dd/MM/yyyy text. The empty starting value cannot
            ' equal any formatted date, so the first row always opens a header.
            Dim previousDate As String = ""
            ' Both are passed to ConvertToDate and then to the query. A Date that is never
            ' assigned holds Date.MinValue.
            Dim sttDate, endDate As Date
            Dim srvpthtml As String
            Dim fileHtml As System.IO.FileInfo
            Dim ftxt As System.IO.StreamReader

            ' The template is read from disk on every print. Its [FromDate], [ToDate],
            ' [REPOTITLE], [Details], [UserName] and [PrintedDate] placeholders are filled below.
            srvpthtml = Server.MapPath("~") + "/CRM/html/"
            ' FileInfo.OpenText opens the file for UTF-8 reading and throws when the file does not
            ' exist. That exception is caught below and shown as "Print Failed".
            fileHtml = New FileInfo(srvpthtml + "PrintCRMReport.html")
            ftxt = fileHtml.OpenText()
            ' The template is decoded once, before any values are put in. Substituted values are
            ' never decoded, so their encoding survives.
            _report_html = Server.HtmlDecode(ftxt.ReadToEnd())
            ftxt.Close()


            ' fdate and todate are not declared in this method, so they are page fields. They keep
            ' the raw request text for the [FromDate] and [ToDate] placeholders. Request(...)
            ' looks the key up in the query string first, then the form, cookies and server
            ' variables.
            fdate = Request("FrmDt")
            todate = Request("ToDt")

            ' Both request dates must be day first, in dd/MM/yyyy form. "05/03/…" is read as 5
            ' March, not 3 May.
            _genfun.ConvertToDate(Request("FrmDt"), sttDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(Request("ToDt"), endDate, "dd/MM/yyyy")



            ' Called with the decoded template before any placeholder is replaced and before the
            ' ticket query runs.
            HospitalInformationIncReport(_report_html, "P")
            ' Both reports call this query with the same arguments. They differ only in layout.
            DtTickets = _crmbll.GetTicketDetailsReports(sttDate, endDate, "", "", "")

            ' With zero rows no table is built, and [Details] is later replaced with an empty
            ' string. The template is still filled and shown.
            If DtTickets.Rows.Count > 0 Then
                ' Body cell widths are 2+6+11+43+10+8+10+5+5 = 100%. Keep the sum at 100 when
                ' resizing a column.
                strsub.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                ' The nine header cells set the column order that every body row repeats: serial,
                ' ticket number, name, ticket text, department, group, nature of issue, status and
                ' the count column.
                strsub.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                strsub.AppendLine("<tr style='height:32px'>")
                strsub.AppendLine("  <td style='width:2%;padding-left:7px' >")
                strsub.AppendLine("    <b>Sl#</b>")
                strsub.AppendLine("  </td>")

                strsub.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                strsub.AppendLine("     <b>Ticket#</b>")
                strsub.AppendLine("  </td>")


                strsub.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                strsub.AppendLine(" <b>Name</b>")
                strsub.AppendLine("   </td>")


                strsub.AppendLine("     <td style='width:43%;padding-left:7px' >")
                strsub.AppendLine("<b>Tickets</b>")
                strsub.AppendLine("</td>")

                strsub.AppendLine("  <td style='width:10%;padding-left:7px' >")
                strsub.AppendLine("        <b>Department</b>")
                strsub.AppendLine("    </td>")
                strsub.AppendLine("    <td style='width:8%;padding-left:7px'>")
                strsub.AppendLine("    <b>Group</b> ")
                strsub.AppendLine("    </td> ")
                strsub.AppendLine("    <td style='width:10%;padding-left:7px' >")
                strsub.AppendLine("  <b> Nature of Issue</b> ")
                strsub.AppendLine("</td>")

                strsub.AppendLine("    <td style='width:5%;padding-left:7px' >")
                strsub.AppendLine("  <b> Status</b> ")
                strsub.AppendLine("</td>")

                strsub.AppendLine("    <td style='width:5%;padding-left:7px' >")
                strsub.AppendLine("  <b>Attachment Count</b> ")
                strsub.AppendLine("</td>")
                strsub.AppendLine("   </tr>")
                strsub.Append("</thead>")
                ' Each row produces one data row, preceded by a date header row when its date
                ' differs from the previous row's date.
                For Each _rowTick As DataRow In DtTickets.Rows

                    ' Grouping only compares each row's date with the previous row's, so rows must
                    ' arrive ordered by TSD_DATE; a date that reappears after another date gets a
                    ' second header. Dates are compared as dd/MM/yyyy strings, so rows with
                    ' different times on the same day stay in one group.
                    If (previousDate <> _genfun.GetDateString(CType(_rowTick.Item("TSD_DATE"), Date), "dd/MM/yyyy")) Then

                        ' Opens the bold header row for a new date group. The data row for the
                        ' same ticket follows straight after it in this branch.
                        strsub.AppendLine("<tr style='font-weight:bold' >")


                        If Not IsDBNull(_rowTick.Item("TSD_DATE")) Then
                            ' colspan='9' matches the nine columns of the header. Change it if a
                            ' column is added or removed.
                            strsub.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='9'><h3>Date : " & _genfun.GetDateString(CType(_rowTick.Item("TSD_DATE"), Date), "dd/MM/yyyy") & "</h3></td>")
                        End If

                        strsub.AppendLine("</tr>")
                        ' The serial number is not reset when a new date group starts, so Sl# runs
                        ' from 1 to the total row count across all dates.
                        Ticketcount = Ticketcount + 1

                        ' From here to the end of this branch, the cells match the Else branch
                        ' below cell for cell. A column change must be made in both branches, and
                        ' in CRMDailyTickets, or the rows will no longer line up under the header.
                        strsub.AppendLine("<tr  >")

                        strsub.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                        strsub.AppendLine(Ticketcount.ToString())
                        strsub.AppendLine("</td>")

                        strsub.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        ' When a value is DBNull the cell is still written, just left empty, so
                        ' every row keeps all nine cells and its columns stay aligned.
                        If Not IsDBNull(_rowTick.Item("CT_SLNO")) Then
                            ' HttpUtility.HtmlEncode also encodes the single quote, so the ticket
                            ' number cannot end the single-quoted data-slno attribute early.
                            strsub.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(_rowTick.Item("CT_SLNO")) & "' >")
                            ' The link text and the data-slno attribute carry the same encoded
                            ' ticket number. Script that reads data-slno gets the value back as
                            ' plain text, because the browser decodes entities in attributes.
                            strsub.AppendLine(HtmlText(_rowTick.Item("CT_SLNO")))
                            strsub.AppendLine("</a>")
                        End If

                        strsub.AppendLine("  </td>")
                        strsub.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                        ' CTC_NAME fills the Name column.
                        If Not IsDBNull(_rowTick.Item("CTC_NAME")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("CTC_NAME")))
                        End If

                        strsub.AppendLine("   </td>")

                        strsub.AppendLine("</td>")
                        strsub.AppendLine(" <td style='width:43%;padding-left:7px' class='TdBorder'>")

                        ' With "Y" the cell shows the subject in bold and the detail below it. Any
                        ' other value, including a missing parameter, shows the subject only.
                        If Request("ChkStatus") = "Y" Then
                            strsub.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(_rowTick.Item("TSC_SUBJECT")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_SUBJECT")))
                            End If


                            strsub.AppendLine("</div>")

                            strsub.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(_rowTick.Item("TSC_DETAIL")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_DETAIL")))
                            End If
                            strsub.AppendLine("</div>")
                        Else
                            ' Without ChkStatus=Y, TSC_DETAIL is not read at all, so only the
                            ' subject text appears in the Tickets cell.
                            If Not IsDBNull(_rowTick.Item("TSC_SUBJECT")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_SUBJECT")))
                            End If


                        End If
                        strsub.AppendLine("    </td>")
                        strsub.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder'>")
                        ' The column mapping is GRC_DESC to Department, SGC_DESC to Group,
                        ' PFC_OPTION to Nature of Issue and TSC_STATUS to Status. It matches the
                        ' header order above.
                        If Not IsDBNull(_rowTick.Item("GRC_DESC")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("GRC_DESC")))
                        End If
                        strsub.AppendLine("    </td> ")
                        strsub.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(_rowTick.Item("SGC_DESC")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("SGC_DESC")))
                        End If
                        strsub.AppendLine("</td>")
                        strsub.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(_rowTick.Item("PFC_OPTION")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("PFC_OPTION")))
                        End If
                        strsub.AppendLine("   </td>")

                        strsub.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(_rowTick.Item("TSC_STATUS")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("TSC_STATUS")))
                        End If
                        strsub.AppendLine("</td>")

                        ' This cell is right-aligned with extra right padding so the numbers line
                        ' up, unlike the left-aligned text cells.
                        strsub.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        ' The TICKETCOUNT value fills the column headed "Attachment Count".
                        If Not IsDBNull(_rowTick.Item("TICKETCOUNT")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("TICKETCOUNT")))
                        End If
                        strsub.AppendLine("</td>")

                        strsub.AppendLine("</tr>")
                    Else
                        ' This branch handles a row in the same date group as the one before it:
                        ' no header row, only the data row, and the serial keeps counting.
                        Ticketcount = Ticketcount + 1
                        strsub.AppendLine("<tr  >")

                        strsub.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                        strsub.AppendLine(Ticketcount.ToString())
                        strsub.AppendLine("</td>")

                        strsub.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("CT_SLNO")) Then
                            strsub.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(_rowTick.Item("CT_SLNO")) & "' >")
                            strsub.AppendLine(HtmlText(_rowTick.Item("CT_SLNO")))
                            strsub.AppendLine("</a>")
                        End If
                        strsub.AppendLine("  </td>")
                        strsub.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(_rowTick.Item("CTC_NAME")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("CTC_NAME")))
                        End If
                        strsub.AppendLine("   </td>")

                        strsub.AppendLine("</td>")
                        strsub.AppendLine(" <td style='width:43%;padding-left:7px' class='TdBorder'>")

                        ' Same ChkStatus switch as in the first branch. The two must stay
                        ' identical, or rows that open a date group will look different from the
                        ' rows after them.
                        If Request("ChkStatus") = "Y" Then
                            strsub.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(_rowTick.Item("TSC_SUBJECT")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_SUBJECT")))
                            End If


                            strsub.AppendLine("</div>")

                            strsub.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(_rowTick.Item("TSC_DETAIL")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_DETAIL")))
                            End If
                            strsub.AppendLine("</div>")
                        Else
                            If Not IsDBNull(_rowTick.Item("TSC_SUBJECT")) Then
                                strsub.AppendLine(HtmlText(_rowTick.Item("TSC_SUBJECT")))
                            End If


                        End If
                        strsub.AppendLine("    </td>")
                        strsub.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("GRC_DESC")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("GRC_DESC")))
                        End If
                        strsub.AppendLine("    </td> ")
                        strsub.AppendLine("    <td style='width:8%;padding-left:7px'  class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("SGC_DESC")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("SGC_DESC")))
                        End If
                        strsub.AppendLine("</td>")

                        strsub.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("PFC_OPTION")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("PFC_OPTION")))
                        End If
                        strsub.AppendLine("   </td>")

                        strsub.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("TSC_STATUS")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("TSC_STATUS")))
                        End If
                        strsub.AppendLine("</td>")
                        strsub.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                        If Not IsDBNull(_rowTick.Item("TICKETCOUNT")) Then
                            strsub.AppendLine(HtmlText(_rowTick.Item("TICKETCOUNT")))
                        End If
                        strsub.AppendLine("</td>")

                        strsub.AppendLine("</tr>")


                    End If

                    ' Set after every row, so the next row is compared with this one. It starts as
                    ' "", so the first row always opens a date group.
                    previousDate = _genfun.GetDateString(CType(_rowTick.Item("TSD_DATE"), Date), "dd/MM/yyyy")

                Next

                ' The table is closed only inside the row-count check. The zero-row case therefore
                ' never leaves an unclosed tag in [Details].
                strsub.AppendLine("</table>")
            End If
            ' String.Replace changes every occurrence, so a placeholder can appear more than once
            ' in the template. The raw request text is encoded before it is shown.
            _report_html = _report_html.Replace("[FromDate]", HtmlText(fdate))
            _report_html = _report_html.Replace("[ToDate]", HtmlText(todate))
            ' These conversions run again after the ticket query has already used sttDate and
            ' endDate. Nothing later in this method reads those two variables.
            _genfun.ConvertToDate(fdate, sttDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, endDate, "dd/MM/yyyy")
            ' The title is the only fixed text that tells the two reports apart in the shared
            ' template.
            _report_html = _report_html.Replace("[REPOTITLE]", "Task Summary")
            ' ProperCase capitalises the first letter of each word and lowercases the rest.
            _report_html = _report_html.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' The timestamp comes from the server clock and uses a 12-hour clock with AM/PM.
            ' Uppercasing turns the month abbreviation and the AM/PM marker into capitals. It is
            ' not passed through HtmlText, since no request or database text goes into it.
            _report_html = _report_html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' [Details] is replaced last. Ticket text that happens to contain "[UserName]" or
            ' another placeholder was not present during the earlier replacements, so it stays
            ' literal. Moving this line earlier would let those later replacements rewrite ticket
            ' data.
            _report_html = _report_html.Replace("[Details]", strsub.ToString())

            ' InnerHtml writes the string as raw markup. Any value that reaches it without going
            ' through HtmlText is rendered as HTML.
            PrintAreaDiv.InnerHtml = _report_html
        Catch ex As Exception

            ' The log gets the method name, exception and raw URL. The user only sees a generic
            ' message, with no exception detail.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees the error through the client-side ShowError function, so that function
            ' must exist on the rendered page for the message to appear.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the "Daily Task" print: the same columns and query as the task summary, but as one
    ''' flat list in a tbody with no date headers. Rows are numbered 1 to N.
    ''' </summary>
    Private Sub CRMDailyTickets()
        ' Same steps as CRMTaskSummary: read the template, convert the request dates, run the
        ' query, build a table and fill the placeholders. Only the table layout and the title
        ' differ. As there, the page's InnerHtml is set only when every step succeeds.
        Try

            Dim DtTickets As New DataTable
            Dim _report_html As String = ""
            Dim _crmbll As New CrmBLL()
            Dim strsub As New StringBuilder()
            Dim Ticketcount As Integer = 0
            Dim sttDate, endDate As Date
            Dim srvpthtml As String
            Dim fileHtml As System.IO.FileInfo
            Dim ftxt As System.IO.StreamReader

            ' This is the same template file the summary uses, so an edit to PrintCRMReport.html
            ' changes both prints.
            srvpthtml = Server.MapPath("~") + "/CRM/html/"
            fileHtml = New FileInfo(srvpthtml + "PrintCRMReport.html")
            ftxt = fileHtml.OpenText()
            _report_html = Server.HtmlDecode(ftxt.ReadToEnd())
            ftxt.Close()
            fdate = Request("FrmDt")
            todate = Request("ToDt")

            ' The dates must be in day-first dd/MM/yyyy form, exactly as for the summary.
            _genfun.ConvertToDate(Request("FrmDt"), sttDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(Request("ToDt"), endDate, "dd/MM/yyyy")

            HospitalInformationIncReport(_report_html, "P")
            DtTickets = _crmbll.GetTicketDetailsReports(sttDate, endDate, "", "", "")

            ' With no rows, [Details] becomes an empty string and the template is shown without a
            ' table, as in the summary.
            If DtTickets.Rows.Count > 0 Then
                strsub.AppendLine("<table id='tblDailyStatus' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                strsub.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                strsub.AppendLine("<tr style='height:32px'>")
                strsub.AppendLine("  <td style='width:2%;padding-left:7px' >")
                strsub.AppendLine("    <b>Sl#</b>")
                strsub.AppendLine("  </td>")

                strsub.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                strsub.AppendLine("     <b>Ticket#</b>")
                strsub.AppendLine("  </td>")


                strsub.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                strsub.AppendLine(" <b>Name</b>")
                strsub.AppendLine("   </td>")


                strsub.AppendLine("     <td style='width:42%;padding-left:7px' >")
                strsub.AppendLine("<b>Tickets</b>")
                strsub.AppendLine("</td>")

                strsub.AppendLine("  <td style='width:10%;padding-left:7px' >")
                strsub.AppendLine("        <b>Department</b>")
                strsub.AppendLine("    </td>")
                strsub.AppendLine("    <td style='width:8%;padding-left:7px'>")
                strsub.AppendLine("    <b>Group</b> ")
                strsub.AppendLine("    </td> ")
                strsub.AppendLine("    <td style='width:10%;padding-left:7px' >")
                strsub.AppendLine("  <b> Nature of Issue</b> ")
                strsub.AppendLine("</td>")

                strsub.AppendLine("    <td style='width:6%;padding-left:7px' >")
                strsub.AppendLine("  <b> Status</b> ")
                strsub.AppendLine("</td>")

                strsub.AppendLine("    <td style='width:5%;padding-left:7px' >")
                strsub.AppendLine("  <b>Attachment Count</b> ")
                strsub.AppendLine("</td>")
                strsub.AppendLine("   </tr>")
                strsub.Append("</thead>")
                ' Unlike the summary, the body rows here are wrapped in an explicit tbody.
                strsub.AppendLine("<tbody>")
                ' Ticketcount always equals i + 1 here.
                For i As Integer = 0 To DtTickets.Rows.Count - 1
                    ' The serial number is one-based and counts across all rows, because nothing
                    ' here groups the rows.
                    Ticketcount = Ticketcount + 1
                    strsub.AppendLine("<tr   >")
                    strsub.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder' >")
                    strsub.AppendLine(Ticketcount.ToString())
                    strsub.AppendLine("</td>")

                    strsub.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                    ' The rows are read by index rather than with For Each, but every cell reads
                    ' the same columns as the summary, in the same order.
                    If Not IsDBNull(DtTickets.Rows(i).Item("CT_SLNO")) Then
                        strsub.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(DtTickets.Rows(i).Item("CT_SLNO")) & "' >")
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("CT_SLNO")))
                        strsub.AppendLine("</a>")
                    End If

                    strsub.AppendLine("  </td>")
                    ' CTC_NAME fills the Name column, as in the summary.
                    strsub.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder'  >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("CTC_NAME")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("CTC_NAME")))
                    End If
                    strsub.AppendLine("   </td>")

                    strsub.AppendLine("</td>")
                    ' Body cell widths here are 2+6+11+42+10+8+10+6+5 = 100%. The Tickets column
                    ' is one point narrower than in the summary and Status one point wider.
                    strsub.AppendLine(" <td style='width:42%;padding-left:7px' class='TdBorder' >")

                    ' ChkStatus=Y adds the detail text under the bold subject. Any other value, or
                    ' no value, shows the subject only.
                    If Request("ChkStatus") = "Y" Then
                        strsub.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                        If Not IsDBNull(DtTickets.Rows(i).Item("TSC_SUBJECT")) Then
                            strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("TSC_SUBJECT")))
                        End If


                        strsub.AppendLine("</div>")

                        ' The detail block here is justified, which the summary's detail block is
                        ' not.
                        strsub.AppendLine("<div style='padding-bottom:2px;text-align:justify' >")
                        If Not IsDBNull(DtTickets.Rows(i).Item("TSC_DETAIL")) Then
                            strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("TSC_DETAIL")))
                        End If
                        strsub.AppendLine("</div>")
                    Else
                        If Not IsDBNull(DtTickets.Rows(i).Item("TSC_SUBJECT")) Then
                            strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("TSC_SUBJECT")))
                        End If


                    End If
                    strsub.AppendLine("    </td>")
                    ' GRC_DESC fills Department, SGC_DESC fills Group and PFC_OPTION fills Nature
                    ' of Issue, in the same order as the header cells above.
                    strsub.AppendLine("    <td style='width:10%;padding-left:7px' class='TdBorder' >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("GRC_DESC")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("GRC_DESC")))
                    End If
                    strsub.AppendLine("    </td> ")
                    strsub.AppendLine("    <td style='width:8%;padding-left:7px;'  class='TdBorder' >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("SGC_DESC")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("SGC_DESC")))
                    End If
                    strsub.AppendLine("</td>")


                    strsub.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("PFC_OPTION")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("PFC_OPTION")))
                    End If
                    strsub.AppendLine("   </td>")


                    ' Status is 6% wide here against 5% in the summary, matching the 6% header
                    ' cell of this table.
                    strsub.AppendLine("    <td style='width:6%;padding-left:7px' class='TdBorder'  >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("TSC_STATUS")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("TSC_STATUS")))
                    End If
                    strsub.AppendLine("</td>")

                    ' The right-aligned count cell takes TICKETCOUNT, the same column the summary
                    ' shows under "Attachment Count".
                    strsub.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                    If Not IsDBNull(DtTickets.Rows(i).Item("TICKETCOUNT")) Then
                        strsub.AppendLine(HtmlText(DtTickets.Rows(i).Item("TICKETCOUNT")))
                    End If
                    strsub.AppendLine("</td>")

                    strsub.AppendLine("</tr>")
                Next


                ' tbody and table are closed only when rows exist, mirroring the row-count check
                ' above.
                strsub.AppendLine("</tbody>")
                strsub.AppendLine("</table>")
            End If
            ' The display dates come from the raw request text, HTML-encoded, not from the
            ' converted Date values. What the user typed is what appears in the header.
            _report_html = _report_html.Replace("[FromDate]", HtmlText(fdate))
            _report_html = _report_html.Replace("[ToDate]", HtmlText(todate))
            _genfun.ConvertToDate(fdate, sttDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, endDate, "dd/MM/yyyy")
            ' Apart from the table layout, this title is the only difference in the output of the
            ' two reports.
            _report_html = _report_html.Replace("[REPOTITLE]", "Daily Task")
            ' The session user name is proper-cased first and then encoded. Encoding runs after
            ' the case change, so entity names are not altered by it.
            _report_html = _report_html.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            _report_html = _report_html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' As in the summary, [Details] goes in last, so placeholder-like text inside ticket
            ' data is never replaced.
            _report_html = _report_html.Replace("[Details]", strsub.ToString())

            PrintAreaDiv.InnerHtml = _report_html
        Catch ex As Exception

            ' GetCurrentMethod returns the running method, so the log entry names CRMDailyTickets
            ' here, even though the line is the same as the summary's.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Every database value goes through here before it reaches InnerHtml. Convert.ToString turns
    ''' Nothing and DBNull into "", so this never returns Nothing.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        ' For example, "O'Brien & Co <IT>" becomes "O&#39;Brien &amp; Co &lt;IT&gt;".
        ' Convert.ToString formats numbers and dates with the current culture. Values therefore
        ' appear as the server's culture writes them, not in a fixed format.
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

End Class
