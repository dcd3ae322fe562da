' Builds a printable "Pending Bills Alert" page for the CRM patient whose number is held in
' session. GetPendingBill fills patient fields from CrmBLL.GetPatientDetails and loads an HTML
' layout file. It calls HospitalInformationIncReport to put the hospital name and address into
' that layout, then builds a table of pending bills from CrmBLL.LoadPendingBills. It replaces the
' remaining bracketed placeholders and writes the result into PrintAreaDiv. Session keys CRMPtno,
' HoCode and UserName feed the data, and any exception is logged and shown to the user as a "Print
' Failed" error.
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports System.IO

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes the layout ByRef so it can write the [HospitalName] and [HospitalAddress] replacements
    ''' back into the caller's string. Only the first row of the hospital table is used, so an empty
    ''' table throws here and the caller's Catch handles it. The result is always True, because
    ''' failures surface as exceptions rather than False.
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String, processType As String) As Boolean
        '''' Read Hospital
        Dim _OpCon As OpConsultDto = New OpConsultDto
        Dim OpConBll As OpConsultBLL = New OpConsultBLL
        Dim dtHospital As DataTable
        Dim _HospitalBll As HospitalBLL
        _HospitalBll = New HospitalBLL
        dtHospital = _HospitalBll.RetrieveAsDt

        Dim _PtBll As PatientBLL = New PatientBLL

        Dim hospitalAddress As String = ""

        ' The name is encoded before substitution because the layout is inserted as raw HTML into
        ' PrintAreaDiv.
        _FileData = _FileData.Replace("[HospitalName]", Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalName")))

        'Hospital Address
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress1")) Then
            ' Address1 starts the address string. Each later part is encoded on its own, so the
            ' markup added between parts stays live.
            hospitalAddress = Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress1"))
        End If
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress2")) Then
            ' When earlier text exists, the part is appended after a space and followed by a clear
            ' div; otherwise it starts the string. For example, Address1 "A" and Address2 "B" give
            ' "A B<div class='clear'></div>".
            If hospitalAddress.Trim.Length > 0 Then
                hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress2")) & "<div class='clear'></div>"
            Else
                hospitalAddress = Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress2"))
            End If
        End If
        If processType.Length > 0 Then
            If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress3")) Then
                If hospitalAddress.Trim.Length > 0 Then
                    hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress3")) & "<div class='clear'></div>"
                Else
                    hospitalAddress = Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress3"))
                End If
            End If
            If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress4")) Then
                If hospitalAddress.Trim.Length > 0 Then
                    hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress4")) & "<div class='clear'></div>"
                Else
                    hospitalAddress = Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalAddress4"))
                End If
            End If

        End If
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalPhone")) Then
            If hospitalAddress.Trim.Length > 0 Then
                ' The phone is appended with no leading space, straight after the previous clear
                ' div. When nothing precedes it, the phone starts on a new line through "<br/>".
                hospitalAddress = hospitalAddress & "Phone : " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalPhone")) & "<div class='clear'></div>"
            Else
                hospitalAddress = "<br/>Phone: " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalPhone"))
            End If
        End If

        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalEmail")) Then
            If hospitalAddress.Trim.Length > 0 Then
                hospitalAddress = hospitalAddress & " Email : " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalEmail")) & "<div class='clear'></div>"
            Else

                hospitalAddress = "Email : " & Server.HtmlEncode(dtHospital.Rows(0).Item("HospitalEmail"))
            End If
        End If
        ' Substituted without further encoding, because the pieces were encoded individually and
        ' the clear divs and line break must render as markup.
        _FileData = _FileData.Replace("[HospitalAddress]", hospitalAddress)

        Return True
    End Function

    ''' <summary>
    ''' Produces the whole print page in one pass. The order is: patient details, layout load,
    ''' hospital header, bills table, placeholder replacement, then scripts that reveal the parent
    ''' page.
    ''' </summary>
    Public Sub GetPendingBill()
        Try
            Dim dtCrm As New DataTable
            Dim _html As String = ""

            Dim _CrmBll As CrmBLL = New CrmBLL()

            Dim _sb As New StringBuilder
            Dim _layoutFile As FileInfo
            Dim _layoutReader As StreamReader
            Dim _path, _ptno, _mobile As String
            Dim rowno As Integer = 0
            Dim _row As DataRow

            Dim dtPatient As New DataTable
            Dim _crm As New CrmPatientInfo()

            ' A missing session value leaves _ptno as Nothing, so the Trim below throws and the
            ' Catch reports "Print Failed".
            _ptno = Session("CRMPtno")

            ' An empty patient number skips the lookup, so the patient placeholders are filled
            ' from an unpopulated CrmPatientInfo.
            If _ptno.Trim.Length > 0 Then
                dtPatient = _CrmBll.GetPatientDetails(_ptno)
                ' Each row overwrites the same _crm object, so if several rows come back, the last
                ' one's values are printed.
                For Each _row In dtPatient.Rows
                    _crm.PtId = _row.Item("PtNo")
                    _crm.PtName = _row.Item("Salutation") & " " & _row.Item("PtFullName")
                    ' Any value other than "M" is printed as "Female".
                    _crm.PtGender = If(_row.Item("PtGender") = "M", "Male", "Female")
                    _crm.PtDob = If(Not IsDBNull(_row.Item("PtDOB")), New GenFunction().GetDateString(_row.Item("PtDOB"), "dd/MM/yyyy"), "")
                    _crm.PtAge = If(Not IsDBNull(_row.Item("PtAge")), _row.Item("PtAge"), "")
                    _crm.PtAddress = _row.Item("AddressAll")


                    ' Combines phone and mobile. Phone "123" with mobile "456" gives "123
                    ' Mob:456", and if only one is non-blank, that one is used alone. ToString
                    ' turns DBNull into an empty string, so null columns count as blank.
                    If (_row.Item("PtPhone").ToString.Trim.Length > 0 And _row.Item("PtMobile").ToString.Trim.Length > 0) Then
                        _mobile = _row.Item("PtPhone") & " Mob:" & _row.Item("PtMobile")
                    ElseIf (_row.Item("PtPhone").ToString.Trim.Length <= 0 And _row.Item("PtMobile").ToString.Trim.Length > 0) Then
                        _mobile = _row.Item("PtMobile")
                    ElseIf (_row.Item("PtPhone").ToString.Trim.Length > 0 And _row.Item("PtMobile").ToString.Trim.Length <= 0) Then
                        _mobile = _row.Item("PtPhone")
                    Else
                        ' Reached only when both are blank after trimming, so the result is "" for
                        ' DBNull or the blank mobile text.
                        _mobile = If(IsDBNull(_row.Item("PtMobile")), "", _row.Item("PtMobile"))
                    End If

                    _crm.PtMobile = _mobile

                Next
            End If


            '   Read Html File            
            _path = Server.MapPath("~") & "/CRM/html/"
            ' The layout is read from the CRM/html folder under the application root on every
            ' call.
            _layoutFile = New FileInfo(_path & "PrintReportLayout.html")

            _layoutReader = _layoutFile.OpenText()
            ' Decoding turns any entity-encoded markup in the layout file into real HTML before
            ' the bracketed placeholders are replaced.
            _html = Server.HtmlDecode(_layoutReader.ReadToEnd())
            _layoutReader.Close()

            ' Run before the patient and detail replacements; its return value is not checked.
            HospitalInformationIncReport(_html, "P")


            ' The session values are read again here instead of using _ptno.
            dtCrm = _CrmBll.LoadPendingBills(Session("CRMPtno"), Session("HoCode"))

            ' With no pending bills, _sb stays empty and [Details] is replaced with an empty
            ' string, so the page prints headers without a table.
            If (dtCrm.Rows.Count > 0) Then

                _sb.AppendLine("<table id='tblStoreIssue' width='100%' border='0' cellpadding='2'  cellspacing='0' class='datTbl' style='margin-top: 40px;text-align: center;'>")
                _sb.AppendLine("<thead>")
                'Row Header
                _sb.AppendLine("<tr style='height: 32px;'>")
                _sb.AppendLine("<th>")
                _sb.AppendLine("Sl #")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Procedure Date")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Type")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Patient No")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Patient Name")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Doctor Name")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Request From")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Outlet")
                _sb.AppendLine("</th>")
                _sb.AppendLine("<th style='text-align: left;'>")
                _sb.AppendLine("Order Date")
                _sb.AppendLine("</th>")
                _sb.AppendLine("</tr>")
                _sb.AppendLine("</thead>")
                For i As Integer = 0 To dtCrm.Rows.Count - 1
                    ' rowno gives a 1-based serial number for the "Sl #" column.
                    rowno = rowno + 1
                    _sb.AppendLine("<tr>")
                    _sb.AppendLine("<td style='font-size:13px;'>")
                    _sb.AppendLine(rowno.ToString)
                    _sb.AppendLine("</td>")
                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("PRD_DATE")) Then
                        _sb.AppendLine(Server.HtmlEncode(dtCrm.Rows(i).Item("PRD_DATE")))
                    End If
                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("PTC_TYPE")) Then
                        _sb.AppendLine(Server.HtmlEncode(dtCrm.Rows(i).Item("PTC_TYPE").ToString))
                    End If
                    _sb.AppendLine("</td>")
                    _sb.AppendLine("</td>")
                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("PT_NO")) Then
                        _sb.AppendLine(Server.HtmlEncode(dtCrm.Rows(i).Item("PT_NO").ToString))
                    End If
                    _sb.AppendLine("</td>")


                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("PTC_PTNAME")) Then
                        ' Alias and name are proper-cased separately and joined by a space; a
                        ' DBNull alias leaves a leading space. For example, alias "MR" and name
                        ' "JOHN DOE" give "Mr John Doe". The row's name cell stays empty when
                        ' PTC_PTNAME is DBNull, even if an alias exists.
                        _sb.AppendLine(Server.HtmlEncode(StrConv(IIf(IsDBNull(dtCrm.Rows(i).Item("SAC_ALIAS")), "", dtCrm.Rows(i).Item("SAC_ALIAS")), VbStrConv.ProperCase) + " " + StrConv(dtCrm.Rows(i).Item("PTC_PTNAME"), VbStrConv.ProperCase)))
                    End If
                    _sb.AppendLine("</td>")

                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("DOC_NAME")) Then
                        ' StrConv ProperCase capitalises the first letter of each word and
                        ' lowercases the rest before encoding.
                        _sb.AppendLine(Server.HtmlEncode(StrConv(dtCrm.Rows(i).Item("DOC_NAME"), VbStrConv.ProperCase)))
                    End If
                    _sb.AppendLine("</td>")

                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("OUC_DESC")) Then
                        _sb.AppendLine(Server.HtmlEncode(StrConv(dtCrm.Rows(i).Item("OUC_DESC"), VbStrConv.ProperCase)))
                    End If
                    _sb.AppendLine("</td>")

                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("OUTLETS")) Then
                        _sb.AppendLine(Server.HtmlEncode(StrConv(dtCrm.Rows(i).Item("OUTLETS"), VbStrConv.ProperCase)))
                    End If
                    _sb.AppendLine("</td>")

                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("PRD_ORDERED_DATE")) Then
                        _sb.AppendLine(Server.HtmlEncode(dtCrm.Rows(i).Item("PRD_ORDERED_DATE")))
                    End If
                    _sb.AppendLine("</td>")


                    _sb.AppendLine("</tr>")
                Next
                _sb.AppendLine("</table>")
            End If

            _html = _html.Replace("[PatientID]", Server.HtmlEncode(_crm.PtId))
            _html = _html.Replace("[PatientName]", Server.HtmlEncode(_crm.PtName))
            ' Not encoded because the gender can only be one of the two fixed literals set above.
            _html = _html.Replace("[Gender]", _crm.PtGender)
            _html = _html.Replace("[DOB]", Server.HtmlEncode(_crm.PtDob))
            _html = _html.Replace("[Address]", Server.HtmlEncode(_crm.PtAddress))
            _html = _html.Replace("[Mobile]", Server.HtmlEncode(_crm.PtMobile))
            _html = _html.Replace("[AGE]", Server.HtmlEncode(_crm.PtAge))

            _html = _html.Replace("[REPOTITLE]", "Pending Bills Alert")

            ' The table markup is inserted raw; every cell value inside it was already
            ' HTML-encoded when appended.
            _html = _html.Replace("[Details]", _sb.ToString)

            ' The user name is proper-cased, then encoded.
            _html = _html.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' The date is formatted as dd-MMM-yyyy and then uppercased, so the month abbreviation
            ' prints in capitals.
            _html = _html.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            ' Sets the finished markup before the scripts below, so the parent page is shown only
            ' after content exists.
            PrintAreaDiv.InnerHtml = _html
            ' These scripts target the parent window, which shows its main page and hides its
            ' loading indicator once printing content is ready.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)


        Catch ex As Exception
            ' Logs the method name, the message and the raw request URL so the failing print
            ' request can be traced.
            _genfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only a generic "Print Failed" message; the details go to the log.
            _genfun.RunScript(Me, "ShowError('Error','" & "Print Failed " & "');", True)
        End Try

    End Sub

End Class
