-- Tables the print preview page reads, in their plainest form. Loaded into a fresh database.

CREATE TABLE HOSPITAL (
    HO_CODE text PRIMARY KEY,
    HO_NAME text NOT NULL,
    HO_ADDRESS text NOT NULL DEFAULT '',
    HO_DEFAULT char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE HOSPITAL_SETTINGS (
    FTPIMAGEPATH text NOT NULL DEFAULT '',
    FTPUSERNAME text NOT NULL DEFAULT '',
    FTPPASSWORD text NOT NULL DEFAULT '',
    WEBIMAGEPATH text NOT NULL DEFAULT ''
);

CREATE TABLE DOCTOR (
    DO_CODE text PRIMARY KEY,
    SALUTALIAS text NOT NULL DEFAULT '',
    DOCNAME text NOT NULL DEFAULT '',
    DOCQUALIFICATION text NOT NULL DEFAULT '',
    DOCSPECIALITY text NOT NULL DEFAULT '',
    DEPARTMENTNAME text NOT NULL DEFAULT ''
);

CREATE TABLE PATIENT (
    PT_NO text PRIMARY KEY,
    PTC_TITLE text NOT NULL DEFAULT '',
    PTC_PTNAME text NOT NULL DEFAULT '',
    PTC_LOADD1 text, PTC_LOADD2 text, PTC_LOADD3 text, PTC_LOADD4 text,
    PTC_SEX char(1) NOT NULL DEFAULT 'O',
    PTD_DOB date,
    PTC_LOPHONE text, PTC_EMAIL text, PTC_MOBILE text,
    OCCUPATION text, MARRITALSTATUS text, RELIGION text, PTC_NATIONALITY text,
    NEXTOFKIN text, KINRELATION text, SOURCEOFINFORMATION text,
    PTD_DATE timestamp NOT NULL DEFAULT now()
);

CREATE TABLE IP_ADMISSION (
    IP_NO text PRIMARY KEY,
    PT_NO text NOT NULL REFERENCES PATIENT,
    DO_CODE text,
    IPD_DATE timestamp NOT NULL,
    NURSINGSTATION text,
    RMC_DESC text,
    BEDNO text
);

-- Intake/output and blood sugar


-- MEWS chart and lines and tubes care


-- Unusual incident, incident report and root cause analysis


-- Microbiology, histopathology, IV particulate, blood transfusion and medicine refund


-- Bed sore, surgical site infection, UTI and CLABSI

