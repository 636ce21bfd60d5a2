-- Stands in for the SQL Server database of the parking jobs (group 3, ParkingHandler): the
-- tables and stored procedures J3.1-J3.20 call, written for PostgreSQL. Loaded after 00-base.sql.
-- Writes answer one status row (ErrorNumber ... ErrorMessage, RowCount, Identity); the stand-in
-- copies RowCount and Identity into the output parameters. Filters left off or NULL match all.

-- The status row of every write; a failure becomes ErrorNumber 2627 (duplicate key) or 50000.
CREATE TYPE prk.g3_status AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity int);
CREATE OR REPLACE FUNCTION prk.g3_ok(rc bigint, id bigint = NULL) RETURNS SETOF prk.g3_status
LANGUAGE sql AS $$ SELECT 0, 0, 0, NULL::text, 0, NULL::text, rc::int, id::int $$;
CREATE OR REPLACE FUNCTION prk.g3_err(proc text, state text, msg text, errno int = NULL) RETURNS SETOF prk.g3_status
LANGUAGE sql AS $$ SELECT COALESCE(errno, CASE WHEN state = '23505' THEN 2627 ELSE 50000 END), 16, 1, proc, 1, msg, 0, NULL::int $$;
-- Action 1 inserts a row of tbl from vals, 2 updates the row whose key is id with the values given
-- (those left NULL keep theirs), 3 deletes it; answers the status row with the new key on insert.
CREATE OR REPLACE FUNCTION prk.g3_write(proc text, tbl text, keycol text, id bigint, action int, vals jsonb)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; nid bigint; cols text; sets text; k text := lower(keycol);
  v jsonb := (SELECT jsonb_object_agg(lower(key), value) FROM jsonb_each(jsonb_strip_nulls(vals)));
BEGIN
  SELECT string_agg(quote_ident(c), ', '), string_agg(format('%I = r.%I', c, c), ', ') INTO cols, sets FROM jsonb_object_keys(v) c;
  IF action = 1 THEN
    EXECUTE format('INSERT INTO %s (%s) SELECT %s FROM jsonb_populate_record(NULL::%s, $1) r RETURNING %I',
      tbl, cols, cols, tbl, k) INTO nid USING v;
    rc := 1;
  ELSIF action = 2 THEN
    EXECUTE format('UPDATE %s t SET %s FROM jsonb_populate_record(NULL::%s, $1) r WHERE t.%I = $2',
      tbl, COALESCE(sets, format('%I = t.%I', k, k)), tbl, k) USING v, id;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF action = 3 THEN
    EXECUTE format('DELETE FROM %s t WHERE t.%I = $1', tbl, k) USING id;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, nid);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err(proc, SQLSTATE, SQLERRM);
END $$;

-- Shared with other groups: devices (G4), contract parkers' access groups (G6), employees (G1).
CREATE TABLE IF NOT EXISTS syst.Devices (DeviceID int PRIMARY KEY);
ALTER TABLE syst.Devices ADD COLUMN IF NOT EXISTS DeviceName text;
CREATE TABLE IF NOT EXISTS val.ContractParkerAccessGroups (ContractParkerID bigint, AccessGroupID int);
CREATE TABLE IF NOT EXISTS prk.Employees (EmployeeID int PRIMARY KEY);
ALTER TABLE prk.Employees ADD COLUMN IF NOT EXISTS FirstName text;
ALTER TABLE prk.Employees ADD COLUMN IF NOT EXISTS LastName text;

-- J3.1 Access groups and their devices
CREATE TABLE prk.AccessGroups (AccessGroupID serial PRIMARY KEY, AccessGroupDesc text, PropertyID int DEFAULT 1);
CREATE TABLE prk.AccessGroupDevices (AccessGroupID int, DeviceID int, PRIMARY KEY (AccessGroupID, DeviceID));

CREATE OR REPLACE FUNCTION prk.RetrieveAccessGroups(AccessGroupID int = NULL, PropertyID int = NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE g refcursor; d refcursor;
BEGIN
  OPEN g FOR SELECT a.AccessGroupID, a.AccessGroupDesc FROM prk.AccessGroups a
    WHERE ($1 IS NULL OR a.AccessGroupID = $1) AND ($2 IS NULL OR a.PropertyID = $2) ORDER BY a.AccessGroupID;
  RETURN NEXT g;
  IF $1 IS NOT NULL THEN
    OPEN d FOR SELECT x.DeviceID, v.DeviceName FROM prk.AccessGroupDevices x
      LEFT JOIN syst.Devices v ON v.DeviceID = x.DeviceID WHERE x.AccessGroupID = $1 ORDER BY x.DeviceID;
    RETURN NEXT d;
  END IF;
END $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAccessGroups(AccessGroupID int = NULL, AccessGroupDesc text = NULL,
  DevicesList jsonb = NULL, PropertyID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, UserName text = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int := $1;
BEGIN
  IF $5 = 1 THEN
    INSERT INTO prk.AccessGroups (AccessGroupDesc, PropertyID) VALUES ($2, COALESCE($4, 1)) RETURNING prk.AccessGroups.AccessGroupID INTO id;
    rc := 1;
  ELSIF $5 = 2 THEN
    UPDATE prk.AccessGroups a SET AccessGroupDesc = COALESCE($2, a.AccessGroupDesc) WHERE a.AccessGroupID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $5 = 3 THEN
    DELETE FROM prk.AccessGroupDevices x WHERE x.AccessGroupID = $1;
    DELETE FROM prk.AccessGroups a WHERE a.AccessGroupID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  IF rc > 0 AND $5 IN (1, 2) AND $3 IS NOT NULL THEN
    -- The rows (AccessGroupID, DeviceID; keys c0, c1 when unnamed) carry the caller's group ID, which
    -- before an insert is not the new one; the group's ID is used.
    DELETE FROM prk.AccessGroupDevices x WHERE x.AccessGroupID = id;
    INSERT INTO prk.AccessGroupDevices SELECT DISTINCT id, COALESCE(e->>'DeviceID', e->>'c1')::int FROM jsonb_array_elements($3) e;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, CASE WHEN $5 = 1 THEN id END);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteAccessGroups', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION prk.IsDeviceInContractParkerAccessGroups(ContractParkerID bigint = NULL, DeviceID int = NULL)
RETURNS TABLE(IsInGroup boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM val.ContractParkerAccessGroups c JOIN prk.AccessGroupDevices x ON x.AccessGroupID = c.AccessGroupID
    WHERE c.ContractParkerID = $1 AND x.DeviceID = $2) $$;

-- J3.2 Mileage records for a date range (dates as 'yyyy-MM-dd' text; the end date is inclusive)
CREATE TABLE prk.AlaskaMileageRecords (MileageRecordID serial PRIMARY KEY, MileagePlanNumber text, TicketNumber text,
  Miles int, RecordDateTime timestamp);
CREATE OR REPLACE FUNCTION prk.RetrieveAlaskaMileageRecords(StartDate text = NULL, EndDate text = NULL)
RETURNS SETOF prk.AlaskaMileageRecords LANGUAGE plpgsql AS $$
DECLARE s date := NULLIF($1, ''); e date := NULLIF($2, '');  -- text that is no date fails here, rows or not
BEGIN
  RETURN QUERY SELECT * FROM prk.AlaskaMileageRecords m WHERE (s IS NULL OR m.RecordDateTime >= s) AND (e IS NULL OR m.RecordDateTime < e + 1)
    ORDER BY m.RecordDateTime, m.MileageRecordID;
END $$;

-- J3.6 Parking areas; occupancy counts (count type 1 current occupancy, 2 reserved spaces)
CREATE TABLE prk.Areas (AreaID serial PRIMARY KEY, AreaDesc text, TotalSpaces int DEFAULT 0, TotalOccupied int DEFAULT 0,
  IsNestedArea boolean DEFAULT false, NestParentAreaID int, AreaCode text, SelfMonthlyOccupied int DEFAULT 0,
  SelfHotelOccupied int DEFAULT 0, SelfTransientOccupied int DEFAULT 0, SelfOtherOccupied int DEFAULT 0,
  ValetMonthlyOccupied int DEFAULT 0, ValetHotelOccupied int DEFAULT 0, ValetTransientOccupied int DEFAULT 0,
  TotalReserved int DEFAULT 0, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveAreas(AreaID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.Areas LANGUAGE sql AS $$
  SELECT * FROM prk.Areas a WHERE ($1 IS NULL OR a.AreaID = $1) AND ($2 IS NULL OR a.PropertyID = $2) ORDER BY a.AreaID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreas(AreaID int = NULL, AreaDesc text = NULL,
  TotalSpaces int = NULL, TotalOccupied int = NULL, IsNestedArea boolean = NULL,
  NestParentAreaID int = NULL, AreaCode text = NULL, SelfMonthlyOccupied int = NULL,
  SelfHotelOccupied int = NULL, SelfTransientOccupied int = NULL, SelfOtherOccupied int = NULL,
  ValetMonthlyOccupied int = NULL, ValetHotelOccupied int = NULL, ValetTransientOccupied int = NULL,
  PropertyID int = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL,
  UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteAreas', 'prk.Areas', 'AreaID', $1, $16,
  jsonb_build_object('AreaDesc', $2, 'TotalSpaces', $3, 'TotalOccupied', $4, 'IsNestedArea', $5, 'NestParentAreaID', $6,
    'AreaCode', $7, 'SelfMonthlyOccupied', $8, 'SelfHotelOccupied', $9, 'SelfTransientOccupied', $10, 'SelfOtherOccupied', $11,
    'ValetMonthlyOccupied', $12, 'ValetHotelOccupied', $13, 'ValetTransientOccupied', $14, 'PropertyID', $15)) $$;
-- Answers 1 when the area's count changed, 0 when there is no such area or count type.
CREATE OR REPLACE FUNCTION prk.UpdateAreaCount(AreaID bigint = NULL, CountType int = NULL, Amount int = NULL)
RETURNS TABLE(Result int) LANGUAGE plpgsql AS $$
DECLARE rc int;
BEGIN
  UPDATE prk.Areas a SET TotalOccupied = a.TotalOccupied + CASE WHEN $2 = 1 THEN $3 ELSE 0 END,
    TotalReserved = a.TotalReserved + CASE WHEN $2 = 2 THEN $3 ELSE 0 END WHERE a.AreaID = $1 AND $2 IN (1, 2);
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT rc;
END $$;

-- J3.3 Parking spots (one spot number per area); J3.4 closest spots
CREATE TABLE prk.AreaSpots (AreaSpotID serial PRIMARY KEY, AreaID int, SpotNumber text, Status int DEFAULT 0, Notes text,
  Top text, "left" int, MaxHeight int, MaxLength int, Proximity int, BlockedBy text, PropertyID int DEFAULT 1,
  UNIQUE (AreaID, SpotNumber));
CREATE OR REPLACE FUNCTION prk.RetrieveAreaSpots(AreaSpotID int = NULL, AreaID int = NULL, SpotNumber text = NULL,
  PropertyID int = NULL) RETURNS SETOF prk.AreaSpots LANGUAGE sql AS $$
  SELECT * FROM prk.AreaSpots s WHERE ($1 IS NULL OR s.AreaSpotID = $1) AND ($2 IS NULL OR s.AreaID = $2)
    AND ($3 IS NULL OR s.SpotNumber = $3) AND ($4 IS NULL OR s.PropertyID = $4) ORDER BY s.AreaID, s.SpotNumber $$;
CREATE OR REPLACE FUNCTION prk.RetrieveAreaSpotsByAreadId(AreaID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.AreaSpots LANGUAGE sql AS $$ SELECT * FROM prk.RetrieveAreaSpots(AreaID => $1, PropertyID => $2) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreasSpot(AreaSpotID int = NULL, AreaID int = NULL,
  SpotNumber text = NULL, Status int = NULL, Notes text = NULL, Top text = NULL, "left" int = NULL,
  MaxHeight int = NULL, MaxLength int = NULL, Proximity int = NULL, BlockedBy text = NULL,
  PropertyID int = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL,
  UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteAreasSpot', 'prk.AreaSpots', 'AreaSpotID', $1, $13,
  jsonb_build_object('AreaID', $2, 'SpotNumber', $3, 'Status', $4, 'Notes', $5, 'Top', $6, 'left', $7, 'MaxHeight', $8,
    'MaxLength', $9, 'Proximity', $10, 'BlockedBy', $11, 'PropertyID', $12)) $$;
CREATE OR REPLACE FUNCTION prk.UpdateAreasSpotStatusBySpotNumber(Status int = NULL, SpotNumber text = NULL,
  AreaID text = NULL, RowCount int = NULL, Identity int = NULL) RETURNS SETOF prk.g3_status
LANGUAGE plpgsql AS $$
DECLARE rc int; id int;
BEGIN
  UPDATE prk.AreaSpots s SET Status = $1 WHERE s.SpotNumber = $2 AND s.AreaID = $3::int RETURNING s.AreaSpotID INTO id;
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('UpdateAreasSpotStatusBySpotNumber', SQLSTATE, SQLERRM);
END $$;
CREATE OR REPLACE FUNCTION prk.IsValidSpot(Spot text = NULL, PropertyID int = NULL)
RETURNS TABLE(IsValid boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM prk.AreaSpots s WHERE s.SpotNumber = $1 AND ($2 IS NULL OR s.PropertyID = $2)) $$;
-- The spots of the area, other than the given one, that take the vehicle's height and length,
-- nearest first (Distance: the difference of the spots' proximity values).
CREATE OR REPLACE FUNCTION prk.GetClosestSpots(AreaID int = NULL, Spot text = NULL, Height int = NULL,
  Length int = NULL) RETURNS TABLE(AreaSpotID int, AreaID int, SpotNumber text, Status int, Distance int)
LANGUAGE sql AS $$
  SELECT s.AreaSpotID, s.AreaID, s.SpotNumber, s.Status, abs(s.Proximity - r.Proximity)
  FROM prk.AreaSpots s JOIN prk.AreaSpots r ON r.AreaID = s.AreaID AND r.SpotNumber = $2
  WHERE s.AreaID = $1 AND s.AreaSpotID <> r.AreaSpotID AND COALESCE(s.MaxHeight, 0) >= COALESCE($3, 0)
    AND COALESCE(s.MaxLength, 0) >= COALESCE($4, 0) AND s.BlockedBy IS NULL
  ORDER BY abs(s.Proximity - r.Proximity), s.SpotNumber $$;

-- J3.5 Area thresholds (one key per area)
CREATE TABLE prk.AreaThresholds (ThresholdID serial PRIMARY KEY, AreaID int, ThresholdKey text, ThresholdValue int,
  PropertyID int DEFAULT 1, UNIQUE (AreaID, ThresholdKey));
-- ForMaintenance lists every threshold of the area's property, also those of areas since removed.
CREATE OR REPLACE FUNCTION prk.RetrieveAreaThresholds(AreaID int = NULL, ThresholdKey text = NULL,
  ForMaintenance boolean = NULL, PropertyID int = NULL)
RETURNS TABLE(ThresholdID int, AreaID int, AreaDesc text, ThresholdKey text, ThresholdValue int) LANGUAGE sql AS $$
  SELECT t.ThresholdID, t.AreaID, a.AreaDesc, t.ThresholdKey, t.ThresholdValue FROM prk.AreaThresholds t
  LEFT JOIN prk.Areas a ON a.AreaID = t.AreaID
  WHERE ($1 IS NULL OR t.AreaID = $1) AND ($2 IS NULL OR t.ThresholdKey = $2) AND ($4 IS NULL OR t.PropertyID = $4)
    AND (COALESCE($3, false) OR a.AreaID IS NOT NULL) ORDER BY t.AreaID, t.ThresholdKey $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreaThreshold(ThresholdID int = NULL, AreaID text = NULL,
  ThresholdKey text = NULL, ThresholdValue int = NULL, PropertyID int = NULL, Action int = NULL,
  RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteAreaThreshold', 'prk.AreaThresholds', 'ThresholdID', $1, $6,
  jsonb_build_object('AreaID', $2, 'ThresholdKey', $3, 'ThresholdValue', $4, 'PropertyID', $5)) $$;

-- J3.7 Lane display messages (an empty lane type matches all)
CREATE TABLE prk.AriaMessages (MessageID serial PRIMARY KEY, LaneType text, MessageText text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveAriaMessages(MessageID int = NULL, PropertyID int = NULL, LaneType text = NULL)
RETURNS SETOF prk.AriaMessages LANGUAGE sql AS $$
  SELECT * FROM prk.AriaMessages m WHERE ($1 IS NULL OR m.MessageID = $1) AND ($2 IS NULL OR m.PropertyID = $2)
    AND (NULLIF($3, '') IS NULL OR m.LaneType = $3) ORDER BY m.MessageID $$;

-- J3.8 Arrival-list log; J3.9 cash-drawer openings; J3.10 cash-machine activity
CREATE TABLE prk.ArrivalListLog (ArrivalListLogID serial PRIMARY KEY, CreatedDatetime text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddArrivalListLog(CreatedDatetime text = NULL, RowCount int = NULL,
  Identity int = NULL, PropertyID int = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.ArrivalListLog (CreatedDatetime, PropertyID) VALUES ($1, COALESCE($4, 1)) RETURNING ArrivalListLogID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;
CREATE TABLE prk.OpenCashDrawerLog (OpenCashDrawerID serial PRIMARY KEY, UserID int, Message text,
  OpenDateTime timestamp DEFAULT now(), PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddOpenCashDrawer(UserID int = NULL, Message text = NULL, RowCount int = NULL,
  Identity int = NULL, PropertyID int = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.OpenCashDrawerLog (UserID, Message, PropertyID) VALUES ($1, $2, COALESCE($5, 1)) RETURNING OpenCashDrawerID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;
CREATE TABLE prk.CashMachineActivity (CashMachineActivityID serial PRIMARY KEY, DeviceID int, CashMachineActivityTypeID int,
  CashMachineActivityDescription text, ActivityDateTime timestamp DEFAULT now());
CREATE OR REPLACE FUNCTION prk.RetrieveCashMachineActivity(CashMachineActivityID int = NULL)
RETURNS SETOF prk.CashMachineActivity LANGUAGE sql AS $$
  SELECT * FROM prk.CashMachineActivity c WHERE COALESCE($1, 0) = 0 OR c.CashMachineActivityID = $1
  ORDER BY c.CashMachineActivityID $$;
CREATE OR REPLACE FUNCTION prk.AddCashMachineActivity(DeviceID int = NULL, CashMachineActivityTypeID int = NULL,
  CashMachineActivityDescription text = NULL, RowCount int = NULL, Identity int = NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.CashMachineActivity (DeviceID, CashMachineActivityTypeID, CashMachineActivityDescription)
  VALUES ($1, $2, $3) RETURNING prk.CashMachineActivity.CashMachineActivityID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;

-- J3.11 Cash, J3.12 comp and J3.15 EFTPOS payments on tickets, their tax lines and prepaid totals
CREATE TABLE prk.Cash_Transactions (TransactionID serial PRIMARY KEY, UserID int, Amount numeric(19,4), StatusCode text,
  TransactionDateTime timestamp, ParkingTransID bigint, TicketNumber text, LocationID int, TipAmount numeric(19,4),
  AmountTendered numeric(19,4), ReferenceNumber text, RateID text, CashTypeID int, UserName text, PropertyID int DEFAULT 1);
CREATE TABLE prk.Comp_Transactions (TransactionID serial PRIMARY KEY, UserID int, Amount numeric(19,4), StatusCode text,
  TransactionDateTime timestamp, ParkingTransID bigint, TicketNumber text, LocationID int, PlayerCard text,
  ReferenceNumber text, RateID text, UserName text, PropertyID int DEFAULT 1);
CREATE TABLE prk.Eftpos_Transactions (TransactionID serial PRIMARY KEY, TransactionType text, UserID int, Comment text,
  CardLast4Numbers text, ExpirationDate text, Amount numeric(19,4), Approval text, ZipCode text, Address text, StatusCode text,
  TransactionDateTime timestamp, ParkingTransID bigint, CardToken text, CustomerName text, TicketNumber text,
  TransactionNumber text, LocationID int, TipAmount numeric(19,4), ReferenceNumber text, RateID text, UserName text,
  PropertyID int DEFAULT 1);
CREATE TABLE prk.Cash_Taxes (TransactionID bigint, TaxID int, Amount numeric(19,4), ApplyOrder int, PRIMARY KEY (TransactionID, TaxID));
CREATE TABLE prk.Comp_Taxes (LIKE prk.Cash_Taxes INCLUDING ALL);
CREATE TABLE prk.Eftpos_Taxes (LIKE prk.Cash_Taxes INCLUDING ALL);

-- RetrieveType 1: by parking transaction; 2: by ticket number.
CREATE OR REPLACE FUNCTION prk.RetrieveCash_transaction(ParkingTransID int = NULL, TicketNumber text = NULL,
  RetrieveType int = NULL) RETURNS SETOF prk.Cash_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Cash_Transactions c WHERE ($3 = 1 AND c.ParkingTransID = $1) OR ($3 = 2 AND c.TicketNumber = $2)
  ORDER BY c.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCashTransaction(TransactionID int = NULL, UserID int = NULL,
  Amount numeric = NULL, StatusCode text = NULL, TransactionDateTime timestamp = NULL,
  ParkingTransID text = NULL, TicketNumber text = NULL, LocationID int = NULL, TipAmount numeric = NULL,
  AmountTendered numeric = NULL, ReferenceNumber text = NULL, RateID text = NULL, CashTypeID int = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteCashTransaction', 'prk.Cash_Transactions', 'TransactionID', $1, $14,
  jsonb_build_object('UserID', $2, 'Amount', $3, 'StatusCode', $4, 'TransactionDateTime', $5, 'ParkingTransID', NULLIF($6,
    ''), 'TicketNumber', $7, 'LocationID', $8, 'TipAmount', $9, 'AmountTendered', $10, 'ReferenceNumber', $11, 'RateID', $12,
    'CashTypeID', $13, 'UserName', $17)) $$;

CREATE OR REPLACE FUNCTION prk.RetrieveComp_transaction(ParkingTransID int = NULL, TicketNumber text = NULL,
  RetrieveType int = NULL) RETURNS SETOF prk.Comp_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Comp_Transactions c WHERE ($3 = 1 AND c.ParkingTransID = $1) OR ($3 = 2 AND c.TicketNumber = $2)
  ORDER BY c.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCompTransaction(TransactionID int = NULL, UserID int = NULL,
  Amount numeric = NULL, StatusCode text = NULL, TransactionDateTime timestamp = NULL,
  ParkingTransID text = NULL, TicketNumber text = NULL, LocationID int = NULL, PlayerCard text = NULL,
  ReferenceNumber text = NULL, RateID text = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteCompTransaction', 'prk.Comp_Transactions', 'TransactionID', $1, $12,
  jsonb_build_object('UserID', $2, 'Amount', $3, 'StatusCode', $4, 'TransactionDateTime', $5, 'ParkingTransID', NULLIF($6,
    ''), 'TicketNumber', $7, 'LocationID', $8, 'PlayerCard', $9, 'ReferenceNumber', $10, 'RateID', $11, 'UserName', $15)) $$;

-- RetrieveType 1: by parking transaction; 2: by transaction number; 3: by ticket number.
CREATE OR REPLACE FUNCTION prk.RetrieveEftpos_transaction(ParkingTransID int = NULL, TransactionNumber text = NULL,
  TicketNumber text = NULL, RetrieveType int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.Eftpos_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Eftpos_Transactions e WHERE (($4 = 1 AND e.ParkingTransID = $1) OR ($4 = 2 AND e.TransactionNumber = $2)
    OR ($4 = 3 AND e.TicketNumber = $3)) AND ($5 IS NULL OR e.PropertyID = $5) ORDER BY e.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEftposTransaction(TransactionID int = NULL, TransactionType text = NULL,
  UserID int = NULL, Comment text = NULL, CardLast4Numbers text = NULL, ExpirationDate text = NULL,
  Amount numeric = NULL, Approval text = NULL, ZipCode text = NULL, Address text = NULL,
  StatusCode text = NULL, TransactionDateTime timestamp = NULL, ParkingTransID text = NULL,
  CardToken text = NULL, CustomerName text = NULL, TicketNumber text = NULL, TransactionNumber text = NULL,
  LocationID int = NULL, TipAmount numeric = NULL, ReferenceNumber text = NULL, RateID text = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteEftposTransaction', 'prk.Eftpos_Transactions', 'TransactionID', $1, $22,
  jsonb_build_object('TransactionType', $2, 'UserID', $3, 'Comment', $4, 'CardLast4Numbers', $5, 'ExpirationDate', $6,
    'Amount', $7, 'Approval', $8, 'ZipCode', $9, 'Address', $10, 'StatusCode', $11, 'TransactionDateTime', $12,
    'ParkingTransID', NULLIF($13, ''), 'CardToken', $14, 'CustomerName', $15, 'TicketNumber', $16, 'TransactionNumber', $17,
    'LocationID', $18, 'TipAmount', $19, 'ReferenceNumber', $20, 'RateID', $21, 'UserName', $25)) $$;

-- A tax line of a payment: written (or rewritten) and answered with 1.
CREATE OR REPLACE FUNCTION prk.g3_set_tax(tbl text, TransactionID bigint, TaxID int, Amount numeric, ApplyOrder int)
RETURNS TABLE(Result int) LANGUAGE plpgsql AS $$
BEGIN
  EXECUTE format('INSERT INTO prk.%I VALUES ($1, $2, $3, $4) ON CONFLICT (TransactionID, TaxID) DO UPDATE
    SET Amount = EXCLUDED.Amount, ApplyOrder = EXCLUDED.ApplyOrder', tbl) USING $2, $3, $4, $5;
  RETURN QUERY SELECT 1;
END $$;
CREATE OR REPLACE FUNCTION prk.UpdateCashTaxAmount(TransactionID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('cash_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.UpdateCompTaxAmount(TransactionID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('comp_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.UpdateEftposTaxAmount(TransactionID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('eftpos_taxes', $1, $2, $3, $4) $$;

-- The amount paid on the ticket up to the given time ('yyyy-MM-dd HH:mm:ss'); NULL when nothing was.
CREATE OR REPLACE FUNCTION prk.GetPrepaidCashAmount(TicketNumber text = NULL, PaidDateTime text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(c.Amount) FROM prk.Cash_Transactions c WHERE c.TicketNumber = $1 AND c.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR c.PropertyID = $3) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidCompAmount(TicketNumber text = NULL, PaidDateTime text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(c.Amount) FROM prk.Comp_Transactions c WHERE c.TicketNumber = $1 AND c.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR c.PropertyID = $3) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidEftposAmount(TicketNumber text = NULL, PaidDateTime text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(e.Amount) FROM prk.Eftpos_Transactions e WHERE e.TicketNumber = $1 AND e.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR e.PropertyID = $3) $$;

-- J3.13 Card-processor responses
CREATE TABLE prk.CreditCard_Response (ResponseID serial PRIMARY KEY, TransactionID int, ResponseXML text);
CREATE OR REPLACE FUNCTION prk.RetrieveCreditCard_Response(ResponseID int = NULL, TransactionID text = NULL)
RETURNS SETOF prk.CreditCard_Response LANGUAGE sql AS $$
  SELECT * FROM prk.CreditCard_Response r WHERE ($1 IS NULL OR r.ResponseID = $1) AND ($2 IS NULL OR r.TransactionID = $2::int)
  ORDER BY r.ResponseID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCreditCardResponse(ResponseID int = NULL, TransactionID int = NULL,
  ResponseXML text = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteCreditCardResponse', 'prk.CreditCard_Response', 'ResponseID', $1, $4,
  jsonb_build_object('TransactionID', $2, 'ResponseXML', $3)) $$;

-- J3.14 Damage types
CREATE TABLE prk.DamageTypes (DamageTypeID serial PRIMARY KEY, DamageTypeDesc text);
CREATE OR REPLACE FUNCTION prk.RetrieveDamageTypes() RETURNS SETOF prk.DamageTypes LANGUAGE sql AS $$
  SELECT * FROM prk.DamageTypes ORDER BY DamageTypeID $$;

-- J3.16 Frequent-parker activity (the same procedure serves the local and the master database)
CREATE TABLE val.FrequentParkerActivity (FrequentParkerActivityID bigserial PRIMARY KEY, MasterFrequentParkerActivityID bigint,
  MasterDriverID bigint, MasterVehicleID bigint, CheckIn_DateTime timestamp, PaidDateTime timestamp, LotID text, Points int,
  TotalFee numeric(19,4), Status int, TicketNumber text, ParkingTransID bigint, UserName text);
CREATE OR REPLACE FUNCTION val.RetrieveFrequentParkerActivity(FrequentParkerActivityID bigint = NULL,
  ParkingTransID bigint = NULL, TicketNumber text = NULL, MasterDriverID bigint = NULL,
  StartDate timestamp = NULL, EndDate timestamp = NULL) RETURNS SETOF val.FrequentParkerActivity LANGUAGE sql AS $$
  SELECT * FROM val.FrequentParkerActivity f WHERE ($1 IS NULL OR f.FrequentParkerActivityID = $1)
    AND ($2 IS NULL OR f.ParkingTransID = $2) AND ($3 IS NULL OR f.TicketNumber = $3) AND ($4 IS NULL OR f.MasterDriverID = $4)
    AND ($5 IS NULL OR f.CheckIn_DateTime >= $5) AND ($6 IS NULL OR f.CheckIn_DateTime <= $6)
  ORDER BY f.CheckIn_DateTime, f.FrequentParkerActivityID $$;
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteFrequentParkerActivity(FrequentParkerActivityID bigint = NULL,
  MasterDriverID bigint = NULL, MasterVehicleID bigint = NULL, CheckIn_DateTime timestamp = NULL,
  PaidDateTime timestamp = NULL, LotID text = NULL, Points int = NULL, TotalFee numeric = NULL,
  Status int = NULL, TicketNumber text = NULL, ParkingTransID bigint = NULL,
  MasterFrequentParkerActivityID bigint = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteFrequentParkerActivity', 'val.FrequentParkerActivity', 'FrequentParkerActivityID', $1, $13,
  jsonb_build_object('MasterDriverID', $2, 'MasterVehicleID', $3, 'CheckIn_DateTime', $4, 'PaidDateTime', $5, 'LotID', $6,
    'Points', $7, 'TotalFee', $8, 'Status', $9, 'TicketNumber', $10, 'ParkingTransID', $11, 'MasterFrequentParkerActivityID',
    $12, 'UserName', $16)) $$;

-- J3.17 Fronting-area settings (one row per area, keyed by the area's ID)
CREATE TABLE prk.FrontingAreas (AreaID int PRIMARY KEY, GroupAValets int, GroupAMinutes int, GroupBValets int, GroupBMinutes int,
  GroupCValets int, GroupCMinutes int, FrontsWaiting int, ValetsLoggedIn int, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveFrontingAreas(AreaID int = NULL) RETURNS SETOF prk.FrontingAreas LANGUAGE sql AS $$
  SELECT * FROM prk.FrontingAreas f WHERE $1 IS NULL OR f.AreaID = $1 ORDER BY f.AreaID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteFrontingAreas(AreaID int = NULL, GroupAValets int = NULL,
  GroupAMinutes int = NULL, GroupBValets int = NULL, GroupBMinutes int = NULL, GroupCValets int = NULL,
  GroupCMinutes int = NULL, FrontsWaiting int = NULL, ValetsLoggedIn int = NULL, PropertyID int = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteFrontingAreas', 'prk.FrontingAreas', 'AreaID', $1, $11,
  jsonb_build_object('AreaID', $1, 'GroupAValets', $2, 'GroupAMinutes', $3, 'GroupBValets', $4, 'GroupBMinutes', $5,
    'GroupCValets', $6, 'GroupCMinutes', $7, 'FrontsWaiting', $8, 'ValetsLoggedIn', $9, 'PropertyID', $10)) $$;

-- J3.18 Valets waiting in an area to bring cars out, first queued first. GreaterBalance keeps
-- those with fronts owed (Balance > 0), NotOnBreak drops those on a break, ForMonitor adds the
-- minutes each has waited.
CREATE TABLE prk.FrontingValets (AreaID int, EmployeeID int, Balance int DEFAULT 0, IsOnBreak boolean DEFAULT false,
  QueuedDateTime timestamp DEFAULT now(), PropertyID int DEFAULT 1, PRIMARY KEY (AreaID, EmployeeID));
CREATE OR REPLACE FUNCTION prk.RetrieveFrontingEmployees(AreaID int = NULL, EmployeeID int = NULL,
  GreaterBalance boolean = NULL, NotOnBreak boolean = NULL, ForMonitor boolean = NULL, PropertyID int = NULL)
RETURNS TABLE(EmployeeID int, EmployeeName text, AreaID int, Balance int, IsOnBreak boolean, QueuedDateTime timestamp,
  QueuePosition int, MinutesWaiting int) LANGUAGE sql AS $$
  SELECT q.EmployeeID, NULLIF(concat_ws(' ', e.FirstName, e.LastName), ''), q.AreaID, q.Balance, q.IsOnBreak, q.QueuedDateTime,
    (row_number() OVER (ORDER BY q.QueuedDateTime, q.EmployeeID))::int,
    CASE WHEN $5 THEN (extract(epoch FROM now()::timestamp - q.QueuedDateTime) / 60)::int END
  FROM prk.FrontingValets q LEFT JOIN prk.Employees e ON e.EmployeeID = q.EmployeeID
  WHERE q.AreaID = $1 AND ($2 IS NULL OR q.EmployeeID = $2) AND (NOT COALESCE($3, false) OR q.Balance > 0)
    AND (NOT COALESCE($4, false) OR NOT q.IsOnBreak) AND ($6 IS NULL OR q.PropertyID = $6)
  ORDER BY q.QueuedDateTime, q.EmployeeID $$;

-- J3.19 Garage access events
CREATE TABLE prk.GarageAccess (GarageAccessID bigserial PRIMARY KEY, DeviceID int, EmployeeNumber text, TicketNumber text,
  GarageAccessDateTime timestamp DEFAULT now(), IsSuccess boolean, Message text, UserName text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveGarageAccess(GarageAccessID bigint = NULL, DeviceID int = NULL,
  PropertyID int = NULL) RETURNS SETOF prk.GarageAccess LANGUAGE sql AS $$
  SELECT * FROM prk.GarageAccess g WHERE ($1 IS NULL OR g.GarageAccessID = $1) AND ($2 IS NULL OR g.DeviceID = $2)
    AND ($3 IS NULL OR g.PropertyID = $3) ORDER BY g.GarageAccessID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteGarageAccess(GarageAccessID int = NULL, DeviceID int = NULL,
  EmployeeNumber text = NULL, TicketNumber text = NULL, GarageAccessDateTime timestamp = NULL,
  IsSuccess boolean = NULL, Message text = NULL, PropertyID int = NULL, Action int = NULL,
  RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteGarageAccess', 'prk.GarageAccess', 'GarageAccessID', $1, $9,
  jsonb_build_object('DeviceID', $2, 'EmployeeNumber', $3, 'TicketNumber', $4, 'GarageAccessDateTime', $5, 'IsSuccess', $6,
    'Message', $7, 'PropertyID', $8, 'UserName', $12)) $$;

-- J3.20 Guest types and system guest types. A guest type's tickets run from TicketStart to
-- TicketEnd (numbers, with TicketPrefix); ranges of one prefix may not overlap (ErrorNumber 1030).
-- One guest type per property is the default. TicketNext is the next number to issue (J3.21).
CREATE TABLE IF NOT EXISTS syst.SystemGuestTypes (SystemGuestTypeID int PRIMARY KEY, SystemGuestTypeDesc text);
INSERT INTO syst.SystemGuestTypes VALUES (1, 'Hotel'), (2, 'Hotel Alternate Transportation'), (3, 'Transient'), (4, 'Monthly')
  ON CONFLICT DO NOTHING;
CREATE TABLE prk.GuestTypes (GuestTypeID serial PRIMARY KEY, GuestTypeDesc text, SystemGuestTypeID int, TicketPrefix text,
  TicketStart text, TicketEnd text, TicketNext text, DefaultRateID int, RequestPriority int,
  AllowValetPleaseRequest boolean DEFAULT false, AllowSMSRequest boolean DEFAULT false, UseAsDefault boolean DEFAULT false,
  AutomaticallyRetrieveAndDeliver boolean DEFAULT false, IsSelfParking boolean DEFAULT false, Shift4AuthToken text,
  Shift4AccessToken text, SixCardMerchantNumber text, SixCardValidationCode text, PropertyID int DEFAULT 1);
-- The number in a ticket text (its digits), e.g. '000120' -> 120.
CREATE OR REPLACE FUNCTION prk.g3_num(t text) RETURNS bigint IMMUTABLE LANGUAGE sql AS $$
  SELECT NULLIF(regexp_replace(t, '\D', '', 'g'), '')::bigint $$;
CREATE VIEW prk.vGuestTypes AS SELECT g.*, s.SystemGuestTypeDesc FROM prk.GuestTypes g
  LEFT JOIN syst.SystemGuestTypes s ON s.SystemGuestTypeID = g.SystemGuestTypeID;
CREATE OR REPLACE FUNCTION prk.RetrieveGuestTypes(GuestTypeID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.vGuestTypes LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE ($1 IS NULL OR g.GuestTypeID = $1) AND ($2 IS NULL OR g.PropertyID = $2)
  ORDER BY g.GuestTypeID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveDefaultGuestType(PropertyID int = NULL) RETURNS SETOF prk.vGuestTypes
LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE g.UseAsDefault AND g.PropertyID = COALESCE($1, 1) ORDER BY g.GuestTypeID LIMIT 1 $$;
CREATE OR REPLACE FUNCTION prk.RetrieveGuestTypeByTicketRange(TicketNumber int = NULL, TicketPrefix text = NULL,
  PropertyID int = NULL) RETURNS SETOF prk.vGuestTypes LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE COALESCE(g.TicketPrefix, '') = COALESCE($2, '') AND g.PropertyID = COALESCE($3, 1)
    AND $1 BETWEEN prk.g3_num(g.TicketStart) AND prk.g3_num(g.TicketEnd) ORDER BY g.GuestTypeID LIMIT 1 $$;
CREATE OR REPLACE FUNCTION syst.RetrieveSystemGuestTypes(SystemGuestTypeID int = NULL)
RETURNS SETOF syst.SystemGuestTypes LANGUAGE sql AS $$
  SELECT * FROM syst.SystemGuestTypes s WHERE $1 IS NULL OR s.SystemGuestTypeID = $1 ORDER BY s.SystemGuestTypeID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteGuestTypes(GuestTypeID int = NULL, GuestTypeDesc text = NULL,
  SystemGuestTypeID int = NULL, TicketPrefix text = NULL, TicketStart text = NULL, TicketEnd text = NULL,
  DefaultRateID int = NULL, RequestPriority int = NULL, AllowValetPleaseRequest boolean = NULL,
  AllowSMSRequest boolean = NULL, UseAsDefault boolean = NULL, AutomaticallyRetrieveAndDeliver boolean = NULL,
  IsSelfParking boolean = NULL, Shift4AuthToken text = NULL, Shift4AccessToken text = NULL,
  SixCardMerchantNumber text = NULL, SixCardValidationCode text = NULL, PropertyID int = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE other text;
BEGIN
  IF $19 IN (1, 2) THEN
    SELECT g.GuestTypeDesc INTO other FROM prk.GuestTypes g WHERE ($19 = 1 OR g.GuestTypeID <> $1)
      AND COALESCE(g.TicketPrefix, '') = COALESCE($4, (SELECT x.TicketPrefix FROM prk.GuestTypes x WHERE x.GuestTypeID = $1), '')
      AND g.PropertyID = COALESCE($18, 1)
      AND prk.g3_num(g.TicketStart) <= prk.g3_num($6) AND prk.g3_num($5) <= prk.g3_num(g.TicketEnd) LIMIT 1;
    IF FOUND THEN
      RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteGuestTypes', NULL, 'The ticket range overlaps guest type ' || other, 1030);
      RETURN;
    END IF;
    IF $11 THEN UPDATE prk.GuestTypes g SET UseAsDefault = false WHERE g.PropertyID = COALESCE($18, 1) AND g.GuestTypeID <> $1; END IF;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_write('AddUpdateOrDeleteGuestTypes', 'prk.GuestTypes', 'GuestTypeID', $1, $19, jsonb_build_object(
    'GuestTypeDesc', $2, 'SystemGuestTypeID', $3, 'TicketPrefix', $4, 'TicketStart', $5, 'TicketEnd', $6,
    'TicketNext', CASE WHEN $19 = 1 THEN $5 END, 'DefaultRateID', $7, 'RequestPriority', $8, 'AllowValetPleaseRequest', $9,
    'AllowSMSRequest', $10, 'UseAsDefault', $11, 'AutomaticallyRetrieveAndDeliver', $12, 'IsSelfParking', $13,
    'Shift4AuthToken', $14, 'Shift4AccessToken', $15, 'SixCardMerchantNumber', $16, 'SixCardValidationCode', $17, 'PropertyID', $18));
  -- A changed range restarts the numbering when the next number is no longer in it.
  UPDATE prk.GuestTypes g SET TicketNext = g.TicketStart WHERE $19 = 2 AND g.GuestTypeID = $1
    AND prk.g3_num(g.TicketNext) NOT BETWEEN prk.g3_num(g.TicketStart) AND prk.g3_num(g.TicketEnd);
END $$;

-- The tax lines of a payment (read by TaxesDAL)
CREATE OR REPLACE FUNCTION prk.RetrieveCash_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.Cash_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Cash_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveComp_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.Comp_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Comp_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveEftpos_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.Eftpos_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Eftpos_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
