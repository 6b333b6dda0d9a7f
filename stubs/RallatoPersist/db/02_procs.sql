-- Stand-in for the host database's stored procedures that the plug-in API calls. Errors carry the host's
-- error number after " - " in the message text.
USE admin;
DELIMITER //
CREATE PROCEDURE sp_getpatientnextapptdatetime(IN p_guid VARCHAR(64))
BEGIN
  SELECT a.Appointment_id AS apptid, CAST(DATE(a.Appointment_date) AS DATETIME) AS next_appointment_date,
         a.Start_hour AS time_hour, a.Start_minute AS time_minute
  FROM v_Appointment a JOIN v_Patient p ON p.Patient_id = a.Patient_id
  WHERE p.Patient_guid = p_guid AND DATE(a.Appointment_date) + INTERVAL (a.Start_hour * 60 + a.Start_minute) MINUTE >= NOW()
  ORDER BY a.Appointment_date, a.Start_hour, a.Start_minute LIMIT 1;
END//
CREATE PROCEDURE sp_appendpatientnote(IN p_guid VARCHAR(64), IN p_text TEXT)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM v_Patient WHERE Patient_guid = p_guid AND IFNULL(Note, '') <> '') THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'No patient note to append to - 51801';
  END IF;
  UPDATE v_Patient SET Note = LEFT(CONCAT(p_text, '\r\n', Note), 3999) WHERE Patient_guid = p_guid;
END//
CREATE PROCEDURE sp_addpatientnote(IN p_guid VARCHAR(64), IN p_text TEXT)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM v_Patient WHERE Patient_guid = p_guid) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Invalid patient - 51802';
  END IF;
  UPDATE v_Patient SET Note = p_text WHERE Patient_guid = p_guid;
END//
CREATE PROCEDURE sp_addpatientofficejournal(IN p_guid VARCHAR(64), IN p_type INT, IN p_prov VARCHAR(20), IN p_date VARCHAR(32),
  IN p_time VARCHAR(16), IN p_desc TEXT, IN p_note TEXT)
BEGIN
  DECLARE v_id INT;
  SELECT Patient_id INTO v_id FROM v_Patient WHERE Patient_guid = p_guid;
  IF v_id IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Invalid patient - 51802';
  END IF;
  INSERT INTO OfficeJournal (Patient_id, Contact_type, Provider_id, Contact_date, Contact_time, Description, Note)
  VALUES (v_id, p_type, p_prov, STR_TO_DATE(p_date, '%m/%d/%Y'), p_time, p_desc, p_note);
END//
CREATE PROCEDURE sp_setappointmentstatus(IN p_id INT, IN p_status INT)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM v_Appointment WHERE Appointment_id = p_id) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Invalid appointment id - 51601';
  END IF;
  IF NOT EXISTS (SELECT 1 FROM v_DEF_ApptStatus WHERE ID = p_status) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Invalid appointment status - 51602';
  END IF;
  IF EXISTS (SELECT 1 FROM ApptLocks WHERE Appointment_id = p_id) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Appointment is locked - 51701';
  END IF;
  UPDATE v_Appointment SET Status_id = p_status, Modified_time_stamp = NOW() WHERE Appointment_id = p_id;
END//
-- A new active patient with the given primary provider; linktoid > 0 names the guarantor (family) to join.
CREATE PROCEDURE new_patient(IN p_first TEXT, IN p_last TEXT, IN p_prov VARCHAR(20), IN p_link INT, OUT p_id INT)
BEGIN
  INSERT INTO v_Patient (First_name, Last_name, Mi, Preferred_name, Pri_provider_id, Patient_guid, Status, First_visit_date)
  VALUES (p_first, p_last, '', '', p_prov, UUID(), 0, CURDATE());
  SET p_id = LAST_INSERT_ID();
  UPDATE v_Patient p LEFT JOIN v_Patient g ON g.Patient_id = IF(p_link > 0, p_link, p_id)
    LEFT JOIN v_Provider v ON v.Provider_id = p_prov
  SET p.Guar_id = IFNULL(g.Patient_id, p_id), p.Guar_guid = IFNULL(g.Patient_guid, p.Patient_guid),
      p.Pri_provider_first_name = v.First_name, p.Pri_provider_last_name = v.Last_name
  WHERE p.Patient_id = p_id;
END//
CREATE PROCEDURE sp_createpatient(IN p_first TEXT, IN p_last TEXT, IN p_prov VARCHAR(20), IN p_link INT)
BEGIN
  DECLARE v_id INT;
  CALL new_patient(p_first, p_last, p_prov, p_link, v_id);
  SELECT v_id AS patient_id;
END//
-- The appointment's "Last, First" name and provider make the patient, who then owns the appointment.
CREATE PROCEDURE sp_createpatientfromappt(IN p_appt INT, IN p_link INT)
BEGIN
  DECLARE v_name TEXT; DECLARE v_prov VARCHAR(20); DECLARE v_id INT;
  SELECT Patient_name, Provider_id INTO v_name, v_prov FROM v_Appointment WHERE Appointment_id = p_appt;
  IF v_name IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Invalid appointment id - 51601';
  END IF;
  CALL new_patient(TRIM(SUBSTRING(v_name, LOCATE(',', v_name) + 1)), TRIM(SUBSTRING_INDEX(v_name, ',', 1)), v_prov, p_link, v_id);
  UPDATE v_Appointment a JOIN v_Patient p ON p.Patient_id = v_id
  SET a.Patient_id = v_id, a.Patient_guid = p.Patient_guid, a.Modified_time_stamp = NOW() WHERE a.Appointment_id = p_appt;
  SELECT v_id AS patient_id;
END//
DELIMITER ;
