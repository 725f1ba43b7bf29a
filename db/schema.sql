-- The booking board's tables. The start script loads this file anew, then sample.sql.
DROP TABLE IF EXISTS booking_resource, booking_surgery, theatre_booking, theatre_block, patient, theatre_table, theatre, hospital;

CREATE TABLE hospital (
    mh_code               varchar(10) PRIMARY KEY,
    remark_automated      char(1) NOT NULL DEFAULT 'N',  -- Y: cancelling or moving a booking needs a remark
    block_edit_back_days  integer NOT NULL DEFAULT 0     -- how many days back the board may still be changed
);

CREATE TABLE theatre (
    th_code   varchar(10) PRIMARY KEY,
    thc_desc  varchar(100) NOT NULL,
    ou_code   varchar(10) NOT NULL,
    mh_code   varchar(10) NOT NULL REFERENCES hospital
);

CREATE TABLE theatre_table (
    ot_code   varchar(10) PRIMARY KEY,
    th_code   varchar(10) NOT NULL REFERENCES theatre,
    otc_desc  varchar(100) NOT NULL
);

CREATE TABLE patient (
    pt_no           varchar(20) PRIMARY KEY,
    ptc_ptfullname  varchar(200) NOT NULL,
    ptc_gender      char(1) NOT NULL,  -- M or F
    ptd_dob         date NOT NULL
);

CREATE TABLE theatre_block (
    blk_slno          serial PRIMARY KEY,
    ot_code           varchar(10) NOT NULL REFERENCES theatre_table,
    blk_from          timestamp NOT NULL,
    blk_to            timestamp NOT NULL,
    blc_blockremarks  varchar(200)
);

CREATE TABLE theatre_booking (
    tb_slno              serial PRIMARY KEY,
    ot_code              varchar(10) NOT NULL REFERENCES theatre_table,
    tbd_date             timestamp NOT NULL,
    tbd_enddate          timestamp NOT NULL,
    tbc_status           char(3) NOT NULL DEFAULT 'BKD',  -- BKD ARD POR ANS SRS SRC POE, or CAN when cancelled
    tbc_emergency        char(1) NOT NULL DEFAULT 'N',
    tbc_resapprovstatus  char(1) NOT NULL DEFAULT 'N',    -- N, P or F
    pt_no                varchar(20) REFERENCES patient,
    pat_type             char(1),                         -- I inpatient, O outpatient
    ip_no                varchar(20),
    vsc_slnouniq         varchar(20),
    do_code              varchar(10),
    th_remark            varchar(200),
    tbc_cancelremark     varchar(200),
    tbc_cancelledby      varchar(20),
    tbd_cancelledon      timestamp,
    tbc_moveremark       varchar(200),
    tbc_movedby          varchar(20),
    tbd_movedon          timestamp
);

CREATE TABLE booking_surgery (
    tb_slno   integer NOT NULL REFERENCES theatre_booking,
    src_desc  varchar(200) NOT NULL
);

CREATE TABLE booking_resource (
    tb_slno  integer NOT NULL REFERENCES theatre_booking,
    rs_name  varchar(100) NOT NULL  -- a member of staff or a piece of equipment
);
