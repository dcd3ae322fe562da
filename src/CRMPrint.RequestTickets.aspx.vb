Imports System
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Text
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core


Partial Public Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


#Region "Task wise requestwise tickets"

    ''' <summary>
    ''' Builds the printable "Request Type wise Task" report for the submitted date range and puts
    ''' the finished HTML into PrintAreaDiv. It loads the shared HTML template, gets ticket rows
    ''' through CrmBLL.GetTicketDetailsReports, writes them as table markup into a StringBuilder,
    ''' and then fills the template's bracketed placeholders. When ddlValue is "ALL" there is one
    ''' table with a heading row before each run of request types. Any other value gives one request
    ''' type, named once above the table.
    ''' </summary>
    Private Sub RequestwiseTickets()
        Try
            ' The empty table is only a starting value; either branch below replaces it with the
            ' query result before any row is read.
            Dim dtTickL As DataTable = New DataTable
            Dim template As String = ""
            Dim crmObj As New CrmBLL
            Dim tasksum As New StringBuilder
            ' Running serial number for the Sl# column. It is never reset when a new request-type
            ' heading starts, so numbering runs 1, 2, 3 and onward across the whole report, not
            ' per group.
            Dim tskcount As Integer = 0
            ' CR_CODE of the previously written row, used by the grouped loop to decide when a new
            ' heading is due. It starts empty, so the first row with a non-empty code always opens
            ' a heading.
            Dim CRCode As String = ""
            Dim Condition As String = ""
            ' AgentCode stays empty throughout and is passed unchanged to GetTicketDetailsReports
            ' in both branches.
            Dim AgentCode As String = ""
            Dim path As String
            ' The template sits under CRM/html below the application root. The whole file is run
            ' through HtmlDecode, so any entity-encoded markup in it becomes literal markup before
            ' the placeholders are replaced.
            path = Server.MapPath("~") + "/CRM/html/"
            Dim file As IO.FileInfo = New IO.FileInfo(path & "PrintCRMReport.html")
            Dim readFile As IO.StreamReader = file.OpenText()
            template = Server.HtmlDecode(readFile.ReadToEnd)
            readFile.Close()

            ' The same Type value that helps choose the branch below is also passed to
            ' GetTicketDetailsReports, so the data layer sees exactly what the query string sent.
            Dim Type As String = Request("Type")
            ' fdate and todate keep the raw submitted text. That text is what the report header
            ' shows later; the parsed fdte and todte are what the query uses.
            fdate = Request("FrmDt")
            todate = Request("ToDt")
            Dim fdte As Date
            Dim todte As Date

            ' Both dates are read with the day-first pattern dd/MM/yyyy, so 03/04 is the third day
            ' of the fourth month, not the fourth day of the third.
            _genfun.ConvertToDate(fdate, fdte, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, todte, "dd/MM/yyyy")
            ' The grouped layout is used only when Type is exactly "Request" and ddlValue is
            ' exactly "ALL". Every other combination falls to the single-type branch with ddlValue
            ' as the filter, including "ALL" sent with a different Type.
            If Request("Type") = "Request" And Request("ddlValue") = "ALL" Then
                ' HospitalInformationIncReport is given the template and "P" before the ticket
                ' query. The single-type branch makes the same call.
                Me.HospitalInformationIncReport(template, "P")
                ' An empty Condition adds no filter beyond the date range, so rows for every
                ' request type come back.
                Condition = ""
                dtTickL = crmObj.GetTicketDetailsReports(fdte, todte, AgentCode, Condition, Type)
                ' With no rows, tasksum stays empty and [Details] is later replaced with an empty
                ' string, leaving only the surrounding template.
                If dtTickL.Rows.Count > 0 Then
                    ' The header row defines ten columns. The group heading rows written in the
                    ' loop span all ten with colspan='10', so a column added here needs that
                    ' colspan raised too.
                    tasksum.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    tasksum.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    tasksum.AppendLine("<tr style='height:32px'>")
                    tasksum.AppendLine("  <td style='width:2%;padding-left:3px' >")
                    tasksum.AppendLine("    <b>Sl#</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    tasksum.AppendLine("     <b>Ticket#</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    tasksum.AppendLine("     <b>Date</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:10%;padding-left:3px'   >")
                    tasksum.AppendLine(" <b>Name</b>")
                    tasksum.AppendLine("   </td>")
                    tasksum.AppendLine("     <td style='width:42%;padding-left:3px' >")
                    tasksum.AppendLine("<b>Tickets</b>")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("  <td style='width:9%;padding-left:3px' >")
                    tasksum.AppendLine("        <b>Department</b>")
                    tasksum.AppendLine("    </td>")
                    tasksum.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    tasksum.AppendLine("    <b>Group</b> ")
                    tasksum.AppendLine("    </td> ")
                    tasksum.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    tasksum.AppendLine("  <b> Nature of Issue</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    tasksum.AppendLine("  <b> Status</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    ' This header sits over cells that are filled from the TICKETCOUNT column.
                    tasksum.AppendLine("  <b>Attachment Count</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("   </tr>")
                    tasksum.Append("</thead>")
                    ' A heading row is written whenever a row's CR_CODE differs from the previous
                    ' row's. For codes A, A, B the output is heading A, rows 1 and 2, heading B,
                    ' row 3. For A, B, A the heading for A appears twice, so each type stays under
                    ' one heading only if the query returns rows ordered by code.
                    For Each dr As DataRow In dtTickL.Rows
                        ' ToString turns a null CR_CODE into an empty string. A first row with a
                        ' null or empty code therefore equals the initial CRCode and is written
                        ' without a heading.
                        If CRCode <> dr("CR_CODE").ToString Then
                            tasksum.AppendLine("<tr style='font-weight:bold' >")
                            ' When CRC_DESC is null the heading row is still opened and closed,
                            ' but it holds no cell.
                            If Not IsDBNull(dr("CRC_DESC")) Then
                                tasksum.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='10'><h3>Request Type: " & HtmlText(dr("CRC_DESC")) & "</h3></td>")
                            End If
                            tasksum.AppendLine("</tr>")
                            ' The first row of each group is written here, right after its
                            ' heading. Its cells match those in the Else branch, so a change to
                            ' any data cell has to be made in both places.
                            tskcount = tskcount + 1
                            tasksum.AppendLine("<tr  >")
                            tasksum.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                            tasksum.AppendLine(tskcount.ToString)
                            tasksum.AppendLine("</td>")
                            tasksum.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                ' The ticket number goes through HtmlText twice: once into the
                                ' data-slno attribute of an anchor with class IdCtslno and no
                                ' href, and once as the anchor's text.
                                tasksum.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                tasksum.AppendLine(HtmlText(dr("CT_SLNO")))
                                tasksum.AppendLine("</a>")
                            End If
                            tasksum.AppendLine("  </td>")
                            tasksum.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If Not IsDBNull(dr("TSD_DATE")) Then
                                ' GetDateString formats TSD_DATE day-first. A null date leaves the
                                ' cell empty.
                                tasksum.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            tasksum.AppendLine("  </td>")
                            tasksum.AppendLine("  <td style='width:10%;padding-left:5px'  class='TdBorder'>")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                tasksum.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            tasksum.AppendLine("   </td>")
                            tasksum.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")

                            ' When ChkStatus is "Y", the subject is shown in bold with the detail
                            ' in a second div below it. Any other value, or no value at all, shows
                            ' only the subject with no wrapping div.
                            If Request("ChkStatus") = "Y" Then
                                tasksum.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                tasksum.AppendLine("</div>")
                                tasksum.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(dr("TSC_DETAIL")) Then tasksum.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                tasksum.AppendLine("</div>")
                            ElseIf Not IsDBNull(dr("TSC_SUBJECT")) Then
                                tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If

                            tasksum.AppendLine("    </td>")
                            tasksum.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("GRC_DESC")) Then
                                tasksum.AppendLine(HtmlText(dr("GRC_DESC")))
                            End If
                            tasksum.AppendLine("    </td> ")
                            tasksum.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(dr("SGC_DESC")) Then
                                tasksum.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            tasksum.AppendLine("</td>")

                            tasksum.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                tasksum.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            tasksum.AppendLine("   </td>")
                            tasksum.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("TSC_STATUS")) Then
                                tasksum.AppendLine(HtmlText(dr("TSC_STATUS")))
                            End If
                            tasksum.AppendLine("</td>")

                            tasksum.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            ' TICKETCOUNT fills the right-aligned Attachment Count column.
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                tasksum.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            tasksum.AppendLine("</td>")
                            tasksum.AppendLine("</tr>")

                        Else
                            ' A row that continues the current group gets the same cells as a
                            ' first row, but no heading before it.
                            tskcount = tskcount + 1
                            tasksum.AppendLine("<tr  >")
                            tasksum.AppendLine("<td   style='width:2%;padding-left:5px'class='TdBorder'>")
                            tasksum.AppendLine(tskcount.ToString)
                            tasksum.AppendLine("</td>")
                            tasksum.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If Not IsDBNull(dr("CT_SLNO")) Then
                                tasksum.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                                tasksum.AppendLine(HtmlText(dr("CT_SLNO")))
                                tasksum.AppendLine("</a>")
                            End If
                            tasksum.AppendLine("  </td>")
                            tasksum.AppendLine(" <td style='width:5%;padding-left:5px'class='TdBorder'>")
                            If Not IsDBNull(dr("TSD_DATE")) Then
                                tasksum.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                            End If
                            tasksum.AppendLine("  </td>")
                            tasksum.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(dr("CTC_NAME")) Then
                                tasksum.AppendLine(HtmlText(dr("CTC_NAME")))
                            End If
                            tasksum.AppendLine("   </td>")
                            tasksum.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")

                            If Request("ChkStatus") = "Y" Then
                                tasksum.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                                If Not IsDBNull(dr("TSC_SUBJECT")) Then tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                                tasksum.AppendLine("</div>")
                                tasksum.AppendLine("<div style='padding-bottom:2px' >")
                                If Not IsDBNull(dr("TSC_DETAIL")) Then tasksum.AppendLine(HtmlText(dr("TSC_DETAIL")))
                                tasksum.AppendLine("</div>")
                            ElseIf Not IsDBNull(dr("TSC_SUBJECT")) Then
                                tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            End If

                            tasksum.AppendLine("    </td>")
                            tasksum.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("GRC_DESC")) Then
                                tasksum.AppendLine(HtmlText(dr("GRC_DESC")))
                            End If
                            tasksum.AppendLine("    </td> ")
                            tasksum.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder' >")
                            If Not IsDBNull(dr("SGC_DESC")) Then
                                tasksum.AppendLine(HtmlText(dr("SGC_DESC")))
                            End If
                            tasksum.AppendLine("</td>")

                            tasksum.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("PFC_OPTION")) Then
                                tasksum.AppendLine(HtmlText(dr("PFC_OPTION")))
                            End If
                            tasksum.AppendLine("   </td>")
                            tasksum.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder'>")
                            If Not IsDBNull(dr("TSC_STATUS")) Then
                                tasksum.AppendLine(HtmlText(dr("TSC_STATUS")))
                            End If
                            tasksum.AppendLine("</td>")

                            tasksum.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder'>")
                            If Not IsDBNull(dr("TICKETCOUNT")) Then
                                tasksum.AppendLine(HtmlText(dr("TICKETCOUNT")))
                            End If
                            tasksum.AppendLine("</td>")
                            tasksum.AppendLine("</tr>")
                        End If
                        ' CRCode is updated only after the row is written, so the comparison on
                        ' the next pass sees this row's code.
                        CRCode = dr("CR_CODE").ToString
                    Next
                    tasksum.AppendLine("</table>")
                End If
            Else
                ' Single-type branch. The template call is the same as in the grouped branch; only
                ' the filter and the layout differ.
                Me.HospitalInformationIncReport(template, "P")
                ' The filter is passed to the query as SQL text. Every single quote in ddlValue is
                ' doubled before the value is wrapped in quotes, so a'b becomes 'a''b' and stays
                ' one literal compared against CRMTICKETS.CR_CODE.
                Condition = "AND CRMTICKETS.CR_CODE ='" & Replace(Request("ddlValue"), "'", "''") & "' "
                dtTickL = crmObj.GetTicketDetailsReports(fdte, todte, AgentCode, Condition, Type)
                If dtTickL.Rows.Count > 0 Then
                    ' The request-type caption is taken from the first row only. The CR_CODE
                    ' filter above limits the result to that one type, so no per-row heading is
                    ' written.
                    tasksum.AppendLine("<div> <table style='margin-left: 1%;width:97%;padding-top:10px '>")
                    tasksum.AppendLine("   <tr style='text-align:left ;font-weight:bold;'>")
                    tasksum.AppendLine(" <td style='width:8%'>Request Type :</td>")
                    tasksum.AppendLine("    <td style='width:90%;text-align:left '><b>")

                    If Not IsDBNull(dtTickL.Rows(0).Item("CRC_DESC")) Then
                        tasksum.AppendLine(HtmlText(dtTickL.Rows(0).Item("CRC_DESC")))
                    End If
                    tasksum.AppendLine("</b></td>")
                    tasksum.AppendLine("</table></div>")
                    ' Same ten-column header as the grouped table. This table has no heading rows,
                    ' so there is no colspan to keep in step.
                    tasksum.AppendLine("<table id='tblTaskSummary' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 12px;text-align:left;font-size:8px'>")
                    tasksum.AppendLine("<thead id='thead1' style='background: #e3e2e2;width:32px'>")
                    tasksum.AppendLine("<tr style='height:32px'>")
                    tasksum.AppendLine("  <td style='width:2%;padding-left:3px' >")
                    tasksum.AppendLine("    <b>Sl#</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    tasksum.AppendLine("     <b>Ticket#</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:5%;padding-left:3px'   >")
                    tasksum.AppendLine("     <b>Date</b>")
                    tasksum.AppendLine("  </td>")
                    tasksum.AppendLine(" <td style='width:10%;padding-left:3px'   >")
                    tasksum.AppendLine(" <b>Name</b>")
                    tasksum.AppendLine("   </td>")
                    tasksum.AppendLine("     <td style='width:42%;padding-left:3px' >")
                    tasksum.AppendLine("<b>Tickets</b>")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("  <td style='width:9%;padding-left:3px' >")
                    tasksum.AppendLine("        <b>Department</b>")
                    tasksum.AppendLine("    </td>")
                    tasksum.AppendLine("    <td style='width:9%;padding-left:5px'>")
                    tasksum.AppendLine("    <b>Group</b> ")
                    tasksum.AppendLine("    </td> ")
                    tasksum.AppendLine("    <td style='width:9%;padding-left:5px' >")
                    tasksum.AppendLine("  <b> Nature of Issue</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    tasksum.AppendLine("  <b> Status</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("    <td style='width:5%;padding-left:5px' >")
                    tasksum.AppendLine("  <b>Attachment Count</b> ")
                    tasksum.AppendLine("</td>")
                    tasksum.AppendLine("   </tr>")
                    tasksum.Append("</thead>")

                    ' Every row is numbered in sequence. Because the filter already fixes one
                    ' request type, this loop makes no CR_CODE comparison.
                    For Each dr As DataRow In dtTickL.Rows
                        tskcount = tskcount + 1
                        tasksum.AppendLine("<tr  >")
                        tasksum.AppendLine("<td   style='width:2%;padding-left:5px' class='TdBorder'>")
                        tasksum.AppendLine(tskcount.ToString)
                        tasksum.AppendLine("</td>")
                        tasksum.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(dr("CT_SLNO")) Then
                            tasksum.AppendLine("<a class='IdCtslno' data-slno='" & HtmlText(dr("CT_SLNO")) & "' >")
                            tasksum.AppendLine(HtmlText(dr("CT_SLNO")))
                            tasksum.AppendLine("</a>")
                        End If
                        tasksum.AppendLine("  </td>")
                        tasksum.AppendLine(" <td style='width:5%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(dr("TSD_DATE")) Then
                            tasksum.AppendLine(_genfun.GetDateString(dr("TSD_DATE"), "dd/MM/yyyy"))
                        End If
                        tasksum.AppendLine("  </td>")
                        tasksum.AppendLine("  <td style='width:10%;padding-left:5px' class='TdBorder' >")
                        If Not IsDBNull(dr("CTC_NAME")) Then
                            tasksum.AppendLine(HtmlText(dr("CTC_NAME")))
                        End If
                        tasksum.AppendLine("   </td>")
                        tasksum.AppendLine(" <td style='width:42%;padding-left:5px' class='TdBorder'>")

                        If Request("ChkStatus") = "Y" Then
                            tasksum.AppendLine("<div style='font-weight: bold;padding-bottom:5px;'>")
                            If Not IsDBNull(dr("TSC_SUBJECT")) Then tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                            tasksum.AppendLine("</div>")
                            tasksum.AppendLine("<div style='padding-bottom:2px' >")
                            If Not IsDBNull(dr("TSC_DETAIL")) Then tasksum.AppendLine(HtmlText(dr("TSC_DETAIL")))
                            tasksum.AppendLine("</div>")
                        ElseIf Not IsDBNull(dr("TSC_SUBJECT")) Then
                            tasksum.AppendLine(HtmlText(dr("TSC_SUBJECT")))
                        End If

                        tasksum.AppendLine("    </td>")
                        tasksum.AppendLine("    <td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(dr("GRC_DESC")) Then
                            tasksum.AppendLine(HtmlText(dr("GRC_DESC")))
                        End If
                        tasksum.AppendLine("    </td> ")
                        tasksum.AppendLine("    <td style='width:9%;padding-left:5px'  class='TdBorder'>")
                        If Not IsDBNull(dr("SGC_DESC")) Then
                            tasksum.AppendLine(HtmlText(dr("SGC_DESC")))
                        End If
                        tasksum.AppendLine("</td>")

                        tasksum.AppendLine("<td style='width:9%;padding-left:5px' class='TdBorder'>")
                        If Not IsDBNull(dr("PFC_OPTION")) Then
                            tasksum.AppendLine(HtmlText(dr("PFC_OPTION")))
                        End If
                        tasksum.AppendLine("   </td>")
                        tasksum.AppendLine("    <td style='width:5%;padding-left:5px' class='TdBorder' >")
                        If Not IsDBNull(dr("TSC_STATUS")) Then
                            tasksum.AppendLine(HtmlText(dr("TSC_STATUS")))
                        End If
                        tasksum.AppendLine("</td>")

                        tasksum.AppendLine("    <td style='width:5%;text-align:right;padding-right:15px' class='TdBorder' >")
                        If Not IsDBNull(dr("TICKETCOUNT")) Then
                            tasksum.AppendLine(HtmlText(dr("TICKETCOUNT")))
                        End If
                        tasksum.AppendLine("</td>")
                        tasksum.AppendLine("</tr>")
                    Next
                    tasksum.AppendLine("</table>")
                End If

            End If

            ' The header dates show the submitted text, HTML-encoded, rather than a reformatted
            ' version of the parsed dates.
            template = template.Replace("[FromDate]", HttpUtility.HtmlEncode(fdate))
            template = template.Replace("[ToDate]", HttpUtility.HtmlEncode(todate))
            _genfun.ConvertToDate(fdate, fdte, "dd/MM/yyyy")
            _genfun.ConvertToDate(todate, todte, "dd/MM/yyyy")
            template = template.Replace("[REPOTITLE]", "Request Type wise Task")
            ' The session user name is converted to proper case, so "ADMIN USER" prints as "Admin
            ' User".
            template = template.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            ' The print time uses a new GenFunction instance and is then upper-cased as a whole,
            ' so the month abbreviation and the AM/PM marker print in capitals.
            template = template.Replace("[PrintedDate]", StrConv((New GenFunction()).GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))
            ' [Details] is replaced last. If it were replaced first, ticket text containing a
            ' token such as "[UserName]" would be overwritten by the Replace calls before it.
            template = template.Replace("[Details]", tasksum.ToString)
            ' This is the last step in the Try block, so any exception above leaves PrintAreaDiv
            ' unassigned and shows only the error script.
            PrintAreaDiv.InnerHtml = template

        Catch ex As Exception

            ' The log entry records the method name, the exception message and the raw request
            ' URL, and passes the exception object itself.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The failure reaches the user only through the client-side ShowError call that
            ' RunScript places on the page.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)

        End Try
    End Sub


#End Region


End Class
