-- The Zalnevel database in its plainest working form, for the SQL Server stand-in (PostgreSQL),
-- with a little sample data. Stored procedures are PostgreSQL functions of the same name.
CREATE TABLE extended_properties (name text PRIMARY KEY, value text NOT NULL);
CREATE TABLE schools (school_id int PRIMARY KEY, campus_code text NOT NULL, bam_id int NOT NULL);
CREATE TABLE users (user_id int PRIMARY KEY, user_name text NOT NULL);
CREATE TABLE user_schools (user_id int REFERENCES users, school_id int REFERENCES schools, PRIMARY KEY (user_id, school_id));
CREATE TABLE children (student_id text PRIMARY KEY, school_id int NOT NULL REFERENCES schools, first_name text, last_name text,
    gender text, phone_num text, alt_phone_num text, email text, alt_email text);
CREATE TABLE employees (employee_id text PRIMARY KEY, school_id int NOT NULL REFERENCES schools, first_name text, last_name text,
    phone_num text, alt_phone_num text, email text, alt_email text);
CREATE TABLE extras (extra_id int PRIMARY KEY, min_version text NOT NULL);
CREATE TABLE activity_log (log_id serial PRIMARY KEY, activity_code int NOT NULL, number1 int, number2 int, user_id int,
    school_id int, message text, logged_at timestamp NOT NULL DEFAULT now());

-- Database-level extended properties; a NULL name lists them all.
CREATE FUNCTION fn_listextendedproperty(property_name text, level0type text, level0name text, level1type text,
    level1name text, level2type text, level2name text)
RETURNS TABLE (objtype text, objname text, name text, value text) LANGUAGE sql AS $$
    SELECT NULL::text, NULL::text, e.name, e.value FROM extended_properties e
    WHERE property_name IS NULL OR e.name = property_name $$;

CREATE FUNCTION SchoolMessenger_ChildInformation(ZalnevelUserID int)
RETURNS TABLE ("StudentID" text, "FirstName" text, "LastName" text, "Gender" text, "CampusCode" text, "PhoneNum" text,
    "AltPhoneNum" text, "EmailAdd" text, "AltEmailAdd" text) LANGUAGE sql AS $$
    SELECT c.student_id, c.first_name, c.last_name, c.gender, s.campus_code, c.phone_num, c.alt_phone_num, c.email, c.alt_email
    FROM children c JOIN schools s USING (school_id) JOIN user_schools u USING (school_id)
    WHERE u.user_id = ZalnevelUserID ORDER BY c.last_name, c.first_name $$;

CREATE FUNCTION SchoolMessenger_EmployeeInformation(ZalnevelUserID int)
RETURNS TABLE ("EmployeeID" text, "FirstName" text, "LastName" text, "CampusCode" text, "PhoneNum" text,
    "AltPhoneNum" text, "EmailAdd" text, "AltEmailAdd" text) LANGUAGE sql AS $$
    SELECT e.employee_id, e.first_name, e.last_name, s.campus_code, e.phone_num, e.alt_phone_num, e.email, e.alt_email
    FROM employees e JOIN schools s USING (school_id) JOIN user_schools u USING (school_id)
    WHERE u.user_id = ZalnevelUserID ORDER BY e.last_name, e.first_name $$;

INSERT INTO extended_properties VALUES ('VER', '10.2.4721');
INSERT INTO extras VALUES (40, '1.0.0.0');
INSERT INTO schools VALUES (1, '12-North', 5012), (2, '14-South', 5014), (3, '20-East', 5020);
INSERT INTO users VALUES (1, 'Ann Admin'), (2, 'Eve East');
INSERT INTO user_schools VALUES (1, 1), (1, 2), (2, 3);
INSERT INTO children VALUES
    ('S1001', 1, 'Amy', 'Adams', 'F', '5551234567', '5559876543', 'amy.parent@example.org', 'amy.alt@example.org'),
    ('S1002', 2, 'Ben', 'Brown', '', '55512345678', '', 'ben.parent@example.org', ''),
    ('S1003', 1, 'Cal', 'Clark', 'M', '5552223333', '', 'cal.parent@example.org', ''),
    ('S2001', 3, 'Dee', 'Dunn', 'F', '5554445555', '', 'dee.parent@example.org', '');
INSERT INTO employees VALUES
    ('E100', 1, 'Gina', 'Green', '5556667777', '', 'gina.green@example.org', ''),
    ('E101', 2, 'Hank', 'Hill', '55588899990', '5550001111', 'hank.hill@example.org', 'hank@example.net'),
    ('E200', 3, 'Iris', 'Irwin', '5551112222', '', 'iris.irwin@example.org', '');
