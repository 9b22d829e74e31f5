-- A small seed: the signed-in store (ST01), three departments, four medicines and their batches
INSERT INTO outlet (ou_code, ou_name) VALUES
    ('ST01', 'Main Store'),
    ('CAS', 'Casualty'),
    ('ICU', 'Intensive Care Unit'),
    ('OT', 'Operation Theatre');

INSERT INTO tax (tx_code, txn_salper) VALUES ('GST5', 5), ('GST12', 12);

INSERT INTO medicine (it_code, it_name, mcc_breakable, mcn_breakableqty) VALUES
    ('PCM500', 'Paracetamol 500mg Tablet', 'Y', 10),
    ('AMX250', 'Amoxicillin 250mg Capsule', 'Y', 10),
    ('CTZ10', 'Cetirizine 10mg Tablet', 'N', 1),
    ('NS500', 'Sodium Chloride 0.9% 500ml', 'N', 1);

INSERT INTO batch (ou_code, it_code, itc_batchno, itd_expdate, itn_qty, itn_loose, itn_prate, itn_mrp, itc_mrptype, itn_strip, su_code, itn_pack, tx_code, itd_docdt, itc_docno, itc_doctype) VALUES
    ('ST01', 'PCM500', 'P2302', '2027-09-30', 60, 0, 15.00, 22.00, 'P', 10, 'STR', 10, 'GST12', '2026-11-02', 'GRN0012', 'GRN'),
    ('ST01', 'PCM500', 'P2301', '2027-03-31', 40, 5, 14.00, 20.00, 'P', 10, 'STR', 10, 'GST12', '2026-10-05', 'GRN0009', 'GRN'),
    ('ST01', 'AMX250', 'A2201', '2027-06-30', 100, 8, 30.00, 45.00, 'P', 10, 'STR', 10, 'GST12', '2026-10-05', 'GRN0009', 'GRN'),
    ('ST01', 'CTZ10', 'C2301', '2027-01-31', 30, 0, 10.00, 15.00, 'N', 1, 'NOS', 1, 'GST5', '2026-09-14', 'GRN0007', 'GRN'),
    ('ST01', 'CTZ10', 'C2302', '2027-12-31', 50, 0, 10.50, 16.00, 'N', 1, 'NOS', 1, 'GST5', '2026-11-02', 'GRN0012', 'GRN'),
    ('ST01', 'NS500', 'N2201', '2027-02-28', 0, 0, 20.00, 28.00, 'B', 1, 'BOT', 1, 'GST5', '2026-06-20', 'GRN0003', 'GRN'),
    ('ST01', 'NS500', 'N2301', '2028-05-31', 200, 0, 21.00, 30.00, 'B', 1, 'BOT', 1, 'GST5', '2026-11-02', 'GRN0012', 'GRN'),
    ('CAS', 'PCM500', 'P2299', '2027-01-31', 25, 0, 13.00, 19.00, 'P', 10, 'STR', 10, 'GST12', '2026-09-01', 'DI000004', 'DI');
