-- Schema of the BFM00300 module on PostgreSQL. Dates are 'yyyyMMdd' text, times 'HH:mm' text.
-- Unquoted names fold to lower case; the module's stand-in R_Db maps columns ignoring case.

CREATE TABLE IF NOT EXISTS GSM_PROPERTY (
    CCOMPANY_ID varchar(20), CPROPERTY_ID varchar(20), CPROPERTY_NAME varchar(100),
    PRIMARY KEY (CCOMPANY_ID, CPROPERTY_ID));

CREATE TABLE IF NOT EXISTS GSM_PROPERTY_USER (
    CCOMPANY_ID varchar(20), CPROPERTY_ID varchar(20), CUSER_ID varchar(20),
    PRIMARY KEY (CCOMPANY_ID, CPROPERTY_ID, CUSER_ID));

CREATE TABLE IF NOT EXISTS BFM_FACILITY (
    CPROPERTY_ID varchar(20), CFACILITY_CODE varchar(20), CFACILITY_NAME varchar(100),
    LACTIVE boolean NOT NULL DEFAULT true,
    PRIMARY KEY (CPROPERTY_ID, CFACILITY_CODE));

CREATE TABLE IF NOT EXISTS BFM_FACILITY_VENUE (
    CPROPERTY_ID varchar(20), CFACILITY_CODE varchar(20), CVENUE_CODE varchar(20), CVENUE_NAME varchar(100),
    CWEEKDAYS_OPEN_HOUR varchar(5), CWEEKDAYS_CLOSE_HOUR varchar(5), IINTERVAL_HOUR integer,
    LACTIVE boolean NOT NULL DEFAULT true,
    PRIMARY KEY (CPROPERTY_ID, CFACILITY_CODE, CVENUE_CODE));

CREATE TABLE IF NOT EXISTS BFM_BOOKING (
    CPROPERTY_ID varchar(20), CFACILITY_CODE varchar(20), CVENUE_CODE varchar(20), CBOOKING_NO varchar(30),
    CBOOKING_DATE varchar(8), CBOOKING_START_TIME varchar(5), CBOOKING_END_TIME varchar(5),
    CTENANT_NAME varchar(100), CGUEST_NAME varchar(100), ITOTAL_PERSON integer,
    CBOOKING_STATUS varchar(10), CPAYMENT_STATUS varchar(10),
    PRIMARY KEY (CPROPERTY_ID, CBOOKING_NO));

-- Status descriptions: CSTATUS_TYPE 'BOOKING' or 'PAYMENT', one row a code and language.
CREATE TABLE IF NOT EXISTS BFM_STATUS_DESCR (
    CSTATUS_TYPE varchar(20), CSTATUS_CODE varchar(10), CLANG_ID varchar(10), CDESCRIPTION varchar(100),
    PRIMARY KEY (CSTATUS_TYPE, CSTATUS_CODE, CLANG_ID));

CREATE TABLE IF NOT EXISTS BFM_FACILITY_RULES (
    CPROPERTY_ID varchar(20), CFACILITY_CODE varchar(20), CRULES_CODE varchar(20), CRULES_DESCRIPTION text,
    CUPDATE_BY varchar(20), DUPDATE_DATE timestamp, CCREATE_BY varchar(20), DCREATE_DATE timestamp,
    PRIMARY KEY (CPROPERTY_ID, CFACILITY_CODE));

CREATE TABLE IF NOT EXISTS BFM_FACILITY_RULES_IMAGE (
    CPROPERTY_ID varchar(20), CFACILITY_CODE varchar(20), CRULES_CODE varchar(20), CIMAGE_ID varchar(100),
    CFILE_EXTENSION varchar(20), ORULES_IMAGE bytea, CUPDATE_BY varchar(20), DUPDATE_DATE timestamp,
    CCREATE_BY varchar(20), DCREATE_DATE timestamp, CSTORAGE_ID varchar(100),
    PRIMARY KEY (CPROPERTY_ID, CFACILITY_CODE, CRULES_CODE, CIMAGE_ID));

-- CSTORAGE_TYPE '0' database, '1' cloud; CSTORAGE_PROVIDER_ID 'azure' or 'google' for cloud.
CREATE TABLE IF NOT EXISTS STORAGE_DATA_SETUP (
    CCOMPANY_ID varchar(20) PRIMARY KEY, CSTORAGE_TYPE varchar(1), CSTORAGE_PROVIDER_ID varchar(20));

CREATE OR REPLACE FUNCTION RFT_GET_USER_PROPERTY_LIST(p_company varchar, p_user varchar)
RETURNS TABLE (CPROPERTY_ID varchar, CPROPERTY_NAME varchar) LANGUAGE sql STABLE AS $$
    SELECT p.CPROPERTY_ID, p.CPROPERTY_NAME
    FROM GSM_PROPERTY p JOIN GSM_PROPERTY_USER u ON u.CCOMPANY_ID = p.CCOMPANY_ID AND u.CPROPERTY_ID = p.CPROPERTY_ID
    WHERE p.CCOMPANY_ID = p_company AND u.CUSER_ID = p_user
    ORDER BY p.CPROPERTY_ID $$;

-- p_all = 0: active facilities only (booking screens); 1: every facility (rules screen).
CREATE OR REPLACE FUNCTION RSP_BF_GET_FACILITY_LIST(p_property varchar, p_culture varchar, p_all integer)
RETURNS TABLE (CFACILITY_CODE varchar, CFACILITY_NAME varchar) LANGUAGE sql STABLE AS $$
    SELECT f.CFACILITY_CODE, f.CFACILITY_NAME FROM BFM_FACILITY f
    WHERE f.CPROPERTY_ID = p_property AND (p_all = 1 OR f.LACTIVE)
    ORDER BY f.CFACILITY_CODE $$;

CREATE OR REPLACE FUNCTION RSP_BF_GET_VENUE_LIST(p_property varchar, p_facility varchar, p_culture varchar)
RETURNS TABLE (CVENUE_CODE varchar, CVENUE_NAME varchar) LANGUAGE sql STABLE AS $$
    SELECT v.CVENUE_CODE, v.CVENUE_NAME FROM BFM_FACILITY_VENUE v
    WHERE v.CPROPERTY_ID = p_property AND v.CFACILITY_CODE = p_facility AND v.LACTIVE
    ORDER BY v.CVENUE_CODE $$;

-- One row a slot from the open to the close hour; Cnn counts that day's bookings starting in the
-- slot, NULL for days past the month's end.
CREATE OR REPLACE FUNCTION RSP_BF_GET_FACILITY_SCHEDULE(p_property varchar, p_facility varchar, p_venue varchar,
    p_year varchar, p_month varchar)
RETURNS TABLE (CNAME varchar,
 C01 varchar, C02 varchar, C03 varchar, C04 varchar, C05 varchar, C06 varchar, C07 varchar, C08 varchar,
 C09 varchar, C10 varchar, C11 varchar, C12 varchar, C13 varchar, C14 varchar, C15 varchar, C16 varchar,
 C17 varchar, C18 varchar, C19 varchar, C20 varchar, C21 varchar, C22 varchar, C23 varchar, C24 varchar,
 C25 varchar, C26 varchar, C27 varchar, C28 varchar, C29 varchar, C30 varchar, C31 varchar) LANGUAGE sql STABLE AS $$
    SELECT to_char(s, 'HH24:MI') || ' - ' || to_char(s + iv, 'HH24:MI'),
        c[1], c[2], c[3], c[4], c[5], c[6], c[7], c[8], c[9], c[10], c[11], c[12],
        c[13], c[14], c[15], c[16], c[17], c[18], c[19], c[20], c[21], c[22], c[23], c[24],
        c[25], c[26], c[27], c[28], c[29], c[30], c[31]
    FROM BFM_FACILITY_VENUE v
    CROSS JOIN make_interval(hours => v.IINTERVAL_HOUR) iv
    CROSS JOIN make_date(p_year::integer, p_month::integer, 1) m
    CROSS JOIN generate_series(m + v.CWEEKDAYS_OPEN_HOUR::time, m + v.CWEEKDAYS_CLOSE_HOUR::time - iv, iv) s
    CROSS JOIN LATERAL (
        SELECT array_agg(CASE WHEN m + k < m + interval '1 month' THEN
            (SELECT count(*) FROM BFM_BOOKING b
             WHERE b.CPROPERTY_ID = v.CPROPERTY_ID AND b.CFACILITY_CODE = v.CFACILITY_CODE
               AND b.CVENUE_CODE = v.CVENUE_CODE AND b.CBOOKING_DATE = to_char(m + k, 'YYYYMMDD')
               AND b.CBOOKING_START_TIME >= to_char(s, 'HH24:MI')
               AND b.CBOOKING_START_TIME < to_char(s + iv, 'HH24:MI'))::varchar END ORDER BY k) c
        FROM generate_series(0, 30) k) d
    WHERE v.CPROPERTY_ID = p_property AND v.CFACILITY_CODE = p_facility AND v.CVENUE_CODE = p_venue
    ORDER BY s $$;

-- Totals of the bookings starting from p_time (the slot's start) up to p_slot (its end).
CREATE OR REPLACE FUNCTION RSP_BF_GET_TOTAL_BOOKING_INFO(p_property varchar, p_facility varchar, p_venue varchar,
    p_date varchar, p_time varchar, p_slot varchar)
RETURNS TABLE (ITOTAL_BOOKING bigint, ITOTAL_GUEST bigint, ITOTAL_TENANT bigint) LANGUAGE sql STABLE AS $$
    SELECT count(*), count(*) FILTER (WHERE coalesce(b.CGUEST_NAME, '') <> ''), count(DISTINCT b.CTENANT_NAME)
    FROM BFM_BOOKING b
    WHERE b.CPROPERTY_ID = p_property AND b.CFACILITY_CODE = p_facility AND b.CVENUE_CODE = p_venue
      AND b.CBOOKING_DATE = p_date AND b.CBOOKING_START_TIME >= p_time AND b.CBOOKING_START_TIME < p_slot $$;

-- The date's bookings starting at p_start_time, or all of them when it is empty.
CREATE OR REPLACE FUNCTION RSP_BF_GET_BOOKING_DAILY(p_property varchar, p_facility varchar, p_venue varchar,
    p_date varchar, p_start_time varchar, p_culture varchar)
RETURNS TABLE (CBOOKING_NO varchar, CBOOKING_START_TIME varchar, CBOOKING_END_TIME varchar, CTENANT_NAME varchar,
    CGUEST_NAME varchar, ITOTAL_PERSON integer, CBOOKING_STATUS varchar, CBOOKING_STATUS_DESCR varchar,
    CPAYMENT_STATUS varchar, CPAYMENT_STATUS_DESCR varchar) LANGUAGE sql STABLE AS $$
    SELECT b.CBOOKING_NO, b.CBOOKING_START_TIME, b.CBOOKING_END_TIME, b.CTENANT_NAME, b.CGUEST_NAME,
           b.ITOTAL_PERSON, b.CBOOKING_STATUS, bs.CDESCRIPTION, b.CPAYMENT_STATUS, ps.CDESCRIPTION
    FROM BFM_BOOKING b
    LEFT JOIN BFM_STATUS_DESCR bs ON bs.CSTATUS_TYPE = 'BOOKING' AND bs.CSTATUS_CODE = b.CBOOKING_STATUS AND bs.CLANG_ID = p_culture
    LEFT JOIN BFM_STATUS_DESCR ps ON ps.CSTATUS_TYPE = 'PAYMENT' AND ps.CSTATUS_CODE = b.CPAYMENT_STATUS AND ps.CLANG_ID = p_culture
    WHERE b.CPROPERTY_ID = p_property AND b.CFACILITY_CODE = p_facility AND b.CVENUE_CODE = p_venue
      AND b.CBOOKING_DATE = p_date AND (coalesce(p_start_time, '') = '' OR b.CBOOKING_START_TIME = p_start_time)
    ORDER BY b.CBOOKING_START_TIME, b.CBOOKING_NO $$;

CREATE OR REPLACE FUNCTION RSP_BF_GET_FACILITY_RULES(p_property varchar, p_facility varchar, p_culture varchar)
RETURNS TABLE (CPROPERTY_ID varchar, CFACILITY_CODE varchar, CFACILITY_NAME varchar, CFACILITY_DISPLAY varchar,
    CRULES_CODE varchar, CRULES_DESCRIPTION text, CUPDATE_BY varchar, DUPDATE_DATE timestamp,
    CCREATE_BY varchar, DCREATE_DATE timestamp) LANGUAGE sql STABLE AS $$
    SELECT r.CPROPERTY_ID, r.CFACILITY_CODE, f.CFACILITY_NAME, r.CFACILITY_CODE || ' - ' || f.CFACILITY_NAME,
           r.CRULES_CODE, r.CRULES_DESCRIPTION, r.CUPDATE_BY, r.DUPDATE_DATE, r.CCREATE_BY, r.DCREATE_DATE
    FROM BFM_FACILITY_RULES r
    LEFT JOIN BFM_FACILITY f ON f.CPROPERTY_ID = r.CPROPERTY_ID AND f.CFACILITY_CODE = r.CFACILITY_CODE
    WHERE r.CPROPERTY_ID = p_property AND r.CFACILITY_CODE = p_facility $$;

-- 'ADD' inserts the rule (the primary key refuses a second one); 'EDIT' updates its description.
CREATE OR REPLACE FUNCTION RSP_BF_MAINTAIN_FACILITY_RULES(p_property varchar, p_facility varchar, p_rules_code varchar,
    p_description varchar, p_mode varchar, p_user varchar)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO BFM_FACILITY_RULES
    SELECT p_property, p_facility, p_rules_code, p_description, p_user, LOCALTIMESTAMP, p_user, LOCALTIMESTAMP
    WHERE p_mode = 'ADD';
    UPDATE BFM_FACILITY_RULES SET CRULES_DESCRIPTION = p_description, CUPDATE_BY = p_user, DUPDATE_DATE = LOCALTIMESTAMP
    WHERE p_mode = 'EDIT' AND CPROPERTY_ID = p_property AND CFACILITY_CODE = p_facility AND CRULES_CODE = p_rules_code $$;
