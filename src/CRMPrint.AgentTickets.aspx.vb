' Builds the printable agent-wise ticket report. It loads an HTML template from the application's
' CRM html folder, queries ticket rows for the date range and agent selection taken from the
' request, renders them as an HTML table, and substitutes the table and header values into the
' template's bracketed placeholders. The finished markup is written into PrintAreaDiv. When all
' agents are requested, an agent heading row is inserted each time the agent code changes, so the
' grouping depends on each agent's tickets arriving next to each other; for a single selection,
' one agent label is printed above a flat table. Any exception is logged and a client-side error
' message is shown instead of the report.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Depends on the request values Type, FrmDt, ToDt, ddlValue and ChkStatus, so the page must be
    ''' opened with these set. All output is collected in sbPrintRslt and substituted into the
    ''' template at the end.
    ''' </summary>
    Private Sub AgentwiseTicket()
        Try
            Dim dtTickets As DataTable = New DataTable
            Dim sHtml As String = ""
            Dim dFrom As Date
            Dim dTo As Date
            Dim Crmbll As New CrmBLL()
            Dim sbPrintRslt As New System.Text.StringBuilder
            ' Counts every printed ticket row, starting from 1. In the all-agents layout it is
            ' never reset per agent, so the second agent's first ticket continues from the first
            ' agent's last number.
            Dim SlNo As Integer = 0
            ' Holds the previous row's agent code. Starting it empty makes the first row open a
            ' group, unless that row's code is also empty; a DBNull code's ToString gives an empty
            ' string, so such a row gets no heading.
            Dim prvAgentid As String = ""
            Dim ddlvalue As String = ""
            Dim HtmlFile As String = ""
            ' MapPath("~") gives the physical application root, and the folder path is appended to
            ' it with forward slashes.
            HtmlFile = Server.MapPath("~") & "/CRM/html/"
            Dim dir As New System.IO.FileInfo(HtmlFile & "PrintCRMReport.html")
            Dim str As System.IO.StreamReader = dir.OpenText
            ' The template is HTML-decoded once, before any substitution. Entities in the template
            ' file become literal characters, while values inserted later are not decoded.
            sHtml = Server.HtmlDecode(str.ReadToEnd)
            str.Close()
            ' RptType is passed unchanged to the data query in both branches. Only Type "Agent"
            ' together with ddlValue "ALL" selects the grouped layout.
            Dim RptType = Request("Type")

            ' fdate and todate keep the raw request text. These strings, not the parsed dates, are
            ' what the template header prints.
            fdate = Request("FrmDt")
            todate = Request("ToDt")

            ' Both dates are parsed with the day-first pattern dd/MM/yyyy into dFrom and dTo,
            ' which bound the ticket query.
            _genfun.ConvertToDate(fdate, dFrom, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, dTo, "dd/MM/yyyy")
            ' VB's And evaluates both comparisons. A missing Type or ddlValue compares as unequal,
            ' so such a request falls to the single-selection branch.
            If Request("Type") = "Agent" And Request("ddlValue") = "ALL" Then
                ' Called with the template in both branches before the query runs, so it happens
                ' even when no tickets are found.
                HospitalInformationIncReport(sHtml, "P")
                Dim Condition As String = ""
                ' An empty selection value is passed for the all-agents case; how the query treats
                ' it decides which agents' rows come back.
                ddlvalue = ""
                ' Condition is passed empty in both branches. The query receives the parsed date
                ' range, the selection value and the report type.
                dtTickets = Crmbll.GetTicketDetailsReports(dFrom, dTo, ddlvalue, Condition, RptType)
                ' The text columns are processed before any cell value is concatenated into
                ' markup, which is why the cell values below are appended without further
                ' encoding.
                HtmlEncodeTextColumns(dtTickets)
                ' With no rows, sbPrintRslt stays empty and [Details] is later replaced by an
                ' empty string, so the page shows the template header without a table.
                If dtTickets.Rows.Count > 0 Then
                    ' The header defines ten columns, and the agent heading row below uses
                    ' colspan='10' to span them. Adding or removing a column means changing that
                    ' colspan as well.
                    sbPrintRslt.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sbPrintRslt.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    sbPrintRslt.AppendLine("<tr style='height:32px'>")
                    sbPrintRslt.AppendLine("  <td style='width:2%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("    <b>Sl#</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine("     <b>Ticket#</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine("     <b>Date</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:10%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine(" <b>Name</b>")
                    sbPrintRslt.AppendLine("   </td>")
                    sbPrintRslt.AppendLine("     <td style='width:42%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("<b>Tickets</b>")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("  <td style='width:9%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("        <b>Department</b>")
                    sbPrintRslt.AppendLine("    </td>")
                    sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    sbPrintRslt.AppendLine("    <b>Group</b> ")
                    sbPrintRslt.AppendLine("    </td> ")
                    sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b> Nature of Issue</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b> Status</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b>Attachment Count</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("   </tr>")
                    sbPrintRslt.Append("</thead>")
                    ' Grouping example: agent codes A, A, B in that order give heading A, rows 1
                    ' and 2, heading B, then row 3. If the codes arrived as A, B, A, agent A's
                    ' heading would be printed twice.
                    For Each Dr As DataRow In dtTickets.Rows
                        ' This branch and the Else branch emit the same ticket cells; the only
                        ' difference is the heading row written first. A cell change must be made
                        ' in both branches and in the single-selection loop too.
                        If prvAgentid <> Dr("CTC_AGENTUSCODE").ToString Then
                            sbPrintRslt.AppendLine("<tr style='font-weight:bold' >")
                            ' The heading row's tr is always written, but its cell only when
                            ' AGENTNAME has a value, so a null name leaves an empty bold row.
                            If Not IsDBNull(Dr("AGENTNAME")) Then : sbPrintRslt.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='10'><h3>Agent Name : " & Dr("AGENTNAME") & "</h3></td>") : End If
                            sbPrintRslt.AppendLine("</tr>")
                            SlNo = SlNo + 1
                            sbPrintRslt.AppendLine("<tr  >")
                            sbPrintRslt.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                            sbPrintRslt.AppendLine(SlNo.ToString)
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            ' The ticket number is written twice: as the data-slno attribute of an
                            ' anchor with class IdCtslno, and as the anchor's text. A null CT_SLNO
                            ' leaves the cell empty.
                            If Not IsDBNull(Dr("CT_SLNO")) Then : sbPrintRslt.AppendLine("<a class='IdCtslno' data-slno='" & Dr("CT_SLNO") & "' >") : sbPrintRslt.AppendLine(Dr("CT_SLNO")) : sbPrintRslt.AppendLine("</a>") : End If
                            sbPrintRslt.AppendLine("  </td>")
                            sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            ' Ticket dates are formatted day-first as dd/MM/yyyy, the same pattern
                            ' the request dates are parsed with.
                            If Not IsDBNull(Dr("TSD_DATE")) Then : sbPrintRslt.AppendLine(_genfun.GetDateString(Dr("TSD_DATE"), "dd/MM/yyyy")) : End If
                            sbPrintRslt.AppendLine("  </td>")
                            sbPrintRslt.AppendLine("  <td style='width:10%;padding-left:5px'  class='TdBorder'>")
                            If Not IsDBNull(Dr("CTC_NAME")) Then : sbPrintRslt.AppendLine(Dr("CTC_NAME")) : End If
                            sbPrintRslt.AppendLine("   </td>")
                            sbPrintRslt.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                            ' With ChkStatus "Y", the Tickets cell shows the subject in bold with
                            ' the detail beneath it. Any other value prints the subject alone.
                            If Request("ChkStatus") = "Y" Then
                                sbPrintRslt.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If
                                sbPrintRslt.AppendLine("</div>")
                                sbPrintRslt.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(Dr("TSC_DETAIL")) Then : sbPrintRslt.AppendLine(Dr("TSC_DETAIL")) : End If
                                sbPrintRslt.AppendLine("</div>")
                            Else
                                If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If

                            End If
                            sbPrintRslt.AppendLine("    </td>")
                            sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            ' The next three cells follow the header order: GRC_DESC fills
                            ' Department, SGC_DESC fills Group and PFC_OPTION fills Nature of
                            ' Issue.
                            If Not IsDBNull(Dr("GRC_DESC")) Then : sbPrintRslt.AppendLine(Dr("GRC_DESC")) : End If
                            sbPrintRslt.AppendLine("    </td> ")
                            sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(Dr("SGC_DESC")) Then : sbPrintRslt.AppendLine(Dr("SGC_DESC")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(Dr("PFC_OPTION")) Then : sbPrintRslt.AppendLine(Dr("PFC_OPTION")) : End If
                            sbPrintRslt.AppendLine("   </td>")
                            sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(Dr("TSC_STATUS")) Then : sbPrintRslt.AppendLine(Dr("TSC_STATUS")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            ' The last column, headed Attachment Count, takes its value from
                            ' TICKETCOUNT and is right-aligned.
                            If Not IsDBNull(Dr("TICKETCOUNT")) Then : sbPrintRslt.AppendLine(Dr("TICKETCOUNT")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("</tr>")
                        Else
                            ' A row with the same agent code as the previous row skips the heading
                            ' and continues the numbering.
                            SlNo = SlNo + 1
                            sbPrintRslt.AppendLine("<tr  >")
                            sbPrintRslt.AppendLine("<td   style='width:2%;padding-left:5px'class='TdBorder'>")
                            sbPrintRslt.AppendLine(SlNo.ToString)
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If Not IsDBNull(Dr("CT_SLNO")) Then : sbPrintRslt.AppendLine("<a class='IdCtslno' data-slno='" & Dr("CT_SLNO") & "' >") : sbPrintRslt.AppendLine(Dr("CT_SLNO")) : sbPrintRslt.AppendLine("</a>") : End If
                            sbPrintRslt.AppendLine("  </td>")
                            sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If Not IsDBNull(Dr("TSD_DATE")) Then : sbPrintRslt.AppendLine(_genfun.GetDateString(Dr("TSD_DATE"), "dd/MM/yyyy")) : End If
                            sbPrintRslt.AppendLine("  </td>")
                            sbPrintRslt.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(Dr("CTC_NAME")) Then : sbPrintRslt.AppendLine(Dr("CTC_NAME")) : End If
                            sbPrintRslt.AppendLine("   </td>")
                            sbPrintRslt.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                            If Request("ChkStatus") = "Y" Then
                                sbPrintRslt.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If
                                sbPrintRslt.AppendLine("</div>")
                                sbPrintRslt.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(Dr("TSC_DETAIL")) Then : sbPrintRslt.AppendLine(Dr("TSC_DETAIL")) : End If
                                sbPrintRslt.AppendLine("</div>")
                            Else
                                If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If

                            End If
                            sbPrintRslt.AppendLine("    </td>")
                            sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(Dr("GRC_DESC")) Then : sbPrintRslt.AppendLine(Dr("GRC_DESC")) : End If
                            sbPrintRslt.AppendLine("    </td> ")
                            sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(Dr("SGC_DESC")) Then : sbPrintRslt.AppendLine(Dr("SGC_DESC")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(Dr("PFC_OPTION")) Then : sbPrintRslt.AppendLine(Dr("PFC_OPTION")) : End If
                            sbPrintRslt.AppendLine("   </td>")
                            sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(Dr("TSC_STATUS")) Then : sbPrintRslt.AppendLine(Dr("TSC_STATUS")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            If Not IsDBNull(Dr("TICKETCOUNT")) Then : sbPrintRslt.AppendLine(Dr("TICKETCOUNT")) : End If
                            sbPrintRslt.AppendLine("</td>")
                            sbPrintRslt.AppendLine("</tr>")
                        End If
                        ' Updated after both branches so the next row is compared with this one.
                        ' The comparison uses ToString, so a null code compares as an empty
                        ' string.
                        prvAgentid = Dr("CTC_AGENTUSCODE").ToString

                    Next
                    ' The table is closed only inside the row-count check, matching where it was
                    ' opened.
                    sbPrintRslt.AppendLine("</table>")


                End If

            Else
                ' Reached for any Type other than "Agent", or for Type "Agent" with a specific
                ' ddlValue.
                HospitalInformationIncReport(sHtml, "P")
                Dim Condition As String = ""
                ' The selected value is passed straight through to the query.
                ddlvalue = Request("ddlValue")
                dtTickets = Crmbll.GetTicketDetailsReports(dFrom, dTo, ddlvalue, Condition, RptType)
                HtmlEncodeTextColumns(dtTickets)
                ' As in the grouped branch, no rows means no agent label and no table.
                If dtTickets.Rows.Count > 0 Then
                    sbPrintRslt.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    sbPrintRslt.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    sbPrintRslt.AppendLine(" <td style='width:4%'>Agent :</td>")
                    sbPrintRslt.AppendLine("    <td style='width:90%;text-align:left '><b>")
                    ' The agent label comes only from the first returned row, so it shows that
                    ' row's name whatever the other rows hold.
                    If Not IsDBNull(dtTickets.Rows(0)("AGENTNAME")) Then : sbPrintRslt.AppendLine(dtTickets.Rows(0)("AGENTNAME")) : End If
                    sbPrintRslt.AppendLine("</b></td>")
                    sbPrintRslt.AppendLine("</table></div>")
                    ' Same ten-column header as the grouped layout, but with no agent heading rows
                    ' inside the table.
                    sbPrintRslt.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    sbPrintRslt.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    sbPrintRslt.AppendLine("<tr style='height:32px'>")
                    sbPrintRslt.AppendLine("  <td style='width:2%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("    <b>Sl#</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine("     <b>Ticket#</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine("     <b>Date</b>")
                    sbPrintRslt.AppendLine("  </td>")
                    sbPrintRslt.AppendLine(" <td style='width:10%;padding-left:3px'   >")
                    sbPrintRslt.AppendLine(" <b>Name</b>")
                    sbPrintRslt.AppendLine("   </td>")
                    sbPrintRslt.AppendLine("     <td style='width:42%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("<b>Tickets</b>")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("  <td style='width:9%;padding-left:3px' >")
                    sbPrintRslt.AppendLine("        <b>Department</b>")
                    sbPrintRslt.AppendLine("    </td>")
                    sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    sbPrintRslt.AppendLine("    <b>Group</b> ")
                    sbPrintRslt.AppendLine("    </td> ")
                    sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b> Nature of Issue</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b> Status</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    sbPrintRslt.AppendLine("  <b>Attachment Count</b> ")
                    sbPrintRslt.AppendLine("</td>")
                    sbPrintRslt.AppendLine("   </tr>")
                    sbPrintRslt.Append("</thead>")

                    ' Each returned row becomes one numbered ticket row, with the same cells and
                    ' ChkStatus handling as the grouped layout.
                    For Each Dr As DataRow In dtTickets.Rows
                        ' SlNo counts from 1 through this single list.
                        SlNo = SlNo + 1
                        sbPrintRslt.AppendLine("<tr  >")
                        sbPrintRslt.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                        sbPrintRslt.AppendLine(SlNo.ToString)
                        sbPrintRslt.AppendLine("</td>")
                        sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(Dr("CT_SLNO")) Then : sbPrintRslt.AppendLine("<a class='IdCtslno' data-slno='" & Dr("CT_SLNO") & "' >") : sbPrintRslt.AppendLine(Dr("CT_SLNO")) : sbPrintRslt.AppendLine("</a>") : End If
                        sbPrintRslt.AppendLine("  </td>")
                        sbPrintRslt.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(Dr("TSD_DATE")) Then : sbPrintRslt.AppendLine(_genfun.GetDateString(Dr("TSD_DATE"), "dd/MM/yyyy")) : End If
                        sbPrintRslt.AppendLine("  </td>")
                        sbPrintRslt.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                        If Not IsDBNull(Dr("CTC_NAME")) Then : sbPrintRslt.AppendLine(Dr("CTC_NAME")) : End If
                        sbPrintRslt.AppendLine("   </td>")
                        sbPrintRslt.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")
                        If Request("ChkStatus") = "Y" Then
                            sbPrintRslt.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If
                            sbPrintRslt.AppendLine("</div>")
                            sbPrintRslt.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(Dr("TSC_DETAIL")) Then : sbPrintRslt.AppendLine(Dr("TSC_DETAIL")) : End If
                            sbPrintRslt.AppendLine("</div>")
                        Else
                            If Not IsDBNull(Dr("TSC_SUBJECT")) Then : sbPrintRslt.AppendLine(Dr("TSC_SUBJECT")) : End If

                        End If
                        sbPrintRslt.AppendLine("    </td>")
                        sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(Dr("GRC_DESC")) Then : sbPrintRslt.AppendLine(Dr("GRC_DESC")) : End If
                        sbPrintRslt.AppendLine("    </td> ")
                        sbPrintRslt.AppendLine("    <td style='width:9%;padding-left:5px'  class='TdBorder'>")
                        If Not IsDBNull(Dr("SGC_DESC")) Then : sbPrintRslt.AppendLine(Dr("SGC_DESC")) : End If
                        sbPrintRslt.AppendLine("</td>")
                        sbPrintRslt.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(Dr("PFC_OPTION")) Then : sbPrintRslt.AppendLine(Dr("PFC_OPTION")) : End If
                        sbPrintRslt.AppendLine("   </td>")
                        sbPrintRslt.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder' >")
                        If Not IsDBNull(Dr("TSC_STATUS")) Then : sbPrintRslt.AppendLine(Dr("TSC_STATUS")) : End If
                        sbPrintRslt.AppendLine("</td>")
                        sbPrintRslt.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        If Not IsDBNull(Dr("TICKETCOUNT")) Then : sbPrintRslt.AppendLine(Dr("TICKETCOUNT")) : End If
                        sbPrintRslt.AppendLine("</td>")
                        sbPrintRslt.AppendLine("</tr>")
                    Next
                    sbPrintRslt.AppendLine("</table>")


                End If
            End If
            ' The raw request date strings are encoded before insertion, since unlike the ticket
            ' data they did not pass through the table's column processing.
            sHtml = sHtml.Replace("[FromDate]", Server.HtmlEncode(fdate))
            sHtml = sHtml.Replace("[ToDate]", Server.HtmlEncode(todate))
            _genfun.ConvertToDate(fdate, dFrom, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, dTo, "dd/MM/yyyy")
            ' The title is fixed text, the same for both layouts.
            sHtml = sHtml.Replace("[REPOTITLE]", "Agent wise Task")
            ' The session user name is converted to proper case, with the first letter of each
            ' word capitalised, and encoded before insertion.
            sHtml = sHtml.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' StrConv Uppercase capitalises the whole formatted string, including the month
            ' abbreviation.
            sHtml = sHtml.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' [Details] is substituted last, so a placeholder written in ticket text is printed as
            ' it is. HtmlEncode leaves square brackets unchanged.
            sHtml = sHtml.Replace("[Details]", sbPrintRslt.ToString)
            ' InnerHtml takes the string as markup. Any value that reached sHtml without passing
            ' through HtmlEncode is rendered as HTML.
            PrintAreaDiv.InnerHtml = sHtml
        Catch ex As Exception
            ' Logs the method name, the exception message and the raw request URL along with the
            ' exception. PrintAreaDiv is not assigned on this path, so no partial report is shown.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Registers a client-side call to ShowError so the user sees a print failure message.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub




End Class
