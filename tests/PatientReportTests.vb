Imports Xunit

''' <summary>The patient reports, each through the page as the site serves it.</summary>
Public Class PatientReportTests

    <Fact>
    Public Sub PatientVisitListsTheVisitsUnderTheHeaders()
        ' AddPatient clears earlier rows for T-VISIT, so only the two visits below are listed.
        AddPatient("T-VISIT", "JOHN SMITH")
        Sql("INSERT INTO visit (vs_no, pt_no, ho_code, visit_time, doctor_salutation, doctor_name, speciality, visit_type) VALUES" &
            " ('T-VISIT-1', 'T-VISIT', 'H1', '2026-12-01 09:10', 'dr', 'ANNA LEE', 'CARDIOLOGY', 'NEW')," &
            " ('T-VISIT-2', 'T-VISIT', 'H1', '2026-12-05 10:00', 'dr', 'BOB KING', 'GENERAL MEDICINE', 'REVIEW')")
        ' The UserName "jane doe" is expected back as "Jane Doe" in the footer.
        Dim html As String = Report(Print(SignIn("UserName=jane doe&HoCode=H1&CRMPtno=T-VISIT"), "Page=PatientVisit"))
        Dim shown As String = Text(html)
        ' The header joins address1 and "Phone :" with no space between them, as asserted.
        Assert.Contains(HospitalName & " 12 Main StPhone : 555-0100", shown)
        Assert.Contains("Patient Visit Details", shown)
        Assert.Contains("Patient ID : T-VISIT Name : Mr JOHN SMITH Gender : Male", shown)
        ' AddPatient sets dob to 40 years and one day ago, so the computed age is 40.
        Assert.Contains("Age : 40 ", shown)
        Assert.Contains("Mobile : 555-2222", shown)
        ' Rows are numbered 1 and 2 in visit order, with dates as dd/MM/yyyy. Upper-case names and
        ' the lower-case salutation print title-cased.
        Assert.Contains("1 01/12/2026 Dr Anna Lee Cardiology New 2 05/12/2026 Dr Bob King General Medicine Review", shown)
        Assert.Contains("Printed By : Jane Doe", shown)
        Assert.Matches(TableThenFooter, html)
    End Sub

    ''' <summary>
    ''' The folded text of the report only.
    ''' </summary>
    Private Shared Function PrintFor(ByVal ptNo As String, ByVal query As String) As String
        Return Text(PrintHtmlFor(ptNo, query))
    End Function

    ''' <summary>
    ''' Signs in as jane at H1 with ptNo as the session patient, and keeps only the part from
    ''' PrintAreaDiv on.
    ''' </summary>
    Private Shared Function PrintHtmlFor(ByVal ptNo As String, ByVal query As String) As String
        Return Report(Print(SignIn("UserName=jane&HoCode=H1&CRMPtno=" & ptNo), query))
    End Function

    ''' <summary>
    ''' The session patient is T-LAB-S but PT_NO is T-LAB. The header shows the session patient
    ''' while the rows are T-LAB's. T-LB4 belongs to T-LAB-S, so it must not appear.
    ''' </summary>
    <Fact>
    Public Sub LabTatTakesThePatientFromPtNoAndCountsDaysFromDeliveryElseVerification()
        AddPatient("T-LAB", "LAB PATIENT")
        AddPatient("T-LAB-S", "SESSION PATIENT")
        Sql("INSERT INTO lab_bill VALUES" &
            " ('T-LB1', 'T-LAB', 'H1', '2026-02-01 10:00', '2026-02-01 11:00', '2026-02-02 09:00', '2026-02-03 09:00', '2026-02-04 11:00')," &
            " ('T-LB2', 'T-LAB', 'H1', '2026-02-05 10:00', '2026-02-05 11:00', '2026-02-06 09:00', '2026-02-08 12:00', NULL)," &
            " ('T-LB3', 'T-LAB', 'H1', '2026-02-09 10:00', NULL, NULL, NULL, NULL)," &
            " ('T-LB4', 'T-LAB-S', 'H1', '2026-02-09 10:00', NULL, NULL, NULL, NULL)")
        Dim shown As String = PrintFor("T-LAB-S", "Page=LabortoryTATReport&PT_NO=T-LAB")
        Assert.Contains("Patient ID : T-LAB-S Name : Mr SESSION PATIENT", shown)
        ' The day count for T-LB1 runs from the 01/02 bill to the 04/02 delivery, giving 3. T-LB2
        ' has no delivery, so it uses the 08/02 checked date against the 05/02 bill, also 3. T-LB3
        ' has only a bill date and shows 0.
        Assert.Contains("T-LB1 01/02/2026 01/02/2026 02/02/2026 03/02/2026 04/02/2026 3 " &
                        "T-LB2 05/02/2026 05/02/2026 06/02/2026 08/02/2026 3 T-LB3 09/02/2026 0 ", shown)
        Assert.DoesNotContain("T-LB4", shown)
    End Sub

    <Fact>
    Public Sub PendingBillsListsTheUnbilledOrders()
        AddPatient("T-PEND", "PENDING PATIENT")
        Sql("INSERT INTO procedure_order (pt_no, ho_code, ordered_time, procedure_date, patient_type, doctor_name, requested_from, outlet, billed) VALUES" &
            " ('T-PEND', 'H1', '2026-02-01 09:50', '2026-02-02', 'OP', 'ANNA LEE', 'CARDIOLOGY OPD', 'MAIN LAB', false)," &
            " ('T-PEND', 'H1', '2026-02-03 14:05', '2026-02-04', 'IP', 'BOB KING', 'WARD 3', 'PHARMACY', false)," &
            " ('T-PEND', 'H1', '2026-02-03 15:00', '2026-02-04', 'IP', 'BOB KING', 'WARD 3', 'BILLED ALREADY', true)")
        Dim html As String = PrintHtmlFor("T-PEND", "Page=PendingBillsAlert")
        Dim shown As String = Text(html)
        Assert.Contains("Pending Bills Alert", shown)
        Assert.Contains("Age : 40 ", shown)
        ' The third order is billed and is left out. Order times print in 12-hour form, so 14:05
        ' becomes "02:05 PM". Text columns print title-cased, for example "Cardiology Opd".
        Assert.Contains("1 02/02/2026 OP T-PEND Mr Pending Patient Anna Lee Cardiology Opd Main Lab 01/02/2026 09:50 AM " &
                        "2 04/02/2026 IP T-PEND Mr Pending Patient Bob King Ward 3 Pharmacy 03/02/2026 02:05 PM", shown)
        Assert.DoesNotContain("Billed Already", shown)
        Assert.Matches(TableThenFooter, html)
    End Sub

    <Fact>
    Public Sub InsuranceApprovalGroupsByPackageAndApprovesOnlyBilledAndUsed()
        AddPatient("T-APPR", "APPROVAL PATIENT")
        Sql("INSERT INTO insurance_approval (pt_no, ho_code, package_code, package_desc, bill_date, procedure_desc, approval_date, bill_status, package_status) VALUES" &
            " ('T-APPR', 'H1', 'PK2', 'lab package', '2026-02-05', 'CBC', NULL, NULL, NULL)," &
            " ('T-APPR', 'H1', 'PK1', 'cardiac care', '2026-02-01', 'ECG', '2026-02-02', 'Y', 'U')," &
            " ('T-APPR', 'H1', 'PK1', 'cardiac care', '2026-02-01', 'ECHO', '2026-02-02', 'N', 'U')," &
            " ('T-APPR', 'H1', 'PK2', 'lab package', '2026-02-06', 'LFT', '2026-02-07', 'Y', 'C')")
        Dim html As String = PrintHtmlFor("T-APPR", "Page=Insuranceapprovaldetails")
        Assert.Matches(TableThenFooter, html)
        ' PK1 comes first even though PK2 was inserted first, because rows sort on package_code.
        ' Numbering runs 1 to 4 across both packages. Only ECG, with bill_status Y and
        ' package_status U, reads Approved; ECHO (N) and LFT (C) read Pending. CBC's NULL approval
        ' date leaves its cell blank.
        Assert.Contains("Package : CARDIAC CARE 1 01/02/2026 ECG 02/02/2026 Approved 2 01/02/2026 ECHO 02/02/2026 Pending " &
                        "Package : LAB PACKAGE 3 05/02/2026 CBC Pending 4 06/02/2026 LFT 07/02/2026 Pending ", Text(html))
    End Sub

    <Fact>
    Public Sub PatientInformationListsThePoliciesOfPtNo()
        AddPatient("T-POL", "POLICY PATIENT")
        Sql("INSERT INTO insurance_policy VALUES ('T-POL-1', 'T-POL', 'ACME INSURANCE', 'GOLD', 'FAMILY', '2027-06-30')," &
            " ('T-POL-2', 'T-POL', 'BETA CARE', 'SILVER', NULL, NULL)")
        Dim shown As String = PrintFor("T-POL", "Page=PatientInformation&PT_NO=T-POL")
        Assert.Contains("Patient Insurance Information", shown)
        ' BETA CARE's NULL scheme and valid_to print as blanks. valid_to prints as dd/MM/yyyy, and
        ' "Printed By" follows the last row directly.
        Assert.Contains("ACME INSURANCE GOLD FAMILY T-POL-1 30/06/2027 BETA CARE SILVER T-POL-2 Printed By", shown)
    End Sub

    <Fact>
    Public Sub InsuranceHistoryNumbersRequestsAndBlanksTheirRepeatedCells()
        AddPatient("T-HIST", "HISTORY PATIENT")
        Sql("INSERT INTO insurance_policy VALUES ('T-HIST-1', 'T-HIST', 'ACME INSURANCE', 'GOLD', NULL, NULL)")
        Sql("INSERT INTO insurance_request (policy_no, pt_no, ho_code, request_date, approved_date, doctor_name, procedure_name, proc_surg) VALUES" &
            " ('T-HIST-1', 'T-HIST', 'H1', '2026-02-01', '2026-02-02', 'ANNA LEE', 'ECG', 'PROC')," &
            " ('T-HIST-1', 'T-HIST', 'H1', '2026-02-01', '2026-02-03', 'ANNA LEE', 'ANGIO', 'SURG')," &
            " ('T-HIST-1', 'T-HIST', 'H1', '2026-02-05', '2026-02-06', 'BOB KING', 'CBC', 'PROC')")
        Dim shown As String = PrintFor("T-HIST", "Page=InsuranceapprovalHistory")
        ' The two requests dated 01/02 share serial 1. The second one prints only its approved
        ' date, doctor, procedure and type; the policy, company and request date are not repeated.
        ' The later request gets serial 2. The table ends with the "PROC - Procedure" legend.
        ' Names are not title-cased in this report.
        Assert.Contains("Type 1 T-HIST-1 ACME INSURANCE GOLD 01/02/2026 02/02/2026 ANNA LEE ECG PROC 03/02/2026 ANNA LEE ANGIO SURG " &
                        "2 T-HIST-1 ACME INSURANCE GOLD 05/02/2026 06/02/2026 BOB KING CBC PROC PROC - Procedure", shown)
    End Sub

    <Fact>
    Public Sub AllDoctorsOrderingListsTheBillLinesOfTheWholeDays()
        AddPatient("T-ORD", "ORDER PATIENT")
        Sql("INSERT INTO bill_line (bill_no, pt_no, ho_code, bill_date, doctor_name, procedure_name, patient_type, qty, gross, discount, amount) VALUES" &
            " ('T-B1', 'T-ORD', 'H1', '2026-02-01 00:00', 'ANNA LEE', 'ECG', 'OP', 1, 250, 0, 250)," &
            " ('T-B2', 'T-ORD', 'H1', '2026-02-03 23:30', 'BOB KING', 'CBC', 'IP', 2, 300, 20, 280)," &
            " ('T-B3', 'T-ORD', 'H1', '2026-02-04 00:00', 'BOB KING', 'LATER', 'IP', 1, 10, 0, 10)," &
            " ('T-B4', 'T-ORD', 'H1', '2026-01-31 23:59', 'BOB KING', 'EARLIER', 'IP', 1, 10, 0, 10)")
        ' The range 01/02 to 03/02 covers whole days. T-B2 at 03/02 23:30 is in, while T-B3 (04/02
        ' 00:00) and T-B4 (31/01 23:59) are out.
        Dim shown As String = PrintFor("T-ORD", "Page=AllDoctorsordering&fdate=01/02/2026&tdate=03/02/2026")
        Assert.Contains("Age : 40 ", shown)
        ' Amounts print with two decimals. The OP line shows IP Qty 0 and OP Qty 1.00; the IP line
        ' shows 2.00 and 0.
        Assert.Contains("1 01/02/2026 ANNA LEE ECG 250.00 0.00 250.00 0 1.00 2 03/02/2026 BOB KING CBC 300.00 20.00 280.00 2.00 0 Printed By", shown)
        Assert.DoesNotContain("LATER", shown)
        Assert.DoesNotContain("EARLIER", shown)
    End Sub

    <Fact>
    Public Sub AllDoctorsOrderingWithNoOrdersSaysNoDataFound()
        AddPatient("T-ORD0", "NO ORDER PATIENT")
        Dim shown As String = PrintFor("T-ORD0", "Page=AllDoctorsordering&fdate=01/02/2026&tdate=03/02/2026")
        Assert.Contains("All Doctors Ordering Patient ID : T-ORD0 Name : Mr NO ORDER PATIENT", shown)
        ' With no bill lines, the patient header still prints, and "No Data Found!" sits directly
        ' before the footer.
        Assert.Contains("No Data Found! Printed By : Jane", shown)
    End Sub

    <Fact>
    Public Sub WaitingTimeRoundsToMinutesSkipsOtherDayConsultsAndAveragesEachDay()
        AddPatient("T-WAIT", "WAIT PATIENT")
        Sql("INSERT INTO visit (vs_no, pt_no, ho_code, visit_time, vitals_time, consult_start, outcome_time, lab_time, pharmacy_time) VALUES" &
            " ('T-WAIT-1', 'T-WAIT', 'H1', '2026-03-02 09:10:20', '2026-03-02 09:20', '2026-03-02 09:40:45', '2026-03-02 10:05:31', '2026-03-02 10:30', '2026-03-02 10:15')," &
            " ('T-WAIT-2', 'T-WAIT', 'H1', '2026-03-02 11:00', NULL, '2026-03-03 09:00', '2026-03-03 09:30', NULL, NULL)," &
            " ('T-WAIT-3', 'T-WAIT', 'H1', '2026-03-03 10:00', NULL, '2026-03-03 10:30', '2026-03-03 11:00', NULL, NULL)")
        Dim html As String = PrintHtmlFor("T-WAIT", "Page=PatientWaitingTimeAnalysis&fdate=02/03/2026&tdate=03/03/2026")
        ' Times print rounded to the minute, so 09:40:45 becomes 09:41. For visit 1, the wait from
        ' 09:10 to 09:41 is 0:31. From 09:41 to the outcome at 10:05:31 (rounded to 10:06) is
        ' 0:25, and the total is 0:56. T-WAIT-2's consult falls on the next day, so it gives no
        ' row. Serials continue across days, and each day's average covers only its own rows.
        Assert.Contains("02/03/2026 1 T-WAIT WAIT PATIENT 09:10 AM 09:20 AM 09:41 AM 10:15 AM 10:30 AM 0:31 0:25 0:56 Average Time For Day 0:31 0:25 0:56 " &
                        "03/03/2026 2 T-WAIT WAIT PATIENT 10:00 AM 10:30 AM 0:30 0:30 1:00 Average Time For Day 0:30 0:30 1:00 Printed By", Text(html))
        Assert.Matches(TableThenFooter, html)
    End Sub

    <Fact>
    Public Sub VisitWiseBillingGroupsLinesByVisitWithTheirTotals()
        AddPatient("T-VWB", "BILLING PATIENT")
        Sql("INSERT INTO visit (vs_no, pt_no, ho_code, visit_time, doctor_name, session_alias, token) VALUES" &
            " ('T-VWB-1', 'T-VWB', 'H1', '2026-04-01 09:00', 'ANNA LEE', 'MOR', 7), ('T-VWB-2', 'T-VWB', 'H1', '2026-04-02 18:00', 'BOB KING', 'EVE', 3)")
        Sql("INSERT INTO bill_line (bill_no, pt_no, ho_code, vs_no, bill_date, procedure_name, item_type, qty, loose, rate, amount) VALUES" &
            " ('T-B1', 'T-VWB', 'H1', 'T-VWB-1', '2026-04-01 10:00', 'ECG', 'SERVICE', 1, NULL, 250, 250)," &
            " ('T-B2', 'T-VWB', 'H1', 'T-VWB-2', '2026-04-02 18:30', 'CBC', 'LAB', 2, 1, 150, 300)," &
            " ('T-B1', 'T-VWB', 'H1', 'T-VWB-1', '2026-04-01 10:00', 'ECHO', 'SERVICE', 1, NULL, 1200.5, 1100.5)")
        Dim shown As String = PrintFor("T-VWB", "Page=VisitwisebillingOutstanding&fdate=01/04/2026&tdate=02/04/2026")
        ' Lines sit under their visit in bill order, ECG before ECHO. The total sums amount, not
        ' rate: 250 + 1100.50 = 1350.50. A NULL loose leaves no value, while CBC shows loose 1.00.
        Assert.Contains("Type 1 T-VWB-1 01/04/2026 ANNA LEE MOR 7 T-B1 01/04/2026 1.00 250.00 250.00 ECG SERVICE " &
                        "T-B1 01/04/2026 1.00 1200.50 1100.50 ECHO SERVICE Total Amount : 1350.50 " &
                        "2 T-VWB-2 02/04/2026 BOB KING EVE 3 T-B2 02/04/2026 2.00 1.00 150.00 300.00 CBC LAB Total Amount : 300.00 Printed By", shown)
    End Sub

    <Fact>
    Public Sub VisitWiseBillingWithNoVisitsSaysNoDataFound()
        AddPatient("T-VWB0", "NO BILLING PATIENT")
        Dim shown As String = PrintFor("T-VWB0", "Page=VisitwisebillingOutstanding&fdate=01/04/2026&tdate=02/04/2026")
        ' A patient with no visits in range still gets the report title, followed by "No Data
        ' Found!".
        Assert.Contains("Visit Wise Billing", shown)
        Assert.Contains("No Data Found!", shown)
    End Sub

End Class
