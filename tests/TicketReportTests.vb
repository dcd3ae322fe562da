Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The ticket reports, each through the page as the site serves it.</summary>
Public Class TicketReportTests

    ''' <summary>
    ''' The year's tickets: One and Three in the first of each code, Two in the second, dated
    ''' 2 and 3 January; Before and After just outside 2 to 3 January.
    ''' </summary>
    Private Shared Sub AddTickets(ByVal year As Integer, Optional ByVal callerOne As String = "Caller One")
        ' ON CONFLICT DO NOTHING keeps lookup rows that already exist, so every test year can
        ' share them.
        For Each lookup As String In {"crm_ticket_status", "crm_department", "crm_group", "crm_issue_type", "crm_request_type", "crm_priority", "crm_agent"}
            ' Characters 4 and 5 of each table name give the code prefix: crm_ticket_status gives
            ' "TI", crm_department gives "DE", and crm_agent gives "AG". This yields codes such as
            ' "TTI1" and descriptions such as "FIRST TI".
            Dim prefix As String = lookup.Substring(4, 2).ToUpper()
            Sql("INSERT INTO " & lookup & " VALUES (@p0, @p1), (@p2, @p3) ON CONFLICT DO NOTHING", "T" & prefix & "1", "FIRST " & prefix, "T" & prefix & "2", "SECOND " & prefix)
        Next
        ' Attachments go first, while their tickets can still be found by year. Each test uses its
        ' own year, so one test's rows never reach another's report.
        Sql("DELETE FROM crm_ticket_attachment WHERE ct_slno IN (SELECT ct_slno FROM crmtickets WHERE date_part('year', tsd_date) = @p0)", year)
        Sql("DELETE FROM crmtickets WHERE date_part('year', tsd_date) = @p0", year)
        ' Each row is a month-day time, a caller and a code set. Before, at 1 January 23:59, and
        ' After, at 4 January 00:00, sit just outside the whole days of 2 and 3 January.
        Dim rows = {({"01-02 10:00", callerOne, "1"}), ({"01-02 15:00", "Caller Two", "2"}), ({"01-03 23:30", "Caller Three", "1"}),
                    ({"01-01 23:59", "Caller Before", "1"}), ({"01-04 00:00", "Caller After", "1"})}
        For Each row In rows
            Dim c As String = row(2)
            ' Every code is built from the same digit, so a ticket's status, department, group and
            ' the rest all come from one set.
            Sql("INSERT INTO crmtickets (tsd_date, ctc_name, tsc_subject, tsc_detail, tsc_id, gr_code, sg_code, pfop_slno, cr_code, cp_code, ctc_agentuscode)" &
                " VALUES (@p0, @p1, @p2, @p3, 'TTI' || @p4, 'TDE' || @p4, 'TGR' || @p4, 'TIS' || @p4, 'TRE' || @p4, 'TPR' || @p4, 'TAG' || @p4)",
                Date.Parse(year & "-" & row(0)), row(1), "Subject of " & row(1), "Detail of " & row(1), c)
        Next
        ' Only Caller Two gets an attachment, so its TICKETCOUNT is 1 and the other tickets'
        ' counts are 0.
        Sql("INSERT INTO crm_ticket_attachment (ct_slno, file_name) SELECT ct_slno, 'scan.pdf' FROM crmtickets WHERE ctc_name = 'Caller Two' AND date_part('year', tsd_date) = @p0", year)
    End Sub

    ''' <summary>
    ''' FrmDt and ToDt are dd/MM/yyyy, so 02/01 is 2 January.
    ''' </summary>
    Private Shared Function PrintTickets(ByVal year As Integer, ByVal query As String) As String
        Return Report(Print(SignIn("UserName=jane&HoCode=H1"), query & "&FrmDt=02/01/" & year & "&ToDt=03/01/" & year))
    End Function

    <Fact>
    Public Sub TaskGroupsByDateWithinTheWholeDaysOfTheRange()
        AddTickets(2031)
        Dim shown As String = Text(PrintTickets(2031, "Page=Task"))
        Assert.Contains("Task Summary From : 02/01/2031 To : 03/01/2031", shown)
        ' Tickets are grouped by date, and serials 1 to 3 continue across the groups. \d+ stands
        ' for the database serial. The row ends with the attachment count, 0 or 1.
        Assert.Matches("Date : 02/01/2031 1 \d+ Caller One Subject of Caller One FIRST DE FIRST GR FIRST IS FIRST TI 0 " &
                       "2 \d+ Caller Two Subject of Caller Two SECOND DE SECOND GR SECOND IS SECOND TI 1 " &
                       "Date : 03/01/2031 3 \d+ Caller Three .* Printed By", shown)
        Assert.DoesNotContain("Detail of", shown)
        Assert.DoesNotContain("Caller Before", shown)
        Assert.DoesNotContain("Caller After", shown)
        ' "Printed On" must parse as dd-MMM-yyyy hh:mm tt and fall within the last two minutes.
        Dim printedOn As Date = Date.ParseExact(Regex.Match(shown, "Printed On : (\S+ \S+ \S+)").Groups(1).Value, "dd-MMM-yyyy hh:mm tt", CultureInfo.InvariantCulture)
        Assert.InRange(printedOn, Date.Now.AddMinutes(-2), Date.Now)
    End Sub

    <Fact>
    Public Sub DailyListsEveryTicketAndShowsTheDetailWithChkStatusY()
        AddTickets(2032)
        Dim shown As String = Text(PrintTickets(2032, "Page=Daily&ChkStatus=Y"))
        ' With ChkStatus=Y, each row also shows the detail text.
        Assert.Matches("Daily Task .* 1 \d+ Caller One Subject of Caller One Detail of Caller One FIRST DE .* " &
                       "2 \d+ Caller Two .* 3 \d+ Caller Three Subject of Caller Three Detail of Caller Three", shown)
        ' The Daily report has no date group headings.
        Assert.DoesNotContain("Date :", shown)
    End Sub

    <Theory>
    <InlineData(2033, "Status", "Ticket Status : FIRST TI", "Ticket Status : SECOND TI", "TTI", "Ticket Status : SECOND TI")>
    <InlineData(2034, "Dept", "Department : FIRST DE", "Department : SECOND DE", "TDE", "Department : SECOND DE")>
    <InlineData(2035, "Group", "Group: FIRST GR", "Group: SECOND GR", "TGR", "Group : SECOND GR")>
    <InlineData(2036, "Type", "Nature of Issue : FIRST IS", "Nature of Issue : SECOND IS", "TIS", "Group : SECOND IS")>
    <InlineData(2037, "Agent", "Agent Name : FIRST AG", "Agent Name : SECOND AG", "TAG", "Agent : SECOND AG")>
    <InlineData(2038, "Request", "Request Type: FIRST RE", "Request Type: SECOND RE", "TRE", "Request Type : SECOND RE")>
    <InlineData(2039, "Priority", "Priority : FIRST PR", "Priority : SECOND PR", "TPR", "Priority: SECOND PR")>
    Public Sub GroupedReportHeadsEachGroupForAllAndCaptionsOneValue(ByVal year As Integer, ByVal page As String, ByVal firstHeader As String,
                                                                  ByVal secondHeader As String, ByVal codePrefix As String, ByVal caption As String)
        AddTickets(year)
        ' With ddlValue=ALL, every group is headed. Caller One and Caller Three fall under set 1,
        ' in date order, and Caller Two under set 2.
        Dim allHtml As String = PrintTickets(year, "Page=" & page & "&Type=" & page & "&ddlValue=ALL&ChkStatus=N")
        Assert.Matches(TableThenFooter, allHtml)
        Dim all As String = Text(allHtml)
        Assert.Matches(firstHeader & " 1 \d+ .*Caller One .* 2 \d+ .*Caller Three .*" & secondHeader & " 3 \d+ .*Caller Two .* Printed By", all)
        Assert.DoesNotContain("Detail of", all)
        ' A single code such as TTI2 limits the report to Caller Two and shows a caption instead
        ' of group headings. The caption spacing differs from report to report, as given in the
        ' data rows.
        Dim oneHtml As String = PrintTickets(year, "Page=" & page & "&Type=" & page & "&ddlValue=" & codePrefix & "2")
        Assert.Matches(TableThenFooter, oneHtml)
        Dim one As String = Text(oneHtml)
        Assert.Matches(caption & " Sl# .* 1 \d+ .*Caller Two .* Printed By", one)
        Assert.DoesNotContain("Caller One", one)
        Assert.DoesNotContain("Caller Three", one)
    End Sub

    <Fact>
    Public Sub QuoteInDdlValueStaysInsideItsLiteral()
        AddTickets(2040)
        ' The whole value, quote included, has to stay one literal. No code equals that value, so
        ' the titled report lists no caller.
        Dim shown As String = Text(PrintTickets(2040, "Page=Status&Type=Status&ddlValue=" & Uri.EscapeDataString("TTI2' OR 'a'='a")))
        Assert.Contains("Status Wise", shown)
        Assert.DoesNotContain("Caller", shown)
    End Sub

    <Fact>
    Public Sub TicketTextIsEncodedOnce()
        ' The first caller's name carries a tag and an ampersand.
        AddTickets(2041, "<b>Ann</b> & Co")
        For Each query As String In {"Page=Status&Type=Status&ddlValue=ALL", "Page=Type&Type=Type&ddlValue=ALL", "Page=Agent&Type=Agent&ddlValue=TAG1",
                                        "Page=Group&Type=Group&ddlValue=ALL&ChkStatus=Y"}
            Dim html As String = PrintTickets(2041, query)
            ' The name must appear entity-encoded exactly once: the encoded form is present, the
            ' raw tag is absent, and there is no doubly encoded "&amp;lt;".
            Assert.Contains("&lt;b&gt;Ann&lt;/b&gt; &amp; Co", html)
            Assert.DoesNotContain("<b>Ann", html)
            Assert.DoesNotContain("&amp;lt;", html)
        Next
    End Sub

End Class
