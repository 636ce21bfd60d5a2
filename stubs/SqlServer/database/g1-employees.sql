-- Stands in for the SQL Server database (ALRIRIX) of the employee jobs (group 1, J1.1-J1.12,
-- EmployeesHandler): the tables and stored procedures they call, written for PostgreSQL, loaded
-- after 00-base.sql. Writes answer one status row (ErrorNumber ... ErrorMessage, RowCount,
-- Identity); the stand-in copies RowCount and Identity into the output parameters. A write's
-- failure (an unknown @Action too) comes back as that row with ErrorNumber 2627 (duplicate key)
-- or 50000. Filters left off or NULL match all; @PropertyID (sent only above 1) filters by site.
-- Employee actions: ActionType 1 = parked a vehicle, 2 = brought one to the front (a retrieval).
-- An employee is clocked in while a time record of theirs has a StartDateTime and no EndDateTime.

CREATE TYPE prk.g1_status AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity int);
CREATE OR REPLACE FUNCTION prk.g1_ok(rc bigint, id bigint DEFAULT NULL) RETURNS SETOF prk.g1_status
LANGUAGE sql AS $$ SELECT 0, 0, 0, NULL::text, 0, NULL::text, rc::int, id::int $$;
CREATE OR REPLACE FUNCTION prk.g1_err(proc text, state text, msg text) RETURNS SETOF prk.g1_status
LANGUAGE sql AS $$ SELECT CASE WHEN state = '23505' THEN 2627 ELSE 50000 END, 16, 1, proc, 1, msg, 0, NULL::int $$;

-- Tables other groups may share: employees, their types, time records and actions.
CREATE TABLE IF NOT EXISTS prk.Employees (EmployeeID serial PRIMARY KEY);
ALTER TABLE prk.Employees ADD COLUMN IF NOT EXISTS EmployeeNumber text, ADD COLUMN IF NOT EXISTS FirstName text,
  ADD COLUMN IF NOT EXISTS LastName text, ADD COLUMN IF NOT EXISTS Title text, ADD COLUMN IF NOT EXISTS PrimaryPhone text,
  ADD COLUMN IF NOT EXISTS SecondaryPhone text, ADD COLUMN IF NOT EXISTS Email text, ADD COLUMN IF NOT EXISTS AddressLine1 text,
  ADD COLUMN IF NOT EXISTS AddressLine2 text, ADD COLUMN IF NOT EXISTS City text, ADD COLUMN IF NOT EXISTS StateAbbrev text,
  ADD COLUMN IF NOT EXISTS PostalCode text, ADD COLUMN IF NOT EXISTS PictureFilePath text,
  ADD COLUMN IF NOT EXISTS EmployeeTypeID int, ADD COLUMN IF NOT EXISTS ShiftID int, ADD COLUMN IF NOT EXISTS StartDate timestamp,
  ADD COLUMN IF NOT EXISTS EndDate timestamp, ADD COLUMN IF NOT EXISTS IsAvailable boolean DEFAULT false,
  ADD COLUMN IF NOT EXISTS Delete boolean DEFAULT false, ADD COLUMN IF NOT EXISTS UserID int,
  ADD COLUMN IF NOT EXISTS CreationDateTime timestamp, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
CREATE TABLE IF NOT EXISTS prk.Employee_Types (EmployeeTypeID serial PRIMARY KEY);
ALTER TABLE prk.Employee_Types ADD COLUMN IF NOT EXISTS EmployeeTypeDesc text,
  ADD COLUMN IF NOT EXISTS IsRequiredTicket boolean DEFAULT false, ADD COLUMN IF NOT EXISTS IsOpenGate boolean DEFAULT false,
  ADD COLUMN IF NOT EXISTS IsRequiredTakePicture boolean DEFAULT false, ADD COLUMN IF NOT EXISTS Cashier boolean DEFAULT false,
  ADD COLUMN IF NOT EXISTS IsPassbackControlled boolean DEFAULT false, ADD COLUMN IF NOT EXISTS Username text;
CREATE TABLE IF NOT EXISTS prk.Employee_Time (ShiftID serial PRIMARY KEY);
ALTER TABLE prk.Employee_Time ADD COLUMN IF NOT EXISTS ShiftNumber int, ADD COLUMN IF NOT EXISTS EmployeeID int,
  ADD COLUMN IF NOT EXISTS LocationID int, ADD COLUMN IF NOT EXISTS StartDateTime timestamp,
  ADD COLUMN IF NOT EXISTS EndDateTime timestamp, ADD COLUMN IF NOT EXISTS StartBreak1 timestamp,
  ADD COLUMN IF NOT EXISTS EndBreak1 timestamp, ADD COLUMN IF NOT EXISTS StartBreak2 timestamp,
  ADD COLUMN IF NOT EXISTS EndBreak2 timestamp, ADD COLUMN IF NOT EXISTS StartBreak3 timestamp,
  ADD COLUMN IF NOT EXISTS EndBreak3 timestamp, ADD COLUMN IF NOT EXISTS TotalWorkHours float8,
  ADD COLUMN IF NOT EXISTS Tips float8, ADD COLUMN IF NOT EXISTS TotalParks int, ADD COLUMN IF NOT EXISTS TotalPulls int,
  ADD COLUMN IF NOT EXISTS AreaID int, ADD COLUMN IF NOT EXISTS Username text, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
CREATE TABLE IF NOT EXISTS prk.Employee_Actions (EmployeeActionID serial PRIMARY KEY);
ALTER TABLE prk.Employee_Actions ADD COLUMN IF NOT EXISTS EmployeeID int, ADD COLUMN IF NOT EXISTS ParkingTransID int,
  ADD COLUMN IF NOT EXISTS ActionDateTime timestamp, ADD COLUMN IF NOT EXISTS ActionType numeric,
  ADD COLUMN IF NOT EXISTS Username text, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
-- Session keys (read by J1.10, written by J1.18).
CREATE TABLE IF NOT EXISTS syst.SessionKeys (UserID int, ApplicationID int, PRIMARY KEY (UserID, ApplicationID));
ALTER TABLE syst.SessionKeys ADD COLUMN IF NOT EXISTS SessionKey text, ADD COLUMN IF NOT EXISTS MAC text,
  ADD COLUMN IF NOT EXISTS AuthorizationToken text, ADD COLUMN IF NOT EXISTS CreationDateTime timestamp;

-- J1.1 Employee actions
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_Actions(EmployeeActionID int DEFAULT NULL, EmployeeID int DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.Employee_Actions LANGUAGE sql AS $$
  SELECT * FROM prk.Employee_Actions a WHERE ($1 IS NULL OR a.EmployeeActionID = $1) AND ($2 IS NULL OR a.EmployeeID = $2)
    AND ($3 IS NULL OR a.PropertyID = $3) ORDER BY a.EmployeeActionID $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEmployee_Actions(EmployeeActionID int DEFAULT NULL, EmployeeID int DEFAULT NULL,
  ParkingTransID int DEFAULT NULL, ActionDateTime timestamp DEFAULT NULL, ActionType numeric DEFAULT NULL,
  Username text DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL)
RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.Employee_Actions AS a (EmployeeID, ParkingTransID, ActionDateTime, ActionType, Username, PropertyID)
    VALUES (EmployeeID, ParkingTransID, COALESCE(ActionDateTime, localtimestamp), ActionType, Username, COALESCE(PropertyID, 1))
    RETURNING a.EmployeeActionID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.Employee_Actions a SET EmployeeID = EmployeeID, ParkingTransID = ParkingTransID,
      ActionDateTime = COALESCE(ActionDateTime, a.ActionDateTime), ActionType = ActionType,
      Username = COALESCE(Username, a.Username) WHERE a.EmployeeActionID = EmployeeActionID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.Employee_Actions a WHERE a.EmployeeActionID = EmployeeActionID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddUpdateOrDeleteEmployee_Actions', SQLSTATE, SQLERRM);
END $$;

-- J1.2 Shift definitions
CREATE TABLE prk.Employee_Shifts (ShiftNumber serial PRIMARY KEY, StartTime text, EndTime text, Description text,
  Username text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_Shifts(ShiftNumber int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employee_Shifts LANGUAGE sql AS $$
  SELECT * FROM prk.Employee_Shifts s WHERE ($1 IS NULL OR s.ShiftNumber = $1) AND ($2 IS NULL OR s.PropertyID = $2)
  ORDER BY s.ShiftNumber $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEmployee_Shifts(ShiftNumber int DEFAULT NULL, StartTime text DEFAULT NULL,
  EndTime text DEFAULT NULL, Description text DEFAULT NULL, Username text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.Employee_Shifts AS s (StartTime, EndTime, Description, Username, PropertyID)
    VALUES (StartTime, EndTime, Description, Username, COALESCE(PropertyID, 1)) RETURNING s.ShiftNumber INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.Employee_Shifts s SET StartTime = StartTime, EndTime = EndTime, Description = Description,
      Username = COALESCE(Username, s.Username) WHERE s.ShiftNumber = ShiftNumber;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.Employee_Shifts s WHERE s.ShiftNumber = ShiftNumber;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddUpdateOrDeleteEmployee_Shifts', SQLSTATE, SQLERRM);
END $$;

-- J1.3-J1.5 Employee time records, their edit log, clocked-in employees by location
CREATE TABLE prk.Employee_Time_Log (LogID serial PRIMARY KEY, ShiftID int, FieldChanged text, PreviousValue text,
  NewValue text, Reason text, Username text, LogDateTime timestamp DEFAULT localtimestamp, PropertyID int DEFAULT 1);

-- The time records, then the edit log of those records.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_Time(ShiftID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE t refcursor; l refcursor;
BEGIN
  OPEN t FOR SELECT * FROM prk.Employee_Time x WHERE ($1 IS NULL OR x.ShiftID = $1) AND ($2 IS NULL OR x.PropertyID = $2)
    ORDER BY x.ShiftID;
  RETURN NEXT t;
  OPEN l FOR SELECT g.* FROM prk.Employee_Time_Log g JOIN prk.Employee_Time x ON x.ShiftID = g.ShiftID
    WHERE ($1 IS NULL OR x.ShiftID = $1) AND ($2 IS NULL OR x.PropertyID = $2) ORDER BY g.LogID;
  RETURN NEXT l;
END $$;

-- FilterField names a column (EmployeeID, LocationID, ...) that must equal FilterValue; CurrentView
-- 'Open' keeps the records still open (no EndDateTime), 'Closed' the others, anything else all.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_TimeByFilter(FilterField text DEFAULT NULL, FilterValue text DEFAULT NULL,
  CurrentView text DEFAULT NULL, PropertyID int DEFAULT NULL) RETURNS SETOF prk.Employee_Time LANGUAGE sql AS $$
  SELECT * FROM prk.Employee_Time x WHERE (NULLIF($1, '') IS NULL OR to_jsonb(x) ->> lower($1) = $2)
    AND CASE lower(COALESCE($3, '')) WHEN 'open' THEN x.EndDateTime IS NULL WHEN 'closed' THEN x.EndDateTime IS NOT NULL
        ELSE true END
    AND ($4 IS NULL OR x.PropertyID = $4) ORDER BY x.ShiftID $$;

-- The employee's records, the open (current) one first, then the latest.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_TimeByEmployeeID(EmployeeID int DEFAULT NULL)
RETURNS SETOF prk.Employee_Time LANGUAGE sql AS $$
  SELECT * FROM prk.Employee_Time x WHERE x.EmployeeID = $1
  ORDER BY (x.EndDateTime IS NULL) DESC, x.StartDateTime DESC NULLS LAST, x.ShiftID DESC $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEmployee_Time(ShiftID int DEFAULT NULL, ShiftNumber int DEFAULT NULL,
  EmployeeID int DEFAULT NULL, LocationID int DEFAULT NULL, StartDateTime timestamp DEFAULT NULL,
  EndDateTime timestamp DEFAULT NULL, StartBreak1 timestamp DEFAULT NULL, EndBreak1 timestamp DEFAULT NULL,
  StartBreak2 timestamp DEFAULT NULL, EndBreak2 timestamp DEFAULT NULL, StartBreak3 timestamp DEFAULT NULL,
  EndBreak3 timestamp DEFAULT NULL, TotalWorkHours float8 DEFAULT NULL, Tips float8 DEFAULT NULL, TotalParks int DEFAULT NULL,
  TotalPulls int DEFAULT NULL, AreaID int DEFAULT NULL, Username text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.Employee_Time AS x (ShiftNumber, EmployeeID, LocationID, StartDateTime, EndDateTime, StartBreak1, EndBreak1,
      StartBreak2, EndBreak2, StartBreak3, EndBreak3, TotalWorkHours, Tips, TotalParks, TotalPulls, AreaID, Username, PropertyID)
    VALUES (ShiftNumber, EmployeeID, LocationID, StartDateTime, EndDateTime, StartBreak1, EndBreak1, StartBreak2, EndBreak2,
      StartBreak3, EndBreak3, TotalWorkHours, Tips, TotalParks, TotalPulls, AreaID, Username, COALESCE(PropertyID, 1))
    RETURNING x.ShiftID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.Employee_Time x SET ShiftNumber = ShiftNumber, EmployeeID = EmployeeID, LocationID = LocationID,
      StartDateTime = StartDateTime, EndDateTime = EndDateTime, StartBreak1 = StartBreak1, EndBreak1 = EndBreak1,
      StartBreak2 = StartBreak2, EndBreak2 = EndBreak2, StartBreak3 = StartBreak3, EndBreak3 = EndBreak3,
      TotalWorkHours = TotalWorkHours, Tips = Tips, TotalParks = TotalParks, TotalPulls = TotalPulls, AreaID = AreaID,
      Username = COALESCE(Username, x.Username) WHERE x.ShiftID = ShiftID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.Employee_Time x WHERE x.ShiftID = ShiftID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddUpdateOrDeleteEmployee_Time', SQLSTATE, SQLERRM);
END $$;

-- An entry for a time record that does not exist is refused.
CREATE OR REPLACE FUNCTION prk.AddEmployee_Time_Log(ShiftID int DEFAULT NULL, FieldChanged text DEFAULT NULL,
  PreviousValue text DEFAULT NULL, NewValue text DEFAULT NULL, Reason text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Username text DEFAULT NULL) RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int;
BEGIN
  INSERT INTO prk.Employee_Time_Log (ShiftID, FieldChanged, PreviousValue, NewValue, Reason, Username, PropertyID)
  SELECT x.ShiftID, FieldChanged, PreviousValue, NewValue, Reason, Username, COALESCE(PropertyID, 1)
  FROM prk.Employee_Time x WHERE x.ShiftID = ShiftID;
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddEmployee_Time_Log', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveEmployees_ClockedInByLocation(PropertyID int DEFAULT NULL)
RETURNS TABLE("LocationID" int, "EmployeeID" int, "EmployeeNumber" text, "FirstName" text, "LastName" text,
  "ShiftID" int, "StartDateTime" timestamp, "AreaID" int) LANGUAGE sql AS $$
  SELECT x.LocationID, e.EmployeeID, e.EmployeeNumber, e.FirstName, e.LastName, x.ShiftID, x.StartDateTime, x.AreaID
  FROM prk.Employee_Time x JOIN prk.Employees e ON e.EmployeeID = x.EmployeeID
  WHERE x.StartDateTime IS NOT NULL AND x.EndDateTime IS NULL AND ($1 IS NULL OR x.PropertyID = $1)
  ORDER BY x.LocationID, e.LastName, e.FirstName, x.ShiftID $$;

-- J1.6 Employee types
CREATE OR REPLACE FUNCTION prk.RetrieveEmployee_Types(EmployeeTypeID int DEFAULT NULL)
RETURNS SETOF prk.Employee_Types LANGUAGE sql AS $$
  SELECT * FROM prk.Employee_Types t WHERE $1 IS NULL OR t.EmployeeTypeID = $1 ORDER BY t.EmployeeTypeID $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEmployee_Types(EmployeeTypeID int DEFAULT NULL, EmployeeTypeDesc text DEFAULT NULL,
  IsRequiredTicket boolean DEFAULT NULL, IsOpenGate boolean DEFAULT NULL, IsRequiredTakePicture boolean DEFAULT NULL,
  Cashier boolean DEFAULT NULL, IsPassbackControlled boolean DEFAULT NULL, Username text DEFAULT NULL, Action int DEFAULT NULL)
RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.Employee_Types AS t (EmployeeTypeDesc, IsRequiredTicket, IsOpenGate, IsRequiredTakePicture, Cashier,
      IsPassbackControlled, Username)
    VALUES (EmployeeTypeDesc, COALESCE(IsRequiredTicket, false), COALESCE(IsOpenGate, false),
      COALESCE(IsRequiredTakePicture, false), COALESCE(Cashier, false), COALESCE(IsPassbackControlled, false), Username)
    RETURNING t.EmployeeTypeID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.Employee_Types t SET EmployeeTypeDesc = EmployeeTypeDesc, IsRequiredTicket = COALESCE(IsRequiredTicket, false),
      IsOpenGate = COALESCE(IsOpenGate, false), IsRequiredTakePicture = COALESCE(IsRequiredTakePicture, false),
      Cashier = COALESCE(Cashier, false), IsPassbackControlled = COALESCE(IsPassbackControlled, false),
      Username = COALESCE(Username, t.Username) WHERE t.EmployeeTypeID = EmployeeTypeID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.Employee_Types t WHERE t.EmployeeTypeID = EmployeeTypeID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddUpdateOrDeleteEmployee_Types', SQLSTATE, SQLERRM);
END $$;

-- J1.7-J1.9 Employees. Text filters match from the start of the value, without case. Then the
-- number of rows found as pRecordCount, for the output parameter.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployees(EmployeeID int DEFAULT NULL, FirstName text DEFAULT NULL,
  LastName text DEFAULT NULL, EmployeeNumber text DEFAULT NULL, EmployeeTypeID int DEFAULT NULL, ShiftID int DEFAULT NULL,
  Title text DEFAULT NULL, PrimaryPhone text DEFAULT NULL, Deleted boolean DEFAULT NULL, Available boolean DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor; n refcursor; ids int[];
BEGIN
  SELECT coalesce(array_agg(e.EmployeeID), '{}') INTO ids FROM prk.Employees e
    WHERE ($1 IS NULL OR e.EmployeeID = $1) AND ($2 IS NULL OR e.FirstName ILIKE $2 || '%')
      AND ($3 IS NULL OR e.LastName ILIKE $3 || '%') AND ($4 IS NULL OR e.EmployeeNumber = $4)
      AND ($5 IS NULL OR e.EmployeeTypeID = $5) AND ($6 IS NULL OR e.ShiftID = $6) AND ($7 IS NULL OR e.Title ILIKE $7 || '%')
      AND ($8 IS NULL OR e.PrimaryPhone ILIKE $8 || '%') AND ($9 IS NULL OR e.Delete = $9)
      AND ($10 IS NULL OR e.IsAvailable = $10) AND ($11 IS NULL OR e.PropertyID = $11);
  OPEN c FOR SELECT e.* FROM prk.Employees e WHERE e.EmployeeID = ANY(ids) ORDER BY e.LastName, e.FirstName, e.EmployeeID;
  RETURN NEXT c;
  OPEN n FOR SELECT cardinality(ids) AS "pRecordCount";
  RETURN NEXT n;
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveEmployeesByEmployeeType(EmployeeTypeID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employees LANGUAGE sql AS $$
  SELECT * FROM prk.Employees e WHERE ($1 IS NULL OR e.EmployeeTypeID = $1) AND ($2 IS NULL OR e.PropertyID = $2)
  ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;

-- FilterField names a column (LastName, City, ...) whose value must start with FilterValue.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployeesByFilter(FilterField text DEFAULT NULL, FilterValue text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.Employees LANGUAGE sql AS $$
  SELECT * FROM prk.Employees e WHERE (NULLIF($1, '') IS NULL OR to_jsonb(e) ->> lower($1) ILIKE COALESCE($2, '') || '%')
    AND ($3 IS NULL OR e.PropertyID = $3) ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;

-- The employees (not deleted) that hold an employee number; the same lookup in both schemas.
CREATE OR REPLACE FUNCTION val.LookupEmployeeByEmployeeNumber(EmployeeNumber text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employees LANGUAGE sql AS $$
  SELECT * FROM prk.Employees e WHERE e.EmployeeNumber = $1 AND NOT e.Delete AND ($2 IS NULL OR e.PropertyID = $2)
  ORDER BY e.EmployeeID $$;
CREATE OR REPLACE FUNCTION prk.LookupEmployeeByEmployeeNumber(EmployeeNumber text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employees LANGUAGE sql AS $$ SELECT * FROM val.LookupEmployeeByEmployeeNumber($1, $2) $$;

-- ForSearch: every employee not deleted, trimmed for searching; otherwise the available ones.
CREATE OR REPLACE FUNCTION prk.RetrieveAvailableOrAllEmployees(PropertyID int DEFAULT NULL, ForSearch boolean DEFAULT NULL)
RETURNS TABLE("EmployeeID" int, "EmployeeNumber" text, "FirstName" text, "LastName" text) LANGUAGE sql AS $$
  SELECT e.EmployeeID, e.EmployeeNumber, e.FirstName, e.LastName FROM prk.Employees e
  WHERE NOT e.Delete AND (COALESCE($2, false) OR e.IsAvailable) AND ($1 IS NULL OR e.PropertyID = $1)
  ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;

-- J1.8 Available / clocked-in employees (neither list holds deleted employees)
CREATE OR REPLACE FUNCTION prk.RetrieveAvailableEmployees(PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employees LANGUAGE sql AS $$
  SELECT * FROM prk.Employees e WHERE e.IsAvailable AND NOT e.Delete AND ($1 IS NULL OR e.PropertyID = $1)
  ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveEmployeesClockedIn(PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Employees LANGUAGE sql AS $$
  SELECT * FROM prk.Employees e WHERE NOT e.Delete AND ($1 IS NULL OR e.PropertyID = $1)
    AND EXISTS (SELECT 1 FROM prk.Employee_Time x WHERE x.EmployeeID = e.EmployeeID AND x.StartDateTime IS NOT NULL
                AND x.EndDateTime IS NULL)
  ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;

-- Action 1 adds, 2 updates, 3 marks deleted, 4 removes the row.
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEmployees(EmployeeID int DEFAULT NULL, EmployeeNumber text DEFAULT NULL,
  FirstName text DEFAULT NULL, LastName text DEFAULT NULL, Title text DEFAULT NULL, PrimaryPhone text DEFAULT NULL,
  SecondaryPhone text DEFAULT NULL, Email text DEFAULT NULL, AddressLine1 text DEFAULT NULL, AddressLine2 text DEFAULT NULL,
  City text DEFAULT NULL, StateAbbrev text DEFAULT NULL, PostalCode text DEFAULT NULL, PictureFilePath text DEFAULT NULL,
  EmployeeTypeID int DEFAULT NULL, ShiftID int DEFAULT NULL, StartDate timestamp DEFAULT NULL, EndDate timestamp DEFAULT NULL,
  IsAvailable boolean DEFAULT NULL, Delete boolean DEFAULT NULL, UserID int DEFAULT NULL,
  CreationDateTime timestamp DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL)
RETURNS SETOF prk.g1_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE rc int := 0; id int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.Employees AS e (EmployeeNumber, FirstName, LastName, Title, PrimaryPhone, SecondaryPhone, Email,
      AddressLine1, AddressLine2, City, StateAbbrev, PostalCode, PictureFilePath, EmployeeTypeID, ShiftID, StartDate, EndDate,
      IsAvailable, Delete, UserID, CreationDateTime, PropertyID)
    VALUES (EmployeeNumber, FirstName, LastName, Title, PrimaryPhone, SecondaryPhone, Email, AddressLine1, AddressLine2, City,
      StateAbbrev, PostalCode, PictureFilePath, EmployeeTypeID, ShiftID, StartDate, EndDate, COALESCE(IsAvailable, false),
      COALESCE(Delete, false), UserID, COALESCE(CreationDateTime, localtimestamp), COALESCE(PropertyID, 1))
    RETURNING e.EmployeeID INTO id;
    rc := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.Employees e SET EmployeeNumber = EmployeeNumber, FirstName = FirstName, LastName = LastName, Title = Title,
      PrimaryPhone = PrimaryPhone, SecondaryPhone = SecondaryPhone, Email = Email, AddressLine1 = AddressLine1,
      AddressLine2 = AddressLine2, City = City, StateAbbrev = StateAbbrev, PostalCode = PostalCode,
      PictureFilePath = PictureFilePath, EmployeeTypeID = EmployeeTypeID, ShiftID = ShiftID, StartDate = StartDate,
      EndDate = EndDate, IsAvailable = COALESCE(IsAvailable, e.IsAvailable), Delete = COALESCE(Delete, e.Delete),
      UserID = UserID WHERE e.EmployeeID = EmployeeID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 3 THEN
    UPDATE prk.Employees e SET Delete = true WHERE e.EmployeeID = EmployeeID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF Action = 4 THEN
    DELETE FROM prk.Employees e WHERE e.EmployeeID = EmployeeID;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown @Action %', Action;
  END IF;
  RETURN QUERY SELECT * FROM prk.g1_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g1_err('AddUpdateOrDeleteEmployees', SQLSTATE, SQLERRM);
END $$;

-- J1.10 The employee whose user holds the session key (ApplicationID 0 or NULL: any application)
CREATE OR REPLACE FUNCTION val.RetrieveEmployeeIDBySessionKey(SessionKey text DEFAULT NULL, ApplicationID int DEFAULT NULL)
RETURNS TABLE("EmployeeID" int) LANGUAGE sql AS $$
  SELECT e.EmployeeID FROM syst.SessionKeys s JOIN prk.Employees e ON e.UserID = s.UserID
  WHERE s.SessionKey = $1 AND (COALESCE($2, 0) = 0 OR s.ApplicationID = $2) AND NOT e.Delete
  ORDER BY e.EmployeeID LIMIT 1 $$;

-- J1.11 Fronts (ActionType 2) the employee has made since clocking in; 0 when not clocked in.
CREATE OR REPLACE FUNCTION prk.RetrieveEmployeeCurrentNumberOfFronts(EmployeeID int DEFAULT NULL)
RETURNS TABLE("TotalFronts" int) LANGUAGE sql AS $$
  SELECT count(*)::int FROM prk.Employee_Actions a WHERE a.EmployeeID = $1 AND a.ActionType = 2
    AND a.ActionDateTime >= (SELECT max(x.StartDateTime) FROM prk.Employee_Time x WHERE x.EmployeeID = $1
                             AND x.EndDateTime IS NULL) $$;

-- J1.12 Today's performance from the employee actions: vehicles parked (1) and retrieved (2) per
-- hour, and per employee; RequestLocationIDs ('-1' = all) keeps the actions made during a time
-- record at one of those locations (a comma-separated list).
CREATE OR REPLACE FUNCTION prk.g1_vehicles_by_hour(kind int, prop int) RETURNS TABLE("Hour" int, "TotalVehicles" int)
LANGUAGE sql AS $$
  SELECT extract(hour FROM a.ActionDateTime)::int, count(DISTINCT a.ParkingTransID)::int FROM prk.Employee_Actions a
  WHERE a.ActionType = kind AND a.ActionDateTime >= current_date AND a.ActionDateTime < current_date + 1
    AND (prop IS NULL OR a.PropertyID = prop) GROUP BY 1 ORDER BY 1 $$;
CREATE OR REPLACE FUNCTION val.GetParkedVehiclesByHour(PropertyID int DEFAULT NULL)
RETURNS TABLE("Hour" int, "TotalVehicles" int) LANGUAGE sql AS $$ SELECT * FROM prk.g1_vehicles_by_hour(1, $1) $$;
CREATE OR REPLACE FUNCTION val.GetRetrievedVehiclesByHour(PropertyID int DEFAULT NULL)
RETURNS TABLE("Hour" int, "TotalVehicles" int) LANGUAGE sql AS $$ SELECT * FROM prk.g1_vehicles_by_hour(2, $1) $$;

CREATE OR REPLACE FUNCTION prk.RetrieveEmployeePerformance(RequestLocationIDs text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE("EmployeeID" int, "EmployeeNumber" text, "FirstName" text, "LastName" text, "TotalParks" int,
  "TotalRetrievals" int) LANGUAGE sql AS $$
  SELECT e.EmployeeID, e.EmployeeNumber, e.FirstName, e.LastName, (count(*) FILTER (WHERE a.ActionType = 1))::int,
    (count(*) FILTER (WHERE a.ActionType = 2))::int
  FROM prk.Employee_Actions a JOIN prk.Employees e ON e.EmployeeID = a.EmployeeID
  WHERE a.ActionDateTime >= current_date AND a.ActionDateTime < current_date + 1 AND ($2 IS NULL OR a.PropertyID = $2)
    AND (COALESCE(NULLIF(trim($1), ''), '-1') = '-1' OR EXISTS (SELECT 1 FROM prk.Employee_Time x
      WHERE x.EmployeeID = a.EmployeeID AND x.LocationID = ANY (string_to_array($1, ',')::int[])
        AND a.ActionDateTime >= x.StartDateTime AND (x.EndDateTime IS NULL OR a.ActionDateTime <= x.EndDateTime)))
  GROUP BY e.EmployeeID, e.EmployeeNumber, e.FirstName, e.LastName ORDER BY e.LastName, e.FirstName, e.EmployeeID $$;
