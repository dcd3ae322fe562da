' Builds a printable visit-wise billing report for the patient held in session. It loads an HTML
' layout file, fills its bracketed placeholders with patient details and an HTML table of billing
' rows grouped by visit, and writes the result into a div on the page. VisitWiseBillingReport
' reads the session values CRMPtno, HoCode and UserName and the request values fdate and tdate,
' and uses ReFormatDecimal for every money figure. ComputeTime separately turns a decimal hour
' value into an "H:MM" string and reports through its ByRef flag whether that time falls before
' the Hour and Minute given in the query string.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page


#Region "Compute Time"

    ''' <summary>
    ''' The fraction is read as hundredths of an hour and scaled to minutes, so 9.5 becomes "9.50",
    ''' then 60*50/100 = 30, giving "9:30". The result is then compared with the query-string time
    ''' to set flag.
    ''' </summary>
    Public Function ComputeTime(ByVal myTime As Double, ByRef flag As Boolean) As Object

        Dim sngMyTime As Double
        Dim Hr As Integer
        Dim Min As Integer
        ' flag starts as True and is cleared only when the computed time is earlier than the
        ' query-string time.
        flag = True
        Dim myArr() As String
        sngMyTime = myTime
        ' Val yields 0 for a missing or non-numeric value, so absent Hour and Minute parameters
        ' make the comparison time 00:00.
        Min = Val(Request.QueryString("Minute"))
        Hr = Val(Request.QueryString("Hour"))
        Dim fs As New TimeSpan
        Dim Schtime As New TimeSpan
        Dim myRetVal As String = ""
        myArr = Split(Format(sngMyTime, "0.00"), ".")
        ' The largest two-digit fraction, 99, gives 59.4, which rounds to 59, so minutes stay
        ' within 0 to 59; 9.05 gives 60*5/100 = 3.
        myArr(1) = Math.Round(60 * Val(myArr(1)) / 100)
        myRetVal = myArr(0) & ":"
        ' A single-digit minute is zero-padded so 9.05 prints as "9:03" rather than "9:3".
        If myArr(1).Length = 1 Then
            myRetVal = myRetVal & "0" & myArr(1)
        Else
            myRetVal = myRetVal & myArr(1)
        End If

        ' The hour and minute strings convert implicitly to the TimeSpan's integer arguments.
        fs = New TimeSpan(myArr(0), myArr(1), 0)
        Schtime = New TimeSpan(Hr, Min, 0)

        If fs < Schtime Then
            flag = False
        End If
        Return myRetVal

    End Function

#End Region



#Region "Visit Wise Billing Report "
    ''' <summary>
    ''' Emits one table row per billing line. Consecutive rows that share the same visit key form a
    ''' group: only the first row shows the serial number and visit columns, and a subtotal block is
    ''' written when the group ends.
    ''' </summary>
    Public Sub VisitWiseBillingReport()
        Try
            Dim dt As New DataTable
            Dim strrepval As String = ""
            Dim odal_Clinic As New Cylaza.Mediware.CAS.Domain.CrmBLL()

            Dim sb As New StringBuilder
            Dim slno As Integer = 0


            ' True on a row that starts a new visit group; it decides whether the serial number
            ' and visit cells are printed and whether a subtotal is written first.
            Dim billflagset As Boolean = False
            Dim dtphone As New DataTable
            ' If no patient rows are found, these properties stay unset and the patient
            ' placeholders are filled with empty text.
            Dim odatPatientInfo As New CrmPatientInfo
            Dim pid As String = Session("CRMPtno")
            ' When the session holds no patient number, Trim on Nothing raises an exception, and
            ' the Catch block reports a print failure.
            If pid.Trim.Length > 0 Then
                dtphone = odal_Clinic.GetPatientDetails(pid)
                ' Every returned row overwrites the same object, so the last row's values are the
                ' ones printed.
                For Each row As DataRow In dtphone.Rows
                    odatPatientInfo.PtId = row("PtNo")
                    odatPatientInfo.PtName = (row("Salutation") & " ") & row("PtFullName")
                    ' Any gender code other than "M", including blank, is shown as Female.
                    odatPatientInfo.PtGender = If(row("PtGender") = "M", "Male", "Female")
                    odatPatientInfo.PtDob = If(Not IsDBNull(row("PtDOB")), (New GenFunction).GetDateString(CDate(row("PtDOB")), "dd/MM/yyyy"), "")
                    odatPatientInfo.PtAge = If(Not IsDBNull(row("PtAge")), row("PtAge"), "")
                    odatPatientInfo.PtAddress = row("AddressAll")
                    Dim Mobile As String
                    ' Both numbers give "phone Mob:mobile"; when only one is filled in, that one
                    ' is shown alone.
                    If row("PtPhone").ToString.Trim.Length > 0 And row("PtMobile").ToString.Trim.Length > 0 Then
                        Mobile = (row("PtPhone") & " Mob:") & row("PtMobile")
                    ElseIf row("PtPhone").ToString.Trim.Length <= 0 And row("PtMobile").ToString.Trim.Length > 0 Then
                        Mobile = row("PtMobile")
                    ElseIf row("PtPhone").ToString.Trim.Length > 0 And row("PtMobile").ToString.Trim.Length <= 0 Then
                        Mobile = row("PtPhone")
                    Else
                        ' Reached when both are blank after trimming; a null mobile becomes an
                        ' empty string.
                        Mobile = If(IsDBNull(row("PtMobile")), "", row("PtMobile"))
                    End If
                    odatPatientInfo.PtMobile = Mobile
                Next
            End If

            Dim total As Decimal = 0
            ' Request searches the query string, form, cookies and server variables; a missing or
            ' unparseable date fails the conversion and ends in the Catch block.
            Dim fdate As Date = Request("fdate")
            Dim tdate As Date = Request("tdate")
            Dim Path As String = "" & Server.MapPath("~") & "/CRM/html/"
            Dim fi As New IO.FileInfo(Path & "PrintReportLayout.html")
            Dim rdrPrint As IO.StreamReader = fi.OpenText()
            ' The template is HTML-decoded once before any placeholder is replaced, so the values
            ' inserted later are not decoded.
            strrepval = Server.HtmlDecode(rdrPrint.ReadToEnd())
            rdrPrint.Close()
            HospitalInformationIncReport(strrepval, "P")

            dt = odal_Clinic.VisitWiseBillingReport(Session("CRMPtno"), fdate, tdate, Session("HoCode"))

            ' These five hold the previous row's visit key: VS_NO, VSD_DATE, DOCNAME, CSC_ALIAS
            ' and VSN_TOKEN. They start empty, so the first row normally starts a group.
            Dim billnoval As String = ""
            Dim visitdate As String = ""
            Dim docName As String = ""
            Dim session1 As String = ""
            Dim token As String = ""


            ' The header defines 14 columns, which is why separator rows span 14 and the subtotal
            ' row adds 10 + 1 + 1 + 2 cells.
            If dt.Rows.Count > 0 Then
                sb.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                sb.AppendLine("<thead>")
                sb.AppendLine("<tr style='height: 32px;'>")

                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Sl #")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Right; '>")
                sb.AppendLine("Visit#")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left; padding-left:10px;'>")
                sb.AppendLine("Visit Date")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Doctor")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Session")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Token#")
                sb.AppendLine("</th>")

                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Bill#")
                sb.AppendLine("</th>")

                sb.AppendLine("<th style='text-align:Left; padding-left:10px;'>")
                sb.AppendLine("Bill Date")
                sb.AppendLine("</th>")

                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Quantity")
                sb.AppendLine("</th>")

                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Loose")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Rate")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Right;'>")
                sb.AppendLine("Amount")
                sb.AppendLine("</th>")

                sb.AppendLine("<th style='text-align:Left; padding-left:10px;'>")
                sb.AppendLine("Procedure")
                sb.AppendLine("</th>")
                sb.AppendLine("<th style='text-align:Left;'>")
                sb.AppendLine("Type")
                sb.AppendLine("</th>")

                sb.AppendLine("</tr>")
                sb.AppendLine("</thead>")
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' A row continues the current group only when all five key fields equal the
                    ' previous row's. A change in any one field, such as the session alias, starts
                    ' a new group.
                    If (billnoval = dt.Rows(i).Item("VS_NO")) AndAlso (visitdate = dt.Rows(i).Item("VSD_DATE").ToString) AndAlso (docName = dt.Rows(i).Item("DOCNAME").ToString) AndAlso (session1 = dt.Rows(i).Item("CSC_ALIAS").ToString) AndAlso (token = dt.Rows(i).Item("VSN_TOKEN").ToString) Then
                        billflagset = False
                    Else
                        billflagset = True
                    End If
                    If billflagset Then
                        ' slno counts visit groups, not billing lines.
                        slno = slno + 1
                        ' This writes the previous group's subtotal just before a new group
                        ' starts. On the first row total is still 0, so no subtotal row comes
                        ' before the first group.
                        If total <> 0 Then
                            sb.AppendLine("<tr style='height:10px;'><td colspan='14'><hr/>")
                            sb.AppendLine("</td></tr>")
                            ' The first ten columns are spanned, so the label lands under Rate
                            ' (column 11) and the figure under Amount (column 12).
                            sb.AppendLine("<tr style='height:10px;'><td colspan='10'>")
                            sb.AppendLine("<td>")
                            sb.AppendLine("<b>Total Amount : </b>")
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td style='float:right;'>")
                            If total <> 0 Then
                                sb.AppendLine("<b>" & ReFormatDecimal(total) & "</b>")
                            End If
                            sb.AppendLine("</td>")
                            sb.AppendLine("<td colspan='2'>")
                            sb.AppendLine("</td></tr>")
                            sb.AppendLine("<tr style='height:10px;'><td colspan='14'><hr/></td></tr>")
                        End If
                        ' The running total restarts for the new group after the previous group's
                        ' subtotal has been written.
                        total = 0
                    End If
                    sb.AppendLine("<tr style='height:20px;'>")
                    sb.AppendLine("<td style='text-align:Right;'>")
                    If billflagset Then
                        sb.AppendLine(slno.ToString)
                    End If
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Right;'>")
                    If billflagset Then
                        sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("VS_NO")))
                    End If
                    ' The previous-key fields are updated on every row, not only on group starts,
                    ' so each row is compared with the one directly before it.
                    billnoval = dt.Rows(i).Item("VS_NO")
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left; padding-left:10px;'>")
                    If billflagset Then
                        sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("VSD_DATE")))
                    End If
                    visitdate = dt.Rows(i).Item("VSD_DATE")
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    If billflagset Then
                        sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("DOCNAME")))
                    End If
                    docName = dt.Rows(i).Item("DOCNAME")
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left;'>")
                    If billflagset Then
                        sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("CSC_ALIAS")))
                    End If
                    session1 = dt.Rows(i).Item("CSC_ALIAS")
                    sb.AppendLine("</td>")


                    sb.AppendLine("<td style='text-align:Right;'>")
                    If billflagset Then
                        sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("VSN_TOKEN")))
                    End If
                    token = dt.Rows(i).Item("VSN_TOKEN")
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Right;'>")
                    ' The bill columns are printed on every row, including continuation rows whose
                    ' visit cells are left blank.
                    sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("BILLNO")))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left; padding-left:10px;'>")
                    sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("BMD_DATE")))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Right;'>")
                    sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("QTY")))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Right;'>")
                    ' A null LOOSE value prints as an empty cell.
                    sb.AppendLine(Server.HtmlEncode(IIf(IsDBNull(dt.Rows(i).Item("LOOSE")), "", dt.Rows(i).Item("LOOSE"))))
                    sb.AppendLine("</td>")


                    sb.AppendLine("<td style='text-align:Right;'>")
                    sb.AppendLine(ReFormatDecimal(dt.Rows(i).Item("RATE")))
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align:Right;'>")
                    sb.AppendLine(ReFormatDecimal(dt.Rows(i).Item("AMT")))
                    ' Val turns the amount into a number for the subtotal; for lines of 120.5 and
                    ' 30 the group total is 150.5, printed as "150.50".
                    total += Val(dt.Rows(i).Item("AMT"))
                    sb.AppendLine("</td>")

                    sb.AppendLine("<td style='text-align:Left; padding-left:10px;'>")
                    sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("PROCEDURE")))
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td style='text-align:Left;'>")
                    sb.AppendLine(Server.HtmlEncode(dt.Rows(i).Item("TYPE")))
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")

                Next
                ' The last group's subtotal block is always written after the loop. Its label and
                ' figure are omitted when the total is zero, whereas a mid-report block with a
                ' zero total is skipped entirely.
                sb.AppendLine("<tr style='height:10px;'><td colspan='14'><hr/>")
                sb.AppendLine("</td></tr>")
                sb.AppendLine("<tr style='height:10px;'><td colspan='10'>")
                sb.AppendLine("<td>")
                If total <> 0 Then
                    sb.AppendLine("<b>Total Amount : </b>")
                End If
                sb.AppendLine("</td>")
                sb.AppendLine("<td style='float:right;'>")
                If total <> 0 Then
                    sb.AppendLine("<b>" & ReFormatDecimal(total) & "</b>")
                End If
                sb.AppendLine("</td>")
                sb.AppendLine("<td colspan='2'>")
                sb.AppendLine("</td></tr>")
                sb.AppendLine("</table>")
            Else
                ' With no rows the [Details] placeholder is replaced here, so the later [Details]
                ' replacement finds nothing and the empty builder adds no text.
                strrepval = strrepval.Replace("[Details]", "<h3 style='text-align:center;'>No Data Found!</h3>")
            End If
            ' Patient values are HTML-encoded before insertion into the layout.
            strrepval = strrepval.Replace("[PatientID]", Server.HtmlEncode(odatPatientInfo.PtId))
            strrepval = strrepval.Replace("[PatientName]", Server.HtmlEncode(odatPatientInfo.PtName))
            strrepval = strrepval.Replace("[Gender]", Server.HtmlEncode(odatPatientInfo.PtGender))
            strrepval = strrepval.Replace("[DOB]", Server.HtmlEncode(odatPatientInfo.PtDob))
            strrepval = strrepval.Replace("[Address]", Server.HtmlEncode(odatPatientInfo.PtAddress))
            strrepval = strrepval.Replace("[Mobile]", Server.HtmlEncode(odatPatientInfo.PtMobile))
            strrepval = strrepval.Replace("[REPOTITLE]", "Visit Wise Billing")
            strrepval = strrepval.Replace("[AGE]", Server.HtmlEncode(odatPatientInfo.PtAge))

            ' This runs after the no-data branch, so the table text is inserted only when data
            ' rows exist.
            strrepval = strrepval.Replace("[Details]", sb.ToString())
            strrepval = strrepval.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' The print timestamp is converted to upper case.
            strrepval = strrepval.Replace("[PrintedDate]", StrConv((New GenFunction).GetDateString(DateTime.Now, "dd-MMM-yyyy  hh:mm tt"), VbStrConv.Uppercase))
            ' The filled layout becomes the inner HTML of the print div that the page renders.
            PrintAreaDiv.InnerHtml = strrepval
            ' These scripts act on the parent window, showing its main page container and hiding
            ' its loading indicator once the report is ready.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

        Catch ex As Exception
            ' Any failure is logged with the method name, the exception message and the raw
            ' request URL before the user sees the error prompt.
            _genfun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Formats with exactly two decimals, so 3 becomes "3.00" and 150.456 becomes "150.46"; the
    ''' decimal separator follows the current culture.
    ''' </summary>
    Private Function ReFormatDecimal(Num As Double) As String
        ReFormatDecimal = String.Format("{0:0.00}", Num)
    End Function
#End Region

End Class
