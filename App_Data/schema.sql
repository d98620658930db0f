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
CREATE TABLE INOUT_ITEM (
    ITEM_ID integer NOT NULL,
    CATEGORY text NOT NULL,
    ITEM text NOT NULL,
    ACTIVE text NOT NULL DEFAULT '1',
    PRIMARY KEY (CATEGORY, ITEM_ID)
);

CREATE TABLE INOUT_SUMMARY (
    SLNO serial PRIMARY KEY,
    IPNO text NOT NULL,
    INDATE date NOT NULL,
    WEIGHT numeric
);

CREATE TABLE INOUT_ENTRY (
    INSLNO serial PRIMARY KEY,
    SLNO integer NOT NULL REFERENCES INOUT_SUMMARY,
    INTAKETIME timestamp without time zone NOT NULL,
    ITEM_OR integer, VALUE_ORA numeric NOT NULL DEFAULT 0,
    ITEM_PAR integer, VALUE_PAR numeric NOT NULL DEFAULT 0,
    ITEM_OTH integer, VALUE_OTH numeric NOT NULL DEFAULT 0,
    BLADDERINITEM integer, IN_BLADDERVALUE numeric NOT NULL DEFAULT 0,
    NGTOUT numeric NOT NULL DEFAULT 0, OUT_NGT numeric NOT NULL DEFAULT 0,
    OUT_DRAIN1 numeric NOT NULL DEFAULT 0, OUT_DRAIN2 numeric NOT NULL DEFAULT 0,
    OUT_DRAIN3 numeric NOT NULL DEFAULT 0, OUT_DRAIN4 numeric NOT NULL DEFAULT 0,
    OUT_URINE numeric NOT NULL DEFAULT 0,
    OUT_OTHITEM integer, OUT_OTHVALUE numeric NOT NULL DEFAULT 0,
    BLADDEROUTITEM integer, OUT_BLADDERVALUE numeric NOT NULL DEFAULT 0,
    IOC_REMARKS text
);

CREATE TABLE INFUSION_TRANSFUSION (
    IT_SLNO serial PRIMARY KEY,
    IPNO text NOT NULL,
    GIVENTIME timestamp without time zone NOT NULL,
    QTY numeric NOT NULL DEFAULT 0
);

CREATE TABLE NURSE_STATION_PARAM (
    OUTLET text PRIMARY KEY,
    SHOWBLADDERIRRGN boolean NOT NULL DEFAULT false
);

CREATE TABLE BLOOD_SUGAR_CHART (
    BSC_SLNO serial PRIMARY KEY,
    IPNO text NOT NULL,
    BSC_DATE date NOT NULL,
    TIME_TYPE text,
    RES_TIME time,
    BLOOD_SUGAR text,
    URINE_KETO text,
    INSU_TYPE text,
    INSU_DOSE text,
    USC_NAME text,
    VERIFYUSER text
);


-- MEWS chart and lines and tubes care


-- Unusual incident, incident report and root cause analysis


-- Microbiology, histopathology, IV particulate, blood transfusion and medicine refund


-- Bed sore, surgical site infection, UTI and CLABSI

