Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports System.IO

Partial Class CRM_CRMPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills [HospitalName] and [HospitalAddress] in the caller's layout string through ByRef. Only
    ''' the first hospital row is read, so an empty hospital table throws. The exception reaches the
    ''' caller's Catch. The function always returns True.
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String, processType As String) As Boolean
        '''' Read Hospital
        Dim _OpCon As OpConsultDto = New OpConsultDto
        Dim OpConBll As OpConsultBLL = New OpConsultBLL
        Dim Dr As DataTable
        Dim _HospitalBll As HospitalBLL
        _HospitalBll = New HospitalBLL
        Dr = _HospitalBll.RetrieveAsDt

        Dim _PtBll As PatientBLL = New PatientBLL

        Dim hospitalAddress As String = ""

        _FileData = _FileData.Replace("[HospitalName]", Server.HtmlEncode(Dr.Rows(0).Item("HospitalName")))

        'Hospital Address
        If Not IsDBNull(Dr.Rows(0).Item("HospitalAddress1")) Then
            hospitalAddress = Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress1"))
        End If
        If Not IsDBNull(Dr.Rows(0).Item("HospitalAddress2")) Then
            ' Each part after the first is joined with a space and followed by a clear div. For
            ' example, "12 Main St" and "Ward B" give "12 Main St Ward B<div
            ' class='clear'></div>".
            If hospitalAddress.Trim.Length > 0 Then
                hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress2")) & "<div class='clear'></div>"
            Else
                hospitalAddress = Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress2"))
            End If
        End If
        If processType.Length > 0 Then
            If Not IsDBNull(Dr.Rows(0).Item("HospitalAddress3")) Then
                If hospitalAddress.Trim.Length > 0 Then
                    hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress3")) & "<div class='clear'></div>"
                Else
                    hospitalAddress = Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress3"))
                End If
            End If
            If Not IsDBNull(Dr.Rows(0).Item("HospitalAddress4")) Then
                If hospitalAddress.Trim.Length > 0 Then
                    hospitalAddress = hospitalAddress & " " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress4")) & "<div class='clear'></div>"
                Else
                    hospitalAddress = Server.HtmlEncode(Dr.Rows(0).Item("HospitalAddress4"))
                End If
            End If

        End If
        If Not IsDBNull(Dr.Rows(0).Item("HospitalPhone")) Then
            If hospitalAddress.Trim.Length > 0 Then
                hospitalAddress = hospitalAddress & "Phone : " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalPhone")) & "<div class='clear'></div>"
            Else
                ' When the phone is the first part, it is preceded by a line break instead of a
                ' clear div.
                hospitalAddress = "<br/>Phone: " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalPhone"))
            End If
        End If

        If Not IsDBNull(Dr.Rows(0).Item("HospitalEmail")) Then
            If hospitalAddress.Trim.Length > 0 Then
                hospitalAddress = hospitalAddress & " Email : " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalEmail")) & "<div class='clear'></div>"
            Else

                hospitalAddress = "Email : " & Server.HtmlEncode(Dr.Rows(0).Item("HospitalEmail"))
            End If
        End If
        ' hospitalAddress already holds markup (clear divs, line break), so it goes in unencoded;
        ' each database field in it was encoded on its own.
        _FileData = _FileData.Replace("[HospitalAddress]", hospitalAddress)

        Return True
    End Function

    Public Sub GetPendingBill()
        Try
            Dim dtCrm As New DataTable
            Dim strpraway As String = ""

            Dim _CrmBll As CrmBLL = New CrmBLL()

            Dim _sb As New StringBuilder
            Dim usaprafilepath As FileInfo
            Dim usaprastreamreader As StreamReader
            Dim _path, _ipno As String
            Dim rowno As Integer = 0
            Dim _row As DataRow

            Dim dtPatient As New DataTable
            Dim _crm As New CrmPatientInfo()

            ' A missing session value leaves _ipno as Nothing, so the Trim below throws and the
            ' Catch reports "Print Failed".
            _ipno = Session("CRMPtno")

            If _ipno.Trim.Length > 0 Then
                dtPatient = _CrmBll.GetPatientDetails(_ipno)
                ' Each row overwrites _crm, so the last row returned wins. With no rows, _crm is
                ' left as constructed.
                For Each _row In dtPatient.Rows
                    _crm.PtId = _row.Item("PtNo")
                    _crm.PtName = _row.Item("Salutation") & " " & _row.Item("PtFullName")
                    ' Any value other than "M" prints as Female.
                    _crm.PtGender = If(_row.Item("PtGender") = "M", "Male", "Female")
                    _crm.PtDob = If(Not IsDBNull(_row.Item("PtDOB")), New GenFunction().GetDateString(_row.Item("PtDOB"), "dd/MM/yyyy"), "")
                    _crm.PtAge = If(Not IsDBNull(_row.Item("PtAge")), _row.Item("PtAge"), "")
                    _crm.PtAddress = _row.Item("AddressAll")


                    ' DBNull.ToString is empty, so a null number counts as blank. With both
                    ' numbers present you get "phone Mob:mobile". With only one, that number alone
                    ' is shown. With neither, the mobile text or "" is used.
                    If (_row.Item("PtPhone").ToString.Trim.Length > 0 And _row.Item("PtMobile").ToString.Trim.Length > 0) Then
                        _path = _row.Item("PtPhone") & " Mob:" & _row.Item("PtMobile")
                    ElseIf (_row.Item("PtPhone").ToString.Trim.Length <= 0 And _row.Item("PtMobile").ToString.Trim.Length > 0) Then
                        _path = _row.Item("PtMobile")
                    ElseIf (_row.Item("PtPhone").ToString.Trim.Length > 0 And _row.Item("PtMobile").ToString.Trim.Length <= 0) Then
                        _path = _row.Item("PtPhone")
                    Else
                        _path = If(IsDBNull(_row.Item("PtMobile")), "", _row.Item("PtMobile"))
                    End If

                    _crm.PtMobile = _path

                Next
            End If


            '   Read Html File            
            _path = Server.MapPath("~") & "/CRM/html/"
            usaprafilepath = New FileInfo(_path & "PrintReportLayout.html")

            usaprastreamreader = usaprafilepath.OpenText()
            ' The layout is HTML-decoded before any placeholder is filled, so entity-escaped
            ' markup in the template becomes live markup and decoding never touches the values
            ' inserted later.
            strpraway = Server.HtmlDecode(usaprastreamreader.ReadToEnd())
            usaprastreamreader.Close()

            HospitalInformationIncReport(strpraway, "P")


            ' The session values are read again here instead of using _ipno.
            dtCrm = _CrmBll.LoadPendingBills(Session("CRMPtno"), Session("HoCode"))

            ' With no pending bills, _sb stays empty, so [Details] becomes "" and the page still
            ' prints the hospital and patient header.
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
                    ' rowno gives a 1-based serial number while i stays 0-based.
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
                        ' A null SAC_ALIAS becomes "", so the name then starts with a space.
                        ' ProperCase turns "JOHN SMITH" into "John Smith".
                        _sb.AppendLine(Server.HtmlEncode(StrConv(IIf(IsDBNull(dtCrm.Rows(i).Item("SAC_ALIAS")), "", dtCrm.Rows(i).Item("SAC_ALIAS")), VbStrConv.ProperCase) + " " + StrConv(dtCrm.Rows(i).Item("PTC_PTNAME"), VbStrConv.ProperCase)))
                    End If
                    _sb.AppendLine("</td>")

                    _sb.AppendLine("<td style='text-align: left;font-size:13px;'>")
                    If Not IsDBNull(dtCrm.Rows(i).Item("DOC_NAME")) Then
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

            strpraway = strpraway.Replace("[PatientID]", Server.HtmlEncode(_crm.PtId))
            strpraway = strpraway.Replace("[PatientName]", Server.HtmlEncode(_crm.PtName))
            ' Gender is not encoded because it can only be the literal "Male" or "Female".
            strpraway = strpraway.Replace("[Gender]", _crm.PtGender)
            strpraway = strpraway.Replace("[DOB]", Server.HtmlEncode(_crm.PtDob))
            strpraway = strpraway.Replace("[Address]", Server.HtmlEncode(_crm.PtAddress))
            strpraway = strpraway.Replace("[Mobile]", Server.HtmlEncode(_crm.PtMobile))
            strpraway = strpraway.Replace("[AGE]", Server.HtmlEncode(_crm.PtAge))

            strpraway = strpraway.Replace("[REPOTITLE]", "Pending Bills Alert")

            ' The table markup is inserted raw; every cell value was encoded as it was appended.
            strpraway = strpraway.Replace("[Details]", _sb.ToString)

            strpraway = strpraway.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' Upper-casing turns the month abbreviation from the format into capitals.
            strpraway = strpraway.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(Date.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))
            PrintAreaDiv.InnerHtml = strpraway
            ' The page runs inside a parent frame that owns these elements. The main area is shown
            ' and the loader hidden only after the content is set.
            _genfun.RunScript(Me, "window.parent.$('#DivMainPage').css('display','');", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)


        Catch ex As Exception
            ' The log records the method name, the message and the raw URL for tracing.
            _genfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only a generic message, never exception details.
            _genfun.RunScript(Me, "ShowError('Error','" & "Print Failed " & "');", True)
        End Try

    End Sub

End Class
