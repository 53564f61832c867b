-- The tests' own data: hospital H1 with lab LB1; U1 holds every right, U2 none.
DELETE FROM LABPARAMETER; DELETE FROM MULTIHOSPITAL; DELETE FROM USERS; DELETE FROM USERRIGHTS;
DELETE FROM LABCANCELREASON; DELETE FROM PROCEDUREGROUP; DELETE FROM USERPROCEDUREGROUP; DELETE FROM PATIENT;
DELETE FROM PROCEDURES; DELETE FROM BILLMAST; DELETE FROM BILLDETL; DELETE FROM LABTECHNICIAN; DELETE FROM testresult;
DELETE FROM PROCEDUREREMARKS; DELETE FROM RESULTPRINTBLOCK; DELETE FROM MACHINERESULT; DELETE FROM SMSOUTBOX;
DELETE FROM DOCTOR; DELETE FROM CUSTOMER; DELETE FROM INSURANCE;

INSERT INTO LABPARAMETER VALUES ('H1', 'LB1', 3, 'Double Verification', 'Y', 'Y', 'Y'), ('H2', 'LB2', 0, 'Second Check', 'N', 'N', 'N');
INSERT INTO MULTIHOSPITAL VALUES ('H1', 'City Hospital'), ('H2', 'North Clinic');
INSERT INTO USERS VALUES ('U1', 'Anna Smith'), ('U2', 'Ben Jones');
INSERT INTO USERRIGHTS VALUES ('H1', 'U1', 'LR', 'DOUBLE_VERI_TESTAPPROVAL'), ('H1', 'U1', 'LR', 'RESULT_CHECKING'),
  ('H1', 'U1', 'LR', 'RESULT_ENTRY_CANCELLATION'), ('H1', 'U1', 'LR', 'SAMPLE_CANCELLATION'), ('H1', 'U1', 'LR', 'RESULTPRNT_BLOCKORUNBLOCK'),
  ('H1', 'U1', 'LR', 'ALLOW_TO_VIEW_HIDDEN_RESU');
INSERT INTO LABCANCELREASON VALUES ('R1', 'Sample haemolysed');
INSERT INTO PROCEDUREGROUP VALUES ('PG1', 'HAEMATOLOGY', 'LR'), ('PG2', 'BIOCHEMISTRY', 'LR'), ('PG10', 'SEROLOGY', 'LR');
INSERT INTO USERPROCEDUREGROUP VALUES ('U1', 'PG1'), ('U1', 'PG2'), ('U1', 'PG10'), ('U2', 'PG1'), ('U2', 'PG2');
INSERT INTO PATIENT VALUES ('P1', 'Mary Major', 'mary@example.org', '5550101'), ('P2', 'John Minor', NULL, '5550102'),
  ('P3', 'Eve Bad', 'not-an-address', NULL);
INSERT INTO LABTECHNICIAN VALUES ('LT1', 'Tom Tech'), ('LT2', 'Tina Lab');
INSERT INTO DOCTOR VALUES ('D1', 'Dr Who', 'H1'), ('D2', 'Dr Strange (ENT)', 'H1');
INSERT INTO CUSTOMER VALUES ('C1', 'Acme Corp', 'H1');
INSERT INTO INSURANCE VALUES ('I1', 'Safe Insure', 'CASH');

-- PD_CODE, PDC_DESC, PG_CODE, PDC_GROUP, PDC_NORMTYPE, PDC_REPTYPE, PDC_TESTREPTYPE, PDC_FORMULA,
-- PDC_VIEWINCHECKING, PDC_DOUBLEVERIFICATION, PDC_RESULTROUND, PDN_RESULTROUND, PDN_PANIC_FROM, PDN_PANIC_TO
INSERT INTO PROCEDURES VALUES
  ('CBC1', 'Complete Blood Count', 'PG1', 'Y', 'N', 'R', 'T', NULL, 'N', 'N', 'N', 0, NULL, NULL),
  ('HB01', 'Haemoglobin', 'PG1', 'N', 'N', 'R', 'T', NULL, 'N', 'N', 'Y', 1, 5, 20),
  ('WBC1', 'White Cell Count', 'PG1', 'N', 'N', 'R', 'T', NULL, 'N', 'N', 'N', 0, NULL, NULL),
  ('GLU1', 'Glucose', 'PG2', 'N', 'N', 'R', 'T', NULL, 'N', 'Y', 'N', 0, NULL, NULL),
  ('CUL1', 'Urine Culture', 'PG2', 'N', 'C', 'R', 'T', NULL, 'N', 'N', 'N', 0, NULL, NULL),
  ('RAT1', 'Cell Ratio', 'PG1', 'N', 'N', 'R', 'T', '(#HB01#+#WBC1#)/2', 'Y', 'N', 'Y', 2, NULL, NULL),
  ('RAT2', 'Culture Ratio', 'PG1', 'N', 'N', 'R', 'T', '#CUL1#*2', 'Y', 'N', 'N', 0, NULL, NULL),
  ('RAT3', 'Missing Ratio', 'PG1', 'N', 'N', 'R', 'T', '#ALB1#*2', 'Y', 'N', 'N', 0, NULL, NULL),
  ('ALB1', 'Albumin', 'PG2', 'N', 'N', 'R', 'T', NULL, 'N', 'N', 'N', 0, NULL, NULL);

-- One bill a job, so that the tests do not meet.
INSERT INTO BILLMAST VALUES ('S1', 'B1', '2026-12-01 09:30:00', 'P1', 'H1'), ('S2', 'B2', '2026-12-01 10:00:00', 'P1', 'H1'),
  ('S3', 'B3', '2026-12-01 11:00:00', 'P2', 'H1'), ('S4', 'B4', '2026-12-02 08:00:00', 'P1', 'H1'),
  ('S5', 'B5', '2026-12-02 09:00:00', 'P1', 'H1'), ('S6', 'B6', '2026-12-02 10:00:00', 'P3', 'H1'),
  ('S7', 'B7', '2026-12-03 10:00:00', 'P1', 'H1'), ('S8', 'B8', '2026-12-03 11:00:00', 'P1', 'H1'),
  ('S9', 'B9', '2026-12-04 08:00:00', 'P1', 'H1'), ('S10', 'B10', '2026-12-04 09:00:00', 'P1', 'H1'),
  ('S11', 'B11', '2026-12-04 10:00:00', 'P1', 'H1'), ('S12', 'B12', '2026-12-04 11:00:00', 'P1', 'H1'),
  ('S13', 'B13', '2026-12-05 08:00:00', 'P2', 'H1'), ('S14', 'B14', '2026-12-05 09:00:00', 'P1', 'H1');
INSERT INTO BILLDETL VALUES ('S1', 1, 'CBC1', 25);
INSERT INTO PROCEDUREREMARKS VALUES ('S1', 'P1', 'CBC1', 'repeat if patient''s result abnormal');

-- BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, TSC_MAIN_PDCODESUB, SMC_SLNO, TGN_NO, LB_CODE, TSC_NORMTYPE, TSC_RESULT, TSN_RESULT,
-- TSN_FROM_NORM, TSN_TO_NORM, TSC_ENTERED, TSC_CHECKED, TSC_MACHINERESULT, TSC_PRINTED, TSC_RESULTHIDE, BMD_COLL
INSERT INTO testresult (BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, TSC_MAIN_PDCODESUB, SMC_SLNO, TGN_NO, LB_CODE, TSC_NORMTYPE, TSC_RESULT, TSN_RESULT,
  TSN_FROM_NORM, TSN_TO_NORM, TSC_ENTERED, TSC_CHECKED, TSC_MACHINERESULT, TSC_PRINTED, TSC_RESULTHIDE, BMD_COLL) VALUES
  ('S1', 1, 'CBC1', 'HB01', NULL, 'SM1', 1, 'LB1', 'N', '10.5', 10.5, 12, 16, 'Y', 'N', 'Y', 'N', 'N', '2026-12-01 09:45:00'),
  ('S1', 1, 'CBC1', 'WBC1', NULL, 'SM1', 2, 'LB1', 'N', NULL, NULL, 4, 11, 'N', 'N', 'N', 'N', 'N', '2026-12-01 09:45:00'),
  ('S1', 2, 'GLU1', 'GLU1', NULL, 'SM2', 3, 'LB1', 'N', '5.2', 5.2, 4, 6, 'Y', 'F', 'N', 'B', 'N', '2026-12-01 09:45:00'),
  ('S1', 3, 'CUL1', 'CUL1', NULL, 'SM3', 4, 'LB1', 'C', 'No growth', NULL, 0, 0, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 09:45:00'),
  ('S2', 1, 'CBC1', 'HB01', NULL, 'SM4', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 10:15:00'),
  ('S2', 1, 'CBC1', 'WBC1', NULL, 'SM4', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 10:15:00'),
  ('S2', 2, 'GLU1', 'GLU1', NULL, 'SM5', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 10:15:00'),
  ('S3', 1, 'CBC1', 'HB01', NULL, 'SM6', 1, 'LB1', 'N', '14', 14, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 11:15:00'),
  ('S3', 1, 'CBC1', 'WBC1', NULL, 'SM6', 2, 'LB1', 'N', '8', 8, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 11:15:00'),
  ('S3', 2, 'GLU1', 'GLU1', NULL, 'SM7', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-01 11:15:00'),
  ('S4', 1, 'CBC1', 'HB01', NULL, 'SM8', 1, 'LB1', 'N', '12', 12, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-02 08:15:00'),
  ('S4', 1, 'CBC1', 'WBC1', NULL, 'SM8', 2, 'LB1', 'N', '0.25', 0.25, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-02 08:15:00'),
  ('S4', 2, 'RAT1', 'RAT1', NULL, 'SM8', 3, 'LB1', 'N', NULL, NULL, 0, 0, 'N', 'N', 'N', 'N', 'N', '2026-12-02 08:15:00'),
  ('S4', 3, 'CUL1', 'CUL1', NULL, 'SM9', 4, 'LB1', 'C', 'No growth', NULL, 0, 0, 'Y', 'N', 'N', 'N', 'N', '2026-12-02 08:15:00'),
  ('S4', 4, 'ALB1', 'ALB1', NULL, 'SM9', 5, 'LB1', 'N', NULL, NULL, 0, 0, 'N', 'N', 'N', 'N', 'N', '2026-12-02 08:15:00'),
  ('S5', 1, 'CBC1', 'HB01', NULL, 'SM10', 1, 'LB1', 'N', NULL, NULL, 12, 16, 'N', 'N', 'Y', 'N', 'N', '2026-12-02 09:15:00'),
  ('S5', 1, 'CBC1', 'WBC1', NULL, 'SM10', 2, 'LB1', 'N', NULL, NULL, 4, 11, 'N', 'N', 'Y', 'N', 'N', '2026-12-02 09:15:00'),
  ('S5', 2, 'CUL1', 'CUL1', NULL, 'SM11', 3, 'LB1', 'C', NULL, NULL, 0, 0, 'N', 'N', 'Y', 'N', 'N', '2026-12-02 09:15:00'),
  ('S6', 1, 'GLU1', 'GLU1', NULL, 'SM12', 1, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'Y', 'N', 'N', 'N', '2026-12-02 10:15:00'),
  ('S7', 1, 'CBC1', 'HB01', NULL, 'SM13', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'Y', 'N', 'N', 'N', '2026-12-03 10:15:00'),
  ('S7', 1, 'CBC1', 'WBC1', NULL, 'SM13', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'Y', 'N', 'B', 'N', '2026-12-03 10:15:00'),
  ('S7', 2, 'GLU1', 'GLU1', NULL, 'SM14', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'Y', 'N', 'N', 'Y', '2026-12-03 10:15:00'),
  ('S8', 1, 'GLU1', 'GLU1', NULL, 'SM15', 1, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-03 11:15:00'),
  ('S9', 1, 'CBC1', 'HB01', NULL, 'SM16', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 08:15:00'),
  ('S9', 1, 'CBC1', 'WBC1', NULL, 'SM16', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 08:15:00'),
  ('S9', 2, 'GLU1', 'GLU1', NULL, 'SM18', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 08:15:00'),
  ('S10', 1, 'CBC1', 'HB01', NULL, 'SM17', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 09:15:00'),
  ('S10', 1, 'CBC1', 'WBC1', NULL, 'SM17', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 09:15:00'),
  ('S11', 1, 'CBC1', 'HB01', NULL, 'SM19', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 10:15:00'),
  ('S11', 1, 'CBC1', 'WBC1', NULL, 'SM19', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'P', 'N', 'N', 'N', '2026-12-04 10:15:00'),
  ('S11', 2, 'GLU1', 'GLU1', NULL, 'SM20', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 10:15:00'),
  ('S12', 1, 'CBC1', 'HB01', NULL, 'SM21', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 11:15:00'),
  ('S12', 1, 'CBC1', 'WBC1', NULL, 'SM21', 2, 'LB1', 'N', NULL, NULL, 4, 11, 'N', 'N', 'N', 'N', 'N', '2026-12-04 11:15:00'),
  ('S12', 2, 'GLU1', 'GLU1', NULL, 'SM22', 3, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'N', 'N', 'N', 'N', '2026-12-04 11:15:00'),
  ('S13', 1, 'GLU1', 'GLU1', NULL, 'SM23', 1, 'LB1', 'N', '5', 5, 4, 6, 'Y', 'Y', 'N', 'N', 'N', '2026-12-05 08:15:00'),
  ('S14', 1, 'CBC1', 'HB01', NULL, 'SM24', 1, 'LB1', 'N', '13', 13, 12, 16, 'Y', 'N', 'N', 'N', 'N', '2026-12-05 09:15:00'),
  ('S14', 1, 'CBC1', 'WBC1', NULL, 'SM24', 2, 'LB1', 'N', '7', 7, 4, 11, 'Y', 'N', 'N', 'N', 'N', '2026-12-05 09:15:00');
UPDATE testresult SET TSC_ADVICE = 'Fast from 8 o''clock', TSC_TESTOUTSIDE = 'Y', TSC_TESTOUTSIDEREMARKS = 'Smith''s lab' WHERE BMC_SLNO = 'S1' AND TSC_PDCODESUB = 'CUL1';
INSERT INTO RESULTPRINTBLOCK VALUES ('S1', 2, 'GLU1', 'GLU1', 'Awaiting patient''s payment', 'U1', '2026-12-01 12:00:00');
INSERT INTO MACHINERESULT VALUES ('S5', 'CBC1', 'HB01', '2026-12-02 09:20:00', 'N', '13.4'), ('S5', 'CBC1', 'HB01', '2026-12-02 09:25:00', 'N', '13.9'),
  ('S5', 'CBC1', 'WBC1', '2026-12-02 09:20:00', 'N', '6.1'), ('S5', 'CUL1', 'CUL1', '2026-12-02 09:20:00', 'C', 'Growth of E. coli');
