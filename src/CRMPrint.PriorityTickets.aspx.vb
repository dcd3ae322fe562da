Imports System.Web
Imports System.IO
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page

#Region "Ticket Priority wise"

    ''' <summary>
    ''' Builds the printable priority-wise ticket report: it loads an HTML template, fills a details
    ''' table from GetTicketDetailsReports for the requested date range, then substitutes
    ''' placeholders and writes the finished markup into PrintAreaDiv. Query-string inputs are Type,
    ''' FrmDt, ToDt, ddlValue and ChkStatus; ddlValue "ALL" with Type "Priority" gives one table
    ''' grouped by priority, and any other combination gives a report for the single priority code
    ''' in ddlValue.
    ''' </summary>
    Private Sub PrioritywiseTickets()
        Try
            Dim objData As DataTable = New DataTable
            Dim html As String = ""
            ' The CrmBLL instance supplies the ticket rows; both branches below call it with the
            ' same date range, the always-empty AgentCode and the raw Type value, so they differ
            ' only in WhereCond.
            Dim objCrm As New CrmBLL

            Dim Strbuild As StringBuilder = New StringBuilder()
            ' Running serial number for the Sl# column; it is never reset, so in the grouped
            ' report numbering continues across priority groups rather than restarting at 1 under
            ' each heading.
            Dim i4 As Integer = 0

            ' Holds the CP_CODE of the previous row so the grouped loop can tell when a new
            ' priority starts; starting it as an empty string is what makes the first row normally
            ' get a heading.
            Dim PriorityCode As String = ""
            Dim WhereCond As String = ""
            Dim AgentCode As String = ""


            Dim strpath As String
            ' The template is read from the CRM/html folder under the application root, so the
            ' report fails into the Catch block if that file is absent.
            strpath = Server.MapPath("~") + "/CRM/html/"
            Dim fi = New FileInfo(strpath & "PrintCRMReport.html")
            Dim Reader As StreamReader

            Reader = fi.OpenText()
            ' The whole template is HTML-decoded once on load, and its placeholders such as
            ' [Details] and [FromDate] are replaced further down.
            html = Server.HtmlDecode(Reader.ReadToEnd())
            Reader.Close()

            ' Type is passed through unchanged to the data call; the branch test below reads
            ' Request("Type") again directly rather than this variable.
            Dim Type As String = Request("Type")

            ' fdate and todate are page-level fields holding the raw dd/MM/yyyy strings; the same
            ' strings are printed back into the template at the end.
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            Dim frdate As Date
            Dim ftodate As Date
            ' The text dates are handed to ConvertToDate with frdate and ftodate and the
            ' dd/MM/yyyy pattern; those two Date variables are the range sent to the query.
            _genfun.ConvertToDate(fdate, frdate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, ftodate, "dd/MM/yyyy")
            ' VB's And evaluates both tests; a missing Type or ddlValue compares as an empty
            ' string, so absent parameters never reach the grouped branch and fall into the
            ' single-priority branch.
            If Request("Type") = "Priority" And Request("ddlValue") = "ALL" Then

                ' Called with the template and the "P" code before any table markup is built, in
                ' both branches.
                HospitalInformationIncReport(html, "P")
                ' An empty condition means no priority filter, so every priority in the date range
                ' comes back in one result set.
                WhereCond = ""
                objData = objCrm.GetTicketDetailsReports(frdate, ftodate, AgentCode, WhereCond, Type)
                ' With no rows, Strbuild stays empty and [Details] is later replaced by nothing,
                ' while the header placeholders are still filled.
                If (objData.Rows.Count > 0) Then
                    ' The header defines ten columns; the priority heading rows below use
                    ' colspan='10', so adding or removing a column needs that span changed too.
                    Strbuild.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    Strbuild.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    Strbuild.AppendLine("<tr style='height:32px'>")
                    Strbuild.AppendLine("  <td style='width:2%;padding-left:5px' >")
                    Strbuild.AppendLine("    <b>Sl#</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:5%;padding-left:5px'   >")
                    Strbuild.AppendLine("     <b>Ticket#</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:5%;padding-left:5px'   >")
                    Strbuild.AppendLine("     <b>Date</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:10%;padding-left:5px'   >")
                    Strbuild.AppendLine(" <b>Name</b>")
                    Strbuild.AppendLine("   </td>")
                    Strbuild.AppendLine("     <td style='width:42%;padding-left:5px' >")
                    Strbuild.AppendLine("<b>Tickets</b>")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("  <td style='width:9%;padding-left:5px' >")
                    Strbuild.AppendLine("        <b>Department</b>")
                    Strbuild.AppendLine("    </td>")
                    Strbuild.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    Strbuild.AppendLine("    <b>Group</b> ")
                    Strbuild.AppendLine("    </td> ")
                    Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b> Nature of Issue</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b> Status</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b>Attachment Count</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("   </tr>")
                    Strbuild.Append("</thead>")

                    ' Grouping depends on the rows arriving ordered by CP_CODE: rows with codes A,
                    ' A, B produce heading A, rows 1 and 2, heading B, row 3, but A, B, A would
                    ' print a second A heading.
                    For Each R1 As DataRow In objData.Rows
                        ' A row whose CP_CODE differs from the previous one gets a bold heading
                        ' row before its data row; the Else branch emits the same data row without
                        ' a heading.
                        If (PriorityCode <> R1("CP_CODE").ToString()) Then
                            Strbuild.AppendLine("<tr style='font-weight:bold' >")
                            ' If CPC_PRIORITY is null the heading row is still opened and closed,
                            ' leaving an empty bold row in the table.
                            If IsDBNull(R1("CPC_PRIORITY")) = False Then
                                Strbuild.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='10'><h3>Priority : " & HtmlText(R1("CPC_PRIORITY")) & "</h3></td>")
                            End If
                            Strbuild.AppendLine("</tr>")
                            ' The data row following a heading is written here with the same cell
                            ' layout as the Else branch, so a change to one copy must be repeated
                            ' in the other and in the single-priority loop.
                            i4 = i4 + 1
                            Strbuild.AppendLine("<tr  >")
                            Strbuild.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                            Strbuild.AppendLine(i4.ToString())
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("CT_SLNO")) = False Then
                                ' The ticket number is written twice, once into the data-slno
                                ' attribute and once as the anchor text, both through HtmlText;
                                ' the IdCtslno class is what page script can use to find it.
                                Strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(R1("CT_SLNO")) & "' >")
                                Strbuild.AppendLine(HtmlText(R1("CT_SLNO")))
                                Strbuild.AppendLine("</a>")
                            End If
                            Strbuild.AppendLine("  </td>")
                            Strbuild.AppendLine(" <td style='width:5%;padding-left:7px'class='TdBorder'>")
                            If IsDBNull(R1("TSD_DATE")) = False Then
                                ' Dates go through GetDateString with the same dd/MM/yyyy pattern
                                ' used for the input range.
                                Strbuild.AppendLine(_genfun.GetDateString(R1("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            Strbuild.AppendLine("  </td>")
                            Strbuild.AppendLine("  <td style='width:10%;padding-left:5px'  class='TdBorder'>")
                            If IsDBNull(R1("CTC_NAME")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("CTC_NAME")))
                            End If
                            Strbuild.AppendLine("   </td>")
                            Strbuild.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                            ' ChkStatus "Y" prints the subject in a bold block with the detail
                            ' text beneath it; any other value, including a missing one, prints
                            ' only the subject.
                            If Request("ChkStatus") = "Y" Then
                                Strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                                End If

                                Strbuild.AppendLine("</div>")
                                Strbuild.AppendLine("<div style='padding-bottom:2px' >")
                                If IsDBNull(R1("TSC_DETAIL")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_DETAIL")))
                                End If

                                Strbuild.AppendLine("</div>")
                            Else
                                If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                                End If
                            End If
                            Strbuild.AppendLine("    </td>")
                            Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("GRC_DESC")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("GRC_DESC")))
                            End If
                            Strbuild.AppendLine("    </td> ")
                            Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If IsDBNull(R1("SGC_DESC")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("SGC_DESC")))
                            End If
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("PFC_OPTION")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("PFC_OPTION")))
                            End If
                            Strbuild.AppendLine("   </td>")
                            Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("TSC_STATUS")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TSC_STATUS")))
                            End If
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            ' The last column is headed Attachment Count but is filled from the
                            ' TICKETCOUNT field.
                            If IsDBNull(R1("TICKETCOUNT")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TICKETCOUNT")))
                            End If
                            Strbuild.AppendLine("</td>")

                            Strbuild.AppendLine("</tr>")
                        Else
                            ' Same priority as the previous row: only the serial number advances
                            ' and no heading row is added.
                            i4 = i4 + 1
                            Strbuild.AppendLine("<tr  >")
                            Strbuild.AppendLine("<td   style='width:2%;padding-left:5px'class='TdBorder'>")
                            Strbuild.AppendLine(i4.ToString())
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If IsDBNull(R1("CT_SLNO")) = False Then
                                Strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(R1("CT_SLNO")) & "' >")
                                Strbuild.AppendLine(HtmlText(R1("CT_SLNO")))
                                Strbuild.AppendLine("</a>")
                            End If
                            Strbuild.AppendLine("  </td>")
                            Strbuild.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If IsDBNull(R1("TSD_DATE")) = False Then
                                Strbuild.AppendLine(_genfun.GetDateString(R1("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            Strbuild.AppendLine("  </td>")
                            Strbuild.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                            If IsDBNull(R1("CTC_NAME")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("CTC_NAME")))
                            End If
                            Strbuild.AppendLine("   </td>")
                            Strbuild.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                            If Request("ChkStatus") = "Y" Then
                                Strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                                End If

                                Strbuild.AppendLine("</div>")
                                Strbuild.AppendLine("<div style='padding-bottom:2px' >")
                                If IsDBNull(R1("TSC_DETAIL")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_DETAIL")))
                                End If

                                Strbuild.AppendLine("</div>")
                            Else
                                If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                    Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                                End If
                            End If
                            Strbuild.AppendLine("    </td>")
                            Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("GRC_DESC")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("GRC_DESC")))
                            End If
                            Strbuild.AppendLine("    </td> ")
                            Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If IsDBNull(R1("SGC_DESC")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("SGC_DESC")))
                            End If
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("PFC_OPTION")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("PFC_OPTION")))
                            End If
                            Strbuild.AppendLine("   </td>")
                            Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If IsDBNull(R1("TSC_STATUS")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TSC_STATUS")))
                            End If
                            Strbuild.AppendLine("</td>")
                            Strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            If IsDBNull(R1("TICKETCOUNT")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TICKETCOUNT")))
                            End If
                            Strbuild.AppendLine("</td>")

                            Strbuild.AppendLine("</tr>")
                        End If

                        ' The code is remembered after each row whatever branch ran; a null
                        ' CP_CODE becomes an empty string through ToString, so a leading row with
                        ' a null code matches the initial value and gets no heading.
                        PriorityCode = R1("CP_CODE").ToString()
                    Next
                    ' The table is closed only inside the row-count check, so an empty result
                    ' leaves no table markup at all.
                    Strbuild.AppendLine("</table>")
                End If
            Else

                ' Single-priority path, taken for any ddlValue other than "ALL" or any Type other
                ' than "Priority".
                HospitalInformationIncReport(html, "P")
                ' The selected code is placed inside a quoted SQL literal after each single quote
                ' is doubled, so a value O'X becomes 'O''X'; the condition starts with AND, so the
                ' data layer appends it to a query that already has a WHERE clause.
                WhereCond = "AND CRMTICKETS.CP_CODE  ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                objData = objCrm.GetTicketDetailsReports(frdate, ftodate, AgentCode, WhereCond, Type)
                ' Because every returned row has the same CP_CODE, the priority name is shown once
                ' above the table instead of as group headings.
                If (objData.Rows.Count > 0) Then
                    Strbuild.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    Strbuild.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    Strbuild.AppendLine(" <td style='width:4%'>Priority:</td>")
                    Strbuild.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' The caption takes CPC_PRIORITY from the first row only; if that value is
                    ' null the caption cell is left blank.
                    If IsDBNull(objData.Rows(0)("CPC_PRIORITY")) = False Then
                        Strbuild.AppendLine(HtmlText(objData.Rows(0)("CPC_PRIORITY")))
                    End If

                    Strbuild.AppendLine("</b></td>")
                    Strbuild.AppendLine("</table></div>")
                    Strbuild.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    Strbuild.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    Strbuild.AppendLine("<tr style='height:32px'>")
                    ' This header uses 3px left padding on its first six cells where the grouped
                    ' header uses 5px; only the spacing differs, the ten columns are the same.
                    Strbuild.AppendLine("  <td style='width:2%;padding-left:3px' >")
                    Strbuild.AppendLine("    <b>Sl#</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    Strbuild.AppendLine("     <b>Ticket#</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    Strbuild.AppendLine("     <b>Date</b>")
                    Strbuild.AppendLine("  </td>")
                    Strbuild.AppendLine(" <td style='width:10%;padding-left:3px'   >")
                    Strbuild.AppendLine(" <b>Name</b>")
                    Strbuild.AppendLine("   </td>")
                    Strbuild.AppendLine("     <td style='width:42%;padding-left:3px' >")
                    Strbuild.AppendLine("<b>Tickets</b>")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("  <td style='width:9%;padding-left:3px' >")
                    Strbuild.AppendLine("        <b>Department</b>")
                    Strbuild.AppendLine("    </td>")
                    Strbuild.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    Strbuild.AppendLine("    <b>Group</b> ")
                    Strbuild.AppendLine("    </td> ")
                    Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b> Nature of Issue</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b> Status</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    Strbuild.AppendLine("  <b>Attachment Count</b> ")
                    Strbuild.AppendLine("</td>")
                    Strbuild.AppendLine("   </tr>")
                    Strbuild.Append("</thead>")

                    For Each R1 As DataRow In objData.Rows
                        ' No grouping check is needed here, so every row simply takes the next
                        ' serial number, starting at 1.
                        i4 = i4 + 1

                        Strbuild.AppendLine("<tr  >")
                        Strbuild.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                        Strbuild.AppendLine(i4.ToString())
                        Strbuild.AppendLine("</td>")
                        Strbuild.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If IsDBNull(R1("CT_SLNO")) = False Then
                            Strbuild.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(R1("CT_SLNO")) & "' >")
                            Strbuild.AppendLine(HtmlText(R1("CT_SLNO")))
                            Strbuild.AppendLine("</a>")
                        End If
                        Strbuild.AppendLine("  </td>")
                        Strbuild.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If IsDBNull(R1("TSD_DATE")) = False Then
                            Strbuild.AppendLine(_genfun.GetDateString(R1("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        Strbuild.AppendLine("  </td>")
                        Strbuild.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                        If IsDBNull(R1("CTC_NAME")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("CTC_NAME")))
                        End If
                        Strbuild.AppendLine("   </td>")
                        Strbuild.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                        ' Same ChkStatus rule as the grouped report: "Y" adds the detail text
                        ' under the subject.
                        If Request("ChkStatus") = "Y" Then
                            Strbuild.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                            End If

                            Strbuild.AppendLine("</div>")
                            Strbuild.AppendLine("<div style='padding-bottom:2px' >")
                            If IsDBNull(R1("TSC_DETAIL")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TSC_DETAIL")))
                            End If

                            Strbuild.AppendLine("</div>")
                        Else
                            If IsDBNull(R1("TSC_SUBJECT")) = False Then
                                Strbuild.AppendLine(HtmlText(R1("TSC_SUBJECT")))
                            End If
                        End If
                        Strbuild.AppendLine("    </td>")
                        Strbuild.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If IsDBNull(R1("GRC_DESC")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("GRC_DESC")))
                        End If
                        Strbuild.AppendLine("    </td> ")
                        Strbuild.AppendLine("    <td style='width:9%;padding-left:5px'  class='TdBorder'>")
                        If IsDBNull(R1("SGC_DESC")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("SGC_DESC")))
                        End If
                        Strbuild.AppendLine("</td>")
                        Strbuild.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If IsDBNull(R1("PFC_OPTION")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("PFC_OPTION")))
                        End If
                        Strbuild.AppendLine("   </td>")
                        Strbuild.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder' >")
                        If IsDBNull(R1("TSC_STATUS")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("TSC_STATUS")))
                        End If

                        Strbuild.AppendLine("</td>")
                        Strbuild.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        If IsDBNull(R1("TICKETCOUNT")) = False Then
                            Strbuild.AppendLine(HtmlText(R1("TICKETCOUNT")))
                        End If
                        Strbuild.AppendLine("</td>")
                        Strbuild.AppendLine("</tr>")

                    Next
                    ' As in the grouped branch, the closing tag is only written when rows exist.
                    Strbuild.AppendLine("</table>")

                End If
            End If

            ' The original query-string strings, not the converted dates, are shown in the report
            ' header, so they print exactly as sent.
            html = html.Replace("[FromDate]", HtmlText(fdate))
            html = html.Replace("[ToDate]", HtmlText(todate))
            ' These two calls repeat the earlier conversion after the query has already run;
            ' nothing later reads frdate or ftodate.
            _genfun.ConvertToDate(fdate, frdate, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, ftodate, "dd/MM/yyyy")
            ' The title placeholder is spelled [REPOTITLE] and must match the template text
            ' exactly for the replacement to take effect.
            html = html.Replace("[REPOTITLE]", "Priority wise Task")
            ' The session user name is converted to proper case before insertion, so a stored
            ' value like "ABC USER" prints as "Abc User".
            html = html.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), vbProperCase)))
            ' The printed-on stamp asks for a day-month-year with a 12-hour time and AM/PM marker,
            ' then upper-cases the whole string so the month abbreviation and marker print in
            ' capitals.
            html = html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), vbUpperCase))
            ' The table markup is inserted last, after the header placeholders, so the placeholder
            ' replacements only act on the template text and not on ticket data inside the table.
            html = html.Replace("[Details]", Strbuild.ToString())
            ' Assigning InnerHtml is the final step of the Try block, so any earlier exception
            ' leaves PrintAreaDiv without partial report content.
            PrintAreaDiv.InnerHtml = html
        Catch ex As Exception
            ' The log entry records the method name, exception message and requested raw URL,
            ' along with the exception object itself.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' After logging, a client script call to ShowError shows a generic "Print Failed"
            ' message rather than the exception text.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try


    End Sub

#End Region


End Class
