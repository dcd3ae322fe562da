Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' The CRM's patient and ticket data behind the print page's reports. Each method returns the
    ''' columns its report reads, in the order its grouping needs.
    ''' </summary>
    Public Class CrmBLL

        ''' <summary>
        ''' Returns one row for pt_no, or an empty table with these columns when no patient matches;
        ''' hospital is not filtered here. PtAge is whole years from age(dob), cast to int and then
        ''' to text. For example, a dob 40 years and one day before today gives "40".
        ''' </summary>
        Public Function GetPatientDetails(ByVal ptNo As String) As DataTable
            Return Query("SELECT pt_no AS PtNo, salutation AS Salutation, full_name AS PtFullName, gender AS PtGender, dob AS PtDOB," &
                         " date_part('year', age(dob))::int::text AS PtAge, address AS AddressAll, phone AS PtPhone, mobile AS PtMobile" &
                         " FROM patient WHERE pt_no = @p0", ptNo)
        End Function

        ''' <summary>
        ''' Only visits at the given hospital. Sorting on vs_no after visit_time keeps two visits
        ''' with the same time in a fixed order.
        ''' </summary>
        Public Function LoadPatientVisitDetails(ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT visit_time AS VisitDate, doctor_salutation AS SalutAlieas, doctor_name AS DOCTOR, speciality AS Speciality," &
                         " visit_type AS VisitType FROM visit WHERE pt_no = @p0 AND ho_code = @p1 ORDER BY visit_time, vs_no", ptNo, hoCode)
        End Function

        ''' <summary>
        ''' When hoCode is an empty string, the patient's lab bills from every hospital are
        ''' returned. A Nothing hoCode reaches the database as NULL. Both comparisons are then NULL,
        ''' so the result has no rows. Timestamps come back as raw values, not text.
        ''' </summary>
        Public Function LaboratoryTatReportData(ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT bm_no AS BM_NO, bill_date AS BMD_DATE, sample_accepted AS TSD_SMPACCEPTEDDT, result_entered AS TSD_ENTDATE," &
                         " result_checked AS TSD_CHECKDATE, delivered AS DELIVERYDate FROM lab_bill" &
                         " WHERE pt_no = @p0 AND (@p1 = '' OR ho_code = @p1) ORDER BY bill_date, bm_no", ptNo, hoCode)
        End Function

        ''' <summary>
        ''' The database formats the dates as text: DD/MM/YYYY, and a 12-hour time with AM/PM (14:05
        ''' becomes "02:05 PM"). NOT o.billed keeps only orders whose billed is false; a NULL billed
        ''' is dropped too. Because the join to patient is an inner join, an order with no matching
        ''' patient row is left out.
        ''' </summary>
        Public Function LoadPendingBills(ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT to_char(o.procedure_date, 'DD/MM/YYYY') AS PRD_DATE, o.patient_type AS PTC_TYPE, o.pt_no AS PT_NO," &
                         " p.salutation AS SAC_ALIAS, p.full_name AS PTC_PTNAME, o.doctor_name AS DOC_NAME, o.requested_from AS OUC_DESC," &
                         " o.outlet AS OUTLETS, to_char(o.ordered_time, 'DD/MM/YYYY HH12:MI AM') AS PRD_ORDERED_DATE" &
                         " FROM procedure_order o JOIN patient p ON p.pt_no = o.pt_no" &
                         " WHERE o.pt_no = @p0 AND o.ho_code = @p1 AND NOT o.billed ORDER BY o.procedure_date, o.order_no", ptNo, hoCode)
        End Function

        ''' <summary>
        ''' Ordering on package_code first puts every row of a package together, so the report can
        ''' group by package. Within a package, rows follow bill_date and then id.
        ''' </summary>
        Public Function LoadInsuranceApproval(ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT package_code AS PKCODE, package_desc AS PKGDESC, bill_date AS BILLDATE, procedure_desc AS PDC_DESC," &
                         " approval_date AS APPRDATE, bill_status AS APPRVALBILLSTAT, package_status AS APPRVLPKGSTATUS" &
                         " FROM insurance_approval WHERE pt_no = @p0 AND ho_code = @p1 ORDER BY package_code, bill_date, id", ptNo, hoCode)
        End Function

        ''' <summary>
        ''' Filters on pt_no only, so the result holds the patient's policies from every hospital,
        ''' in policy_no order.
        ''' </summary>
        Public Function GetPatientInsuranceInformation(ByVal ptNo As String) As DataTable
            Return Query("SELECT company AS INSCOMPANY, policy_name AS POLICYNAME, scheme_name AS SCHEMENAME, policy_no AS INS_POLICYNO," &
                         " valid_to AS IND_PTO FROM insurance_policy WHERE pt_no = @p0 ORDER BY policy_no", ptNo)
        End Function

        ''' <summary>
        ''' The inner join to insurance_policy drops any request whose policy_no has no policy row.
        ''' Company and policy name come from that policy.
        ''' </summary>
        Public Function GetInsuranceHistory(ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT r.policy_no AS INS_POLICYNO, p.company AS COMPANY, p.policy_name AS POLICY, r.request_date AS REQUESTDATE," &
                         " r.approved_date AS APPROVEDDATE, r.doctor_name AS DOCTOR, r.procedure_name AS PROCEDURE, r.proc_surg AS PROCSURG" &
                         " FROM insurance_request r JOIN insurance_policy p ON p.policy_no = r.policy_no" &
                         " WHERE r.pt_no = @p0 AND r.ho_code = @p1 ORDER BY r.request_date, r.policy_no, r.id", ptNo, hoCode)
        End Function

        Public Function GetAllDoctorsOrdering(ByVal ptNo As String, ByVal toDate As Date, ByVal fromDate As Date, ByVal hoCode As String) As DataTable
            Return Query("SELECT row_number() OVER (ORDER BY bill_date, bill_no, id) AS ""Sl No"", bill_date AS BMD_DATE, doctor_name AS ""Doctor""," &
                         " procedure_name AS ""Procedure"", gross AS ""Gross Amount"", discount AS ""Discount"", amount AS ""Net Amount""," &
                         " CASE WHEN patient_type = 'IP' THEN qty ELSE 0 END AS ""IP Qty"", CASE WHEN patient_type = 'OP' THEN qty ELSE 0 END AS ""OP Qty""" &
                         " FROM bill_line WHERE pt_no = @p0 AND ho_code = @p3 AND bill_date >= @p2 AND bill_date < @p1 + interval '1 day'" &
                         " ORDER BY bill_date, bill_no, id", ptNo, toDate, fromDate, hoCode)
        End Function

        Public Function GetPatientWiseItemAnalysis(ByVal fromDate As Date, ByVal toDate As Date, ByVal ptNo As String, ByVal hoCode As String) As DataTable
            Return Query("SELECT v.pt_no AS PT_NO, p.full_name AS PTC_NAME, v.visit_time AS VSD_DATE, v.visit_time AS VSD_TIME," &
                         " v.consult_start AS CONSULT_START_DATE, v.vitals_time AS Ent_Date, v.outcome_time AS BMD_DATE, v.lab_time AS billdate," &
                         " v.pharmacy_time AS pharmdate FROM visit v JOIN patient p ON p.pt_no = v.pt_no" &
                         " WHERE v.pt_no = @p2 AND v.ho_code = @p3 AND v.visit_time >= @p0 AND v.visit_time < @p1 + interval '1 day'" &
                         " ORDER BY v.visit_time, v.vs_no", fromDate, toDate, ptNo, hoCode)
        End Function

        ''' <summary>
        ''' The inner join to bill_line leaves out visits that have no bill lines. The ordering
        ''' keeps each visit's lines together in bill_date, bill_no, id order. Doctor, session alias
        ''' and token fall back to '' rather than NULL; token is cast to text first.
        ''' </summary>
        Public Function VisitWiseBillingReport(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal hoCode As String) As DataTable
            Return Query("SELECT v.vs_no AS VS_NO, to_char(v.visit_time, 'DD/MM/YYYY') AS VSD_DATE, coalesce(v.doctor_name, '') AS DOCNAME," &
                         " coalesce(v.session_alias, '') AS CSC_ALIAS, coalesce(v.token::text, '') AS VSN_TOKEN, b.bill_no AS BILLNO," &
                         " to_char(b.bill_date, 'DD/MM/YYYY') AS BMD_DATE, b.qty AS QTY, b.loose AS LOOSE, b.rate AS RATE, b.amount AS AMT," &
                         " b.procedure_name AS PROCEDURE, b.item_type AS TYPE FROM visit v JOIN bill_line b ON b.vs_no = v.vs_no" &
                         " WHERE v.pt_no = @p0 AND v.ho_code = @p3 AND v.visit_time >= @p1 AND v.visit_time < @p2 + interval '1 day'" &
                         " ORDER BY v.visit_time, v.vs_no, b.bill_date, b.bill_no, b.id", ptNo, fromDate, toDate, hoCode)
        End Function

        ''' <summary>
        ''' The tickets dated from fromDate to toDate (whole days), only the agent's when agentCode
        ''' is not empty, narrowed by the caller's condition text on CRMTICKETS, ordered so that
        ''' the groups of the report type come together.
        ''' </summary>
        Public Function GetTicketDetailsReports(ByVal fromDate As Date, ByVal toDate As Date, ByVal agentCode As String, ByVal condition As String, ByVal reportType As String) As DataTable
            ' Any reportType not listed below leaves this empty, so the order falls back to date
            ' and serial. Each value ends in ", " because it is placed directly before the rest of
            ' the ORDER BY list.
            Dim groupColumn As String = ""
            Select Case reportType
                Case "Status" : groupColumn = "crmtickets.tsc_id, "
                Case "Dept" : groupColumn = "crmtickets.gr_code, "
                Case "Group" : groupColumn = "crmtickets.sg_code, "
                Case "Type" : groupColumn = "crmtickets.pfop_slno, "
                Case "Agent" : groupColumn = "crmtickets.ctc_agentuscode, "
                Case "Request" : groupColumn = "crmtickets.cr_code, "
                Case "Priority" : groupColumn = "crmtickets.cp_code, "
            End Select
            ' LEFT JOINs keep tickets whose code has no lookup row; those tickets get a NULL
            ' description. TICKETCOUNT counts attachment rows per ticket. condition is spliced in
            ' as raw SQL right after the agent clause. It therefore has to continue the WHERE (for
            ' example " AND ..."), and it gets no bound parameters; an empty string leaves the
            ' query unchanged. Example: "Dept" gives ORDER BY crmtickets.gr_code,
            ' crmtickets.tsd_date, crmtickets.ct_slno.
            Return Query("SELECT crmtickets.ct_slno AS CT_SLNO, crmtickets.tsd_date AS TSD_DATE, crmtickets.ctc_name AS CTC_NAME," &
                         " crmtickets.tsc_subject AS TSC_SUBJECT, crmtickets.tsc_detail AS TSC_DETAIL, crmtickets.tsc_id AS TSC_ID, s.tsc_status AS TSC_STATUS," &
                         " crmtickets.gr_code AS GR_CODE, d.grc_desc AS GRC_DESC, crmtickets.sg_code AS SG_CODE, g.sgc_desc AS SGC_DESC," &
                         " crmtickets.pfop_slno AS PFOP_SLNO, i.pfc_option AS PFC_OPTION, crmtickets.cr_code AS CR_CODE, r.crc_desc AS CRC_DESC," &
                         " crmtickets.cp_code AS CP_CODE, pr.cpc_priority AS CPC_PRIORITY, crmtickets.ctc_agentuscode AS CTC_AGENTUSCODE, a.agent_name AS AGENTNAME," &
                         " (SELECT count(*) FROM crm_ticket_attachment t WHERE t.ct_slno = crmtickets.ct_slno) AS TICKETCOUNT" &
                         " FROM crmtickets LEFT JOIN crm_ticket_status s ON s.tsc_id = crmtickets.tsc_id" &
                         " LEFT JOIN crm_department d ON d.gr_code = crmtickets.gr_code LEFT JOIN crm_group g ON g.sg_code = crmtickets.sg_code" &
                         " LEFT JOIN crm_issue_type i ON i.pfop_slno = crmtickets.pfop_slno LEFT JOIN crm_request_type r ON r.cr_code = crmtickets.cr_code" &
                         " LEFT JOIN crm_priority pr ON pr.cp_code = crmtickets.cp_code LEFT JOIN crm_agent a ON a.agent_code = crmtickets.ctc_agentuscode" &
                         " WHERE crmtickets.tsd_date >= @p0 AND crmtickets.tsd_date < @p1 + interval '1 day'" &
                         " AND (@p2 = '' OR crmtickets.ctc_agentuscode = @p2) " & condition &
                         " ORDER BY " & groupColumn & "crmtickets.tsd_date, crmtickets.ct_slno", fromDate, toDate, agentCode)
        End Function

    End Class

End Namespace
