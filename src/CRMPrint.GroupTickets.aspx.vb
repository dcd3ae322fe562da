Imports System.Threading
Imports System.Web
Imports Telerik.Web.UI
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports Cylaza.Mediware.CAS.Core

Partial Public Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Group wise Reports "
    ''' <summary>
    ''' Builds the printable group-wise ticket report from the request values FrmDt, ToDt, Type,
    ''' ddlValue and ChkStatus, fills the PrintCRMReport.html template and puts the result in
    ''' PrintAreaDiv. HospitalInformationIncReport supplies the hospital header, and the ticket
    ''' table is built in strHtml. The template's placeholders are replaced only after that table is
    ''' complete. Any exception raised inside the Try, from a missing template to an empty hospital
    ''' table, is logged and shown to the user as a generic print failure.
    ''' </summary>
    Private Sub GroupwiseTickets()
        Try
            ' Filled by GetTicketDetailsReports in whichever branch runs; an empty table leaves
            ' the details section empty.
            Dim _dt As New DataTable


            Dim htmlstring = ""
            Dim _crm As New CrmBLL
            Dim strHtml As New StringBuilder
            ' Serial number for the first column. It is never reset, so in the grouped listing
            ' numbering runs on across groups: two rows in the first group are 1 and 2, and the
            ' next group's first row is 3.
            Dim slno = 0
            ' Holds the SG_CODE of the previous row so the grouped loop can tell when a new group
            ' starts. It starts as "", so the first row opens a group unless its own SG_CODE is
            ' empty or null.
            Dim _SG_CODE As String = ""
            Dim filter As String = ""
            Dim agentCode As String = ""
            Dim filterPath As String
            ' The template lives under the application root in CRM/html; MapPath("~") gives the
            ' physical root folder.
            filterPath = Server.MapPath("~") & "/CRM/html/"
            Dim fl_info As New System.IO.FileInfo(filterPath & "PrintCRMReport.html")
            Dim file_reader As System.IO.StreamReader = fl_info.OpenText
            ' The template is decoded before any placeholder is replaced, so decoding touches only
            ' the template text and never the values inserted later.
            htmlstring = Server.HtmlDecode(file_reader.ReadToEnd())
            file_reader.Close()
            'Fill all record start
            Dim _fromDate As Date
            Dim _toDate As Date
            ' fdate and todate keep the raw request strings; they are used both for parsing and
            ' for the printed date range.
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            ' Both request dates are read day first, so 05/03 means the fifth day of the third
            ' month, not the third day of the fifth.
            _genfun.ConvertToDate(fdate, _fromDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, _toDate, "dd/MM/yyyy")
            ' type goes to GetTicketDetailsReports unchanged in both branches.
            Dim type As String = Request("Type")
            ' Only Type "Group" together with ddlValue "ALL" gives the listing of every group with
            ' group header rows. Every other combination, including a different Type, goes to the
            ' single-group branch and filters on ddlValue.
            If Request("Type") = "Group" And Request("ddlValue") = "ALL" Then
                ' Passing "P" makes HospitalInformationIncReport include the third and fourth
                ' address lines when it fills the hospital placeholders in htmlstring by
                ' reference.
                HospitalInformationIncReport(htmlstring, "P")
                filter = ""

                ' agentCode and filter are both empty here, so only the dates and type are passed
                ' to narrow the query.
                _dt = _crm.GetTicketDetailsReports(_fromDate, _toDate, agentCode, filter, type)
                ' With no rows, strHtml stays empty and [Details] is later replaced by "", so the
                ' page still shows its header.
                If _dt.Rows.Count > 0 Then
                    ' This header has nine columns whose widths add up to 100 percent
                    ' (2+6+5+11+47+8+10+6+5). The group rows use colspan 9 to span them, so adding
                    ' or removing a column means changing both. The same header is repeated in the
                    ' single-group branch.
                    strHtml.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    strHtml.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    strHtml.AppendLine("<tr style='height:32px'>")
                    strHtml.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    strHtml.AppendLine("    <b>Sl#</b>")
                    strHtml.AppendLine("  </td>")
                    strHtml.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    strHtml.AppendLine("     <b>Ticket#</b>")
                    strHtml.AppendLine("  </td>")
                    strHtml.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strHtml.AppendLine("  <b> Date</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    strHtml.AppendLine(" <b>Name</b>")
                    strHtml.AppendLine("   </td>")
                    strHtml.AppendLine("     <td style='width:47%;padding-left:7px' >")
                    strHtml.AppendLine("<b>Tickets</b>")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    strHtml.AppendLine("    <b>Department</b> ")
                    strHtml.AppendLine("    </td> ")
                    strHtml.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    strHtml.AppendLine("  <b> Nature of Issue</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("  <td style='width:6%;padding-left:7px' >")
                    strHtml.AppendLine("        <b>Status</b>")
                    strHtml.AppendLine("    </td>")
                    strHtml.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strHtml.AppendLine("  <b>Attachment Count</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("   </tr>")
                    strHtml.Append("</thead>")
                    ' Rows are written in the order GetTicketDetailsReports returns them; the loop
                    ' does no sorting of its own.
                    For Each oRowx As DataRow In _dt.Rows
                        ' A group row is written whenever SG_CODE differs from the previous row's.
                        ' For rows with codes A, A, B, a header appears before the first and the
                        ' third row. Headers follow runs of equal codes, so a group whose rows are
                        ' not adjacent gets its header more than once. A null SG_CODE compares as
                        ' "".
                        If _SG_CODE <> oRowx("SG_CODE").ToString Then
                            strHtml.AppendLine("<tr style='font-weight:bold' >")

                            ' The group row is opened and closed even when SGC_DESC is null, which
                            ' leaves an empty row in that case.
                            If Not IsDBNull(oRowx("SGC_DESC")) Then
                                strHtml.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='9'><h3>Group: " & HtmlText(oRowx("SGC_DESC")) & "</h3></td>")

                            End If
                            strHtml.AppendLine("</tr>")
                            ' The first ticket of a new group is written right after its group
                            ' row. This body matches the Else branch below cell for cell, so
                            ' column changes must be made in both.
                            slno += 1
                            strHtml.AppendLine("<tr  >")
                            strHtml.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            strHtml.AppendLine(slno.ToString)
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            ' Each optional value is written only when it is not null; otherwise
                            ' the cell stays empty, so the nine-column layout is kept.
                            If Not IsDBNull(oRowx("CT_SLNO")) Then
                                ' The ticket number goes both into the data-slno attribute and
                                ' into the visible text of an anchor with class IdCtslno.
                                strHtml.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(oRowx("CT_SLNO")) & "' >")
                                strHtml.AppendLine(HtmlText(oRowx("CT_SLNO")))
                                strHtml.AppendLine("</a>")
                            End If
                            strHtml.AppendLine("  </td>")
                            strHtml.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy")) Then
                                strHtml.AppendLine(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(oRowx("CTC_NAME")) Then
                                strHtml.AppendLine(HtmlText(oRowx("CTC_NAME")))
                            End If
                            strHtml.AppendLine("   </td>")
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine(" <td style='width:47%;padding-left:7px' class='TdBorder'>")
                            ' When ChkStatus is "Y", the subject prints in bold with the detail
                            ' beneath it. Any other value prints only the subject, and the detail
                            ' is not shown.
                            If Request("ChkStatus") = "Y" Then

                                strHtml.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                                    strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                                End If
                                strHtml.AppendLine("</div>")
                                strHtml.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(oRowx("TSC_DETAIL")) Then
                                    strHtml.AppendLine(HtmlText(oRowx("TSC_DETAIL")))
                                End If
                                strHtml.AppendLine("</div>")
                            ElseIf Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                            End If

                            strHtml.AppendLine("    </td>")
                            strHtml.AppendLine("    <td style='width:8%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(oRowx("GRC_DESC")) Then
                                strHtml.AppendLine(HtmlText(oRowx("GRC_DESC")))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("<td style='width:10%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(oRowx("PFC_OPTION")) Then
                                strHtml.AppendLine(HtmlText(oRowx("PFC_OPTION")))
                            End If
                            strHtml.AppendLine("   </td>")
                            strHtml.AppendLine("    <td style='width:6%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(oRowx("TSC_STATUS")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_STATUS")))
                            End If
                            strHtml.AppendLine("    </td> ")
                            strHtml.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            ' TICKETCOUNT is written under the Attachment Count heading, right
                            ' aligned, without passing through HtmlText.
                            If Not IsDBNull(oRowx("TICKETCOUNT")) Then
                                strHtml.AppendLine(oRowx("TICKETCOUNT"))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("</tr>")
                        Else
                            ' Same group as the previous row: only the ticket row is written, with
                            ' no group row above it.
                            slno += 1
                            strHtml.AppendLine("<tr  >")
                            strHtml.AppendLine("<td   style='width:2%;padding-left:7px' class='TdBorder'>")
                            strHtml.AppendLine(slno.ToString)
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(oRowx("CT_SLNO")) Then
                                strHtml.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(oRowx("CT_SLNO")) & "' >")
                                strHtml.AppendLine(HtmlText(oRowx("CT_SLNO")))
                                strHtml.AppendLine("</a>")
                            End If
                            strHtml.AppendLine("  </td>")
                            strHtml.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'>")
                            If Not IsDBNull(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy")) Then
                                strHtml.AppendLine(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("  <td style='width:11%;padding-left:7px' class='TdBorder' >")
                            If Not IsDBNull(oRowx("CTC_NAME")) Then
                                strHtml.AppendLine(HtmlText(oRowx("CTC_NAME")))
                            End If
                            strHtml.AppendLine("   </td>")
                            strHtml.AppendLine(" <td style='width:47%;padding-left:5px' class='TdBorder'>")
                            If Request("ChkStatus") = "Y" Then

                                strHtml.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                                    strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                                End If
                                strHtml.AppendLine("</div>")
                                strHtml.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(oRowx("TSC_DETAIL")) Then
                                    strHtml.AppendLine(HtmlText(oRowx("TSC_DETAIL")))
                                End If
                                strHtml.AppendLine("</div>")
                            ElseIf Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                            End If

                            strHtml.AppendLine("    </td>")
                            strHtml.AppendLine("    <td style='width:8%;padding-left:7px'  class='TdBorder'  >")
                            If Not IsDBNull(oRowx("GRC_DESC")) Then
                                strHtml.AppendLine(HtmlText(oRowx("GRC_DESC")))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("<td style='width:10%;padding-left:7x' class='TdBorder'  >")
                            If Not IsDBNull(oRowx("PFC_OPTION")) Then
                                strHtml.AppendLine(HtmlText(oRowx("PFC_OPTION")))
                            End If
                            strHtml.AppendLine("   </td>")
                            strHtml.AppendLine("    <td style='width:6%;padding-left:7px'  class='TdBorder' >")
                            If Not IsDBNull(oRowx("TSC_STATUS")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_STATUS")))
                            End If
                            strHtml.AppendLine("    </td> ")
                            strHtml.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'  >")
                            If Not IsDBNull(oRowx("TICKETCOUNT")) Then
                                strHtml.AppendLine(oRowx("TICKETCOUNT"))
                            End If
                            strHtml.AppendLine("</td>")
                            strHtml.AppendLine("</tr>")
                        End If
                        ' Updated after every row, whichever branch ran, so the next row is
                        ' compared with this one.
                        _SG_CODE = oRowx("SG_CODE").ToString
                    Next
                    ' Closes the single table that holds all groups and their rows.
                    strHtml.AppendLine("</table>")
                End If
            Else
                ' Single-group filter. Each single quote in ddlValue is doubled before the value
                ' is wrapped in quotes, so O'K becomes 'O''K'. The clause starts with AND and is
                ' passed to GetTicketDetailsReports as its filter argument.
                filter = "AND CRMTICKETS.SG_CODE ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                HospitalInformationIncReport(htmlstring, "P")
                ' Same call as in the grouped branch, but with the filter clause and an empty
                ' agentCode.
                _dt = _crm.GetTicketDetailsReports(_fromDate, _toDate, agentCode, filter, type)

                ' With no rows, neither the group caption nor the table is written.
                If _dt.Rows.Count > 0 Then
                    ' A caption table above the detail table names the selected group.
                    strHtml.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    strHtml.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    strHtml.AppendLine(" <td style='width:7%'>Group :</td>")
                    strHtml.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' The group name is read from the first row alone; later rows are not checked.
                    If Not IsDBNull(_dt.Rows(0)("SGC_DESC")) Then
                        strHtml.AppendLine(HtmlText(_dt.Rows(0)("SGC_DESC")))
                    End If
                    strHtml.AppendLine("</b></td>")
                    strHtml.AppendLine("</table></div>")
                    ' Same nine-column header as in the grouped branch, with no group rows beneath
                    ' it.
                    strHtml.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    strHtml.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    strHtml.AppendLine("<tr style='height:32px'>")
                    strHtml.AppendLine("  <td style='width:2%;padding-left:7px' >")
                    strHtml.AppendLine("    <b>Sl#</b>")
                    strHtml.AppendLine("  </td>")
                    strHtml.AppendLine(" <td style='width:6%;padding-left:7px'   >")
                    strHtml.AppendLine("     <b>Ticket#</b>")
                    strHtml.AppendLine("  </td>")
                    strHtml.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strHtml.AppendLine("  <b> Date</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine(" <td style='width:11%;padding-left:7px'   >")
                    strHtml.AppendLine(" <b>Name</b>")
                    strHtml.AppendLine("   </td>")
                    strHtml.AppendLine("     <td style='width:47%;padding-left:7px' >")
                    strHtml.AppendLine("<b>Tickets</b>")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("    <td style='width:8%;padding-left:7px'>")
                    strHtml.AppendLine("    <b>Department</b> ")
                    strHtml.AppendLine("    </td> ")
                    strHtml.AppendLine("    <td style='width:10%;padding-left:7px' >")
                    strHtml.AppendLine("  <b> Nature of Issue</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("  <td style='width:6%;padding-left:7px' >")
                    strHtml.AppendLine("        <b>Status</b>")
                    strHtml.AppendLine("    </td>")
                    strHtml.AppendLine("    <td style='width:5%;padding-left:7px' >")
                    strHtml.AppendLine("  <b>Attachment Count</b> ")
                    strHtml.AppendLine("</td>")
                    strHtml.AppendLine("   </tr>")
                    strHtml.Append("</thead>")
                    ' No group rows here: every row gets the same plain markup, and slno counts
                    ' from 1.
                    For Each oRowx As DataRow In _dt.Rows

                        slno += 1
                        strHtml.AppendLine("<tr  >")
                        strHtml.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder' >")
                        strHtml.AppendLine(slno.ToString)
                        strHtml.AppendLine("</td>")
                        strHtml.AppendLine(" <td style='width:6%;padding-left:7px' class='TdBorder' >")
                        If Not IsDBNull(oRowx("CT_SLNO")) Then
                            strHtml.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(oRowx("CT_SLNO")) & "' >")
                            strHtml.AppendLine(HtmlText(oRowx("CT_SLNO")))
                            strHtml.AppendLine("</a>")
                        End If
                        strHtml.AppendLine("  </td>")
                        strHtml.AppendLine("    <td style='width:5%;padding-left:7px' class='TdBorder'  >")
                        If Not IsDBNull(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy")) Then
                            strHtml.AppendLine(_genfun.GetDateString(oRowx("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        strHtml.AppendLine("</td>")
                        strHtml.AppendLine("  <td style='width:11%;padding-left:7px'  class='TdBorder'  >")
                        If Not IsDBNull(oRowx("CTC_NAME")) Then
                            strHtml.AppendLine(HtmlText(oRowx("CTC_NAME")))
                        End If
                        strHtml.AppendLine("   </td>")
                        strHtml.AppendLine("</td>")
                        strHtml.AppendLine(" <td style='width:47%;padding-left:7px' class='TdBorder'>")
                        ' Same ChkStatus rule as in the grouped branch: subject plus detail for
                        ' "Y", subject only otherwise.
                        If Request("ChkStatus") = "Y" Then

                            strHtml.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                            End If
                            strHtml.AppendLine("</div>")
                            strHtml.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(oRowx("TSC_DETAIL")) Then
                                strHtml.AppendLine(HtmlText(oRowx("TSC_DETAIL")))
                            End If
                            strHtml.AppendLine("</div>")
                        ElseIf Not IsDBNull(oRowx("TSC_SUBJECT")) Then
                            strHtml.AppendLine(HtmlText(oRowx("TSC_SUBJECT")))
                        End If

                        strHtml.AppendLine("    </td>")
                        strHtml.AppendLine("    <td style='width:8%;padding-left:7px'  class='TdBorder'  >")
                        If Not IsDBNull(oRowx("GRC_DESC")) Then
                            strHtml.AppendLine(HtmlText(oRowx("GRC_DESC")))
                        End If
                        strHtml.AppendLine("</td>")
                        strHtml.AppendLine("<td style='width:10%;padding-left:7px'  class='TdBorder' >")
                        If Not IsDBNull(oRowx("PFC_OPTION")) Then
                            strHtml.AppendLine(HtmlText(oRowx("PFC_OPTION")))
                        End If
                        strHtml.AppendLine("   </td>")
                        strHtml.AppendLine("    <td style='width:5%;padding-left:7px'  class='TdBorder' >")
                        If Not IsDBNull(oRowx("TSC_STATUS")) Then
                            strHtml.AppendLine(HtmlText(oRowx("TSC_STATUS")))
                        End If
                        strHtml.AppendLine("    </td> ")
                        strHtml.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px'  class='TdBorder'  >")
                        ' As in the grouped branch, the count is written without passing through
                        ' HtmlText.
                        If Not IsDBNull(oRowx("TICKETCOUNT")) Then
                            strHtml.AppendLine(oRowx("TICKETCOUNT"))
                        End If
                        strHtml.AppendLine("</td>")
                        strHtml.AppendLine("</tr>")

                    Next
                    ' Closes the table after the last row.
                    strHtml.AppendLine("</table>")
                End If
            End If

            ' The From and To placeholders show the encoded raw request strings, not the parsed
            ' dates, so the printed range is exactly what the caller sent.
            htmlstring = htmlstring.Replace("[FromDate]", HttpUtility.HtmlEncode(fdate))
            htmlstring = htmlstring.Replace("[ToDate]", HttpUtility.HtmlEncode(todate))
            _genfun.ConvertToDate(fdate, _fromDate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, _toDate, "dd/MM/yyyy")
            ' Fixed title for this report.
            htmlstring = htmlstring.Replace("[REPOTITLE]", "Group wise Tasks")
            ' ProperCase turns a session name such as "ADMIN USER" into "Admin User".
            htmlstring = htmlstring.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            ' The print time uses a 12-hour clock with AM or PM, and Uppercase turns the month
            ' abbreviation into capitals.
            htmlstring = htmlstring.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' [Details] is replaced last, so placeholder-like text inside ticket data, such as
            ' "[UserName]", stays as written instead of being replaced by the earlier calls.
            htmlstring = htmlstring.Replace("[Details]", strHtml.ToString)
            ' The finished page goes into PrintAreaDiv as raw markup.
            PrintAreaDiv.InnerHtml = htmlstring

        Catch ex As Exception
            ' The log entry carries the method name, the message and the raw URL along with the
            ' exception itself.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only a generic failure message, never the exception text.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub



#End Region
End Class
