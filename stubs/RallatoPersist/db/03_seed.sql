-- Small seed practice for the host database stand-in: two providers, three patients in two families, insurance,
-- appointments, one claim with its parts, and an address book.
USE admin;
INSERT INTO Options VALUES ('DatabaseGUID', '6f1c2a8e-5b7d-4e0a-9c3f-1d2e3f4a5b6c');
INSERT INTO v_DEF_Specialty VALUES ('General Dentistry', 1), ('Orthodontics', 2);
INSERT INTO v_DEF_ApptStatus VALUES ('Scheduled', 1), ('Confirmed', 2), ('Arrived', 3), ('Completed', 4);
INSERT INTO v_Provider (Provider_id, First_name, Last_name, Mi, Specialty_id, Npi, City, State, Work_phone, Inactive)
VALUES ('DENTIST', 'Jane', 'Doe', 'K', 1, '1234567893', 'Springfield', 'IL', '217-555-0100', 0),
       ('ORTHO1', 'Omar', 'Reyes', '', 2, '1987654321', 'Springfield', 'IL', '217-555-0101', 0);
INSERT INTO v_Staff (Staff_id, First_name, Last_name, Mi, City, State, Inactive) VALUES ('FRONT1', 'Fay', 'Lund', '', 'Springfield', 'IL', 0);
INSERT INTO v_Employer (Employer_id, Employer_name, Address_line1, City, State, Zip_code, Phone)
VALUES (1, 'Acme Tooling', '1 Forge Rd', 'Springfield', 'IL', '62701', '217-555-0150');
INSERT INTO v_InsurancePlan (Ins_id, Ins_co_name, Group_name, Group_number, Employer_id, Payor_id, City, State, Max_cov_person, Max_cov_fam, Renew_month)
VALUES (1, 'Delta Shield', 'Acme Staff', 'G-100', 1, 'DS001', 'Chicago', 'IL', 1500.00, 4000.00, 1),
       (2, 'MedCare', 'Individual', 'M-7', 0, 'MC007', 'Peoria', 'IL', 0, 0, 7);
INSERT INTO v_CoverageTableRec (Table_id, Ins_id, Name, Begining_proc, Ending_proc, Copayment, Percent_cov, Requires_preauth, Cutoff_age, Deductible_type)
VALUES (1, 1, 'Preventive', 'D0100', 'D1999', 0, 100, 0, 0, 0), (2, 1, 'Major', 'D2700', 'D2999', 25.00, 50, 1, 0, 1);
INSERT INTO v_InsuredRec (Insured_id, Ins_plan_id) VALUES (1, 1), (2, 2);
INSERT INTO v_Patient (Patient_id, Patient_guid, First_name, Last_name, Mi, Preferred_name, Birth_date, Gender, Status, Guar_id, Guar_guid,
  Pri_provider_id, Pri_provider_first_name, Pri_provider_last_name, Sec_provider_id, Employer_id, Primdentalinsuredid, Primmedicalinsuredid,
  Address_line1, City, State, Zipcode, Home_phone, Email, Chart_num, Note)
VALUES (1, 'PAT-0001', 'John', 'Smith', 'A', 'Jack', '1980-03-14', 1, 0, 1, 'PAT-0001', 'DENTIST', 'Jane', 'Doe', 'ORTHO1', 1, 1, 2,
        '12 Elm St', 'Springfield', 'IL', '62704', '217-555-0111', 'john@example.com', 'C001', 'Prefers mornings'),
       (2, 'PAT-0002', 'Mary', 'Smith', '', '', '2010-07-01', 2, 0, 1, 'PAT-0001', 'ORTHO1', 'Omar', 'Reyes', '', 0, 0, 0,
        '12 Elm St', 'Springfield', 'IL', '62704', '217-555-0111', '', 'C002', NULL),
       (3, 'PAT-0003', 'Bob', 'Jones', '', NULL, '1955-11-30', 1, 1, 3, 'PAT-0003', 'DENTIST', 'Jane', 'Doe', '', 0, 0, 0,
        '9 Oak Ave', 'Springfield', 'IL', '62702', '217-555-0122', '', 'C003', NULL);
INSERT INTO v_Referral (Ref_id, Ref_type, First_name, Last_name, Mi, Specialty_id, Phone, Email_address1, Note)
VALUES (1, 1, 'Alan', 'Grey', '', 2, '217-555-0190', 'grey@example.com', 'Ortho referrals'), (2, 0, 'Bob', 'Jones', '', 1, '217-555-0122', '', '');
INSERT INTO PatReferral VALUES (1, 1, 0), (2, 1, 0), (3, 1, 1);
INSERT INTO v_Lab (Lab_id, Name, Contact, City, State, Phone, Email) VALUES (1, 'Bright Crowns Lab', 'Ivy Marsh', 'Decatur', 'IL', '217-555-0170', 'lab@example.com');
INSERT INTO v_Appointment (Appointment_id, Appointment_date, Start_hour, Start_minute, Length, Patient_id, Patient_guid, Patient_name, Provider_id,
  Staff_id, Operatory_id, Status_id, Reason, Create_date, Modified_time_stamp)
VALUES (1, '2099-01-05', 14, 30, 60, 1, 'PAT-0001', 'Smith, John', 'DENTIST', 'FRONT1', 'OP1', 1, 'Crown prep', '2026-01-02', '2026-01-02 09:00:00'),
       (2, '2020-06-01', 9, 0, 30, 1, 'PAT-0001', 'Smith, John', 'DENTIST', 'FRONT1', 'OP1', 4, 'Cleaning', '2020-05-01', '2020-06-01 10:00:00'),
       (3, '2099-02-10', 10, 0, 30, 0, '', 'Carter, Nina', 'ORTHO1', '', 'OP2', 1, 'New patient exam', '2026-01-03', '2026-01-03 09:00:00');
INSERT INTO ApptLocks VALUES (2);
INSERT INTO vNoteRec_Appt (Appointment_id, NoteType, Notetext, Lastmodified) VALUES (1, 0, 'Bring old x-rays', '2026-01-02 09:00:00');
INSERT INTO v_ProcedureRec (Procid, Patid, Guarid, Provid, Proccodeid, Procdate, Amt, Chartstatus, Claimid, Toothrangestart, Toothrangeend)
VALUES (1, 1, 1, 'DENTIST', 2750, '2025-12-01', 950.00, 2, 10, 3, 3);
INSERT INTO v_Claim (Claim_claimid, Claim_guid, Claim_patid, Claim_provid, Claim_renderprovid, Claim_idnum, Claim_dateofclaim, Claim_empid,
  Patient_patid, Patient_firstname, Patient_lastname, Patient_mi, Patient_birthdate, Patient_gender, Patient_priminsuredid)
VALUES (10, 'CLM-0010', 1, 'DENTIST', 'DENTIST', 'SUB-555', '2025-12-02', 1, 1, 'John', 'Smith', 'A', '1980-03-14', 1, 1);
INSERT INTO DDP_PendingClaimsRec (Claim_id, Claim_guid, Claim_idnum, Claim_total_billed, Claim_ins_est, Date_of_claim, Inscarrier_insid,
  Inscarrier_insconame, Patient_patid, Patient_firstname, Patient_lastname, Subscriber_firstname, Subscriber_lastname, Sent_claim_status)
VALUES (10, 'CLM-0010', 'SUB-555', 950.00, 475.00, '2025-12-02', 1, 'Delta Shield', 1, 'John', 'Smith', 'John', 'Smith', 1);
INSERT INTO v_ClaimSubscriberInfo (Claim_id, Claim_guid, Subscriber_firstname, Subscriber_lastname, Subscriber_mi, Subscriber_birthdate,
  Subscriber_gender, Subscriber_street1, Subscriber_city, Subscriber_state, Subscriber_zipcode, Subscriber_ins_groupnum)
VALUES (10, 'CLM-0010', 'John', 'Smith', 'A', '1980-03-14', 1, '12 Elm St', 'Springfield', 'IL', '62704', 'G-100');
INSERT INTO v_ClaimProcedureInfo (Claim_id, Claim_guid, Fullproclog_claimid, Fullproclog_patid, Fullproclog_provid, Fullproclog_proccodeid,
  Fullproclog_procdate, Fullproclog_amt, Proccode_adacode, Proccode_descript, Fullproclog_toothrangestart, Fullproclog_toothrangeend)
VALUES (10, 'CLM-0010', 10, 1, 'DENTIST', 2750, '2025-12-01', 900.00, 'D2750', 'Crown - porcelain fused to high noble metal', 3, 3),
       (10, 'CLM-0010', 10, 1, 'DENTIST', 220, '2025-12-01', 50.00, 'D0220', 'Intraoral - periapical first film', 3, 3);
INSERT INTO v_ClaimOtherCoverageInfo (Claim_id, Claim_guid, Other_ins_groupnum, Other_ins_city, Other_ins_state, Other_subscriber_firstname,
  Other_subscriber_lastname, Other_subscriber_birthdate, Other_subscriber_gender)
VALUES (10, 'CLM-0010', 'M-7', 'Peoria', 'IL', 'John', 'Smith', '1980-03-14', 1);
INSERT INTO v_ClaimBillingRenderInfo (Claim_id, Claim_guid, Billing_provider_id, Billing_provider_firstname, Billing_provider_lastname,
  Billing_provider_npi, Rendering_provider_id, Rendering_provider_firstname, Rendering_provider_lastname, Rendering_provider_npi, Rendering_specialty_code)
VALUES (10, 'CLM-0010', 'DENTIST', 'Jane', 'Doe', '1234567893', 'DENTIST', 'Jane', 'Doe', '1234567893', 1);
INSERT INTO v_BatchClaim (Claim_claimid, Claim_guid, Claim_patid, Claim_insid, Claim_idnum, Claim_dateofclaim, Patient_patid, Patient_firstname,
  Patient_lastname, Sent_status_flag, Ins_type, Claim_type)
VALUES (10, 'CLM-0010', 1, 1, 'SUB-555', '2025-12-02', 1, 'John', 'Smith', 0, 1, 0);
INSERT INTO DDP_ClaimInsCarrier (Claim_claimid, Claim_insid, Claim_insuredid, Claim_idnum, Claim_sigonfile, Claim_empid, Inscarrier_insid,
  Inscarrier_insconame, Inscarrier_groupname, Inscarrier_groupnum, Inscarrier_payerid, Inscarrier_city, Inscarrier_state, Employer_empid, Employer_name)
VALUES (10, 1, 1, 'SUB-555', 1, 1, 1, 'Delta Shield', 'Acme Staff', 'G-100', 'DS001', 'Chicago', 'IL', 1, 'Acme Tooling');
INSERT INTO eDexCategoryRecord (ContactcategoryId, Description, RGBvalue, ImageIndex, IncludeInSearches, ReserveType, AutoModifiedTime)
VALUES (1, 'Labs', 16711680, 2, 1, 0, '2026-01-01 08:00:00'), (2, 'Specialists', 255, 3, 1, 0, '2026-01-01 08:00:00');
INSERT INTO eDexContactRecord (Contactid, Contactcategoryid, Contactname, Companyname, Emailaddress, Phones, Addresses, Companyurl, AutoModifiedTime)
VALUES (1, 1, 'Ivy Marsh', 'Bright Crowns Lab', 'lab@example.com', '217-555-0170', '4 Kiln St, Decatur IL', 'http://127.0.0.1/lab', '2026-01-01 08:00:00'),
       (2, 2, 'Alan Grey', 'Grey Orthodontics', 'grey@example.com', '217-555-0190', '', '', '2026-01-01 08:00:00');
INSERT INTO eDexNoteRecord (Additionalnoteid, Attachedtoid, Attachtotype, Notetext, AutoModifiedTime)
VALUES (1, 1, 1, 'Pickup Tuesdays and Fridays', '2026-01-01 08:00:00');
INSERT INTO eDexNoteTemplateRecord (Templateid, Templatename, Notetext, AutoModifiedTime) VALUES (1, 'Lab pickup', 'Pickup days: ', '2026-01-01 08:00:00');
