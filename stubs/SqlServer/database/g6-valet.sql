-- Stands in for the SQL Server database of the valet jobs (group 6, ValetHandler less TicketsDAL):
-- the tables and stored procedures of J6.1-J6.29, written for PostgreSQL. Loaded after 00-base.sql.
-- Writes answer one status row (ErrorNumber .. ErrorMessage, RowCount, Identity); the stand-in
-- copies the same-named columns into the output parameters. A filter left off or NULL matches all.
-- Parameters are read by position ($n, in the order declared) so that they never clash with columns.

CREATE TYPE val.g6_status AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity bigint);
CREATE OR REPLACE FUNCTION val.g6_ok(rc bigint, id bigint DEFAULT NULL) RETURNS val.g6_status
LANGUAGE sql AS $$ SELECT ROW(0, 0, 0, NULL, 0, NULL, rc, id)::val.g6_status $$;
CREATE OR REPLACE FUNCTION val.g6_err(proc text, errno int, msg text) RETURNS val.g6_status
LANGUAGE sql AS $$ SELECT ROW(errno, 16, 1, proc, 1, msg, 0, NULL)::val.g6_status $$;
CREATE TYPE val.g6_count AS (RowCount int, Identity bigint);
CREATE TYPE val.g6_status_text AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity text);
-- A failed statement inside a write becomes its error row: 2627 for a duplicate key, else 50000.
CREATE OR REPLACE FUNCTION val.g6_fail(proc text, state text, msg text) RETURNS val.g6_status
LANGUAGE sql AS $$ SELECT val.g6_err(proc, CASE WHEN state = '23505' THEN 2627 ELSE 50000 END, msg) $$;
-- Creates a table unless another group's file did, then adds each column it lacks.
CREATE OR REPLACE PROCEDURE val.g6_table(t text, cols text[]) LANGUAGE plpgsql AS $$
DECLARE c text;
BEGIN
  EXECUTE format('CREATE TABLE IF NOT EXISTS %s (%s)', t, cols[1]);
  FOREACH c IN ARRAY cols[2:] LOOP EXECUTE format('ALTER TABLE %s ADD COLUMN IF NOT EXISTS %s', t, c); END LOOP;
END $$;
-- One page of a query as a cursor: sorted by strSort/strSortOrder (else by defsort), page size 0
-- or NULL meaning every row, and pRecordCount (the total) on each row when the count is asked for.
CREATE OR REPLACE FUNCTION val.g6_page(q text, pageno int, pagesize int, getcount boolean, sort text, sortorder text, defsort text)
RETURNS refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR EXECUTE format('SELECT r.*, CASE WHEN %L THEN count(*) OVER () END AS pRecordCount FROM (%s) r ORDER BY %s %s, %s OFFSET %s LIMIT %s',
    COALESCE(getcount, false), q, COALESCE(quote_ident(lower(NULLIF(sort, ''))), defsort),
    CASE WHEN upper(sortorder) = 'DESC' THEN 'DESC' ELSE 'ASC' END, defsort,
    CASE WHEN COALESCE(pagesize, 0) > 0 THEN (GREATEST(COALESCE(pageno, 1), 1) - 1) * pagesize ELSE 0 END,
    CASE WHEN COALESCE(pagesize, 0) > 0 THEN pagesize::text ELSE 'ALL' END);
  RETURN c;
END $$;

-- Shared with other groups (created only if their file did not): employees (G1), parking
-- transactions (G5), alert recipients (G4), contract parkers' access groups (G3).
CALL val.g6_table('prk.Employees', ARRAY['EmployeeID int PRIMARY KEY', 'FirstName text', 'LastName text', 'EmployeeNumber text']);
CALL val.g6_table('val.ParkingTransactions', ARRAY['ParkingTransID bigint PRIMARY KEY', 'TicketNumber text', 'License text',
  'LocationID int', 'RequestDateTime timestamp', 'RetrievedDateTime timestamp', 'DeliveredDateTime timestamp', 'PropertyID int']);
CALL val.g6_table('syst.Recipients', ARRAY['RecipientId serial PRIMARY KEY', 'FullName text', 'EmailAddress text']);
CALL val.g6_table('syst.Alerts_Recipients', ARRAY['AlertId int', 'RecipientId int']);
CALL val.g6_table('val.ContractParkerAccessGroups', ARRAY['ContractParkerID bigint', 'AccessGroupID int']);

---------------------------------------------------------------------------------------------------
-- J6.1 Access time zones
CALL val.g6_table('val.AccessTimeZones', ARRAY['AccessTimeZoneID serial PRIMARY KEY', 'AccessTimeZoneName text',
  'TimeStart text', 'TimeEnd text', 'TimeEndNextDay boolean DEFAULT false']);

CREATE OR REPLACE FUNCTION val.RetrieveAccessTimeZones(AccessTimeZoneID int DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT z.AccessTimeZoneID, z.AccessTimeZoneName, z.TimeStart, z.TimeEnd, z.TimeEndNextDay
    FROM val.AccessTimeZones z WHERE $1 IS NULL OR z.AccessTimeZoneID = $1 ORDER BY z.AccessTimeZoneID;
  RETURN NEXT c;
END $$;

-- $1 AccessTimeZoneID, $2 AccessTimeZoneName, $3 TimeStart, $4 TimeEnd, $5 TimeEndNextDay, $6 Action
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteAccessTimeZones(AccessTimeZoneID int DEFAULT NULL, AccessTimeZoneName text DEFAULT NULL,
  TimeStart text DEFAULT NULL, TimeEnd text DEFAULT NULL, TimeEndNextDay boolean DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE n int := 0; id bigint;
BEGIN
  IF $6 = 1 THEN
    INSERT INTO val.AccessTimeZones (AccessTimeZoneName, TimeStart, TimeEnd, TimeEndNextDay)
      VALUES ($2, $3, $4, COALESCE($5, false)) RETURNING AccessTimeZones.AccessTimeZoneID INTO id;
    n := 1;
  ELSIF $6 = 2 THEN
    UPDATE val.AccessTimeZones z SET AccessTimeZoneName = $2, TimeStart = $3, TimeEnd = $4, TimeEndNextDay = COALESCE($5, false)
      WHERE z.AccessTimeZoneID = $1;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF $6 = 3 THEN
    DELETE FROM val.AccessTimeZoneRanges r WHERE r.AccessTimeZoneID = $1;
    DELETE FROM val.AccessTimeZones z WHERE z.AccessTimeZoneID = $1;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteAccessTimeZones', SQLSTATE, SQLERRM);
END $$;

-- J6.2 Access time zone ranges
CALL val.g6_table('val.AccessTimeZoneRanges', ARRAY['AccessTimeZoneRangeID serial PRIMARY KEY', 'AccessTimeZoneID int',
  'StartDayOfWeek text', 'StartTimeOfDay text', 'EndDayOfWeek text', 'EndTimeOfDay text', 'SequenceNumber int', 'UserName text']);

CREATE OR REPLACE FUNCTION val.RetrieveAccessTimeZoneRanges(AccessTimeZoneID int DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT r.AccessTimeZoneRangeID, r.AccessTimeZoneID, r.StartDayOfWeek, r.StartTimeOfDay, r.EndDayOfWeek,
      r.EndTimeOfDay, r.SequenceNumber
    FROM val.AccessTimeZoneRanges r WHERE $1 IS NULL OR r.AccessTimeZoneID = $1
    ORDER BY r.AccessTimeZoneID, r.SequenceNumber, r.AccessTimeZoneRangeID;
  RETURN NEXT c;
END $$;

-- $1 AccessTimeZoneRangeID, $2 AccessTimeZoneID, $3 StartDayOfWeek, $4 StartTimeOfDay, $5 EndDayOfWeek,
-- $6 EndTimeOfDay, $7 SequenceNumber, $8 Action, $11 UserName
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteAccessTimeZoneRanges(AccessTimeZoneRangeID int DEFAULT NULL,
  AccessTimeZoneID int DEFAULT NULL, StartDayOfWeek text DEFAULT NULL, StartTimeOfDay text DEFAULT NULL,
  EndDayOfWeek text DEFAULT NULL, EndTimeOfDay text DEFAULT NULL, SequenceNumber int DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE n int := 0; id bigint;
BEGIN
  IF $8 = 1 THEN
    IF NOT EXISTS (SELECT 1 FROM val.AccessTimeZones z WHERE z.AccessTimeZoneID = $2) THEN
      RETURN NEXT val.g6_err('val.AddUpdateOrDeleteAccessTimeZoneRanges', 547, 'The access time zone does not exist.');
      RETURN;
    END IF;
    INSERT INTO val.AccessTimeZoneRanges (AccessTimeZoneID, StartDayOfWeek, StartTimeOfDay, EndDayOfWeek, EndTimeOfDay, SequenceNumber, UserName)
      VALUES ($2, $3, $4, $5, $6, $7, $11) RETURNING AccessTimeZoneRanges.AccessTimeZoneRangeID INTO id;
    n := 1;
  ELSIF $8 = 2 THEN
    UPDATE val.AccessTimeZoneRanges r SET StartDayOfWeek = $3, StartTimeOfDay = $4, EndDayOfWeek = $5, EndTimeOfDay = $6,
      SequenceNumber = $7, UserName = $11 WHERE r.AccessTimeZoneRangeID = $1 AND r.AccessTimeZoneID = $2;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF $8 = 3 THEN
    DELETE FROM val.AccessTimeZoneRanges r WHERE r.AccessTimeZoneRangeID = $1 AND r.AccessTimeZoneID = $2;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteAccessTimeZoneRanges', SQLSTATE, SQLERRM);
END $$;

---------------------------------------------------------------------------------------------------
-- J6.3-J6.6 Alerts, their recipients, their log, and the alerts due to go out
CALL val.g6_table('syst.Alerts', ARRAY['AlertID serial PRIMARY KEY', 'AlertName text', 'AlertDescription text',
  'ValueToCompare numeric', 'Operator text', 'CurrentValue numeric', 'IsByEmail boolean', 'IsBySMS boolean',
  'IsOnScreen boolean', 'CreationDatetime timestamp', 'IsActive boolean', 'LastSendDatetime timestamp',
  'NextSendDatetime timestamp', 'MinutesToNextAlert int', 'ModuleId text', 'ApplicationID int', 'TemplateID int',
  'AlertTypeID int', 'HoursToCheck int', 'HoursOrDays text', 'PropertyID int DEFAULT 1', 'UserName text']);
CALL val.g6_table('syst.Alerts_Log', ARRAY['AlertLogID bigserial PRIMARY KEY', 'AlertID int', 'ByEmail boolean',
  'BySMS boolean', 'ByOnScreen boolean', 'IsActive boolean', 'RecipientList text', 'RegisteredValue numeric',
  'SendDateTime timestamp', 'SendText text', 'UserName text']);
CALL val.g6_table('syst.Alerts_TicketsSent', ARRAY['TicketNumber text', 'ParkingTransID bigint', 'AlertId int',
  'AlertTypeId int', 'SentDateTime timestamp DEFAULT now()']);
CALL val.g6_table('syst.AlertTemplates', ARRAY['TemplateID serial PRIMARY KEY', 'TemplateEmail text', 'EmailSubject text']);

CREATE OR REPLACE VIEW syst.g6_AlertList AS
  SELECT a.AlertID, a.AlertName, a.AlertDescription, a.ValueToCompare, a.Operator, a.CurrentValue, a.IsByEmail, a.IsBySMS,
    a.IsOnScreen, a.CreationDatetime, a.IsActive, a.LastSendDatetime, a.NextSendDatetime, a.MinutesToNextAlert, a.ModuleId,
    a.ApplicationID, a.TemplateID, a.AlertTypeID, a.HoursToCheck, a.HoursOrDays, a.PropertyID
  FROM syst.Alerts a;

CREATE OR REPLACE FUNCTION syst.RetrieveAlerts(ModuleId text DEFAULT NULL, AlertID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT * FROM syst.g6_AlertList a WHERE ($1 IS NULL OR a.ModuleId = $1) AND ($2 IS NULL OR a.AlertID = $2)
    AND ($3 IS NULL OR a.PropertyID = $3) ORDER BY a.AlertID;
  RETURN NEXT c;
END $$;

-- The first column of the answer is ErrorNumber, the value the DAL reads.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteAlerts(AlertID int DEFAULT NULL, AlertName text DEFAULT NULL,
  AlertDescription text DEFAULT NULL, ValueToCompare numeric DEFAULT NULL, Operator text DEFAULT NULL,
  CurrentValue numeric DEFAULT NULL, IsByEmail boolean DEFAULT NULL, IsBySMS boolean DEFAULT NULL,
  IsOnScreen boolean DEFAULT NULL, CreationDatetime timestamp DEFAULT NULL, IsActive boolean DEFAULT NULL,
  LastSendDatetime timestamp DEFAULT NULL, NextSendDatetime timestamp DEFAULT NULL, MinutesToNextAlert int DEFAULT NULL,
  ModuleId text DEFAULT NULL, ApplicationID int DEFAULT NULL, TemplateID int DEFAULT NULL,
  UpdateSendDateTimes boolean DEFAULT NULL, Action int DEFAULT NULL, Username text DEFAULT NULL, Identity int DEFAULT NULL,
  RowCount int DEFAULT NULL, PropertyID int DEFAULT NULL, AlertTypeID int DEFAULT NULL, HoursToCheck int DEFAULT NULL,
  HoursOrDays text DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Alerts (AlertName, AlertDescription, ValueToCompare, Operator, CurrentValue, IsByEmail, IsBySMS, IsOnScreen,
      CreationDatetime, IsActive, LastSendDatetime, NextSendDatetime, MinutesToNextAlert, ModuleId, ApplicationID, TemplateID,
      AlertTypeID, HoursToCheck, HoursOrDays, PropertyID, UserName)
    VALUES (AlertName, AlertDescription, ValueToCompare, Operator, CurrentValue, IsByEmail, IsBySMS, IsOnScreen,
      CreationDatetime, IsActive, LastSendDatetime, NextSendDatetime, MinutesToNextAlert, ModuleId, ApplicationID, TemplateID,
      AlertTypeID, HoursToCheck, HoursOrDays, COALESCE(PropertyID, 1), Username) RETURNING Alerts.AlertID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Alerts a SET AlertName = AlertName, AlertDescription = AlertDescription, ValueToCompare = ValueToCompare,
      Operator = Operator, CurrentValue = CurrentValue, IsByEmail = IsByEmail, IsBySMS = IsBySMS, IsOnScreen = IsOnScreen,
      IsActive = IsActive, MinutesToNextAlert = MinutesToNextAlert, ModuleId = ModuleId, ApplicationID = ApplicationID,
      TemplateID = TemplateID, AlertTypeID = AlertTypeID, HoursToCheck = HoursToCheck, HoursOrDays = HoursOrDays,
      LastSendDatetime = CASE WHEN UpdateSendDateTimes THEN LastSendDatetime ELSE a.LastSendDatetime END,
      NextSendDatetime = CASE WHEN UpdateSendDateTimes THEN NextSendDatetime ELSE a.NextSendDatetime END, UserName = Username
    WHERE a.AlertID = AlertID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Alerts_Recipients r WHERE r.AlertId = AlertID;
    DELETE FROM syst.Alerts a WHERE a.AlertID = AlertID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('syst.AddUpdateOrDeleteAlerts', SQLSTATE, SQLERRM);
END $$;

-- $1 AlertId, $2 RecipientId, $3 Action (1 links, 3 unlinks)
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteAlerts_Recipients(AlertId int DEFAULT NULL, RecipientId int DEFAULT NULL,
  Action int DEFAULT NULL, Username text DEFAULT NULL, Identity int DEFAULT NULL, RowCount int DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE n int := 0;
BEGIN
  IF $3 = 1 THEN
    INSERT INTO syst.Alerts_Recipients (AlertId, RecipientId) SELECT $1, $2
      WHERE NOT EXISTS (SELECT 1 FROM syst.Alerts_Recipients r WHERE r.AlertId = $1 AND r.RecipientId = $2);
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF $3 = 3 THEN
    DELETE FROM syst.Alerts_Recipients r WHERE r.AlertId = $1 AND r.RecipientId = $2;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('syst.AddUpdateOrDeleteAlerts_Recipients', SQLSTATE, SQLERRM);
END $$;

-- ByOnScreen and IsActive are always sent: True keeps only such entries, False keeps all.
-- RecipientID keeps the entries of the alerts linked to that recipient.
CREATE OR REPLACE FUNCTION syst.RetrieveAlerts_Log(AlertLogID int DEFAULT NULL, RecipientID int DEFAULT NULL,
  ByOnScreen boolean DEFAULT NULL, IsActive boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT l.AlertLogID, l.AlertID, l.ByEmail, l.BySMS, l.ByOnScreen, l.IsActive, l.RecipientList, l.RegisteredValue,
      l.SendDateTime, l.SendText
    FROM syst.Alerts_Log l LEFT JOIN syst.Alerts a ON a.AlertID = l.AlertID
    WHERE ($1 IS NULL OR l.AlertLogID = $1)
      AND ($2 IS NULL OR EXISTS (SELECT 1 FROM syst.Alerts_Recipients r WHERE r.AlertId = l.AlertID AND r.RecipientId = $2))
      AND (NOT COALESCE($3, false) OR l.ByOnScreen) AND (NOT COALESCE($4, false) OR l.IsActive)
      AND ($5 IS NULL OR a.PropertyID = $5)
    ORDER BY l.AlertLogID;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteAlerts_Log(AlertLogID bigint DEFAULT NULL, AlertID int DEFAULT NULL,
  ByEmail boolean DEFAULT NULL, BySMS boolean DEFAULT NULL, ByOnScreen boolean DEFAULT NULL, IsActive boolean DEFAULT NULL,
  RecipientList text DEFAULT NULL, RegisteredValue numeric DEFAULT NULL, SendDateTime timestamp DEFAULT NULL,
  SendText text DEFAULT NULL, Action int DEFAULT NULL, Username text DEFAULT NULL, Identity int DEFAULT NULL,
  RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Alerts_Log (AlertID, ByEmail, BySMS, ByOnScreen, IsActive, RecipientList, RegisteredValue, SendDateTime, SendText, UserName)
      VALUES (AlertID, ByEmail, BySMS, ByOnScreen, IsActive, RecipientList, RegisteredValue, SendDateTime, SendText, Username)
      RETURNING Alerts_Log.AlertLogID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Alerts_Log l SET AlertID = AlertID, ByEmail = ByEmail, BySMS = BySMS, ByOnScreen = ByOnScreen,
      IsActive = IsActive, RecipientList = RecipientList, RegisteredValue = RegisteredValue, SendDateTime = SendDateTime,
      SendText = SendText, UserName = Username WHERE l.AlertLogID = AlertLogID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Alerts_Log l WHERE l.AlertLogID = AlertLogID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('syst.AddUpdateOrDeleteAlerts_Log', SQLSTATE, SQLERRM);
END $$;

-- Active alerts whose next send time has come (or that were never scheduled).
CREATE OR REPLACE FUNCTION val.RetrieveAlertsToBeSend() RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT * FROM syst.g6_AlertList a WHERE a.IsActive AND (a.NextSendDatetime IS NULL OR a.NextSendDatetime <= now())
    ORDER BY a.AlertID;
  RETURN NEXT c;
END $$;

-- Records that the alert went out for the ticket; answers 1 when recorded now, 0 when it already was.
CREATE OR REPLACE FUNCTION syst.UpdateAlertsTicketSent(TicketNumber text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  AlertId int DEFAULT NULL, AlertTypeId int DEFAULT NULL) RETURNS TABLE (Recorded int) LANGUAGE sql AS $$
  WITH i AS (INSERT INTO syst.Alerts_TicketsSent (TicketNumber, ParkingTransID, AlertId, AlertTypeId)
    SELECT $1, $2, $3, $4 WHERE NOT EXISTS (SELECT 1 FROM syst.Alerts_TicketsSent s
      WHERE s.TicketNumber IS NOT DISTINCT FROM $1 AND s.ParkingTransID IS NOT DISTINCT FROM $2 AND s.AlertId = $3) RETURNING 1)
  SELECT count(*)::int FROM i $$;

---------------------------------------------------------------------------------------------------
-- J6.7 Hotel arrival list
CALL val.g6_table('prk.ArrivalList', ARRAY['ArrivalListID serial PRIMARY KEY', 'GuestLastName text', 'GuestFirstName text',
  'RoomNumber text', 'ArrivalDate text', 'DepartureDate text', 'RegistrationNumber text', 'GroupCode text', 'VIP text',
  'PropertyID int DEFAULT 1']);

CREATE OR REPLACE FUNCTION prk.ClearArrivalList(PropertyID int DEFAULT NULL) RETURNS TABLE (Cleared int) LANGUAGE sql AS $$
  WITH d AS (DELETE FROM prk.ArrivalList a WHERE a.PropertyID = COALESCE($1, 1) RETURNING 1) SELECT count(*)::int FROM d $$;

CREATE OR REPLACE FUNCTION prk.AddArrivalList(GuestLastName text DEFAULT NULL, GuestFirstName text DEFAULT NULL,
  RoomNumber text DEFAULT NULL, ArrivalDate text DEFAULT NULL, DepartureDate text DEFAULT NULL,
  RegistrationNumber text DEFAULT NULL, GroupCode text DEFAULT NULL, VIP text DEFAULT NULL, PropertyID int DEFAULT NULL,
  RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  INSERT INTO prk.ArrivalList (GuestLastName, GuestFirstName, RoomNumber, ArrivalDate, DepartureDate, RegistrationNumber, GroupCode, VIP, PropertyID)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, COALESCE($9, 1)) RETURNING ArrivalList.ArrivalListID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('prk.AddArrivalList', SQLSTATE, SQLERRM);
END $$;

---------------------------------------------------------------------------------------------------
-- J6.8 Valet-app audio
CALL val.g6_table('val.ValetAppAudio', ARRAY['AudioID serial PRIMARY KEY', 'ParkingTransID bigint', 'Audio text',
  'CreatedDateTime timestamp DEFAULT now()']);

-- Answers 1 when the recording is stored.
CREATE OR REPLACE FUNCTION val.InsertAudioFromValetApp(Audio text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL)
RETURNS TABLE (Inserted int) LANGUAGE sql AS $$
  WITH i AS (INSERT INTO val.ValetAppAudio (Audio, ParkingTransID) SELECT $1, $2 WHERE $2 IS NOT NULL RETURNING 1)
  SELECT count(*)::int FROM i $$;

CREATE OR REPLACE FUNCTION val.RetrieveAudioForValetApp(ParkingTransID bigint DEFAULT NULL, AudioID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT a.AudioID, a.ParkingTransID, a.Audio FROM val.ValetAppAudio a
    WHERE ($1 IS NULL OR a.ParkingTransID = $1) AND ($2 IS NULL OR a.AudioID = $2) ORDER BY a.AudioID;
  RETURN NEXT c;
END $$;

---------------------------------------------------------------------------------------------------
-- J6.9-J6.11 Contract parkers, with the vehicle and driver that ValetHandler.VehicleRequestsDAL and
-- ValetHandler.DriversDAL save in the same transaction. Actions: 1 add, 2 edit, 3 delete (marks the
-- parker deleted), 4 undelete, 5 inactivate; 3-5 act on one parker, or on every parker whose ticket
-- number lies between @Start and @End when both are given.
CALL val.g6_table('val.Vehicles', ARRAY['VehicleID bigserial PRIMARY KEY', 'License text', 'LicenseStateAbbrev text',
  'MakeID int', 'ModelID int', 'ColorID int', 'VIN text', 'Notes text', 'IsRental boolean DEFAULT false', 'UserName text']);
CALL val.g6_table('val.Drivers', ARRAY['DriverID bigserial PRIMARY KEY', 'VehicleID bigint', 'FirstName text', 'LastName text',
  'PlayerCard text', 'VIPNumber text', 'UserName text']);
CALL val.g6_table('val.ContractParkers', ARRAY['ContractParkerID serial PRIMARY KEY', 'VehicleID bigint', 'DriverID bigint',
  'TicketNumber text', 'ValidThroughDate timestamp', 'Active boolean DEFAULT true', 'AccessTimeZoneID int',
  'GarageStatus text', 'SharedAccountID int', 'IsPassbackControlled boolean DEFAULT false',
  'IsDeleted boolean DEFAULT false', 'PropertyID int DEFAULT 1', 'UserName text']);

CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteVehicle(VehicleID bigint DEFAULT NULL, License text DEFAULT NULL,
  LicenseStateAbbrev text DEFAULT NULL, MakeID int DEFAULT NULL, ModelID int DEFAULT NULL, ColorID int DEFAULT NULL,
  VIN text DEFAULT NULL, Notes text DEFAULT NULL, IsRental boolean DEFAULT NULL, UserName text DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity bigint DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.Vehicles (License, LicenseStateAbbrev, MakeID, ModelID, ColorID, VIN, Notes, IsRental, UserName)
      VALUES (License, LicenseStateAbbrev, MakeID, ModelID, ColorID, VIN, Notes, COALESCE(IsRental, false), UserName)
      RETURNING Vehicles.VehicleID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.Vehicles v SET License = License, LicenseStateAbbrev = LicenseStateAbbrev, MakeID = MakeID, ModelID = ModelID,
      ColorID = ColorID, VIN = VIN, Notes = Notes, IsRental = COALESCE(IsRental, false), UserName = UserName
      WHERE v.VehicleID = VehicleID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.Vehicles v WHERE v.VehicleID = VehicleID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteVehicle', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteDriver(DriverID bigint DEFAULT NULL, VehicleID bigint DEFAULT NULL,
  UserName text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity bigint DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.Drivers (VehicleID, UserName) VALUES (VehicleID, UserName) RETURNING Drivers.DriverID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.Drivers d SET VehicleID = VehicleID, UserName = UserName WHERE d.DriverID = DriverID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.Drivers d WHERE d.DriverID = DriverID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteDriver', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE VIEW val.g6_ContractParkerList AS
  SELECT cp.ContractParkerID, cp.TicketNumber, cp.ValidThroughDate, cp.Active, cp.GarageStatus, cp.AccessTimeZoneID,
    cp.SharedAccountID, cp.IsPassbackControlled, cp.VehicleID, cp.DriverID, d.FirstName, d.LastName, d.PlayerCard,
    d.VIPNumber, v.License, v.LicenseStateAbbrev AS StateAbbrev, cp.PropertyID, cp.IsDeleted
  FROM val.ContractParkers cp LEFT JOIN val.Drivers d ON d.DriverID = cp.DriverID LEFT JOIN val.Vehicles v ON v.VehicleID = cp.VehicleID;

-- Three uses: @ContractParkerID given: one parker (by ID, or with -1 by @TicketNumber/@VIPNumber)
-- as four result sets: parker, driver, vehicle, access groups. @ForValidation: the parkers (not
-- deleted) that share any of the given keys. Otherwise: one page of the search, names and plate
-- matched by their beginning, the other keys exactly.
CREATE OR REPLACE FUNCTION val.RetrieveContractParkers(LastName text DEFAULT NULL, FirstName text DEFAULT NULL,
  License text DEFAULT NULL, PlayerCard text DEFAULT NULL, VIPNumber text DEFAULT NULL, TicketNumber text DEFAULT NULL,
  IsActive boolean DEFAULT NULL, intPageNo int DEFAULT NULL, intPageSize int DEFAULT NULL, blnGetRecordCount boolean DEFAULT NULL,
  strSort text DEFAULT NULL, strSortOrder text DEFAULT NULL, pRecordCount int DEFAULT NULL, ForAutoComplete int DEFAULT NULL,
  PropertyID int DEFAULT NULL, ContractParkerID bigint DEFAULT NULL, StateAbbrev text DEFAULT NULL,
  VehicleID bigint DEFAULT NULL, ForValidation boolean DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE c1 refcursor; c2 refcursor; c3 refcursor; c4 refcursor; id bigint; q text;
BEGIN
  IF ContractParkerID IS NOT NULL THEN
    SELECT l.ContractParkerID INTO id FROM val.g6_ContractParkerList l
      WHERE (ContractParkerID = -1 OR l.ContractParkerID = ContractParkerID) AND (TicketNumber IS NULL OR l.TicketNumber = TicketNumber)
        AND (VIPNumber IS NULL OR l.VIPNumber = VIPNumber) AND (PropertyID IS NULL OR l.PropertyID = PropertyID)
      ORDER BY l.IsDeleted, l.ContractParkerID LIMIT 1;
    OPEN c1 FOR SELECT l.*, 1 AS pRecordCount FROM val.g6_ContractParkerList l WHERE l.ContractParkerID = id;
    RETURN NEXT c1;
    OPEN c2 FOR SELECT d.DriverID, d.VehicleID, d.FirstName, d.LastName, d.PlayerCard, d.VIPNumber
      FROM val.Drivers d JOIN val.ContractParkers cp ON cp.DriverID = d.DriverID WHERE cp.ContractParkerID = id;
    RETURN NEXT c2;
    OPEN c3 FOR SELECT v.VehicleID, v.License, v.LicenseStateAbbrev, v.MakeID, v.ModelID, v.ColorID, v.VIN, v.Notes, v.IsRental
      FROM val.Vehicles v JOIN val.ContractParkers cp ON cp.VehicleID = v.VehicleID WHERE cp.ContractParkerID = id;
    RETURN NEXT c3;
    OPEN c4 FOR SELECT g.AccessGroupID FROM val.ContractParkerAccessGroups g WHERE g.ContractParkerID = id ORDER BY g.AccessGroupID;
    RETURN NEXT c4;
    RETURN;
  END IF;
  IF COALESCE(ForValidation, false) THEN
    q := format($q$SELECT * FROM val.g6_ContractParkerList l WHERE NOT l.IsDeleted AND (%5$L::int IS NULL OR l.PropertyID = %5$L::int)
      AND ((%1$L::text IS NOT NULL AND l.VIPNumber = %1$L) OR (%2$L::text IS NOT NULL AND l.TicketNumber = %2$L)
        OR (%3$L::text IS NOT NULL AND l.License = %3$L AND (%4$L::text IS NULL OR l.StateAbbrev = %4$L))
        OR (%6$L::bigint IS NOT NULL AND l.VehicleID = %6$L::bigint))$q$,
      VIPNumber, TicketNumber, License, StateAbbrev, PropertyID, VehicleID);
    RETURN NEXT val.g6_page(q, 1, 0, false, NULL, NULL, 'contractparkerid');
    RETURN;
  END IF;
  q := format($q$SELECT * FROM val.g6_ContractParkerList l WHERE NOT l.IsDeleted AND (%8$L::int IS NULL OR l.PropertyID = %8$L::int)
    AND (%1$L::text IS NULL OR l.LastName ILIKE %1$L || '%%') AND (%2$L::text IS NULL OR l.FirstName ILIKE %2$L || '%%')
    AND (%3$L::text IS NULL OR l.License ILIKE %3$L || '%%') AND (%4$L::text IS NULL OR l.PlayerCard = %4$L)
    AND (%5$L::text IS NULL OR l.VIPNumber = %5$L) AND (%6$L::text IS NULL OR l.TicketNumber = %6$L)
    AND (%7$L::boolean IS NULL OR l.Active = %7$L::boolean)$q$,
    LastName, FirstName, License, PlayerCard, VIPNumber, TicketNumber, IsActive, PropertyID);
  RETURN NEXT val.g6_page(q, intPageNo, intPageSize, blnGetRecordCount, strSort, strSortOrder, 'contractparkerid');
END $$;

-- @ValidThroughDate comes as text ("yyyy-MM-dd"); "end" is a reserved word in PostgreSQL, hence quoted.
-- A ticket number held by another parker that is not deleted answers ErrorNumber 100.
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteContractParker(ContractParkerID int DEFAULT NULL, VehicleID bigint DEFAULT NULL,
  DriverID bigint DEFAULT NULL, TicketNumber text DEFAULT NULL, ValidThroughDate text DEFAULT NULL, Active boolean DEFAULT NULL,
  AccessTimeZoneID int DEFAULT NULL, GarageStatus text DEFAULT NULL, SharedAccountID int DEFAULT NULL,
  IsPassbackControlled boolean DEFAULT NULL, AccessGroupList jsonb DEFAULT NULL, Start text DEFAULT NULL, "end" text DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint; lastticket text := $13;
BEGIN
  IF Action IN (1, 2) AND TicketNumber IS NOT NULL AND EXISTS (SELECT 1 FROM val.ContractParkers cp
      WHERE cp.TicketNumber = TicketNumber AND NOT cp.IsDeleted AND (Action = 1 OR cp.ContractParkerID <> ContractParkerID)) THEN
    RETURN NEXT val.g6_err('val.AddUpdateOrDeleteContractParker', 100, 'The ticket number is already assigned to a contract parker.');
    RETURN;
  END IF;
  IF Action = 1 THEN
    INSERT INTO val.ContractParkers (VehicleID, DriverID, TicketNumber, ValidThroughDate, Active, AccessTimeZoneID, GarageStatus,
      SharedAccountID, IsPassbackControlled, PropertyID, UserName)
    VALUES (VehicleID, DriverID, TicketNumber, ValidThroughDate::timestamp, COALESCE(Active, true), AccessTimeZoneID, GarageStatus,
      SharedAccountID, COALESCE(IsPassbackControlled, false), COALESCE(PropertyID, 1), UserName)
    RETURNING ContractParkers.ContractParkerID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.ContractParkers cp SET VehicleID = VehicleID, DriverID = DriverID, TicketNumber = TicketNumber,
      ValidThroughDate = COALESCE(ValidThroughDate::timestamp, cp.ValidThroughDate), Active = COALESCE(Active, cp.Active),
      AccessTimeZoneID = AccessTimeZoneID, GarageStatus = GarageStatus, SharedAccountID = SharedAccountID,
      IsPassbackControlled = COALESCE(IsPassbackControlled, false), UserName = UserName
    WHERE cp.ContractParkerID = ContractParkerID;
    GET DIAGNOSTICS n = ROW_COUNT;
    IF n > 0 THEN id := ContractParkerID; END IF;
  ELSIF Action IN (3, 4, 5) THEN
    UPDATE val.ContractParkers cp SET IsDeleted = CASE Action WHEN 3 THEN true WHEN 4 THEN false ELSE cp.IsDeleted END,
      Active = CASE WHEN Action = 5 THEN false ELSE COALESCE(Active, cp.Active) END,
      ValidThroughDate = COALESCE(ValidThroughDate::timestamp, cp.ValidThroughDate), UserName = UserName
    WHERE CASE WHEN Start IS NOT NULL AND lastticket IS NOT NULL THEN cp.TicketNumber BETWEEN Start AND lastticket
      ELSE cp.ContractParkerID = ContractParkerID END;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  IF id IS NOT NULL AND AccessGroupList IS NOT NULL THEN
    DELETE FROM val.ContractParkerAccessGroups g WHERE g.ContractParkerID = id;
    INSERT INTO val.ContractParkerAccessGroups (ContractParkerID, AccessGroupID)
      SELECT DISTINCT id, (e->>'c1')::int FROM jsonb_array_elements(AccessGroupList) e;
  END IF;
  RETURN NEXT val.g6_ok(n, CASE WHEN Action = 1 THEN id END);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteContractParker', SQLSTATE, SQLERRM);
END $$;

-- Clears the garage status (of one parker, or of all) so that passback control starts afresh.
CREATE OR REPLACE FUNCTION val.ResetContractParkerGarageStatus(ContractParkerID int DEFAULT NULL) RETURNS SETOF val.g6_status
LANGUAGE sql AS $$
  WITH u AS (UPDATE val.ContractParkers cp SET GarageStatus = NULL WHERE $1 IS NULL OR cp.ContractParkerID = $1 RETURNING 1)
  SELECT (val.g6_ok(count(*))).* FROM u $$;

CREATE OR REPLACE FUNCTION val.UpdateContractParkerGarageStatus(ContractParkerID int DEFAULT NULL, GarageStatus text DEFAULT NULL,
  RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE sql AS $$
  WITH u AS (UPDATE val.ContractParkers cp SET GarageStatus = $2 WHERE cp.ContractParkerID = $1 AND NOT cp.IsDeleted RETURNING 1)
  SELECT (val.g6_ok(count(*))).* FROM u $$;

-- J6.12 Contract parker payments; a payment moves the parker's valid-through date.
CALL val.g6_table('val.ContractParkersPayments', ARRAY['ContractParkerPaymentID bigserial PRIMARY KEY', 'ContractParkerID bigint',
  'PaidDateTime timestamp', 'NewValidThroughDate timestamp', 'CashTransactionID int', 'CreditTransactionID int',
  'SubTotal numeric', 'Taxes numeric', 'Comments text', 'UserName text']);

CREATE OR REPLACE FUNCTION val.RetrieveContractParkersPayments(ContractParkerID bigint DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT p.ContractParkerPaymentID, p.ContractParkerID, p.PaidDateTime, p.NewValidThroughDate, p.CashTransactionID,
      p.CreditTransactionID, p.SubTotal, p.Taxes, p.Comments
    FROM val.ContractParkersPayments p WHERE $1 IS NULL OR p.ContractParkerID = $1
    ORDER BY p.PaidDateTime DESC NULLS LAST, p.ContractParkerPaymentID DESC;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteContractParkersPayments(ContractParkerPaymentID bigint DEFAULT NULL,
  ContractParkerID bigint DEFAULT NULL, PaidDateTime timestamp DEFAULT NULL, NewValidThroughDate timestamp DEFAULT NULL,
  CashTransactionID int DEFAULT NULL, CreditTransactionID int DEFAULT NULL, SubTotal numeric DEFAULT NULL,
  Taxes numeric DEFAULT NULL, Comments text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action IN (1, 2) AND NOT EXISTS (SELECT 1 FROM val.ContractParkers cp WHERE cp.ContractParkerID = ContractParkerID) THEN
    RETURN NEXT val.g6_err('val.AddUpdateOrDeleteContractParkersPayments', 100, 'The contract parker does not exist.');
    RETURN;
  END IF;
  IF Action = 1 THEN
    INSERT INTO val.ContractParkersPayments (ContractParkerID, PaidDateTime, NewValidThroughDate, CashTransactionID,
      CreditTransactionID, SubTotal, Taxes, Comments, UserName)
    VALUES (ContractParkerID, COALESCE(PaidDateTime, now()), NewValidThroughDate, CashTransactionID, CreditTransactionID,
      SubTotal, Taxes, Comments, UserName) RETURNING ContractParkersPayments.ContractParkerPaymentID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.ContractParkersPayments p SET ContractParkerID = ContractParkerID, PaidDateTime = COALESCE(PaidDateTime, p.PaidDateTime),
      NewValidThroughDate = NewValidThroughDate, CashTransactionID = CashTransactionID, CreditTransactionID = CreditTransactionID,
      SubTotal = SubTotal, Taxes = Taxes, Comments = Comments, UserName = UserName
    WHERE p.ContractParkerPaymentID = ContractParkerPaymentID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.ContractParkersPayments p WHERE p.ContractParkerPaymentID = ContractParkerPaymentID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  IF n > 0 AND Action IN (1, 2) AND NewValidThroughDate IS NOT NULL THEN
    UPDATE val.ContractParkers cp SET ValidThroughDate = NewValidThroughDate WHERE cp.ContractParkerID = ContractParkerID;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteContractParkersPayments', SQLSTATE, SQLERRM);
END $$;

---------------------------------------------------------------------------------------------------
-- J6.13 Staff garage entry/exit (also read by J6.19); J6.14 gate vends
CALL val.g6_table('val.GarageEntryExit', ARRAY['GarageEntryExitID bigserial PRIMARY KEY', 'EmployeeID int', 'Direction text',
  'AreaID int', 'DeviceID int', 'ParkingTransID bigint', 'MovementDateTime timestamp DEFAULT clock_timestamp()',
  'PropertyID int DEFAULT 1']);

CREATE OR REPLACE FUNCTION val.AddGarageEntryExit(EmployeeID int DEFAULT NULL, Direction text DEFAULT NULL, AreaID int DEFAULT NULL,
  DeviceID int DEFAULT NULL, ParkingTransID bigint DEFAULT NULL, RowCount int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  IF $1 IS NULL OR upper(trim($2)) NOT IN ('IN', 'OUT') THEN
    RETURN NEXT val.g6_err('val.AddGarageEntryExit', 50000, 'An employee and a direction of IN or OUT are required.');
    RETURN;
  END IF;
  INSERT INTO val.GarageEntryExit (EmployeeID, Direction, AreaID, DeviceID, ParkingTransID, PropertyID)
    VALUES ($1, upper(trim($2)), $3, $4, $5, COALESCE($7, 1)) RETURNING GarageEntryExit.GarageEntryExitID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddGarageEntryExit', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE VIEW val.g6_GarageEntryExitList AS
  SELECT g.GarageEntryExitID, g.EmployeeID, e.EmployeeNumber, trim(concat_ws(' ', e.FirstName, e.LastName)) AS EmployeeName,
    g.Direction, g.MovementDateTime, g.AreaID, g.DeviceID, g.ParkingTransID, g.PropertyID
  FROM val.GarageEntryExit g LEFT JOIN prk.Employees e ON e.EmployeeID = g.EmployeeID;

-- Name matched anywhere in "First Last", number and direction exactly, dates inclusive by day.
-- "inout", like "end", is a keyword in PostgreSQL and is declared quoted.
CREATE OR REPLACE FUNCTION val.RetrieveGarageEntryExit(EmployeeName text DEFAULT NULL, EmployeeNumber text DEFAULT NULL,
  "inout" text DEFAULT NULL, BeginDate text DEFAULT NULL, EndDate text DEFAULT NULL, intPageNo int DEFAULT NULL,
  intPageSize int DEFAULT NULL, blnGetRecordCount boolean DEFAULT NULL, strSort text DEFAULT NULL, strSortOrder text DEFAULT NULL,
  pRecordCount int DEFAULT NULL, PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
BEGIN
  RETURN NEXT val.g6_page(format($q$SELECT * FROM val.g6_GarageEntryExitList l WHERE (%1$L::text IS NULL OR l.EmployeeName ILIKE '%%' || %1$L || '%%')
    AND (%2$L::text IS NULL OR l.EmployeeNumber = %2$L) AND (%3$L::text IS NULL OR l.Direction = upper(trim(%3$L)))
    AND (%4$L::text IS NULL OR l.MovementDateTime >= %4$L::date) AND (%5$L::text IS NULL OR l.MovementDateTime < %5$L::date + 1)
    AND (%6$L::int IS NULL OR l.PropertyID = %6$L::int)$q$, $1, $2, $3, $4, $5, $12),
    $6, $7, $8, $9, $10, 'garageentryexitid');
END $$;

-- True when the employee's latest movement is an entry.
CREATE OR REPLACE FUNCTION val.IsEmployeeInGarage(EmployeeID int DEFAULT NULL) RETURNS TABLE (IsInGarage boolean) LANGUAGE sql AS $$
  SELECT COALESCE((SELECT g.Direction = 'IN' FROM val.GarageEntryExit g WHERE g.EmployeeID = $1
    ORDER BY g.MovementDateTime DESC, g.GarageEntryExitID DESC LIMIT 1), false) $$;

CALL val.g6_table('prk.GateVendTypes', ARRAY['GateVendTypeID serial PRIMARY KEY', 'GateVendTypeDesc text']);
CALL val.g6_table('val.GateVends', ARRAY['GateVendID bigserial PRIMARY KEY', 'EmployeeID int', 'DeviceID int',
  'GateVendReasonID int', 'GateVendTypeID int', 'ParkingTransID bigint', 'ContractParkerID bigint', 'IsGateOpen boolean',
  'CustomerName text', 'Credentials text', 'VendDateTime timestamp DEFAULT clock_timestamp()', 'PropertyID int DEFAULT 1']);

CREATE OR REPLACE FUNCTION val.AddGateVend(EmployeeID int DEFAULT NULL, DeviceID int DEFAULT NULL, GateVendReasonID int DEFAULT NULL,
  GateVendTypeID int DEFAULT NULL, ParkingTransID bigint DEFAULT NULL, IsGateOpen boolean DEFAULT NULL,
  ContractParkerID bigint DEFAULT NULL, RowCount int DEFAULT NULL, CustomerName text DEFAULT NULL, Credentials text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  INSERT INTO val.GateVends (EmployeeID, DeviceID, GateVendReasonID, GateVendTypeID, ParkingTransID, IsGateOpen, ContractParkerID,
    CustomerName, Credentials, PropertyID)
  VALUES ($1, $2, $3, $4, $5, $6, $7, $9, $10, COALESCE($11, 1)) RETURNING GateVends.GateVendID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddGateVend', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveGateVendTypes() RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT t.GateVendTypeID, t.GateVendTypeDesc FROM prk.GateVendTypes t ORDER BY t.GateVendTypeID;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION val.RetrieveLastContractParkerGateVend(ContractParkerID int DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT v.GateVendID, v.EmployeeID, v.DeviceID, v.GateVendReasonID AS ReasonID, v.GateVendTypeID AS TypeID,
      v.ParkingTransID, v.ContractParkerID, v.IsGateOpen, v.CustomerName, v.Credentials, v.VendDateTime
    FROM val.GateVends v WHERE v.ContractParkerID = $1 ORDER BY v.VendDateTime DESC, v.GateVendID DESC LIMIT 1;
  RETURN NEXT c;
END $$;

-- J6.15 Valet-app vehicle photos; the first column (rows stored) is the scalar the DAL tests.
CALL val.g6_table('val.ValetAppImages', ARRAY['ImageID serial PRIMARY KEY', 'ImageName text', 'ParkingTransID bigint',
  'IsMain boolean DEFAULT false', 'CreatedDateTime timestamp DEFAULT now()']);

CREATE OR REPLACE FUNCTION val.InsertImageFromValetApp(ImageName text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  IsMain boolean DEFAULT NULL, Identity int DEFAULT NULL) RETURNS SETOF val.g6_count LANGUAGE sql AS $$
  WITH i AS (INSERT INTO val.ValetAppImages (ImageName, ParkingTransID, IsMain) SELECT $1, $2, COALESCE($3, false)
    WHERE $1 IS NOT NULL AND $2 IS NOT NULL RETURNING ValetAppImages.ImageID)
  SELECT count(*)::int, max(i.ImageID) FROM i $$;

CREATE OR REPLACE FUNCTION val.RetrieveImagesForValetApp(ParkingTransID bigint DEFAULT NULL, ImageID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT i.ImageID, i.ImageName, i.ParkingTransID, i.IsMain FROM val.ValetAppImages i
    WHERE ($1 IS NULL OR i.ParkingTransID = $1) AND ($2 IS NULL OR i.ImageID = $2) ORDER BY i.ImageID;
  RETURN NEXT c;
END $$;

---------------------------------------------------------------------------------------------------
-- J6.16 Incident / damage-claim reports and their images (@Images: rows of ImageName, ImagePath, read
-- back in that order first, so that a loaded report saves again as it came)
CALL val.g6_table('val.IncidentReports', ARRAY['IncidentReportID serial PRIMARY KEY', 'IncidentDate timestamp',
  'ParkingTransID bigint', 'ReportDateTime timestamp', 'ClaimsNumber text', 'ParkedByEmployeeName text',
  'RetrieveByEmployeeName text', 'CustomerLastName text', 'CustomerFirstName text', 'CustomerAddress text', 'ContactName text',
  'TelephoneNumber text', 'EmailAddress text', 'Question1 text', 'Answer1 boolean', 'Question2 text', 'Answer2 boolean',
  'Question3 text', 'Answer3 boolean', 'Question4 text', 'Answer4 boolean', 'Question5 text', 'Answer5 boolean',
  'Question6 text', 'Answer6 boolean', 'Question7 text', 'Answer7 boolean', 'Question8 text', 'Answer8 boolean',
  'Question9 text', 'Answer9 boolean', 'Question10 text', 'Answer10 boolean', 'TypeClaimID int', 'LocationID int',
  'TimeOfIncident text', 'ValetTeamMembersInvolved text', 'WhatHappenedCustomerVersion text', 'WhatHappenedValetVersion text',
  'FollowUpResolution text', 'PropertyID int DEFAULT 1', 'UserName text']);
CALL val.g6_table('val.IncidentReportImages', ARRAY['IncidentReportImageID serial PRIMARY KEY', 'IncidentReportID int',
  'ImageName text', 'ImagePath text']);

CREATE OR REPLACE VIEW val.g6_IncidentReportList AS
  SELECT i.*, p.TicketNumber, p.License AS LicensePlate
  FROM val.IncidentReports i LEFT JOIN val.ParkingTransactions p ON p.ParkingTransID = i.ParkingTransID;

-- @IncidentReportID given: the report and its images (two result sets). Otherwise one page of the
-- search: dates inclusive by day, ticket number exactly, the texts matched anywhere.
CREATE OR REPLACE FUNCTION val.RetrieveIncidentReports(IncidentBeginDate text DEFAULT NULL, IncidentEndDate text DEFAULT NULL,
  TicketNumber text DEFAULT NULL, ReportBeginDate text DEFAULT NULL, ReportEndDate text DEFAULT NULL,
  ClaimsNumber text DEFAULT NULL, ParkedByEmployeeName text DEFAULT NULL, RetrieveByEmployeeName text DEFAULT NULL,
  CustomerLastName text DEFAULT NULL, CustomerFirstName text DEFAULT NULL, ContactName text DEFAULT NULL,
  LicensePlate text DEFAULT NULL, intPageNo int DEFAULT NULL, intPageSize int DEFAULT NULL,
  blnGetRecordCount boolean DEFAULT NULL, strSort text DEFAULT NULL, strSortOrder text DEFAULT NULL,
  pRecordCount int DEFAULT NULL, PropertyID int DEFAULT NULL, IncidentReportID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE c1 refcursor; c2 refcursor;
BEGIN
  IF IncidentReportID IS NOT NULL THEN
    OPEN c1 FOR SELECT l.*, 1 AS pRecordCount FROM val.g6_IncidentReportList l WHERE l.IncidentReportID = IncidentReportID;
    RETURN NEXT c1;
    OPEN c2 FOR SELECT m.ImageName, m.ImagePath, m.IncidentReportImageID, m.IncidentReportID FROM val.IncidentReportImages m
      WHERE m.IncidentReportID = IncidentReportID ORDER BY m.IncidentReportImageID;
    RETURN NEXT c2;
    RETURN;
  END IF;
  RETURN NEXT val.g6_page(format($q$SELECT * FROM val.g6_IncidentReportList l WHERE (%13$L::int IS NULL OR l.PropertyID = %13$L::int)
    AND (%1$L::text IS NULL OR l.IncidentDate >= %1$L::date) AND (%2$L::text IS NULL OR l.IncidentDate < %2$L::date + 1)
    AND (%3$L::text IS NULL OR l.TicketNumber = %3$L)
    AND (%4$L::text IS NULL OR l.ReportDateTime >= %4$L::date) AND (%5$L::text IS NULL OR l.ReportDateTime < %5$L::date + 1)
    AND (%6$L::text IS NULL OR l.ClaimsNumber ILIKE '%%' || %6$L || '%%')
    AND (%7$L::text IS NULL OR l.ParkedByEmployeeName ILIKE '%%' || %7$L || '%%')
    AND (%8$L::text IS NULL OR l.RetrieveByEmployeeName ILIKE '%%' || %8$L || '%%')
    AND (%9$L::text IS NULL OR l.CustomerLastName ILIKE '%%' || %9$L || '%%')
    AND (%10$L::text IS NULL OR l.CustomerFirstName ILIKE '%%' || %10$L || '%%')
    AND (%11$L::text IS NULL OR l.ContactName ILIKE '%%' || %11$L || '%%')
    AND (%12$L::text IS NULL OR l.LicensePlate ILIKE '%%' || %12$L || '%%')$q$,
    IncidentBeginDate, IncidentEndDate, TicketNumber, ReportBeginDate, ReportEndDate, ClaimsNumber, ParkedByEmployeeName,
    RetrieveByEmployeeName, CustomerLastName, CustomerFirstName, ContactName, LicensePlate, PropertyID),
    intPageNo, intPageSize, blnGetRecordCount, strSort, strSortOrder, 'incidentreportid');
END $$;

-- The dates come as text ("yyyy-MM-dd", "yyyy-MM-dd HH:mm"). @Images, when sent, replaces the images.
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteIncidentReport(IncidentReportID int DEFAULT NULL, IncidentDate text DEFAULT NULL,
  ParkingTransID bigint DEFAULT NULL, ReportDateTime text DEFAULT NULL, ClaimsNumber text DEFAULT NULL,
  ParkedByEmployeeName text DEFAULT NULL, RetrieveByEmployeeName text DEFAULT NULL, CustomerLastName text DEFAULT NULL,
  CustomerFirstName text DEFAULT NULL, CustomerAddress text DEFAULT NULL, ContactName text DEFAULT NULL,
  TelephoneNumber text DEFAULT NULL, EmailAddress text DEFAULT NULL,
  Question1 text DEFAULT NULL, Answer1 boolean DEFAULT NULL, Question2 text DEFAULT NULL, Answer2 boolean DEFAULT NULL,
  Question3 text DEFAULT NULL, Answer3 boolean DEFAULT NULL, Question4 text DEFAULT NULL, Answer4 boolean DEFAULT NULL,
  Question5 text DEFAULT NULL, Answer5 boolean DEFAULT NULL, Question6 text DEFAULT NULL, Answer6 boolean DEFAULT NULL,
  Question7 text DEFAULT NULL, Answer7 boolean DEFAULT NULL, Question8 text DEFAULT NULL, Answer8 boolean DEFAULT NULL,
  Question9 text DEFAULT NULL, Answer9 boolean DEFAULT NULL, Question10 text DEFAULT NULL, Answer10 boolean DEFAULT NULL,
  TypeClaimID int DEFAULT NULL, LocationID int DEFAULT NULL, TimeOfIncident text DEFAULT NULL,
  ValetTeamMembersInvolved text DEFAULT NULL, WhatHappenedCustomerVersion text DEFAULT NULL,
  WhatHappenedValetVersion text DEFAULT NULL, FollowUpResolution text DEFAULT NULL, Images jsonb DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.IncidentReports (IncidentDate, ParkingTransID, ReportDateTime, ClaimsNumber, ParkedByEmployeeName,
      RetrieveByEmployeeName, CustomerLastName, CustomerFirstName, CustomerAddress, ContactName, TelephoneNumber, EmailAddress,
      Question1, Answer1, Question2, Answer2, Question3, Answer3, Question4, Answer4, Question5, Answer5, Question6, Answer6,
      Question7, Answer7, Question8, Answer8, Question9, Answer9, Question10, Answer10, TypeClaimID, LocationID, TimeOfIncident,
      ValetTeamMembersInvolved, WhatHappenedCustomerVersion, WhatHappenedValetVersion, FollowUpResolution, PropertyID, UserName)
    VALUES (IncidentDate::timestamp, ParkingTransID, ReportDateTime::timestamp, ClaimsNumber, ParkedByEmployeeName,
      RetrieveByEmployeeName, CustomerLastName, CustomerFirstName, CustomerAddress, ContactName, TelephoneNumber, EmailAddress,
      Question1, Answer1, Question2, Answer2, Question3, Answer3, Question4, Answer4, Question5, Answer5, Question6, Answer6,
      Question7, Answer7, Question8, Answer8, Question9, Answer9, Question10, Answer10, TypeClaimID, LocationID, TimeOfIncident,
      ValetTeamMembersInvolved, WhatHappenedCustomerVersion, WhatHappenedValetVersion, FollowUpResolution, COALESCE(PropertyID, 1),
      UserName) RETURNING IncidentReports.IncidentReportID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.IncidentReports i SET IncidentDate = IncidentDate::timestamp, ParkingTransID = ParkingTransID,
      ReportDateTime = ReportDateTime::timestamp, ClaimsNumber = ClaimsNumber, ParkedByEmployeeName = ParkedByEmployeeName,
      RetrieveByEmployeeName = RetrieveByEmployeeName, CustomerLastName = CustomerLastName, CustomerFirstName = CustomerFirstName,
      CustomerAddress = CustomerAddress, ContactName = ContactName, TelephoneNumber = TelephoneNumber, EmailAddress = EmailAddress,
      Question1 = Question1, Answer1 = Answer1, Question2 = Question2, Answer2 = Answer2, Question3 = Question3, Answer3 = Answer3,
      Question4 = Question4, Answer4 = Answer4, Question5 = Question5, Answer5 = Answer5, Question6 = Question6, Answer6 = Answer6,
      Question7 = Question7, Answer7 = Answer7, Question8 = Question8, Answer8 = Answer8, Question9 = Question9, Answer9 = Answer9,
      Question10 = Question10, Answer10 = Answer10, TypeClaimID = TypeClaimID, LocationID = LocationID,
      TimeOfIncident = TimeOfIncident, ValetTeamMembersInvolved = ValetTeamMembersInvolved,
      WhatHappenedCustomerVersion = WhatHappenedCustomerVersion, WhatHappenedValetVersion = WhatHappenedValetVersion,
      FollowUpResolution = FollowUpResolution, UserName = UserName
    WHERE i.IncidentReportID = IncidentReportID;
    GET DIAGNOSTICS n = ROW_COUNT;
    IF n > 0 THEN id := IncidentReportID; END IF;
  ELSIF Action = 3 THEN
    DELETE FROM val.IncidentReportImages m WHERE m.IncidentReportID = IncidentReportID;
    DELETE FROM val.IncidentReports i WHERE i.IncidentReportID = IncidentReportID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  IF id IS NOT NULL AND jsonb_typeof(Images) = 'array' THEN
    DELETE FROM val.IncidentReportImages m WHERE m.IncidentReportID = id;
    INSERT INTO val.IncidentReportImages (IncidentReportID, ImageName, ImagePath)
      SELECT id, e->>'c0', e->>'c1' FROM jsonb_array_elements(Images) e;
  END IF;
  RETURN NEXT val.g6_ok(n, CASE WHEN Action = 1 THEN id END);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteIncidentReport', SQLSTATE, SQLERRM);
END $$;

---------------------------------------------------------------------------------------------------
-- J6.17 Ticket-based (PARCS) garage entry/exit
CALL val.g6_table('val.ParcsGarageEntryExit', ARRAY['ParcsGarageEntryExitID bigserial PRIMARY KEY', 'TicketNumber text',
  'Direction text', 'MovementDateTime timestamp', 'PropertyDesc text', 'PropertyID int DEFAULT 1']);

CREATE OR REPLACE FUNCTION val.AddParcsGarageEntryExit(TicketNumber text DEFAULT NULL, Direction text DEFAULT NULL,
  MovementDateTime timestamp DEFAULT NULL, PropertyDesc text DEFAULT NULL, RowCount int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  IF $1 IS NULL OR upper(trim($2)) NOT IN ('IN', 'OUT') THEN
    RETURN NEXT val.g6_err('val.AddParcsGarageEntryExit', 50000, 'A ticket number and a direction of IN or OUT are required.');
    RETURN;
  END IF;
  INSERT INTO val.ParcsGarageEntryExit (TicketNumber, Direction, MovementDateTime, PropertyDesc, PropertyID)
    VALUES ($1, upper(trim($2)), COALESCE($3, now()), $4, COALESCE($6, 1)) RETURNING ParcsGarageEntryExit.ParcsGarageEntryExitID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddParcsGarageEntryExit', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION val.RetrieveParcsGarageEntryExit(PropertyDesc text DEFAULT NULL, "inout" text DEFAULT NULL,
  BeginDate text DEFAULT NULL, EndDate text DEFAULT NULL, intPageNo int DEFAULT NULL, intPageSize int DEFAULT NULL,
  blnGetRecordCount boolean DEFAULT NULL, strSort text DEFAULT NULL, strSortOrder text DEFAULT NULL,
  pRecordCount int DEFAULT NULL, PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
BEGIN
  RETURN NEXT val.g6_page(format($q$SELECT g.ParcsGarageEntryExitID, g.TicketNumber, g.Direction, g.MovementDateTime,
      g.PropertyDesc, g.PropertyID FROM val.ParcsGarageEntryExit g
    WHERE (%1$L::text IS NULL OR g.PropertyDesc ILIKE '%%' || %1$L || '%%') AND (%2$L::text IS NULL OR g.Direction = upper(trim(%2$L)))
    AND (%3$L::text IS NULL OR g.MovementDateTime >= %3$L::date) AND (%4$L::text IS NULL OR g.MovementDateTime < %4$L::date + 1)
    AND (%5$L::int IS NULL OR g.PropertyID = %5$L::int)$q$, $1, $2, $3, $4, $11),
    $5, $6, $7, $8, $9, 'parcsgarageentryexitid');
END $$;

-- J6.18 Parking e-mail receipts (@ParkingTransID arrives as text on the read)
CALL val.g6_table('val.ParkingEmailReceipts', ARRAY['ParkingEmailReceiptID bigserial PRIMARY KEY', 'ParkingTransID bigint',
  'EmailBody text', 'CreatedDateTime timestamp DEFAULT clock_timestamp()']);

CREATE OR REPLACE FUNCTION val.RetrieveParkingEmailReceipt(ParkingTransID text DEFAULT NULL) RETURNS TABLE (EmailBody text)
LANGUAGE sql AS $$
  SELECT r.EmailBody FROM val.ParkingEmailReceipts r WHERE r.ParkingTransID = $1::bigint
  ORDER BY r.ParkingEmailReceiptID DESC LIMIT 1 $$;

CREATE OR REPLACE FUNCTION val.AddParkingEmailReceipts(ParkingTransID bigint DEFAULT NULL, EmailBody text DEFAULT NULL,
  RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  INSERT INTO val.ParkingEmailReceipts (ParkingTransID, EmailBody) VALUES ($1, $2) RETURNING ParkingEmailReceipts.ParkingEmailReceiptID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddParkingEmailReceipts', SQLSTATE, SQLERRM);
END $$;

-- J6.19 The staff garage movements (J6.13) of one parking transaction
CREATE OR REPLACE FUNCTION val.RetrieveParking_GarageEntryExit(ParkingTransID bigint DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT * FROM val.g6_GarageEntryExitList l WHERE l.ParkingTransID = $1 ORDER BY l.MovementDateTime, l.GarageEntryExitID;
  RETURN NEXT c;
END $$;

-- J6.20 Car movements (re-parks); J6.21 parking field-change log
CALL val.g6_table('val.ParkingMovements', ARRAY['ParkingMovementID bigserial PRIMARY KEY', 'ParkingTransID bigint',
  'ParkedSpace text', 'ParkedBy_EmployeeID int', 'AreaID int', 'Reason text', 'MovementDateTime timestamp DEFAULT clock_timestamp()',
  'UserName text']);
CALL val.g6_table('val.ParkingLog', ARRAY['ParkingLogID bigserial PRIMARY KEY', 'ParkingTransID bigint', 'FieldChanged text',
  'OldValue int', 'NewValue int', 'Reason text', 'UserName text', 'LogDateTime timestamp DEFAULT clock_timestamp()']);

CREATE OR REPLACE FUNCTION val.RetrieveParkingMovements(TicketNumber text DEFAULT NULL, ParkingTransID text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT m.ParkingMovementID, m.ParkingTransID, p.TicketNumber, m.ParkedSpace, m.ParkedBy_EmployeeID, m.AreaID, m.Reason,
      m.MovementDateTime, m.UserName
    FROM val.ParkingMovements m LEFT JOIN val.ParkingTransactions p ON p.ParkingTransID = m.ParkingTransID
    WHERE ($1 IS NULL OR p.TicketNumber = $1) AND ($2 IS NULL OR m.ParkingTransID = $2::bigint)
      AND ($3 IS NULL OR p.PropertyID = $3)
    ORDER BY m.MovementDateTime, m.ParkingMovementID;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION val.AddParkingMovement(ParkingTransID bigint DEFAULT NULL, ParkedSpace text DEFAULT NULL,
  ParkedBy_EmployeeID int DEFAULT NULL, AreaID int DEFAULT NULL, Reason text DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  INSERT INTO val.ParkingMovements (ParkingTransID, ParkedSpace, ParkedBy_EmployeeID, AreaID, Reason, UserName)
    VALUES ($1, $2, $3, $4, $5, $8) RETURNING ParkingMovements.ParkingMovementID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddParkingMovement', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION val.AddParkingLog(ParkingTransID bigint DEFAULT NULL, FieldChanged text DEFAULT NULL,
  OldValue int DEFAULT NULL, NewValue int DEFAULT NULL, Reason text DEFAULT NULL, UserName text DEFAULT NULL,
  RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
DECLARE id bigint;
BEGIN
  INSERT INTO val.ParkingLog (ParkingTransID, FieldChanged, OldValue, NewValue, Reason, UserName)
    VALUES ($1, $2, $3, $4, $5, $6) RETURNING ParkingLog.ParkingLogID INTO id;
  RETURN NEXT val.g6_ok(1, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddParkingLog', SQLSTATE, SQLERRM);
END $$;

-- J6.22 Parking pagers, one per parking transaction. @DeviceID names the asking station; pagers
-- are not tied to a station here, so it does not narrow the list.
CALL val.g6_table('val.ParkingPagers', ARRAY['ParkingTransID bigint PRIMARY KEY', 'RequestDateTime timestamp',
  'DeliveryDateTime timestamp', 'PageDateTime timestamp', 'PagerNumber text', 'PropertyID int DEFAULT 1']);

CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteParkingPager(ParkingTransID bigint DEFAULT NULL, RequestDateTime timestamp DEFAULT NULL,
  DeliveryDateTime timestamp DEFAULT NULL, PageDateTime timestamp DEFAULT NULL, PagerNumber text DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL) RETURNS SETOF val.g6_status
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.ParkingPagers (ParkingTransID, RequestDateTime, DeliveryDateTime, PageDateTime, PagerNumber, PropertyID)
      VALUES (ParkingTransID, RequestDateTime, DeliveryDateTime, PageDateTime, PagerNumber, COALESCE(PropertyID, 1));
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.ParkingPagers g SET RequestDateTime = RequestDateTime, PagerNumber = PagerNumber,
      DeliveryDateTime = COALESCE(DeliveryDateTime, g.DeliveryDateTime), PageDateTime = COALESCE(PageDateTime, g.PageDateTime)
    WHERE g.ParkingTransID = ParkingTransID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.ParkingPagers g WHERE g.ParkingTransID = ParkingTransID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteParkingPager', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION val.RetrieveParkingPager(DeviceID int DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT g.ParkingTransID, g.RequestDateTime, g.DeliveryDateTime, g.PageDateTime, g.PagerNumber FROM val.ParkingPagers g
    WHERE ($2 IS NULL OR g.ParkingTransID = $2) AND ($3 IS NULL OR g.PropertyID = $3) ORDER BY g.RequestDateTime, g.ParkingTransID;
  RETURN NEXT c;
END $$;

---------------------------------------------------------------------------------------------------
-- J6.23 Player-card usage. The newest active alert of module 'PlayerCardUsage' (J6.3) flags the
-- card once its usages within the alert's HoursToCheck (hours, or days when HoursOrDays = 'D';
-- 0 or NULL: all time) reach ValueToCompare. Then result sets 2-4 carry the usages, the alert's
-- recipients (J6.4; SendByEmail is the alert's IsByEmail) and its e-mail template.
CALL val.g6_table('syst.ParkingPlayerCardUsage', ARRAY['ParkingPlayerCardUsageID bigserial PRIMARY KEY', 'PlayerCard text',
  'ParkingTransID bigint', 'ArrivalOrRequest text', 'ArrivalOrRequestDatetime text', 'TicketNumber text',
  'PropertyID int DEFAULT 1', 'CreatedDateTime timestamp DEFAULT clock_timestamp()']);

CREATE OR REPLACE FUNCTION syst.AddParkingPlayerCardUsageAndRetrieve(PlayerCard text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  ArrivalOrRequest text DEFAULT NULL, ArrivalOrRequestDatetime text DEFAULT NULL, TicketNumber text DEFAULT NULL,
  PropertyID int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, SendAlert boolean DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE c0 refcursor; c1 refcursor; c2 refcursor; c3 refcursor; id bigint; al syst.Alerts; since timestamp; uses int;
BEGIN
  BEGIN
    INSERT INTO syst.ParkingPlayerCardUsage (PlayerCard, ParkingTransID, ArrivalOrRequest, ArrivalOrRequestDatetime, TicketNumber, PropertyID)
      VALUES (PlayerCard, ParkingTransID, ArrivalOrRequest, ArrivalOrRequestDatetime, TicketNumber, COALESCE(PropertyID, 1))
      RETURNING ParkingPlayerCardUsage.ParkingPlayerCardUsageID INTO id;
  EXCEPTION WHEN others THEN
    OPEN c0 FOR SELECT e.*, false AS SendAlert FROM val.g6_fail('syst.AddParkingPlayerCardUsageAndRetrieve', SQLSTATE, SQLERRM) e;
    RETURN NEXT c0;
    RETURN;
  END;
  SELECT a.* INTO al FROM syst.Alerts a WHERE a.ModuleId = 'PlayerCardUsage' AND a.IsActive
    AND (PropertyID IS NULL OR a.PropertyID = PropertyID) ORDER BY a.AlertID DESC LIMIT 1;
  since := CASE WHEN COALESCE(al.HoursToCheck, 0) <= 0 THEN '-infinity'::timestamp
    WHEN upper(al.HoursOrDays) LIKE 'D%' THEN clock_timestamp() - make_interval(days => al.HoursToCheck)
    ELSE clock_timestamp() - make_interval(hours => al.HoursToCheck) END;
  SELECT count(*) INTO uses FROM syst.ParkingPlayerCardUsage u WHERE u.PlayerCard = PlayerCard AND u.CreatedDateTime >= since;
  SendAlert := al.AlertID IS NOT NULL AND uses >= COALESCE(al.ValueToCompare, 1);
  OPEN c0 FOR SELECT e.*, SendAlert AS SendAlert FROM val.g6_ok(1, id) e;
  RETURN NEXT c0;
  IF SendAlert THEN
    OPEN c1 FOR SELECT u.PlayerCard, u.ParkingTransID, u.ArrivalOrRequest, u.ArrivalOrRequestDatetime, u.TicketNumber
      FROM syst.ParkingPlayerCardUsage u WHERE u.PlayerCard = PlayerCard AND u.CreatedDateTime >= since ORDER BY u.ParkingPlayerCardUsageID;
    RETURN NEXT c1;
    OPEN c2 FOR SELECT r.EmailAddress, COALESCE(al.IsByEmail, false) AS SendByEmail
      FROM syst.Alerts_Recipients x JOIN syst.Recipients r ON r.RecipientId = x.RecipientId WHERE x.AlertId = al.AlertID;
    RETURN NEXT c2;
    OPEN c3 FOR SELECT t.TemplateEmail, t.EmailSubject FROM syst.AlertTemplates t WHERE t.TemplateID = al.TemplateID;
    RETURN NEXT c3;
  END IF;
END $$;

---------------------------------------------------------------------------------------------------
-- J6.24 Reservation types; J6.25-J6.26 reservations and their sync mark
CALL val.g6_table('res.ReservationTypes', ARRAY['ReservationTypeID bigserial PRIMARY KEY', 'ReservationTypeDesc text',
  'ReservationPrefix text', 'ServiceVendorID int']);

CREATE OR REPLACE FUNCTION res.RetrieveReservationType(ReservationTypeID bigint DEFAULT NULL, ReservationPrefix text DEFAULT NULL,
  ServiceVendorID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT t.ReservationTypeID, t.ReservationTypeDesc, t.ReservationPrefix, t.ServiceVendorID FROM res.ReservationTypes t
    WHERE ($1 IS NULL OR t.ReservationTypeID = $1) AND ($2 IS NULL OR upper(t.ReservationPrefix) = upper(trim($2)))
      AND ($3 IS NULL OR t.ServiceVendorID = $3) ORDER BY t.ReservationTypeID;
  RETURN NEXT c;
END $$;

CALL val.g6_table('res.Reservations', ARRAY['ReservationID bigserial PRIMARY KEY', 'ReservationNumber text',
  'ReservationDate timestamp', 'ReturnDate timestamp', 'BookedDateTime timestamp', 'ArrivalDateTime timestamp',
  'CustomerFirstName text', 'CustomerLastName text', 'CustomerTitle text', 'License text', 'LicenseStateAbbrev text',
  'MakeID int', 'ModelID int', 'ColorID int', 'SpecialRateID int', 'IsPrePaid boolean DEFAULT false', 'PrePaidAmount numeric',
  'CCNumber text', 'CCExpDate text', 'CCToken text', 'CustomerEmailAddress text', 'Airline text', 'FlightNumber text',
  'AirlineDeparture text', 'FlightNumberDeparture text', 'FrequentFlyerNumber text', 'FrequentFlyerFirstName text',
  'FrequentFlyerLastName text', 'LotID text', 'MasterDriverID bigint', 'MasterVehicleID bigint', 'BarCode text',
  'CompanyID bigint', 'CompanyName text', 'MasterCompanyID bigint', 'MasterReservationID bigint', 'DriverID bigint',
  'VehicleID bigint', 'Status text', 'ParkingTransID bigint', 'IsSynced boolean DEFAULT false', 'SyncDateTime timestamp',
  'PropertyID int DEFAULT 1', 'UserName text']);

CREATE OR REPLACE FUNCTION res.RetrieveReservations(ReservationID bigint DEFAULT NULL, ReservationNumber text DEFAULT NULL,
  Barcode text DEFAULT NULL, MasterReservationID bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT * FROM res.Reservations r WHERE ($1 IS NULL OR r.ReservationID = $1) AND ($2 IS NULL OR r.ReservationNumber = $2)
    AND ($3 IS NULL OR r.BarCode = $3) AND ($4 IS NULL OR r.MasterReservationID = $4) ORDER BY r.ReservationID;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION res.RetrieveReservationsByLotID(LotID text DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT * FROM res.Reservations r WHERE r.LotID = $1 ORDER BY r.ReservationID;
  RETURN NEXT c;
END $$;

-- Called by both DAL variants: the fields only one of them sends keep their stored value on edit
-- when left off. A reservation number already on file answers ErrorNumber 100. The identity goes
-- back as text (@Identity is NVarChar(36)).
CREATE OR REPLACE FUNCTION res.AddUpdateOrDeleteReservations(ReservationID bigint DEFAULT NULL, ReservationNumber text DEFAULT NULL,
  ReservationDate timestamp DEFAULT NULL, BookedDateTime timestamp DEFAULT NULL, CustomerFirstName text DEFAULT NULL,
  CustomerLastName text DEFAULT NULL, CustomerTitle text DEFAULT NULL, License text DEFAULT NULL,
  LicenseStateAbbrev text DEFAULT NULL, MakeID int DEFAULT NULL, ModelID int DEFAULT NULL, ColorID int DEFAULT NULL,
  SpecialRateID int DEFAULT NULL, ReturnDate timestamp DEFAULT NULL, IsPrePaid boolean DEFAULT NULL,
  PrePaidAmount numeric DEFAULT NULL, CCNumber text DEFAULT NULL, CCExpDate text DEFAULT NULL,
  CustomerEmailAddress text DEFAULT NULL, Airline text DEFAULT NULL, FlightNumber text DEFAULT NULL,
  FrequentFlyerNumber text DEFAULT NULL, FrequentFlyerFirstName text DEFAULT NULL, FrequentFlyerLastName text DEFAULT NULL,
  LotID text DEFAULT NULL, MasterDriverID bigint DEFAULT NULL, MasterVehicleID bigint DEFAULT NULL, BarCode text DEFAULT NULL,
  AirlineDeparture text DEFAULT NULL, FlightNumberDeparture text DEFAULT NULL, CompanyID bigint DEFAULT NULL,
  CompanyName text DEFAULT NULL, ArrivalDateTime timestamp DEFAULT NULL, CCToken text DEFAULT NULL,
  MasterCompanyID bigint DEFAULT NULL, MasterReservationID bigint DEFAULT NULL, DriverID bigint DEFAULT NULL,
  VehicleID bigint DEFAULT NULL, Status text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity text DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF val.g6_status_text LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint; s val.g6_status;
BEGIN
  IF Action IN (1, 2) AND EXISTS (SELECT 1 FROM res.Reservations r WHERE r.ReservationNumber = ReservationNumber
      AND (Action = 1 OR r.ReservationID <> ReservationID)) THEN
    s := val.g6_err('res.AddUpdateOrDeleteReservations', 100, 'The reservation number is already on file.');
  ELSE
    BEGIN
      IF Action = 1 THEN
        INSERT INTO res.Reservations (ReservationNumber, ReservationDate, BookedDateTime, CustomerFirstName, CustomerLastName,
          CustomerTitle, License, LicenseStateAbbrev, MakeID, ModelID, ColorID, SpecialRateID, ReturnDate, IsPrePaid, PrePaidAmount,
          CCNumber, CCExpDate, CustomerEmailAddress, Airline, FlightNumber, FrequentFlyerNumber, FrequentFlyerFirstName,
          FrequentFlyerLastName, LotID, MasterDriverID, MasterVehicleID, BarCode, AirlineDeparture, FlightNumberDeparture,
          CompanyID, CompanyName, ArrivalDateTime, CCToken, MasterCompanyID, MasterReservationID, DriverID, VehicleID, Status,
          ParkingTransID, PropertyID, UserName)
        VALUES (ReservationNumber, ReservationDate, BookedDateTime, CustomerFirstName, CustomerLastName,
          CustomerTitle, License, LicenseStateAbbrev, MakeID, ModelID, ColorID, SpecialRateID, ReturnDate, COALESCE(IsPrePaid, false),
          PrePaidAmount, CCNumber, CCExpDate, CustomerEmailAddress, Airline, FlightNumber, FrequentFlyerNumber, FrequentFlyerFirstName,
          FrequentFlyerLastName, LotID, MasterDriverID, MasterVehicleID, BarCode, AirlineDeparture, FlightNumberDeparture,
          CompanyID, CompanyName, ArrivalDateTime, CCToken, MasterCompanyID, MasterReservationID, DriverID, VehicleID, Status,
          ParkingTransID, COALESCE(PropertyID, 1), UserName) RETURNING Reservations.ReservationID INTO id;
        n := 1;
      ELSIF Action = 2 THEN
        UPDATE res.Reservations r SET ReservationNumber = ReservationNumber, ReservationDate = ReservationDate,
          BookedDateTime = BookedDateTime, CustomerFirstName = CustomerFirstName, CustomerLastName = CustomerLastName,
          CustomerTitle = CustomerTitle, License = License, LicenseStateAbbrev = LicenseStateAbbrev, MakeID = MakeID,
          ModelID = ModelID, ColorID = ColorID, SpecialRateID = SpecialRateID, ReturnDate = ReturnDate,
          IsPrePaid = COALESCE(IsPrePaid, false), PrePaidAmount = PrePaidAmount, CCNumber = CCNumber, CCExpDate = CCExpDate,
          CustomerEmailAddress = CustomerEmailAddress, Airline = Airline, FlightNumber = FlightNumber,
          FrequentFlyerNumber = FrequentFlyerNumber, FrequentFlyerFirstName = FrequentFlyerFirstName,
          FrequentFlyerLastName = FrequentFlyerLastName, MasterDriverID = MasterDriverID, MasterVehicleID = MasterVehicleID,
          BarCode = BarCode, AirlineDeparture = AirlineDeparture, FlightNumberDeparture = FlightNumberDeparture,
          ArrivalDateTime = ArrivalDateTime, CCToken = CCToken, LotID = COALESCE(LotID, r.LotID),
          CompanyID = COALESCE(CompanyID, r.CompanyID), CompanyName = COALESCE(CompanyName, r.CompanyName),
          MasterCompanyID = COALESCE(MasterCompanyID, r.MasterCompanyID),
          MasterReservationID = COALESCE(MasterReservationID, r.MasterReservationID), DriverID = COALESCE(DriverID, r.DriverID),
          VehicleID = COALESCE(VehicleID, r.VehicleID), Status = COALESCE(Status, r.Status),
          ParkingTransID = COALESCE(ParkingTransID, r.ParkingTransID), IsSynced = false, UserName = UserName
        WHERE r.ReservationID = ReservationID;
        GET DIAGNOSTICS n = ROW_COUNT;
      ELSIF Action = 3 THEN
        DELETE FROM res.Reservations r WHERE CASE WHEN ReservationID > 0 THEN r.ReservationID = ReservationID
          ELSE r.ReservationNumber = ReservationNumber END;
        GET DIAGNOSTICS n = ROW_COUNT;
      END IF;
      s := val.g6_ok(n, id);
    EXCEPTION WHEN others THEN s := val.g6_fail('res.AddUpdateOrDeleteReservations', SQLSTATE, SQLERRM);
    END;
  END IF;
  RETURN NEXT ROW(s.ErrorNumber, s.ErrorSeverity, s.ErrorState, s.ErrorProcedure, s.ErrorLine, s.ErrorMessage, s.RowCount,
    s.Identity::text)::val.g6_status_text;
END $$;

-- Marks the reservation as synchronised (an edit clears the mark).
CREATE OR REPLACE FUNCTION res.UpdateReservationsWithSync(ReservationID bigint DEFAULT NULL) RETURNS SETOF val.g6_status
LANGUAGE sql AS $$
  WITH u AS (UPDATE res.Reservations r SET IsSynced = true, SyncDateTime = now() WHERE r.ReservationID = $1 RETURNING 1)
  SELECT (val.g6_ok(count(*))).* FROM u $$;

---------------------------------------------------------------------------------------------------
-- J6.27 Average retrieval (request to car retrieved) or delivery (retrieved to handed over) times,
-- in minutes, over the parking transactions that have both times: all of them, the last @Records
-- by request time, or those last @Records grouped by location.
CREATE OR REPLACE VIEW prk.g6_RetrievalTimes AS
  SELECT p.ParkingTransID, p.LocationID, p.PropertyID, p.RequestDateTime,
    extract(epoch FROM p.RetrievedDateTime - p.RequestDateTime) / 60 AS RetrievalMinutes,
    extract(epoch FROM p.DeliveredDateTime - p.RetrievedDateTime) / 60 AS DeliveryMinutes
  FROM val.ParkingTransactions p WHERE p.RequestDateTime IS NOT NULL AND p.RetrievedDateTime IS NOT NULL;

CREATE OR REPLACE FUNCTION prk.GetAverageRetrievalTime(PropertyID int DEFAULT NULL)
RETURNS TABLE (AverageMinutes numeric, NumberOfRecords int) LANGUAGE sql AS $$
  SELECT round(avg(t.RetrievalMinutes), 2), count(*)::int FROM prk.g6_RetrievalTimes t WHERE $1 IS NULL OR t.PropertyID = $1 $$;

CREATE OR REPLACE FUNCTION prk.g6_lastrecords(records int, delivery boolean, propertyid int)
RETURNS TABLE (LocationID int, Minutes numeric) LANGUAGE sql AS $$
  SELECT t.LocationID, CASE WHEN $2 THEN t.DeliveryMinutes ELSE t.RetrievalMinutes END FROM prk.g6_RetrievalTimes t
  WHERE ($3 IS NULL OR t.PropertyID = $3) AND (NOT $2 OR t.DeliveryMinutes IS NOT NULL)
  ORDER BY t.RequestDateTime DESC, t.ParkingTransID DESC LIMIT GREATEST(COALESCE($1, 10), 1) $$;

CREATE OR REPLACE FUNCTION prk.GetAverageRetrievalDeliveryTime(Records int DEFAULT NULL, RetrievalOrDelivery boolean DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS TABLE (AverageMinutes numeric, NumberOfRecords int) LANGUAGE sql AS $$
  SELECT round(avg(l.Minutes), 2), count(*)::int FROM prk.g6_lastrecords($1, COALESCE($2, false), $3) l $$;

CREATE OR REPLACE FUNCTION prk.GetAverageRetrievalDeliveryTimeByLocation(Records int DEFAULT NULL,
  RetrievalOrDelivery boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE (LocationID int, AverageMinutes numeric, NumberOfRecords int) LANGUAGE sql AS $$
  SELECT l.LocationID, round(avg(l.Minutes), 2), count(*)::int FROM prk.g6_lastrecords($1, COALESCE($2, false), $3) l
  GROUP BY l.LocationID ORDER BY l.LocationID $$;

-- J6.28 Service locations
CALL val.g6_table('val.ServiceLocations', ARRAY['ServiceLocationID serial PRIMARY KEY', 'ServiceLocationDesc text']);

CREATE OR REPLACE FUNCTION val.RetrieveServiceLocation() RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT s.ServiceLocationID, s.ServiceLocationDesc FROM val.ServiceLocations s ORDER BY s.ServiceLocationID;
  RETURN NEXT c;
END $$;

-- J6.29 Shared accounts
CALL val.g6_table('val.SharedAccounts', ARRAY['SharedAccountID serial PRIMARY KEY', 'SharedAccountDesc text', 'FirstName text',
  'LastName text', 'Address1 text', 'Address2 text', 'City text', 'StateAbbrev text', 'ZipCode text', 'Phone text',
  'Email text', 'AccessTimeZoneID int', 'MaximumConcurrentVehiclesOnProperty int', 'DoNotUseTimeZone boolean DEFAULT false',
  'PropertyID int DEFAULT 1', 'UserName text']);

CREATE OR REPLACE FUNCTION val.RetrieveSharedAccounts(SharedAccountID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT a.SharedAccountID, a.SharedAccountDesc, a.FirstName, a.LastName, a.Address1, a.Address2, a.City,
      a.StateAbbrev, a.ZipCode, a.Phone, a.Email, a.AccessTimeZoneID, a.MaximumConcurrentVehiclesOnProperty, a.DoNotUseTimeZone
    FROM val.SharedAccounts a WHERE ($1 IS NULL OR a.SharedAccountID = $1) AND ($2 IS NULL OR a.PropertyID = $2)
    ORDER BY a.SharedAccountID;
  RETURN NEXT c;
END $$;

-- A description left off keeps the stored one on edit.
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteSharedAccounts(SharedAccountID int DEFAULT NULL, SharedAccountDesc text DEFAULT NULL,
  FirstName text DEFAULT NULL, LastName text DEFAULT NULL, Address1 text DEFAULT NULL, Address2 text DEFAULT NULL,
  City text DEFAULT NULL, StateAbbrev text DEFAULT NULL, ZipCode text DEFAULT NULL, Phone text DEFAULT NULL,
  Email text DEFAULT NULL, AccessTimeZoneID int DEFAULT NULL, MaximumConcurrentVehiclesOnProperty int DEFAULT NULL,
  DoNotUseTimeZone boolean DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF val.g6_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int := 0; id bigint;
BEGIN
  IF Action = 1 THEN
    INSERT INTO val.SharedAccounts (SharedAccountDesc, FirstName, LastName, Address1, Address2, City, StateAbbrev, ZipCode, Phone,
      Email, AccessTimeZoneID, MaximumConcurrentVehiclesOnProperty, DoNotUseTimeZone, PropertyID, UserName)
    VALUES (SharedAccountDesc, FirstName, LastName, Address1, Address2, City, StateAbbrev, ZipCode, Phone, Email, AccessTimeZoneID,
      MaximumConcurrentVehiclesOnProperty, COALESCE(DoNotUseTimeZone, false), COALESCE(PropertyID, 1), UserName)
    RETURNING SharedAccounts.SharedAccountID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE val.SharedAccounts a SET SharedAccountDesc = COALESCE(SharedAccountDesc, a.SharedAccountDesc), FirstName = FirstName,
      LastName = LastName, Address1 = Address1, Address2 = Address2, City = City, StateAbbrev = StateAbbrev, ZipCode = ZipCode,
      Phone = Phone, Email = Email, AccessTimeZoneID = AccessTimeZoneID,
      MaximumConcurrentVehiclesOnProperty = MaximumConcurrentVehiclesOnProperty,
      DoNotUseTimeZone = COALESCE(DoNotUseTimeZone, false), UserName = UserName
    WHERE a.SharedAccountID = SharedAccountID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM val.SharedAccounts a WHERE a.SharedAccountID = SharedAccountID;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN NEXT val.g6_ok(n, id);
EXCEPTION WHEN others THEN RETURN NEXT val.g6_fail('val.AddUpdateOrDeleteSharedAccounts', SQLSTATE, SQLERRM);
END $$;
