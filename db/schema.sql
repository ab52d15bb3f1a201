-- The lab portal's tables: what the sample collection screen reads and writes.
CREATE TABLE doctor (do_code text PRIMARY KEY, do_name text NOT NULL, do_default char(1) NOT NULL DEFAULT 'N');
CREATE TABLE ref_hospital (rh_code text PRIMARY KEY, rh_name text NOT NULL);
CREATE TABLE lab_outlet (ou_code text PRIMARY KEY, mh_code text NOT NULL, ou_name text NOT NULL);
CREATE TABLE lab_parameter (mh_code text, ou_code text REFERENCES lab_outlet, lp_groupwiseview char(1) NOT NULL DEFAULT 'N', PRIMARY KEY (mh_code, ou_code));
CREATE TABLE patient (pt_no text PRIMARY KEY, ptc_prefix text, ptc_name text NOT NULL, ptc_sex char(1), ptd_dob date,
    ptc_mobile text, ptc_refmrno text, ptc_servno text, do_code text REFERENCES doctor);
CREATE TABLE sample_type (sm_code text PRIMARY KEY, sm_name text NOT NULL);
-- pd_durtype: D days, H hours, else minutes
CREATE TABLE test (pd_code text PRIMARY KEY, pd_name text NOT NULL, pd_alias text, sm_code text REFERENCES sample_type,
    pd_durtype char(1), pd_duration int, pg_alias text, pd_barcodechar text);
-- a test without sub tests stands as its own sub test
CREATE TABLE test_component (pd_code text REFERENCES test, sub_pdcode text REFERENCES test, PRIMARY KEY (pd_code, sub_pdcode));
CREATE TABLE request (pr_slno serial PRIMARY KEY, pr_date timestamp NOT NULL DEFAULT now(), mh_code text NOT NULL,
    rh_code text NOT NULL REFERENCES ref_hospital, pt_no text NOT NULL REFERENCES patient, do_code text, rfdocode text,
    ou_code text, pr_module text, pr_priority char(1), pr_cacr char(1) NOT NULL DEFAULT 'C', pr_ipop char(1) NOT NULL DEFAULT 'O', us_code text);
CREATE TABLE request_item (pr_slno int REFERENCES request, prn_itemslno int, pd_code text NOT NULL REFERENCES test,
    prn_qty int NOT NULL DEFAULT 1, prn_remarks text, PRIMARY KEY (pr_slno, prn_itemslno));
CREATE SEQUENCE sample_number_seq;
-- smc_status: null waiting for the lab, A accepted, R rejected (set by the lab's part of the program)
CREATE TABLE sample (smc_id serial PRIMARY KEY, smc_slno text NOT NULL, pr_slno int NOT NULL, prn_itemslno int NOT NULL,
    sub_pdcode text NOT NULL, smc_date timestamp NOT NULL DEFAULT now(), ou_code text, us_code text, smc_status char(1),
    smc_reordered char(1), smc_dispatched timestamp, FOREIGN KEY (pr_slno, prn_itemslno) REFERENCES request_item,
    UNIQUE (pr_slno, prn_itemslno, sub_pdcode));
CREATE TABLE sample_delete_log (smc_slno text, pr_slno int, prn_itemslno int, pd_code text, sub_pdcode text, pt_no text,
    ptc_name text, smc_date timestamp, sample_name text, remarks text, us_code text, mh_code text, user_name text,
    domain_name text, machine_name text, app_name text, deleted_at timestamp NOT NULL DEFAULT now());
-- the label printer's queue
CREATE TABLE barcode_print (bp_id serial PRIMARY KEY, pt_no text, ptc_name text, age text, gender text, bill_type text,
    patient_type text, bill_no text, bmc_slno text, sample_no text, sample_char text, sample_type text, no_copy int,
    sample_date timestamp, service_no text, doc_name text, us_code text, queued_at timestamp NOT NULL DEFAULT now());

INSERT INTO doctor VALUES ('DR01', 'Duty Doctor', 'Y');
INSERT INTO lab_outlet VALUES ('LAB01', 'MH01', 'Main Lab');
INSERT INTO lab_parameter VALUES ('MH01', 'LAB01', 'N');
