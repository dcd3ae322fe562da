' Builds printable HTML reports for the patient held in Session("CRMPtno"): one listing insurance
' approvals grouped by package, one listing the patient's insurance policies. Both methods follow
' the same path. They fill a CrmPatientInfo header from CrmBLL.GetPatientDetails and read the
' PrintReportLayout.html template from the CRM/html folder. They then build a details table in a
' StringBuilder, replace the bracketed placeholders in the template and assign the result to
' PrintAreaDiv. Session values CRMPtno, HoCode and UserName must be set before either method runs;
' any exception is logged and reported to the client as "Print Failed".
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Text
Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Accounts"
    ''' <summary>
    ''' Renders the insurance approval report for the session patient, filtered by
    ''' Session("HoCode"), into PrintAreaDiv. On success it also runs client script that shows the
    ''' parent page's main area and hides its loading indicator; on failure it only logs and shows
    ''' the error.
    ''' </summary>
    Sub GetInsuranceApproval()
        Try
            Dim dtInsInfo As New DataTable
            Dim htmlPrint As String = ""
            Dim CrmBLL As New CrmBLL
            Dim sbInsurance As New StringBuilder
            ' Running serial number for data rows across all packages, so numbering continues (1,
            ' 2, 3…) from one package group to the next; package header rows are not counted.
            Dim inc As Integer = 0
            Dim PKGCODE1 As String = ""
            ' Package code of the previous row. A header row is written whenever the current row's
            ' code differs from it, so one package gets a single header only if its rows come back
            ' adjacent.
            Dim PRVPKGCODE As String = ""

            Dim dtptdtls As New DataTable
            Dim ptinfo As New CrmPatientInfo
            ' The same session patient number selects the approval rows further down, so header
            ' and details always describe one patient here.
            Dim ptno As String = Session("CRMPtno")

            If ptno.Trim.Length > 0 Then
                dtptdtls = CrmBLL.GetPatientDetails(ptno)
                ' Every returned row overwrites ptinfo, so if several rows come back the last one
                ' supplies the header.
                For Each dtrow As DataRow In dtptdtls.Rows

                    ptinfo.PtId = dtrow("PtNo")
                    ptinfo.PtName = dtrow("Salutation") & " " & dtrow("PtFullName")
                    ' Any gender value other than "M", blank included, prints as Female.
                    ptinfo.PtGender = If(dtrow("PtGender") = "M", "Male", "Female")
                    ptinfo.PtDob = If(Not IsDBNull(dtrow("PtDOB")), New GenFunction().GetDateString(CDate(dtrow("PtDOB")), "dd/MM/yyyy"), "")
                    ptinfo.PtAge = If(Not IsDBNull(dtrow("PtAge")), dtrow("PtAge"), "")
                    ptinfo.PtAddress = dtrow("AddressAll")
                    Dim strptMobile As String
                    ' Builds the contact text: with both numbers it is phone then " Mob:" and
                    ' mobile, e.g. "2345 Mob:98765"; with only one, that number alone. ToString
                    ' turns a DBNull into "", so a null field counts as empty here.
                    If ((dtrow("PtPhone").ToString.Trim.Length > 0 And dtrow("PtMobile").ToString.Trim.Length > 0)) Then
                        strptMobile = dtrow("PtPhone") & " Mob:" & dtrow("PtMobile")
                    ElseIf ((dtrow("PtPhone").ToString.Trim.Length <= 0 And dtrow("PtMobile").ToString.Trim.Length > 0)) Then
                        strptMobile = dtrow("PtMobile")
                    ElseIf ((dtrow("PtPhone").ToString.Trim.Length > 0 And dtrow("PtMobile").ToString.Trim.Length <= 0)) Then
                        strptMobile = dtrow("PtPhone")
                    Else
                        ' Reached only when both values trim to nothing, so the result is the raw
                        ' mobile value (possibly whitespace) or "" when it is null.
                        strptMobile = If(IsDBNull(dtrow("PtMobile")), "", dtrow("PtMobile"))
                    End If
                    ptinfo.PtMobile = strptMobile


                Next
            End If
            'End Patient Information fill
            Dim path As String = Server.MapPath("~") & "/CRM/html/"

            Dim fi As New System.IO.FileInfo(path & "PrintReportLayout.html")
            Dim str As System.IO.StreamReader
            str = fi.OpenText()
            ' The template is HTML-decoded once, before any values are inserted, so the encoded
            ' patient values added later stay encoded in the output.
            htmlPrint = Server.HtmlDecode(str.ReadToEnd)
            str.Close()
            HospitalInformationIncReport(htmlPrint, "P")

            ' Approval rows for the session patient and the session HoCode.
            dtInsInfo = CrmBLL.LoadInsuranceApproval(Session("CRMPtno"), Session("HoCode"))


            ' With no rows the builder stays empty, so [Details] is replaced with nothing and the
            ' report shows only the header sections.
            If (dtInsInfo.Rows.Count > 0) Then
                sbInsurance.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                sbInsurance.AppendLine("<thead>")
                sbInsurance.AppendLine("<tr style='height: 32px;'>")

                sbInsurance.AppendLine("<th>")
                sbInsurance.AppendLine("Sl #")
                sbInsurance.AppendLine("</th>")


                sbInsurance.AppendLine("<th style='text-align: left;'>")
                sbInsurance.AppendLine("Bill Date")
                sbInsurance.AppendLine("</th>")

                sbInsurance.AppendLine("<th style='text-align: left;'>")
                sbInsurance.AppendLine("Procedure")
                sbInsurance.AppendLine("</th>")

                sbInsurance.AppendLine("<th style='text-align: left;'>")
                sbInsurance.AppendLine("Approved Date")
                sbInsurance.AppendLine("</th>")

                sbInsurance.AppendLine("<th style='text-align: left;'>")
                sbInsurance.AppendLine("Status")
                sbInsurance.AppendLine("</th>")

                sbInsurance.AppendLine("</tr>")
                sbInsurance.AppendLine("</thead>")
                For Each dtrow As DataRow In dtInsInfo.Rows
                    PKGCODE1 = dtrow("PKCODE")
                    ' A new package code writes a bold package row followed by that row's data;
                    ' the Else branch writes the data row alone. The two branches emit the same
                    ' cells, so a change to one column must be made in both.
                    If PRVPKGCODE <> PKGCODE1 Then


                        sbInsurance.AppendLine("<tr style='font-weight:bold' >")
                        ' When PKGDESC is null the header row is still written, but without a
                        ' cell.
                        If Not IsDBNull(dtrow("PKGDESC")) Then

                            ' The package description is upper-cased, then HTML-encoded, and spans
                            ' all five columns.
                            sbInsurance.AppendLine("<td Style='text-align: left;padding:5px 0px 5px 5px; background-color: #F5EEE3;' colspan='5'><h3>Package : " & Server.HtmlEncode(StrConv(dtrow("PKGDESC"), VbStrConv.Uppercase)) & "</h3></td>")
                        End If

                        sbInsurance.AppendLine("</tr>")
                        inc = inc + 1
                        sbInsurance.AppendLine("<tr >")

                        sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;'>" + inc.ToString() + "</td>")

                        If Not IsDBNull(dtrow("BILLDATE")) Then
                            ' Bill dates print as day/month/four-digit year; a null date leaves
                            ' the cell empty so the columns stay aligned.
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px; width:20%'>" + _genfun.GetDateString(dtrow("BILLDATE"), "dd/MM/yyyy") + "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If
                        If Not IsDBNull(dtrow("PDC_DESC")) Then
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;''>" & Server.HtmlEncode(Convert.ToString(dtrow("PDC_DESC"))) & "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If

                        If Not IsDBNull(dtrow("APPRDATE")) Then
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' >" + _genfun.GetDateString(dtrow("APPRDATE"), "dd/MM/yyyy") + "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If
                        sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;'>")
                        ' Status is "Approved" only when both flags are non-null, the bill flag is
                        ' "Y" and the package flag is "U"; every other combination, nulls
                        ' included, prints "Pending", e.g. "Y" with "P" gives Pending.
                        If Not IsDBNull(dtrow("APPRVALBILLSTAT")) AndAlso Not IsDBNull(dtrow("APPRVLPKGSTATUS")) Then

                            If dtrow("APPRVALBILLSTAT") = "Y" And dtrow("APPRVLPKGSTATUS") = "U" Then
                                sbInsurance.AppendLine("Approved")
                            Else
                                sbInsurance.AppendLine("Pending")
                            End If
                        Else
                            sbInsurance.AppendLine("Pending")


                        End If
                        sbInsurance.AppendLine("</td>")

                        sbInsurance.AppendLine("<td>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                        sbInsurance.AppendLine("</tr>")
                    Else
                        inc = inc + 1
                        sbInsurance.AppendLine("<tr>")
                        sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' >" + inc.ToString() + "</td>")

                        ' Same cells as the package branch above, for further rows of the current
                        ' package.
                        If Not IsDBNull(dtrow("BILLDATE")) Then
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;width:20%;'>" + _genfun.GetDateString(dtrow("BILLDATE"), "dd/MM/yyyy") + "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If
                        If Not IsDBNull(dtrow("PDC_DESC")) Then
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;'>" & Server.HtmlEncode(Convert.ToString(dtrow("PDC_DESC"))) & "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If

                        If Not IsDBNull(dtrow("APPRDATE")) Then
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' >" + _genfun.GetDateString(dtrow("APPRDATE"), "dd/MM/yyyy") + "</td>")
                        Else
                            sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;' ></td>")
                        End If
                        sbInsurance.AppendLine("<td style='text-align: left;font-size:13px;'>")
                        If Not IsDBNull(dtrow("APPRVALBILLSTAT")) AndAlso Not IsDBNull(dtrow("APPRVLPKGSTATUS")) Then
                            If dtrow("APPRVALBILLSTAT") = "Y" And dtrow("APPRVLPKGSTATUS") = "U" Then
                                sbInsurance.AppendLine("Approved")
                            Else
                                sbInsurance.AppendLine("Pending")
                            End If
                        Else
                            sbInsurance.AppendLine("Pending")
                        End If
                        sbInsurance.AppendLine("</td>")
                        sbInsurance.AppendLine("<td style='width:10%;'>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                        sbInsurance.AppendLine("</tr>")

                    End If
                    ' Remember this row's code so the next row can tell whether a new package
                    ' starts.
                    PRVPKGCODE = PKGCODE1
                Next
                sbInsurance.AppendLine("</table>")
            End If

            ' Patient values are HTML-encoded before insertion; [Details] is inserted as-is
            ' because the table markup was built with its text fields already encoded.
            htmlPrint = htmlPrint.Replace("[PatientID]", Server.HtmlEncode(Convert.ToString(ptinfo.PtId)))
            htmlPrint = htmlPrint.Replace("[PatientName]", Server.HtmlEncode(Convert.ToString(ptinfo.PtName)))
            htmlPrint = htmlPrint.Replace("[Gender]", Server.HtmlEncode(Convert.ToString(ptinfo.PtGender)))
            htmlPrint = htmlPrint.Replace("[DOB]", Server.HtmlEncode(Convert.ToString(ptinfo.PtDob)))
            htmlPrint = htmlPrint.Replace("[Address]", Server.HtmlEncode(Convert.ToString(ptinfo.PtAddress)))
            htmlPrint = htmlPrint.Replace("[Mobile]", Server.HtmlEncode(Convert.ToString(ptinfo.PtMobile)))
            htmlPrint = htmlPrint.Replace("[AGE]", Server.HtmlEncode(Convert.ToString(ptinfo.PtAge)))
            ' The report title is fixed text, so it is inserted without encoding.
            htmlPrint = htmlPrint.Replace("[REPOTITLE]", "Insurance Approval Details")
            htmlPrint = htmlPrint.Replace("[Details]", sbInsurance.ToString())
            ' The logged-in user's name is shown in proper case, e.g. "ADMIN USER" becomes "Admin
            ' User".
            htmlPrint = htmlPrint.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' The print timestamp is formatted as day, abbreviated month, year and 12-hour time,
            ' then upper-cased so the month and the AM/PM marker appear in capitals.
            htmlPrint = htmlPrint.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))

            PrintAreaDiv.InnerHtml = htmlPrint
            ' These scripts are registered only on the success path, so after a failure the parent
            ' page keeps its current display state.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)

        Catch ex As Exception
            ' Logs the method name, the exception message and the requested raw URL together with
            ' the exception itself.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


#End Region
#Region "CRM Given Information For Patient TAB"
    ''' <summary>
    ''' Builds the patient insurance policy report into PrintAreaDiv. The header comes from
    ''' Session("CRMPtno"), but the policy rows come from the ptno argument, so callers must pass
    ''' the same patient number for the two to match. An exception is logged, and the client is
    ''' shown a "Print Failed" error; the parent page's loading state is not changed.
    ''' </summary>
    Sub PatientInsuranceInfo(ByVal ptno As String)
        Try
            Dim dtInsInfo As New DataTable
            Dim htmlPrint As String = ""
            Dim CrmBLL As New CrmBLL
            Dim sbInsurance As New StringBuilder
            'Patient Information 

            Dim dtptdtls As New DataTable
            Dim ptinfo As New CrmPatientInfo
            Dim CrmPtno As String = Session("CRMPtno")

            ' Trim is called on the session value, so a missing value raises an exception, which
            ' the Catch block logs and reports.
            If CrmPtno.Trim.Length > 0 Then
                dtptdtls = CrmBLL.GetPatientDetails(CrmPtno)
                ' As in the approval report, each returned row overwrites ptinfo, so the last row
                ' wins.
                For Each dtrow As DataRow In dtptdtls.Rows

                    ptinfo.PtId = dtrow("PtNo")
                    ptinfo.PtName = dtrow("Salutation") & " " & dtrow("PtFullName")
                    ' Any gender value other than "M" prints as Female.
                    ptinfo.PtGender = If(dtrow("PtGender") = "M", "Male", "Female")
                    ptinfo.PtDob = If(Not IsDBNull(dtrow("PtDOB")), New GenFunction().GetDateString(CDate(dtrow("PtDOB")), "dd/MM/yyyy"), "")
                    ptinfo.PtAge = If(Not IsDBNull(dtrow("PtAge")), dtrow("PtAge"), "")
                    ptinfo.PtAddress = dtrow("AddressAll")
                    Dim strptMobile As String
                    ' Same contact rule as the approval report: both numbers joined with " Mob:",
                    ' otherwise whichever one is non-blank.
                    If ((dtrow("PtPhone").ToString.Trim.Length > 0 And dtrow("PtMobile").ToString.Trim.Length > 0)) Then
                        strptMobile = dtrow("PtPhone") & " Mob:" & dtrow("PtMobile")
                    ElseIf ((dtrow("PtPhone").ToString.Trim.Length <= 0 And dtrow("PtMobile").ToString.Trim.Length > 0)) Then
                        strptMobile = dtrow("PtMobile")
                    ElseIf ((dtrow("PtPhone").ToString.Trim.Length > 0 And dtrow("PtMobile").ToString.Trim.Length <= 0)) Then
                        strptMobile = dtrow("PtPhone")
                    Else
                        strptMobile = If(IsDBNull(dtrow("PtMobile")), "", dtrow("PtMobile"))
                    End If
                    ptinfo.PtMobile = strptMobile


                Next
            End If
            'End Patient Information fill
            Dim path As String = Server.MapPath("~") & "/CRM/html/"

            Dim fi As New System.IO.FileInfo(path & "PrintReportLayout.html")
            Dim str As System.IO.StreamReader
            str = fi.OpenText()
            ' Decoded before the values are inserted, so the encoded values stay encoded.
            htmlPrint = Server.HtmlDecode(str.ReadToEnd)
            str.Close()
            HospitalInformationIncReport(htmlPrint, "P")

            ' Policy rows are selected by the argument, not by the session patient used for the
            ' header.
            dtInsInfo = CrmBLL.GetPatientInsuranceInformation(ptno)
            ' No policy rows leave the builder empty, so [Details] is replaced with nothing.
            If (dtInsInfo.Rows.Count > 0) Then
                sbInsurance.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")

                ' Five column headings, in the same order as the cells each row writes below.
                sbInsurance.AppendLine("<th style='text-align:left;'>Insurance Company </th>")
                sbInsurance.AppendLine("<th style='text-align:left;'>Policy Name</th>")
                sbInsurance.AppendLine("<th style='text-align:left;'>Scheme Name</th>")
                sbInsurance.AppendLine("<th style='text-align:left;'>Policy No.</th>")
                sbInsurance.AppendLine("<th style='text-align:left;'>Expairy Date</th>")
                sbInsurance.AppendLine("<tbody>")
                For Each dtrow As DataRow In dtInsInfo.Rows
                    sbInsurance.AppendLine("<tr>")
                    ' Convert.ToString turns a DBNull into "", so a missing company, policy name,
                    ' scheme or policy number prints as an empty cell; each value is HTML-encoded.
                    sbInsurance.AppendLine("<td style='text-align:left;'>" & Server.HtmlEncode(Convert.ToString(dtrow("INSCOMPANY"))) & "</td>")
                    sbInsurance.AppendLine("<td style='text-align:left;'>" & Server.HtmlEncode(Convert.ToString(dtrow("POLICYNAME"))) & "</th>")
                    sbInsurance.AppendLine("<td style='text-align:left;' >" & Server.HtmlEncode(Convert.ToString(dtrow("SCHEMENAME"))) & "</th>")
                    sbInsurance.AppendLine("<td style='text-align:left;'>" & Server.HtmlEncode(Convert.ToString(dtrow("INS_POLICYNO"))) & "</th>")
                    ' The expiry date prints as day/month/four-digit year, or an empty cell when
                    ' IND_PTO is null.
                    sbInsurance.AppendLine("<td style='text-align:left;' >" + If(Not IsDBNull(dtrow("IND_PTO")), _genfun.GetDateString(dtrow("IND_PTO"), "dd/MM/yyyy"), "") + "</td>")
                    sbInsurance.AppendLine("</tr>")
                Next
                sbInsurance.AppendLine("</tbody>")
                sbInsurance.AppendLine("</table>")
            End If


            htmlPrint = htmlPrint.Replace("[PatientID]", Server.HtmlEncode(Convert.ToString(ptinfo.PtId)))
            htmlPrint = htmlPrint.Replace("[PatientName]", Server.HtmlEncode(Convert.ToString(ptinfo.PtName)))
            htmlPrint = htmlPrint.Replace("[Gender]", Server.HtmlEncode(Convert.ToString(ptinfo.PtGender)))
            htmlPrint = htmlPrint.Replace("[DOB]", Server.HtmlEncode(Convert.ToString(ptinfo.PtDob)))
            htmlPrint = htmlPrint.Replace("[Address]", Server.HtmlEncode(Convert.ToString(ptinfo.PtAddress)))
            htmlPrint = htmlPrint.Replace("[Mobile]", Server.HtmlEncode(Convert.ToString(ptinfo.PtMobile)))
            htmlPrint = htmlPrint.Replace("[AGE]", Server.HtmlEncode(Convert.ToString(ptinfo.PtAge)))
            ' Same placeholder set as the approval report; only the title and the details table
            ' differ.
            htmlPrint = htmlPrint.Replace("[REPOTITLE]", "Patient Insurance Information")
            htmlPrint = htmlPrint.Replace("[Details]", sbInsurance.ToString())
            htmlPrint = htmlPrint.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            htmlPrint = htmlPrint.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy hh:mm tt"), VbStrConv.Uppercase))

            ' Unlike the approval report, no client script runs after the output is assigned, so
            ' the parent page's display is left to the caller on success too.
            PrintAreaDiv.InnerHtml = htmlPrint

        Catch ex As Exception
            ' Same logging as the approval report: method name, message and raw URL, then the
            ' client error dialog.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
