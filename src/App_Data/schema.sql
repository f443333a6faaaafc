-- The tables the lab result lists read, in their plainest form (PostgreSQL; stubs/oracle.sql adds NVL and TO_DATE).
-- Flags are 'Y' or 'N'.

CREATE TABLE patient (
    pt_no            varchar(20)  PRIMARY KEY,
    ptc_name         varchar(100) NOT NULL,
    ptc_sex          varchar(1),                      -- M, F, T or O
    ptc_servno       varchar(30),                     -- service number
    ptc_infectstatus varchar(2)   NOT NULL DEFAULT '' -- VL vulnerable, CN contagious
);

CREATE TABLE patinsurance (
    ins_slno     varchar(20) PRIMARY KEY,
    pt_no        varchar(20) NOT NULL REFERENCES patient,
    in_code      varchar(20) NOT NULL,                -- insurer
    ins_policyno varchar(30)
);

CREATE TABLE doctor (
    do_code  varchar(20)  PRIMARY KEY,
    doc_name varchar(100) NOT NULL
);

CREATE TABLE clinic (
    mh_code   varchar(20)  PRIMARY KEY,
    mhc_desc  varchar(100) NOT NULL,
    mhc_alias varchar(30)  NOT NULL
);

CREATE TABLE refhospital (                            -- referring (external) hospitals and clinics
    rh_code  varchar(20)  PRIMARY KEY,
    rhc_desc varchar(100) NOT NULL
);

CREATE TABLE billmast (
    bmc_slno     varchar(20)  PRIMARY KEY,
    bm_no        varchar(20)  NOT NULL,
    bmd_date     timestamp    NOT NULL,
    ho_code      varchar(10)  NOT NULL,               -- hospital
    bmc_ipop     varchar(1)   NOT NULL,               -- O outpatient, else inpatient
    bmc_cacr     varchar(2),                          -- pay type
    bmc_ptcode   varchar(10),                         -- patient type
    pt_no        varchar(20)  NOT NULL REFERENCES patient,
    ptc_name     varchar(100) NOT NULL,
    ptn_yearage  integer      NOT NULL DEFAULT 0,     -- age at the bill
    ptn_monthage integer      NOT NULL DEFAULT 0,
    ptn_dayage   integer      NOT NULL DEFAULT 0,
    ip_no        varchar(20),                         -- admission
    bmc_nsbed    varchar(50),                         -- nursing station / bed
    do_code      varchar(20)  REFERENCES doctor,
    cu_code      varchar(20),                         -- customer
    mh_code      varchar(20)  REFERENCES clinic,
    rh_code      varchar(20)  REFERENCES refhospital,
    ins_slno     varchar(20)  REFERENCES patinsurance,
    bmc_mlc      varchar(1)   NOT NULL DEFAULT 'N',   -- medico-legal case
    bmc_donor    varchar(1)   NOT NULL DEFAULT 'N'
);

CREATE TABLE billdetail (
    bmc_slno      varchar(20)   NOT NULL REFERENCES billmast,
    bmc_cnt       integer       NOT NULL,             -- line of the bill
    bdn_refundamt numeric(12,2) NOT NULL DEFAULT 0,
    bdc_remarks   varchar(500),
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE procedures (
    pd_code                varchar(20)  PRIMARY KEY,
    pdc_desc               varchar(200) NOT NULL,
    ho_code                varchar(10)  NOT NULL,
    pg_code                varchar(20)  NOT NULL,     -- procedure group
    pdc_status             varchar(1)   NOT NULL DEFAULT 'Y',
    pdc_reptype            varchar(1),                -- result type: N normal value, L culture, ...
    pdc_normtype           varchar(1),                -- C text result, else numeric
    pdn_duration           integer,                   -- expected minutes from sample to result
    pdc_doubleverification varchar(1)   NOT NULL DEFAULT 'N'
);

CREATE TABLE testresult (
    bmc_slno               varchar(20)   NOT NULL REFERENCES billmast,
    bmc_cnt                integer       NOT NULL,
    pd_code                varchar(20)   NOT NULL REFERENCES procedures, -- main procedure
    tsc_pdcodesub          varchar(20)   NOT NULL REFERENCES procedures, -- the test
    laboutlet              varchar(10)   NOT NULL,
    ttc_pttype             varchar(4)    NOT NULL DEFAULT '',  -- VIP, VVIP
    smc_slno               varchar(20),                         -- sample
    tsd_sampledate         timestamp,
    tsc_worklistno         varchar(20),
    tsc_urgent             varchar(1)    NOT NULL DEFAULT 'N',  -- H high priority
    tsc_result             varchar(4000),
    tsn_result             numeric,
    tsc_machineresult      varchar(1)    NOT NULL DEFAULT 'N',
    tsc_testoutside        varchar(1)    NOT NULL DEFAULT 'N',
    tsc_testoutsideremarks varchar(500),
    tsc_entered            varchar(1),                          -- N or NULL: not entered; Y or J: entered
    tsd_entdate            timestamp,
    tsc_provisional        varchar(1)    NOT NULL DEFAULT 'N',
    tsc_addendum           varchar(1)    NOT NULL DEFAULT 'N',
    tsc_verified           varchar(1)    NOT NULL DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bmc_cnt, tsc_pdcodesub)
);

CREATE TABLE userprocgroup (
    us_code varchar(20) NOT NULL,
    module  varchar(10) NOT NULL,
    pg_code varchar(20) NOT NULL,
    PRIMARY KEY (us_code, module, pg_code)
);

CREATE TABLE userrights (
    us_code        varchar(20) NOT NULL,
    cmenu_uniqueid varchar(50) NOT NULL,
    PRIMARY KEY (us_code, cmenu_uniqueid)
);

CREATE TABLE labparameter (
    ho_code                varchar(10) NOT NULL,
    lb_code                varchar(10) NOT NULL,
    lpc_worklistrequired   varchar(1)  NOT NULL DEFAULT 'N',
    lpc_diagnosticcenter   varchar(1)  NOT NULL DEFAULT 'N',
    lpc_allowmachineresult varchar(1)  NOT NULL DEFAULT 'N',   -- entry users see machine results only
    PRIMARY KEY (ho_code, lb_code)
);

CREATE TABLE growth (                                 -- cultures and isolations
    gr_code  varchar(20)  PRIMARY KEY,
    grc_desc varchar(200) NOT NULL,
    grc_type varchar(1)   NOT NULL                    -- C culture, I isolation
);

CREATE TABLE specimentype (
    st_code  varchar(20)  PRIMARY KEY,
    stc_desc varchar(200) NOT NULL,
    ho_code  varchar(10)  NOT NULL,
    sm_code  varchar(20)  NOT NULL DEFAULT ''         -- sample
);

CREATE TABLE microagent (
    ma_code  varchar(20)  PRIMARY KEY,
    mac_desc varchar(200) NOT NULL,
    mac_type varchar(2)   NOT NULL                    -- AS anatomical site
);
