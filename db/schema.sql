-- The medication sheet's database. Patients, admissions and prescriptions come from the
-- rest of the hospital system; the hospital and its settings are read by every sheet.

CREATE TABLE hospital (
    hospitalname     varchar(200) NOT NULL,
    hospitaladdress1 varchar(200),
    hospitaladdress2 varchar(200),
    hospitaladdress3 varchar(200),
    hospitaladdress4 varchar(200),
    hospitalphone    varchar(50),
    hospitalemail    varchar(100)
);

CREATE TABLE hospital_settings (
    autodrugschedule char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE patient (
    pt_no       varchar(20) PRIMARY KEY,
    patientname varchar(200) NOT NULL,
    gender      varchar(10),
    ptd_dob     date,
    address1    varchar(200),
    address2    varchar(200),
    address3    varchar(200),
    region      varchar(100)
);

CREATE TABLE admission (
    ip_no     varchar(20) PRIMARY KEY,
    pt_no     varchar(20) NOT NULL REFERENCES patient,
    admitdate timestamp NOT NULL,
    room      varchar(50),
    bedno     varchar(20)
);

CREATE TABLE doctor (
    do_code  varchar(20) PRIMARY KEY,
    doc_name varchar(200) NOT NULL
);

CREATE TABLE drug (
    it_code                varchar(20) PRIMARY KEY,
    itc_desc               varchar(200) NOT NULL,
    -- 'Y' for a high-risk drug whose doses a second nurse cross-checks
    cmc_doubleverification char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE prescription (
    ip_no                  varchar(20) NOT NULL REFERENCES admission,
    do_code                varchar(20) NOT NULL REFERENCES doctor,
    it_code                varchar(20) NOT NULL REFERENCES drug,
    pdc_slno               varchar(10) NOT NULL,
    pdc_dosage             varchar(50),
    pdc_strength           varchar(50),
    mr_desc                varchar(50),                  -- route
    other_desc             varchar(50),                  -- frequency, e.g. STAT
    pdc_scheduletype       char(1) NOT NULL DEFAULT 'T',
    pdc_sos                char(1) NOT NULL DEFAULT 'N',
    ptc_onceonly           char(1) NOT NULL DEFAULT 'N',
    broughtdrug            char(1) NOT NULL DEFAULT 'N',
    requestdate            timestamp NOT NULL,
    enteredby              varchar(100),
    pdc_completed          char(1) NOT NULL DEFAULT 'N', -- 'S' when stopped
    discontdate            timestamp,
    discontinuedby         varchar(100),
    imc_discontinuedreason varchar(500),
    PRIMARY KEY (ip_no, do_code, it_code, pdc_slno)
);

CREATE TABLE scheduled_dose (
    ip_no                  varchar(20) NOT NULL,
    do_code                varchar(20) NOT NULL,
    it_code                varchar(20) NOT NULL,
    pdc_slno               varchar(10) NOT NULL,
    ptd_datetime           timestamp NOT NULL,           -- when the dose is due
    ptd_giventime          timestamp,
    givuser                varchar(100),
    istestdose             char(1),
    ptc_testdoseremark     varchar(200),
    ptd_rejectedtime       timestamp,                    -- refused
    rejectuser             varchar(100),
    rejectremarks          varchar(500),
    ptd_omittime           timestamp,
    omituser               varchar(100),
    omitreason             varchar(200),
    ptd_doubleverifiedtime timestamp,
    ptc_doubleverifieduser varchar(100),
    FOREIGN KEY (ip_no, do_code, it_code, pdc_slno) REFERENCES prescription
);

-- A doctor's advice on a prescription: 1 stopped, 2 continue, 3 stop after course,
-- 4 stat and continue, 5 stat.
CREATE TABLE drug_advice (
    adv_id     serial PRIMARY KEY,
    ip_no      varchar(20) NOT NULL,
    do_code    varchar(20) NOT NULL,
    it_code    varchar(20) NOT NULL,
    pdc_slno   varchar(10) NOT NULL,
    advstatus  char(1),
    advdate    timestamp NOT NULL,
    advised_by varchar(20) REFERENCES doctor,
    username   varchar(100),
    remarks    varchar(500),
    FOREIGN KEY (ip_no, do_code, it_code, pdc_slno) REFERENCES prescription
);

INSERT INTO hospital (hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4, hospitalphone, hospitalemail)
VALUES ('General Hospital', '1 Hospital Road', 'Central District', NULL, NULL, '+1 555 0100', 'info@hospital.example');

INSERT INTO hospital_settings (autodrugschedule) VALUES ('N');
