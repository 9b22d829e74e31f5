-- Department issue: outlets (stores and departments), medicines, their batches per outlet, and issues
CREATE TABLE outlet (
    ou_code      varchar(10) PRIMARY KEY,
    ou_name      varchar(100) NOT NULL,
    ou_lastissue integer NOT NULL DEFAULT 0
);

CREATE TABLE tax (
    tx_code    varchar(10) PRIMARY KEY,
    txn_salper numeric(6,2) NOT NULL
);

CREATE TABLE medicine (
    it_code          varchar(20) PRIMARY KEY,
    it_name          varchar(100) NOT NULL,
    mcc_stockable    char(1) NOT NULL DEFAULT 'Y',
    mcc_breakable    char(1) NOT NULL DEFAULT 'N',
    mcn_breakableqty integer NOT NULL DEFAULT 1,
    mcc_batchrqd     char(1) NOT NULL DEFAULT 'Y'
);

CREATE TABLE batch (
    itc_slno    serial PRIMARY KEY,
    ou_code     varchar(10) NOT NULL REFERENCES outlet,
    it_code     varchar(20) NOT NULL REFERENCES medicine,
    itc_batchno varchar(20) NOT NULL,
    itd_expdate date NOT NULL,
    itn_qty     integer NOT NULL,
    itn_loose   integer NOT NULL DEFAULT 0,
    itn_prate   numeric(12,2) NOT NULL,
    itn_mrp     numeric(12,2) NOT NULL,
    itc_purtype char(1) NOT NULL DEFAULT 'P',
    itc_mrptype char(1) NOT NULL DEFAULT 'N',
    itn_strip   integer NOT NULL DEFAULT 1,
    su_code     varchar(10) NOT NULL,
    itn_pack    integer NOT NULL DEFAULT 1,
    tx_code     varchar(10) NOT NULL REFERENCES tax,
    itd_docdt   date NOT NULL,
    itc_docno   varchar(20) NOT NULL,
    itc_doctype varchar(5) NOT NULL
);

CREATE TABLE issue (
    im_slno    serial PRIMARY KEY,
    ou_code    varchar(10) NOT NULL REFERENCES outlet,
    im_no      varchar(20) NOT NULL,
    imc_oucode varchar(10) NOT NULL REFERENCES outlet,
    imd_date   date NOT NULL DEFAULT current_date,
    imn_amount numeric(12,3) NOT NULL,
    user_code  varchar(20) NOT NULL,
    ho_code    varchar(10) NOT NULL,
    UNIQUE (ou_code, im_no)
);

CREATE TABLE issue_line (
    im_slno    integer NOT NULL REFERENCES issue ON DELETE CASCADE,
    itc_slno   integer NOT NULL REFERENCES batch,
    it_code    varchar(20) NOT NULL REFERENCES medicine,
    idn_qty    integer NOT NULL,
    idn_loose  integer NOT NULL,
    idn_qoh    numeric(12,2) NOT NULL,
    idn_amount numeric(12,3) NOT NULL,
    itn_prate  numeric(12,2) NOT NULL,
    itn_mrp    numeric(12,3) NOT NULL,
    itn_actmrp numeric(12,2) NOT NULL
);
