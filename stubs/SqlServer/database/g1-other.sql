-- Stands in for the SQL Server database (ALRIRIX) of group 1's other jobs (J1.13-J1.29: error log,
-- expired tickets, master vehicles, session keys, companies, ValetPlease, reports): the tables and
-- stored procedures they call, written for PostgreSQL, loaded after g1-employees.sql (whose
-- prk.g1_status row, employees, time records, actions and session keys these use).
-- Writes answer a status row as there; failures come back in it with ErrorNumber 50000.

CREATE SCHEMA IF NOT EXISTS tmp;
-- The status row of the writes whose @Identity is text (NVarChar).
CREATE TYPE val.g1_status AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity text);
CREATE OR REPLACE FUNCTION val.g1_ok(rc bigint, id text DEFAULT NULL) RETURNS SETOF val.g1_status
LANGUAGE sql AS $$ SELECT 0, 0, 0, NULL::text, 0, NULL::text, rc::int, id $$;
CREATE OR REPLACE FUNCTION val.g1_err(proc text, state text, msg text) RETURNS SETOF val.g1_status
LANGUAGE sql AS $$ SELECT CASE WHEN state = '23505' THEN 2627 ELSE 50000 END, 16, 1, proc, 1, msg, 0, NULL::text $$;

-- Parking transactions (tickets), shared with the ticket jobs: the columns these jobs read.
CREATE TABLE IF NOT EXISTS val.ParkingTransactions (ParkingTransID bigserial PRIMARY KEY);
ALTER TABLE val.ParkingTransactions ADD COLUMN IF NOT EXISTS TicketNumber text, ADD COLUMN IF NOT EXISTS PhoneNumber text,
  ADD COLUMN IF NOT EXISTS ArrivalDateTime timestamp, ADD COLUMN IF NOT EXISTS ExitDateTime timestamp,
  ADD COLUMN IF NOT EXISTS ExpirationDateTime timestamp, ADD COLUMN IF NOT EXISTS AlertSmsExpirationSend boolean DEFAULT false,
  ADD COLUMN IF NOT EXISTS LocationDesc text, ADD COLUMN IF NOT EXISTS Amount numeric DEFAULT 0,
  ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

-- J1.13 Error log
CREATE TABLE syst.ErrorLog (ErrorLogID serial PRIMARY KEY, ErrorDateTime timestamp, ErrorType int, ErrorSource text,
  ErrorDesc text, UserID int, TransID bigint);
CREATE OR REPLACE FUNCTION syst.LogError(ErrorDateTime timestamp DEFAULT NULL, ErrorType int DEFAULT NULL,
  ErrorSource text DEFAULT NULL, ErrorDesc text DEFAULT NULL, UserID int DEFAULT NULL, TransID bigint DEFAULT NULL)
RETURNS void LANGUAGE sql AS $$
  INSERT INTO syst.ErrorLog (ErrorDateTime, ErrorType, ErrorSource, ErrorDesc, UserID, TransID)
  VALUES (COALESCE($1, localtimestamp), $2, $3, $4, $5, $6) $$;

-- J1.14 Tickets still parked that expire within the next 30 minutes, with a phone number and no
-- expiry SMS sent yet; marking one sent answers 1 (0 when there is no such ticket to mark).
CREATE OR REPLACE FUNCTION val.RetrieveTicketsAboutToExpired()
RETURNS TABLE("ParkingTransID" bigint, "TicketNumber" text, "PhoneNumber" text, "ExpirationDateTime" timestamp)
LANGUAGE sql AS $$
  SELECT p.ParkingTransID, p.TicketNumber, p.PhoneNumber, p.ExpirationDateTime FROM val.ParkingTransactions p
  WHERE p.ExitDateTime IS NULL AND NOT COALESCE(p.AlertSmsExpirationSend, false) AND COALESCE(p.PhoneNumber, '') <> ''
    AND p.ExpirationDateTime > localtimestamp AND p.ExpirationDateTime <= localtimestamp + interval '30 minutes'
  ORDER BY p.ExpirationDateTime, p.ParkingTransID $$;
CREATE OR REPLACE FUNCTION val.UpdateAlertSmsExpirationSend(ParkingTransID bigint DEFAULT NULL)
RETURNS TABLE("Result" int) LANGUAGE sql AS $$
  WITH u AS (UPDATE val.ParkingTransactions p SET AlertSmsExpirationSend = true
             WHERE p.ParkingTransID = $1 AND NOT COALESCE(p.AlertSmsExpirationSend, false) RETURNING 1)
  SELECT count(*)::int FROM u $$;

-- J1.15-J1.17 Master vehicle registry, its driver links, and local vehicle records made from it.
-- Licenses are matched on their normalized form (letters and digits, upper case).
CREATE TABLE val.MasterVehicles (MasterVehicleID bigserial PRIMARY KEY, License text, LicenseNormalized text,
  LicenseStateAbbrev text, VIN text, MakeID int, ModelID int, ColorID int, Notes text, NewModelDesc text, NewMakeDesc text,
  NewColorDesc text, IsRental boolean DEFAULT false, LotID text, UserName text);
CREATE TABLE val.MasterVehicleDrivers (MasterVehicleDriverID text PRIMARY KEY DEFAULT gen_random_uuid()::text,
  MasterVehicleID bigint, MasterDriverID bigint, LotID text, UserName text);
CREATE TABLE val.LocalVehicles (VehicleID serial PRIMARY KEY, MasterVehicleID bigint, License text, LicenseStateAbbrev text,
  VIN text, MakeID int, ModelID int, ColorID int, Notes text, IsRental boolean DEFAULT false, UserName text);
CREATE OR REPLACE FUNCTION val.g1_plate(s text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT upper(regexp_replace(s, '[^A-Za-z0-9]', '', 'g')) $$;

-- The vehicles found, then the drivers linked to the first of them.
CREATE OR REPLACE FUNCTION val.RetrieveVehicles(MasterVehicleID bigint DEFAULT NULL, License text DEFAULT NULL,
  LicenseStateAbbrev text DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE v refcursor; d refcursor; first bigint;
BEGIN
  SELECT m.MasterVehicleID INTO first FROM val.MasterVehicles m WHERE ($1 IS NULL OR m.MasterVehicleID = $1)
    AND ($2 IS NULL OR m.LicenseNormalized = val.g1_plate($2)) AND ($3 IS NULL OR m.LicenseStateAbbrev ILIKE $3)
    ORDER BY m.MasterVehicleID LIMIT 1;
  OPEN v FOR SELECT * FROM val.MasterVehicles m WHERE ($1 IS NULL OR m.MasterVehicleID = $1)
    AND ($2 IS NULL OR m.LicenseNormalized = val.g1_plate($2)) AND ($3 IS NULL OR m.LicenseStateAbbrev ILIKE $3)
    ORDER BY m.MasterVehicleID;
  RETURN NEXT v;
  OPEN d FOR SELECT x.MasterDriverID AS "DriverID", x.MasterVehicleID AS "VehicleID", x.MasterVehicleDriverID, x.LotID
    FROM val.MasterVehicleDrivers x WHERE x.MasterVehicleID = first ORDER BY x.MasterDriverID;
  RETURN NEXT d;
END $$;

CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteVehicles(MasterVehicleID bigint DEFAULT NULL, License text DEFAULT NULL,
  LicenseNormalized text DEFAULT NULL, LicenseStateAbbrev text DEFAULT NULL, VIN text DEFAULT NULL, MakeID int DEFAULT NULL,
  ModelID int DEFAULT NULL, ColorID int DEFAULT NULL, Notes text DEFAULT NULL, NewModelDesc text DEFAULT NULL,
  NewMakeDesc text DEFAULT NULL, NewColorDesc text DEFAULT NULL, IsRental boolean DEFAULT NULL, UserName text DEFAULT NULL,
  Action int DEFAULT NULL, LotID text DEFAULT NULL) RETURNS SETOF val.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.MasterVehicles AS m (License, LicenseNormalized, LicenseStateAbbrev, VIN, MakeID, ModelID, ColorID, Notes,
      NewModelDesc, NewMakeDesc, NewColorDesc, IsRental, LotID, UserName)
    VALUES (License, val.g1_plate(LicenseNormalized), LicenseStateAbbrev, VIN, MakeID, ModelID, ColorID, Notes, NewModelDesc,
      NewMakeDesc, NewColorDesc, COALESCE(IsRental, false), LotID, UserName) RETURNING m.MasterVehicleID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE val.MasterVehicles m SET License = License, LicenseNormalized = val.g1_plate(LicenseNormalized),
      LicenseStateAbbrev = LicenseStateAbbrev, VIN = VIN, MakeID = MakeID, ModelID = ModelID, ColorID = ColorID, Notes = Notes,
      NewModelDesc = NewModelDesc, NewMakeDesc = NewMakeDesc, NewColorDesc = NewColorDesc,
      IsRental = COALESCE(IsRental, false), LotID = COALESCE(LotID, m.LotID), UserName = UserName
    WHERE m.MasterVehicleID = MasterVehicleID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.MasterVehicleDrivers x WHERE x.MasterVehicleID = MasterVehicleID;
    DELETE FROM val.MasterVehicles m WHERE m.MasterVehicleID = MasterVehicleID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM val.g1_ok(rc, id::text);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM val.g1_err('AddUpdateOrDeleteVehicles', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION val.RetrieveVehicles_Drivers(MasterVehicleID bigint DEFAULT NULL)
RETURNS SETOF val.MasterVehicleDrivers LANGUAGE sql AS $$
  SELECT * FROM val.MasterVehicleDrivers x WHERE $1 IS NULL OR x.MasterVehicleID = $1
  ORDER BY x.MasterVehicleID, x.MasterDriverID $$;

-- A link needs its master vehicle; update and delete find the link by MasterVehicleDriverID.
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteMasterVehicleDriver(MasterVehicleID bigint DEFAULT NULL,
  MasterDriverID bigint DEFAULT NULL, MasterVehicleDriverID text DEFAULT NULL, LotID text DEFAULT NULL,
  UserName text DEFAULT NULL, Action int DEFAULT NULL) RETURNS SETOF val.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id text;
BEGIN
  IF Action IN (1, 2) AND NOT EXISTS (SELECT 1 FROM val.MasterVehicles m WHERE m.MasterVehicleID = MasterVehicleID) THEN
    RAISE EXCEPTION 'Master vehicle % does not exist', MasterVehicleID;
  END IF;
  IF Action = 1 THEN
    INSERT INTO val.MasterVehicleDrivers AS x (MasterVehicleID, MasterDriverID, LotID, UserName)
    VALUES (MasterVehicleID, MasterDriverID, LotID, UserName) RETURNING x.MasterVehicleDriverID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE val.MasterVehicleDrivers x SET MasterVehicleID = MasterVehicleID, MasterDriverID = MasterDriverID,
      LotID = COALESCE(LotID, x.LotID), UserName = UserName WHERE x.MasterVehicleDriverID = MasterVehicleDriverID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.MasterVehicleDrivers x WHERE x.MasterVehicleDriverID = MasterVehicleDriverID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM val.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM val.g1_err('AddUpdateOrDeleteMasterVehicleDriver', SQLSTATE, SQLERRM);
END $$;

-- Action 1 makes a local record from the master values (answering its VehicleID); 2 updates the
-- local record of that master vehicle.
CREATE OR REPLACE FUNCTION val.AddUpdateVehiclesFromMaster(MasterVehicleID bigint DEFAULT NULL, License text DEFAULT NULL,
  LicenseNormalized text DEFAULT NULL, LicenseStateAbbrev text DEFAULT NULL, VIN text DEFAULT NULL, MakeID int DEFAULT NULL,
  ModelID int DEFAULT NULL, ColorID int DEFAULT NULL, Notes text DEFAULT NULL, NewModelDesc text DEFAULT NULL,
  NewMakeDesc text DEFAULT NULL, NewColorDesc text DEFAULT NULL, IsRental boolean DEFAULT NULL, UserName text DEFAULT NULL,
  Action int DEFAULT NULL) RETURNS SETOF val.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.LocalVehicles AS l (MasterVehicleID, License, LicenseStateAbbrev, VIN, MakeID, ModelID, ColorID, Notes,
      IsRental, UserName)
    VALUES (MasterVehicleID, License, LicenseStateAbbrev, VIN, MakeID, ModelID, ColorID, Notes, COALESCE(IsRental, false),
      UserName) RETURNING l.VehicleID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE val.LocalVehicles l SET License = License, LicenseStateAbbrev = LicenseStateAbbrev, VIN = VIN, MakeID = MakeID,
      ModelID = ModelID, ColorID = ColorID, Notes = Notes, IsRental = COALESCE(IsRental, false), UserName = UserName
    WHERE l.MasterVehicleID = MasterVehicleID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM val.g1_ok(rc, id::text);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM val.g1_err('AddUpdateVehiclesFromMaster', SQLSTATE, SQLERRM);
END $$;

-- J1.18-J1.19 Session keys (one per user and application) and authorization tokens.
CREATE OR REPLACE FUNCTION syst.RetrieveSessionKey(UserID int DEFAULT NULL, ApplicationID int DEFAULT NULL)
RETURNS SETOF syst.SessionKeys LANGUAGE sql AS $$
  SELECT * FROM syst.SessionKeys s WHERE ($1 IS NULL OR s.UserID = $1) AND ($2 IS NULL OR s.ApplicationID = $2)
  ORDER BY s.UserID, s.ApplicationID $$;
-- Answers 1 once the key is stored (a new key replaces the user's key for the application).
CREATE OR REPLACE FUNCTION syst.InsertSessionKey(UserID int DEFAULT NULL, ApplicationID int DEFAULT NULL,
  SessionKey text DEFAULT NULL, MAC text DEFAULT NULL) RETURNS TABLE("Result" int) LANGUAGE sql AS $$
  INSERT INTO syst.SessionKeys AS s (UserID, ApplicationID, SessionKey, MAC, CreationDateTime)
  VALUES ($1, COALESCE($2, 0), $3, $4, localtimestamp)
  ON CONFLICT (UserID, ApplicationID) DO UPDATE SET SessionKey = excluded.SessionKey, MAC = excluded.MAC,
    AuthorizationToken = NULL, CreationDateTime = excluded.CreationDateTime
  RETURNING 1 $$;
-- Answers the number of keys the user still holds for the application: 0 once deleted.
CREATE OR REPLACE FUNCTION syst.DeleteSessionKey(UserID int DEFAULT NULL, ApplicationID int DEFAULT NULL)
RETURNS TABLE("Remaining" int) LANGUAGE plpgsql AS $$
BEGIN
  DELETE FROM syst.SessionKeys s WHERE s.UserID = $1 AND s.ApplicationID = COALESCE($2, 0);
  RETURN QUERY SELECT count(*)::int FROM syst.SessionKeys s WHERE s.UserID = $1 AND s.ApplicationID = COALESCE($2, 0);
END $$;
-- Answers 1 when the user's session for the application took the token, 0 when there is none.
CREATE OR REPLACE FUNCTION syst.AuthorizationTokenUpdate(UserID int DEFAULT NULL, ApplicationID int DEFAULT NULL,
  AuthorizationToken text DEFAULT NULL, MAC text DEFAULT NULL) RETURNS TABLE("Result" int) LANGUAGE sql AS $$
  WITH u AS (UPDATE syst.SessionKeys s SET AuthorizationToken = $3, MAC = COALESCE($4, s.MAC)
             WHERE s.UserID = $1 AND s.ApplicationID = COALESCE($2, 0) RETURNING 1)
  SELECT count(*)::int FROM u $$;
CREATE OR REPLACE FUNCTION syst.AuthorizationTokenRetrieve(AuthorizationToken text DEFAULT NULL)
RETURNS SETOF syst.SessionKeys LANGUAGE sql AS $$
  SELECT * FROM syst.SessionKeys s WHERE s.AuthorizationToken = $1 ORDER BY s.UserID, s.ApplicationID $$;

-- J1.20 Companies and their lot: the companies not on the given lot; assigning one answers the
-- rows changed.
CREATE TABLE IF NOT EXISTS res.Companies (CompanyID bigserial PRIMARY KEY);
ALTER TABLE res.Companies ADD COLUMN IF NOT EXISTS CompanyName text, ADD COLUMN IF NOT EXISTS LotID text;
CREATE OR REPLACE FUNCTION res.RetrieveCompaniesWithoutByLotID(LotID text DEFAULT NULL)
RETURNS TABLE("CompanyID" bigint, "CompanyName" text, "LotID" text) LANGUAGE sql AS $$
  SELECT c.CompanyID, c.CompanyName, c.LotID FROM res.Companies c WHERE c.LotID IS DISTINCT FROM $1
  ORDER BY c.CompanyName, c.CompanyID $$;
CREATE OR REPLACE FUNCTION res.UpdateCompanyWithLotID(CompanyID bigint DEFAULT NULL, LotID text DEFAULT NULL)
RETURNS TABLE("RowCount" int) LANGUAGE sql AS $$
  WITH u AS (UPDATE res.Companies c SET LotID = $2 WHERE c.CompanyID = $1 RETURNING 1) SELECT count(*)::int FROM u $$;

-- J1.21-J1.22 ValetPlease: weekly request schedules (a time of day per weekday) and blackouts.
CREATE TABLE vp.RequestSchedules (RequestScheduleID serial PRIMARY KEY, TicketNumber text NOT NULL, Sunday text,
  Monday text, Tuesday text, Wednesday text, Thursday text, Friday text, Saturday text, Title text, Description text,
  PropertyID int DEFAULT 1, CreationDateTime timestamp DEFAULT localtimestamp);
CREATE OR REPLACE FUNCTION vp.InsertRequestSchedule(TicketNumber text DEFAULT NULL, Sunday text DEFAULT NULL,
  Monday text DEFAULT NULL, Tuesday text DEFAULT NULL, Wednesday text DEFAULT NULL, Thursday text DEFAULT NULL,
  Friday text DEFAULT NULL, Saturday text DEFAULT NULL, Title text DEFAULT NULL, Description text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO vp.RequestSchedules (TicketNumber, Sunday, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Title,
    Description, PropertyID) VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, COALESCE($11, 1)) RETURNING RequestScheduleID INTO id;
  RETURN QUERY SELECT * FROM prk.g1_ok(1, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('InsertRequestSchedule', SQLSTATE, SQLERRM);
END $$;
CREATE OR REPLACE FUNCTION vp.RetrieveRequestSchedules(PropertyID int DEFAULT NULL, TicketNumber text DEFAULT NULL)
RETURNS SETOF vp.RequestSchedules LANGUAGE sql AS $$
  SELECT * FROM vp.RequestSchedules r WHERE ($1 IS NULL OR r.PropertyID = $1) AND ($2 IS NULL OR r.TicketNumber = $2)
  ORDER BY r.RequestScheduleID $$;

-- A blackout must end after it starts.
CREATE TABLE vp.BlackOuts (BlackOutID serial PRIMARY KEY, BlackOutStartDateTime timestamp, BlackOutEndDateTime timestamp,
  FeedbackMsg text, CreationDateTime timestamp DEFAULT localtimestamp);
CREATE OR REPLACE FUNCTION vp.InsertBlackout(BlackOutStartDateTime timestamp DEFAULT NULL,
  BlackOutEndDateTime timestamp DEFAULT NULL, FeedbackMsg text DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  IF $2 IS NULL OR $1 IS NULL OR $2 <= $1 THEN RAISE EXCEPTION 'A blackout must end after it starts'; END IF;
  INSERT INTO vp.BlackOuts (BlackOutStartDateTime, BlackOutEndDateTime, FeedbackMsg) VALUES ($1, $2, $3)
  RETURNING BlackOutID INTO id;
  RETURN QUERY SELECT * FROM prk.g1_ok(1, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('InsertBlackout', SQLSTATE, SQLERRM);
END $$;
CREATE OR REPLACE FUNCTION vp.RetrieveBlackOuts() RETURNS SETOF vp.BlackOuts LANGUAGE sql AS $$
  SELECT * FROM vp.BlackOuts b ORDER BY b.BlackOutStartDateTime, b.BlackOutID $$;

-- J1.23-J1.24 Reports a user may run; automated reports of a group.
CREATE TABLE IF NOT EXISTS rpt.Reports (ReportID serial PRIMARY KEY);
ALTER TABLE rpt.Reports ADD COLUMN IF NOT EXISTS ReportName text, ADD COLUMN IF NOT EXISTS ReportDesc text,
  ADD COLUMN IF NOT EXISTS ReportFileName text;
CREATE TABLE IF NOT EXISTS rpt.UserReports (UserID int, ReportID int, PRIMARY KEY (UserID, ReportID));
CREATE TABLE IF NOT EXISTS rpt.AutomatedReports (AutomatedReportID serial PRIMARY KEY);
ALTER TABLE rpt.AutomatedReports ADD COLUMN IF NOT EXISTS GroupID int, ADD COLUMN IF NOT EXISTS ReportID int,
  ADD COLUMN IF NOT EXISTS ExportFormat text;
CREATE OR REPLACE FUNCTION rpt.RetrieveReports(UserID int DEFAULT NULL) RETURNS SETOF rpt.Reports LANGUAGE sql AS $$
  SELECT r.* FROM rpt.Reports r
  WHERE $1 IS NULL OR EXISTS (SELECT 1 FROM rpt.UserReports u WHERE u.UserID = $1 AND u.ReportID = r.ReportID)
  ORDER BY r.ReportName, r.ReportID $$;
CREATE OR REPLACE FUNCTION rpt.RetrieveAutomatedReports(GroupID int DEFAULT NULL)
RETURNS TABLE("AutomatedReportID" int, "GroupID" int, "ReportID" int, "ReportName" text, "ExportFormat" text)
LANGUAGE sql AS $$
  SELECT a.AutomatedReportID, a.GroupID, a.ReportID, r.ReportName, a.ExportFormat FROM rpt.AutomatedReports a
  LEFT JOIN rpt.Reports r ON r.ReportID = a.ReportID WHERE $1 IS NULL OR a.GroupID = $1 ORDER BY a.AutomatedReportID $$;

-- J1.25 Interface audit: the edits made to time records (the time-edit log) from AuditStartDate
-- on, for the employee with that number (all employees when it is left off or empty).
CREATE OR REPLACE FUNCTION rpt.InterfaceAuditReport(AuditStartDate date DEFAULT NULL, EmployeeNumber text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS TABLE("LogDateTime" timestamp, "EmployeeNumber" text, "FirstName" text,
  "LastName" text, "ShiftID" int, "FieldChanged" text, "PreviousValue" text, "NewValue" text, "Reason" text,
  "Username" text) LANGUAGE sql AS $$
  SELECT g.LogDateTime, e.EmployeeNumber, e.FirstName, e.LastName, g.ShiftID, g.FieldChanged, g.PreviousValue, g.NewValue,
    g.Reason, g.Username
  FROM prk.Employee_Time_Log g JOIN prk.Employee_Time x ON x.ShiftID = g.ShiftID
  LEFT JOIN prk.Employees e ON e.EmployeeID = x.EmployeeID
  WHERE ($1 IS NULL OR g.LogDateTime >= $1) AND (NULLIF($2, '') IS NULL OR e.EmployeeNumber = $2)
    AND ($3 IS NULL OR g.PropertyID = $3) ORDER BY g.LogDateTime, g.LogID $$;

-- J1.26 Cashier report data: one row per closed time record of a cashier employee (a type with
-- Cashier set), with the actions made during it. GenerationDataType 1 adds the records not yet
-- there, 0 rebuilds the data. Answers the status row, RowCount = rows generated.
CREATE TABLE rpt.CashierReportData (ShiftID int PRIMARY KEY, EmployeeID int, EmployeeNumber text, StartDateTime timestamp,
  EndDateTime timestamp, TotalWorkHours float8, Tips float8, TotalTransactions int, GeneratedDateTime timestamp);
CREATE OR REPLACE FUNCTION rpt.spCashierReportAutoGenerateData(GenerationDataType boolean DEFAULT NULL)
RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
DECLARE rc int;
BEGIN
  IF NOT COALESCE($1, true) THEN DELETE FROM rpt.CashierReportData; END IF;
  INSERT INTO rpt.CashierReportData
  SELECT x.ShiftID, x.EmployeeID, e.EmployeeNumber, x.StartDateTime, x.EndDateTime, x.TotalWorkHours, x.Tips,
    (SELECT count(*) FROM prk.Employee_Actions a WHERE a.EmployeeID = x.EmployeeID
       AND a.ActionDateTime BETWEEN x.StartDateTime AND x.EndDateTime), localtimestamp
  FROM prk.Employee_Time x JOIN prk.Employees e ON e.EmployeeID = x.EmployeeID
  JOIN prk.Employee_Types t ON t.EmployeeTypeID = e.EmployeeTypeID AND t.Cashier
  WHERE x.EndDateTime IS NOT NULL AND NOT EXISTS (SELECT 1 FROM rpt.CashierReportData c WHERE c.ShiftID = x.ShiftID);
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('spCashierReportAutoGenerateData', SQLSTATE, SQLERRM);
END $$;

-- J1.27 NBC end-of-day files. The export period runs from the end of the last file sent (Status
-- 'Sent'), else from midnight, to now; the first result is the period (the output parameters),
-- the second the tickets that left in it at the location ('Any' = all): ReportType 1 one row a
-- ticket, 2 one row a location with the count and amount.
CREATE TABLE val.NBCFilesSendControl (FileID bigserial PRIMARY KEY, FileNameSummary text, FileNameDetail text,
  SendDateTime timestamp, StartDateTime text, EndDateTime text, Status text, Notes text, Resend boolean DEFAULT false,
  ErrorMessage text);
CREATE OR REPLACE FUNCTION val.NBCFilestoBeExported(ReportType int DEFAULT NULL, LocationDesc text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE p refcursor; t refcursor; s timestamp; e timestamp := date_trunc('second', localtimestamp);
BEGIN
  SELECT max(f.EndDateTime::timestamp) INTO s FROM val.NBCFilesSendControl f WHERE f.Status = 'Sent';
  s := COALESCE(s, current_date::timestamp);
  OPEN p FOR SELECT to_char(s, 'YYYY-MM-DD HH24:MI:SS') AS "StartDateTime", to_char(e, 'YYYY-MM-DD HH24:MI:SS') AS "EndDateTime";
  RETURN NEXT p;
  IF COALESCE($1, 1) = 2 THEN
    OPEN t FOR SELECT x.LocationDesc AS "LocationDesc", count(*)::int AS "Transactions", sum(x.Amount) AS "Amount"
      FROM val.ParkingTransactions x WHERE x.ExitDateTime >= s AND x.ExitDateTime < e
        AND (COALESCE($2, 'Any') = 'Any' OR x.LocationDesc = $2) AND ($3 IS NULL OR x.PropertyID = $3)
      GROUP BY x.LocationDesc ORDER BY x.LocationDesc;
  ELSE
    OPEN t FOR SELECT x.ParkingTransID AS "ParkingTransID", x.TicketNumber AS "TicketNumber", x.LocationDesc AS "LocationDesc",
        x.ArrivalDateTime AS "ArrivalDateTime", x.ExitDateTime AS "ExitDateTime", x.Amount AS "Amount"
      FROM val.ParkingTransactions x WHERE x.ExitDateTime >= s AND x.ExitDateTime < e
        AND (COALESCE($2, 'Any') = 'Any' OR x.LocationDesc = $2) AND ($3 IS NULL OR x.PropertyID = $3)
      ORDER BY x.ExitDateTime, x.ParkingTransID;
  END IF;
  RETURN NEXT t;
END $$;
-- The files to send again: marked for resending, or not sent.
CREATE OR REPLACE FUNCTION val.NBCRetrieveFilesSendControl() RETURNS SETOF val.NBCFilesSendControl LANGUAGE sql AS $$
  SELECT * FROM val.NBCFilesSendControl f WHERE f.Resend OR COALESCE(f.Status, '') <> 'Sent' ORDER BY f.FileID $$;
-- Updates the file with that FileID, or adds one when there is none.
CREATE OR REPLACE FUNCTION val.NBCAddUpdateFilesSendControl(FileID bigint DEFAULT NULL, FileNameSummary text DEFAULT NULL,
  FileNameDetail text DEFAULT NULL, SendDateTime timestamp DEFAULT NULL, StartDateTime text DEFAULT NULL,
  EndDateTime text DEFAULT NULL, Status text DEFAULT NULL, Notes text DEFAULT NULL, Resend boolean DEFAULT NULL,
  ErrorMessage text DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int;
BEGIN
  UPDATE val.NBCFilesSendControl f SET FileNameSummary = FileNameSummary, FileNameDetail = FileNameDetail,
    SendDateTime = SendDateTime, StartDateTime = StartDateTime, EndDateTime = EndDateTime, Status = Status, Notes = Notes,
    Resend = COALESCE(Resend, false), ErrorMessage = ErrorMessage WHERE f.FileID = FileID;
  GET DIAGNOSTICS rc = ROW_COUNT;
  IF rc = 0 THEN
    INSERT INTO val.NBCFilesSendControl (FileNameSummary, FileNameDetail, SendDateTime, StartDateTime, EndDateTime, Status,
      Notes, Resend, ErrorMessage)
    VALUES (FileNameSummary, FileNameDetail, SendDateTime, StartDateTime, EndDateTime, Status, Notes, COALESCE(Resend, false),
      ErrorMessage);
    rc := 1;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('NBCAddUpdateFilesSendControl', SQLSTATE, SQLERRM);
END $$;

-- J1.28 Imported reservation data (8 text columns, by position): IsAdd replaces the staged rows
-- (answering RowsImported); otherwise the staged rows of the kind asked (column 7: 'A' arrivals,
-- 'R' requests) as reservations: 0 number, 1 first name, 2 last name, 3 date, 4 license,
-- 5 state, 6 company. A json parameter keeps the columns in order.
CREATE TABLE tmp.DataImported (RowID serial PRIMARY KEY, Column_0 text, Column_1 text, Column_2 text, Column_3 text,
  Column_4 text, Column_5 text, Column_6 text, Column_7 text);
CREATE OR REPLACE FUNCTION tmp.AddorRetrieveDataImported(IsAdd boolean DEFAULT NULL, DataImported json DEFAULT NULL,
  ForArrivalorRequest text DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor; n int;
BEGIN
  IF COALESCE($1, false) THEN
    DELETE FROM tmp.DataImported;
    INSERT INTO tmp.DataImported (Column_0, Column_1, Column_2, Column_3, Column_4, Column_5, Column_6, Column_7)
    SELECT v[1], v[2], v[3], v[4], v[5], v[6], v[7], v[8]
    FROM json_array_elements(COALESCE($2, '[]')) r,
      LATERAL (SELECT array_agg(k.value ORDER BY k.n) AS v FROM json_each_text(r) WITH ORDINALITY k(key, value, n)) a;
    GET DIAGNOSTICS n = ROW_COUNT;
    OPEN c FOR SELECT n AS "RowsImported";
  ELSE
    OPEN c FOR SELECT d.Column_0 AS "ReservationNumber", d.Column_1 AS "CustomerFirstName", d.Column_2 AS "CustomerLastName",
        NULLIF(d.Column_3, '')::timestamp AS "ReservationDate", d.Column_4 AS "License", d.Column_5 AS "LicenseStateAbbrev",
        d.Column_6 AS "CompanyName", d.Column_7 AS "Status"
      FROM tmp.DataImported d WHERE $3 IS NULL OR d.Column_7 = $3 ORDER BY d.RowID;
  END IF;
  RETURN NEXT c;
END $$;

-- J1.29 Parking transactions of a month in this database (by arrival), one row.
CREATE OR REPLACE FUNCTION dbo.RetrieveTransactionsPerDataBaseLocal(Month text DEFAULT NULL, Year text DEFAULT NULL)
RETURNS TABLE("DataBaseName" text, "Month" int, "Year" int, "Transactions" int) LANGUAGE sql AS $$
  SELECT current_database()::text, $1::int, $2::int, count(*)::int FROM val.ParkingTransactions x
  WHERE extract(month FROM x.ArrivalDateTime) = $1::int AND extract(year FROM x.ArrivalDateTime) = $2::int $$;
