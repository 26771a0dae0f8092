INSERT INTO nurse_station VALUES
    ('NS1', 'Ward A', false),   -- double verification
    ('NS2', 'Ward B', true);    -- eyewitness

INSERT INTO app_user VALUES
    ('U001', 'anna',  crypt('anna123',  gen_salt('bf')), 'Anna George',  'H01', 'NS1'),
    ('U002', 'bella', crypt('bella123', gen_salt('bf')), 'Bella Varghese', 'H01', 'NS1'),
    ('U003', 'clara', crypt('clara123', gen_salt('bf')), 'Clara Paul',   'H01', 'NS2');

INSERT INTO user_permission VALUES ('U002', 'DBLVERIFVERBAL');

INSERT INTO doctor VALUES ('D001', 'John Mathew'), ('D002', 'Sara Thomas');

INSERT INTO patient VALUES ('P0001', 'mary joseph', 'F', '1980-05-12', '12 Rose Villa', 'MG Road', 'Kochi');

INSERT INTO admission VALUES ('IP0001', 'P0001', '2026-12-01 09:30', 'D001', 'NS1', 'Private', 'Room 204', 'B-204-1');

INSERT INTO verbal_order (ip_no, admdocode, calldocode, calluscode, instructions, verifyinstr, call_date, prescexist, invgstexist,
                          dblverif, dblverifuser, ho_code, edit_date)
VALUES ('IP0001', 'D001', 'D001', 'U001', 'Start paracetamol and check blood count', 'Y', '2026-12-02 10:15', 'Y', 'Y',
        true, 'U002', 'H01', now() - interval '1 hour');  -- still within anna's edit window

INSERT INTO prescription (ip_no, von_slno, generic_name, medicine_name, dosage, frequency, route, period, remarks, status)
VALUES ('IP0001', 1, 'paracetamol', 'dolo 650', 650, 'TID', 'Oral', 3, 'After food', 2);

INSERT INTO investigation (ip_no, von_slno, procname, req_date, description, remarks)
VALUES ('IP0001', 1, 'CBC', '2026-12-02 10:30', 'complete blood count', 'Fasting sample');

-- A patient whose date of birth, and so age, is not known.
INSERT INTO patient (pt_no, pt_name, sex) VALUES ('P0002', 'unknown male', 'M');

INSERT INTO admission VALUES ('IP0002', 'P0002', '2026-12-03 08:00', 'D002', 'NS1', 'General', NULL, 'G-12');
