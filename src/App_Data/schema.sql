-- The print page's tables: the columns its reports read and the keys they filter on.
-- Safe to run again: nothing here drops or changes what is already there.

CREATE TABLE IF NOT EXISTS hospital (
    ho_code varchar(10) PRIMARY KEY,
    hospital_name text NOT NULL,
    address1 text,
    address2 text,
    address3 text,
    address4 text,
    phone text,
    email text
);

CREATE TABLE IF NOT EXISTS patient (
    pt_no varchar(20) PRIMARY KEY,
    salutation text NOT NULL DEFAULT '',
    full_name text NOT NULL,
    gender char(1) NOT NULL,
    dob date,
    address text NOT NULL DEFAULT '',
    phone text,
    mobile text
);

-- One outpatient visit, with the times the waiting-time report measures.
CREATE TABLE IF NOT EXISTS visit (
    vs_no varchar(20) PRIMARY KEY,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    visit_time timestamp NOT NULL,
    doctor_salutation text,
    doctor_name text,
    speciality text,
    visit_type text,
    session_alias text,
    token integer,
    vitals_time timestamp,
    consult_start timestamp,
    outcome_time timestamp,
    lab_time timestamp,
    pharmacy_time timestamp
);
CREATE INDEX IF NOT EXISTS visit_patient ON visit (pt_no, ho_code, visit_time);

-- A laboratory bill and the times its result went through.
CREATE TABLE IF NOT EXISTS lab_bill (
    bm_no varchar(20) PRIMARY KEY,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    bill_date timestamp NOT NULL,
    sample_accepted timestamp,
    result_entered timestamp,
    result_checked timestamp,
    delivered timestamp
);
CREATE INDEX IF NOT EXISTS lab_bill_patient ON lab_bill (pt_no);

-- A procedure ordered for a patient; pending until it is billed.
CREATE TABLE IF NOT EXISTS procedure_order (
    order_no serial PRIMARY KEY,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    ordered_time timestamp NOT NULL,
    procedure_date date,
    patient_type text,
    doctor_name text,
    requested_from text,
    outlet text,
    billed boolean NOT NULL DEFAULT false
);
CREATE INDEX IF NOT EXISTS procedure_order_patient ON procedure_order (pt_no, ho_code);

-- One line of a bill: a procedure or item billed to a patient, in a visit or not.
CREATE TABLE IF NOT EXISTS bill_line (
    id serial PRIMARY KEY,
    bill_no varchar(20) NOT NULL,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    vs_no varchar(20) REFERENCES visit,
    bill_date timestamp NOT NULL,
    doctor_name text,
    procedure_name text NOT NULL,
    item_type text NOT NULL DEFAULT '',
    patient_type char(2) NOT NULL DEFAULT 'OP',
    qty numeric(12, 2) NOT NULL DEFAULT 1,
    loose numeric(12, 2),
    rate numeric(12, 2) NOT NULL DEFAULT 0,
    gross numeric(12, 2) NOT NULL DEFAULT 0,
    discount numeric(12, 2) NOT NULL DEFAULT 0,
    amount numeric(12, 2) NOT NULL DEFAULT 0
);
CREATE INDEX IF NOT EXISTS bill_line_patient ON bill_line (pt_no, ho_code, bill_date);
CREATE INDEX IF NOT EXISTS bill_line_visit ON bill_line (vs_no);

CREATE TABLE IF NOT EXISTS insurance_policy (
    policy_no varchar(30) PRIMARY KEY,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    company text NOT NULL,
    policy_name text,
    scheme_name text,
    valid_to date
);
CREATE INDEX IF NOT EXISTS insurance_policy_patient ON insurance_policy (pt_no);

-- A procedure of an insured package and the state of its approval.
CREATE TABLE IF NOT EXISTS insurance_approval (
    id serial PRIMARY KEY,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    package_code varchar(20) NOT NULL,
    package_desc text,
    bill_date timestamp,
    procedure_desc text,
    approval_date timestamp,
    bill_status char(1),
    package_status char(1)
);
CREATE INDEX IF NOT EXISTS insurance_approval_patient ON insurance_approval (pt_no, ho_code);

-- An approved request to the insurer, one row a procedure (PROC) or surgery (SURG).
CREATE TABLE IF NOT EXISTS insurance_request (
    id serial PRIMARY KEY,
    policy_no varchar(30) NOT NULL REFERENCES insurance_policy,
    pt_no varchar(20) NOT NULL REFERENCES patient,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    request_date timestamp NOT NULL,
    approved_date timestamp NOT NULL,
    doctor_name text,
    procedure_name text,
    proc_surg varchar(4)
);
CREATE INDEX IF NOT EXISTS insurance_request_patient ON insurance_request (pt_no, ho_code);

-- CRM tickets and the code tables their reports group by.
CREATE TABLE IF NOT EXISTS crm_ticket_status (tsc_id varchar(10) PRIMARY KEY, tsc_status text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_department (gr_code varchar(10) PRIMARY KEY, grc_desc text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_group (sg_code varchar(10) PRIMARY KEY, sgc_desc text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_issue_type (pfop_slno varchar(10) PRIMARY KEY, pfc_option text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_request_type (cr_code varchar(10) PRIMARY KEY, crc_desc text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_priority (cp_code varchar(10) PRIMARY KEY, cpc_priority text NOT NULL);
CREATE TABLE IF NOT EXISTS crm_agent (agent_code varchar(20) PRIMARY KEY, agent_name text NOT NULL);

-- The page's conditions name this table CRMTICKETS and its columns.
CREATE TABLE IF NOT EXISTS crmtickets (
    ct_slno serial PRIMARY KEY,
    tsd_date timestamp NOT NULL,
    ctc_name text,
    tsc_subject text,
    tsc_detail text,
    tsc_id varchar(10) REFERENCES crm_ticket_status,
    gr_code varchar(10) REFERENCES crm_department,
    sg_code varchar(10) REFERENCES crm_group,
    pfop_slno varchar(10) REFERENCES crm_issue_type,
    cr_code varchar(10) REFERENCES crm_request_type,
    cp_code varchar(10) REFERENCES crm_priority,
    ctc_agentuscode varchar(20) REFERENCES crm_agent
);
CREATE INDEX IF NOT EXISTS crmtickets_date ON crmtickets (tsd_date);

CREATE TABLE IF NOT EXISTS crm_ticket_attachment (
    id serial PRIMARY KEY,
    ct_slno integer NOT NULL REFERENCES crmtickets,
    file_name text NOT NULL
);
CREATE INDEX IF NOT EXISTS crm_ticket_attachment_ticket ON crm_ticket_attachment (ct_slno);
