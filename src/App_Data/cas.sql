-- Procedures, finance accounts and the outpatient lines mapped to them, with seed data.
CREATE TABLE procedures (pd_code varchar(10) PRIMARY KEY, pdc_desc varchar(100) NOT NULL, ou_code varchar(10) NOT NULL);
CREATE TABLE accounts (nacc_code integer PRIMARY KEY, cacc_desc varchar(100) NOT NULL);
CREATE TABLE op_lines (
  ho_code varchar(10), pd_code varchar(10) REFERENCES procedures, sub_code varchar(10), sub_desc varchar(100),
  ou_code varchar(10), mo_code varchar(10), acc_code integer REFERENCES accounts,
  disc_acc_code integer REFERENCES accounts, status varchar(1) NOT NULL DEFAULT 'A', saved_on timestamp,
  PRIMARY KEY (ho_code, pd_code, sub_code, ou_code, mo_code));

INSERT INTO procedures VALUES ('P1', 'Blood Test', 'OU1'), ('P2', 'X-Ray Chest', 'OU2'),
  ('P3', 'ECG Routine', 'OU1'), ('P4', 'Urine Culture', 'OU2');
INSERT INTO accounts VALUES (101, 'Lab Income'), (102, 'Radiology Income'), (103, 'Blood Bank Income'),
  (201, 'Discount Allowed'), (202, 'Staff Discount');
-- Blood Test: 14 lines, the first 3 mapped. X-Ray Chest: 3 lines, all mapped. ECG Routine: none.
-- Urine Culture: 12 lines, the first 10 mapped.
INSERT INTO op_lines (ho_code, pd_code, sub_code, sub_desc, ou_code, mo_code, acc_code, disc_acc_code, saved_on)
SELECT 'H1', 'P1', 'D' || lpad(i::text, 2, '0'), CASE WHEN i % 2 = 0 THEN 'Cardiology Ward ' ELSE 'General OPD ' END || i,
  'OU1', 'MO1', CASE WHEN i <= 3 THEN 101 END, CASE WHEN i = 1 THEN 201 END, CASE WHEN i <= 3 THEN timestamp '2026-07-01' END
FROM generate_series(1, 14) i
UNION ALL SELECT 'H1', 'P2', 'D' || lpad(i::text, 2, '0'), 'Radiology Desk ' || i, 'OU2', 'MO2', 102, NULL, timestamp '2026-07-02'
FROM generate_series(1, 3) i
UNION ALL SELECT 'H1', 'P4', 'D' || lpad(i::text, 2, '0'), 'Microbiology Lab ' || i, 'OU2', 'MO2',
  CASE WHEN i <= 10 THEN 101 END, NULL, CASE WHEN i <= 10 THEN timestamp '2026-07-03' END
FROM generate_series(1, 12) i;
