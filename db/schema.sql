CREATE EXTENSION IF NOT EXISTS pgcrypto;

CREATE TABLE nurse_station (
    outlet_code text PRIMARY KEY,
    station_name text NOT NULL,
    verbalordereyewitness boolean NOT NULL DEFAULT false
);

CREATE TABLE app_user (
    user_code text PRIMARY KEY,
    user_name text NOT NULL UNIQUE,
    password_hash text NOT NULL,
    full_name text NOT NULL,
    ho_code text NOT NULL,
    outlet_code text REFERENCES nurse_station
);

CREATE TABLE user_permission (
    user_code text REFERENCES app_user,
    permission text,
    PRIMARY KEY (user_code, permission)
);

CREATE TABLE doctor (
    do_code text PRIMARY KEY,
    doctor_name text NOT NULL
);

CREATE TABLE patient (
    pt_no text PRIMARY KEY,
    pt_name text NOT NULL,
    sex text,
    dob date,
    address1 text,
    address2 text,
    address3 text
);

CREATE TABLE admission (
    ip_no text PRIMARY KEY,
    pt_no text NOT NULL REFERENCES patient,
    admit_date timestamp NOT NULL,
    do_code text REFERENCES doctor,
    outlet_code text REFERENCES nurse_station,
    room_type text,
    room_desc text,
    bed_no text
);

CREATE TABLE verbal_order (
    von_slno serial PRIMARY KEY,
    ip_no text NOT NULL REFERENCES admission,
    admdocode text,
    calldocode text NOT NULL REFERENCES doctor,
    calluscode text NOT NULL REFERENCES app_user,
    instructions text,
    verifyinstr text,
    call_date timestamp NOT NULL,
    prescexist text,
    invgstexist text,
    dblverif boolean NOT NULL DEFAULT false,
    dblverifuser text REFERENCES app_user,
    eyewitness boolean NOT NULL DEFAULT false,
    eyewitnessuser text REFERENCES app_user,
    ho_code text,
    edit_date timestamp NOT NULL DEFAULT now()
);

-- Prescriptions and investigations are entered by other screens of the hospital program.
CREATE TABLE prescription (
    id serial PRIMARY KEY,
    ip_no text NOT NULL REFERENCES admission,
    von_slno integer REFERENCES verbal_order,
    generic_name text NOT NULL,
    medicine_name text NOT NULL,
    dosage numeric,
    frequency text,
    route text,
    period integer,
    remarks text,
    status integer NOT NULL -- 1 Stop, 2 Continue, 3 Stop After Course
);

CREATE TABLE investigation (
    id serial PRIMARY KEY,
    ip_no text NOT NULL REFERENCES admission,
    von_slno integer REFERENCES verbal_order,
    procname text NOT NULL,
    req_date timestamp NOT NULL,
    description text NOT NULL,
    remarks text
);
