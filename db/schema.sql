-- Schema and seed rows of the Radiology Ordering Master (PostgreSQL).
CREATE TABLE hospital_settings (web_image_path text, ftp_image_path text, ftp_user_name text, ftp_password text);
CREATE TABLE radiology_type (prc_code text PRIMARY KEY, prc_desc text, prc_imagename text);
CREATE TABLE radiology_exam (pe_code serial PRIMARY KEY, prc_code text REFERENCES radiology_type, pe_desc text, pec_alias text,
    pec_status text, pec_coordinate text, pe_user text);
CREATE TABLE radiology_view (pe_code int REFERENCES radiology_exam, slno int, organ text, position text, procedure text,
    total_views bigint, allow_duplicate text);
-- Orders are placed by the wider hospital system; this program only reads them.
CREATE TABLE radiology_order (pe_code int REFERENCES radiology_exam, pd_code text);

-- The FTP server and the folder the site serves its images from, as the start command runs them.
INSERT INTO hospital_settings VALUES ('../Images', 'ftp://127.0.0.1:2121', 'cas', 'cas');
INSERT INTO radiology_type VALUES ('Chest', 'Chest', NULL), ('Abdomen', 'Abdomen', NULL), ('Skull', 'Skull', NULL);
