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
