-- A small sample for trying the board; its dates count from the current date.
INSERT INTO hospital VALUES ('H1', 'Y', 2);
INSERT INTO theatre VALUES ('T1', 'Main Theatre', 'OU1', 'H1'), ('T2', 'Day Surgery', 'OU1', 'H1'), ('T3', 'East Wing Theatre', 'OU2', 'H1');
INSERT INTO theatre_table VALUES ('OT1', 'T1', 'Table 1'), ('OT2', 'T1', 'Table 2'), ('OT3', 'T2', 'Table 1'), ('OT4', 'T3', 'Table 1');
INSERT INTO patient VALUES
    ('P1', 'Anna Smith', 'F', DATE '1970-04-12'), ('P2', 'John Brown', 'M', DATE '1955-09-30'),
    ('P3', 'Maria Lopez', 'F', DATE '1988-01-05'), ('P4', 'Peter Jones', 'M', DATE '2001-07-21');
INSERT INTO theatre_booking (ot_code, tbd_date, tbd_enddate, tbc_status, tbc_emergency, tbc_resapprovstatus, pt_no, pat_type, ip_no, vsc_slnouniq, do_code, th_remark) VALUES
    ('OT1', CURRENT_DATE + TIME '08:00', CURRENT_DATE + TIME '10:00', 'BKD', 'N', 'N', 'P1', 'O', NULL, 'V1', 'D1', 'Fasting from midnight'),
    ('OT1', CURRENT_DATE + TIME '11:30', CURRENT_DATE + TIME '13:00', 'ARD', 'Y', 'F', 'P2', 'I', 'IP1', 'V2', 'D2', ''),
    ('OT2', CURRENT_DATE + TIME '09:00', CURRENT_DATE + TIME '12:00', 'SRS', 'N', 'P', 'P3', 'I', 'IP2', 'V3', 'D1', 'Two procedures'),
    ('OT3', CURRENT_DATE + TIME '22:00', CURRENT_DATE + 1 + TIME '01:30', 'POR', 'N', 'F', 'P4', 'O', NULL, 'V4', 'D3', 'Night list'),
    ('OT4', CURRENT_DATE + TIME '10:00', CURRENT_DATE + TIME '12:00', 'BKD', 'N', 'N', 'P1', 'O', NULL, 'V5', 'D2', ''),
    ('OT2', CURRENT_DATE + 1 + TIME '08:00', CURRENT_DATE + 1 + TIME '09:00', 'BKD', 'N', 'N', 'P2', 'O', NULL, 'V6', 'D1', '');
INSERT INTO booking_surgery VALUES (1, 'Knee arthroscopy'), (2, 'Appendicectomy'), (3, 'Cholecystectomy'), (3, 'Hernia repair'),
    (4, 'Open reduction of fracture'), (5, 'Cataract extraction'), (6, 'Tonsillectomy');
INSERT INTO booking_resource VALUES (1, 'Dr Grey (anaesthetist)'), (2, 'Dr Grey (anaesthetist)'), (3, 'Laparoscopy tower'), (6, 'Laparoscopy tower');
INSERT INTO theatre_block (ot_code, blk_from, blk_to, blc_blockremarks) VALUES
    ('OT3', CURRENT_DATE + TIME '07:00', CURRENT_DATE + TIME '09:00', 'Cleaning and maintenance');
