-- Stands in for the SQL Server database of the parking jobs (group 3, ParkingHandler): the
-- tables and stored procedures J3.1-J3.20 call, written for PostgreSQL. Loaded after 00-base.sql.
-- Writes answer one status row (ErrorNumber ... ErrorMessage, RowCount, Identity); the stand-in
-- copies RowCount and Identity into the output parameters. Filters left off or NULL match all.

-- The status row of every write; a failure becomes ErrorNumber 2627 (duplicate key) or 50000.
CREATE TYPE prk.g3_status AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, RowCount int, Identity int);
CREATE OR REPLACE FUNCTION prk.g3_ok(rc bigint, id bigint DEFAULT NULL) RETURNS SETOF prk.g3_status
LANGUAGE sql AS $$ SELECT 0, 0, 0, NULL::text, 0, NULL::text, rc::int, id::int $$;
CREATE OR REPLACE FUNCTION prk.g3_err(proc text, state text, msg text, errno int DEFAULT NULL) RETURNS SETOF prk.g3_status
LANGUAGE sql AS $$ SELECT COALESCE(errno, CASE WHEN state = '23505' THEN 2627 ELSE 50000 END), 16, 1, proc, 1, msg, 0, NULL::int $$;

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

CREATE OR REPLACE FUNCTION prk.RetrieveAccessGroups(AccessGroupID int DEFAULT NULL, PropertyID int DEFAULT NULL)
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

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAccessGroups(AccessGroupID int DEFAULT NULL, AccessGroupDesc text DEFAULT NULL,
  DevicesList jsonb DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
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
    -- The rows' own AccessGroupID is the caller's before an insert; the group's ID is used.
    DELETE FROM prk.AccessGroupDevices x WHERE x.AccessGroupID = id;
    INSERT INTO prk.AccessGroupDevices SELECT DISTINCT id, (e->>'DeviceID')::int FROM jsonb_array_elements($3) e;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, CASE WHEN $5 = 1 THEN id END);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteAccessGroups', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION prk.IsDeviceInContractParkerAccessGroups(ContractParkerID bigint DEFAULT NULL, DeviceID int DEFAULT NULL)
RETURNS TABLE(IsInGroup boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM val.ContractParkerAccessGroups c JOIN prk.AccessGroupDevices x ON x.AccessGroupID = c.AccessGroupID
    WHERE c.ContractParkerID = $1 AND x.DeviceID = $2) $$;

-- J3.2 Mileage records for a date range (dates as 'yyyy-MM-dd' text; the end date is inclusive)
CREATE TABLE prk.AlaskaMileageRecords (MileageRecordID serial PRIMARY KEY, MileagePlanNumber text, TicketNumber text,
  Miles int, RecordDateTime timestamp);
CREATE OR REPLACE FUNCTION prk.RetrieveAlaskaMileageRecords(StartDate text DEFAULT NULL, EndDate text DEFAULT NULL)
RETURNS SETOF prk.AlaskaMileageRecords LANGUAGE sql AS $$
  SELECT * FROM prk.AlaskaMileageRecords m WHERE (NULLIF($1, '') IS NULL OR m.RecordDateTime >= $1::date)
    AND (NULLIF($2, '') IS NULL OR m.RecordDateTime < $2::date + 1) ORDER BY m.RecordDateTime, m.MileageRecordID $$;

-- J3.6 Parking areas; occupancy counts (count type 1 current occupancy, 2 reserved spaces)
CREATE TABLE prk.Areas (AreaID serial PRIMARY KEY, AreaDesc text, TotalSpaces int DEFAULT 0, TotalOccupied int DEFAULT 0,
  IsNestedArea boolean DEFAULT false, NestParentAreaID int, AreaCode text, SelfMonthlyOccupied int DEFAULT 0,
  SelfHotelOccupied int DEFAULT 0, SelfTransientOccupied int DEFAULT 0, SelfOtherOccupied int DEFAULT 0,
  ValetMonthlyOccupied int DEFAULT 0, ValetHotelOccupied int DEFAULT 0, ValetTransientOccupied int DEFAULT 0,
  TotalReserved int DEFAULT 0, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveAreas(AreaID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Areas LANGUAGE sql AS $$
  SELECT * FROM prk.Areas a WHERE ($1 IS NULL OR a.AreaID = $1) AND ($2 IS NULL OR a.PropertyID = $2) ORDER BY a.AreaID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreas(AreaID int DEFAULT NULL, AreaDesc text DEFAULT NULL,
  TotalSpaces int DEFAULT NULL, TotalOccupied int DEFAULT NULL, IsNestedArea boolean DEFAULT NULL,
  NestParentAreaID int DEFAULT NULL, AreaCode text DEFAULT NULL, SelfMonthlyOccupied int DEFAULT NULL,
  SelfHotelOccupied int DEFAULT NULL, SelfTransientOccupied int DEFAULT NULL, SelfOtherOccupied int DEFAULT NULL,
  ValetMonthlyOccupied int DEFAULT NULL, ValetHotelOccupied int DEFAULT NULL, ValetTransientOccupied int DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $16 = 1 THEN
    INSERT INTO prk.Areas (AreaDesc, TotalSpaces, TotalOccupied, IsNestedArea, NestParentAreaID, AreaCode, SelfMonthlyOccupied,
      SelfHotelOccupied, SelfTransientOccupied, SelfOtherOccupied, ValetMonthlyOccupied, ValetHotelOccupied,
      ValetTransientOccupied, PropertyID)
    VALUES ($2, COALESCE($3, 0), COALESCE($4, 0), COALESCE($5, false), $6, $7, COALESCE($8, 0), COALESCE($9, 0),
      COALESCE($10, 0), COALESCE($11, 0), COALESCE($12, 0), COALESCE($13, 0), COALESCE($14, 0), COALESCE($15, 1))
    RETURNING prk.Areas.AreaID INTO id;
    rc := 1;
  ELSIF $16 = 2 THEN
    UPDATE prk.Areas a SET AreaDesc = COALESCE($2, a.AreaDesc), TotalSpaces = COALESCE($3, a.TotalSpaces),
      TotalOccupied = COALESCE($4, a.TotalOccupied), IsNestedArea = COALESCE($5, a.IsNestedArea),
      NestParentAreaID = COALESCE($6, a.NestParentAreaID), AreaCode = COALESCE($7, a.AreaCode),
      SelfMonthlyOccupied = COALESCE($8, a.SelfMonthlyOccupied), SelfHotelOccupied = COALESCE($9, a.SelfHotelOccupied),
      SelfTransientOccupied = COALESCE($10, a.SelfTransientOccupied), SelfOtherOccupied = COALESCE($11, a.SelfOtherOccupied),
      ValetMonthlyOccupied = COALESCE($12, a.ValetMonthlyOccupied), ValetHotelOccupied = COALESCE($13, a.ValetHotelOccupied),
      ValetTransientOccupied = COALESCE($14, a.ValetTransientOccupied) WHERE a.AreaID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $16 = 3 THEN
    DELETE FROM prk.Areas a WHERE a.AreaID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteAreas', SQLSTATE, SQLERRM);
END $$;
-- Answers 1 when the area's count changed, 0 when there is no such area or count type.
CREATE OR REPLACE FUNCTION prk.UpdateAreaCount(AreaID bigint DEFAULT NULL, CountType int DEFAULT NULL, Amount int DEFAULT NULL)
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
CREATE OR REPLACE FUNCTION prk.RetrieveAreaSpots(AreaSpotID int DEFAULT NULL, AreaID int DEFAULT NULL, SpotNumber text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.AreaSpots LANGUAGE sql AS $$
  SELECT * FROM prk.AreaSpots s WHERE ($1 IS NULL OR s.AreaSpotID = $1) AND ($2 IS NULL OR s.AreaID = $2)
    AND ($3 IS NULL OR s.SpotNumber = $3) AND ($4 IS NULL OR s.PropertyID = $4) ORDER BY s.AreaID, s.SpotNumber $$;
CREATE OR REPLACE FUNCTION prk.RetrieveAreaSpotsByAreadId(AreaID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.AreaSpots LANGUAGE sql AS $$ SELECT * FROM prk.RetrieveAreaSpots(AreaID => $1, PropertyID => $2) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreasSpot(AreaSpotID int DEFAULT NULL, AreaID int DEFAULT NULL,
  SpotNumber text DEFAULT NULL, Status int DEFAULT NULL, Notes text DEFAULT NULL, Top text DEFAULT NULL, "left" int DEFAULT NULL,
  MaxHeight int DEFAULT NULL, MaxLength int DEFAULT NULL, Proximity int DEFAULT NULL, BlockedBy text DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $13 = 1 THEN
    INSERT INTO prk.AreaSpots (AreaID, SpotNumber, Status, Notes, Top, "left", MaxHeight, MaxLength, Proximity, BlockedBy, PropertyID)
    VALUES ($2, $3, COALESCE($4, 0), $5, $6, $7, $8, $9, $10, $11, COALESCE($12, 1)) RETURNING prk.AreaSpots.AreaSpotID INTO id;
    rc := 1;
  ELSIF $13 = 2 THEN
    UPDATE prk.AreaSpots s SET AreaID = COALESCE($2, s.AreaID), SpotNumber = COALESCE($3, s.SpotNumber),
      Status = COALESCE($4, s.Status), Notes = COALESCE($5, s.Notes), Top = COALESCE($6, s.Top), "left" = COALESCE($7, s."left"),
      MaxHeight = COALESCE($8, s.MaxHeight), MaxLength = COALESCE($9, s.MaxLength), Proximity = COALESCE($10, s.Proximity),
      BlockedBy = COALESCE($11, s.BlockedBy) WHERE s.AreaSpotID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $13 = 3 THEN
    DELETE FROM prk.AreaSpots s WHERE s.AreaSpotID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteAreasSpot', SQLSTATE, SQLERRM);
END $$;
CREATE OR REPLACE FUNCTION prk.UpdateAreasSpotStatusBySpotNumber(Status int DEFAULT NULL, SpotNumber text DEFAULT NULL,
  AreaID text DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL) RETURNS SETOF prk.g3_status
LANGUAGE plpgsql AS $$
DECLARE rc int; id int;
BEGIN
  UPDATE prk.AreaSpots s SET Status = $1 WHERE s.SpotNumber = $2 AND s.AreaID = $3::int RETURNING s.AreaSpotID INTO id;
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('UpdateAreasSpotStatusBySpotNumber', SQLSTATE, SQLERRM);
END $$;
CREATE OR REPLACE FUNCTION prk.IsValidSpot(Spot text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(IsValid boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM prk.AreaSpots s WHERE s.SpotNumber = $1 AND ($2 IS NULL OR s.PropertyID = $2)) $$;
-- The spots of the area, other than the given one, that take the vehicle's height and length,
-- nearest first (Distance: the difference of the spots' proximity values).
CREATE OR REPLACE FUNCTION prk.GetClosestSpots(AreaID int DEFAULT NULL, Spot text DEFAULT NULL, Height int DEFAULT NULL,
  Length int DEFAULT NULL) RETURNS TABLE(AreaSpotID int, AreaID int, SpotNumber text, Status int, Distance int)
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
CREATE OR REPLACE FUNCTION prk.RetrieveAreaThresholds(AreaID int DEFAULT NULL, ThresholdKey text DEFAULT NULL,
  ForMaintenance boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(ThresholdID int, AreaID int, AreaDesc text, ThresholdKey text, ThresholdValue int) LANGUAGE sql AS $$
  SELECT t.ThresholdID, t.AreaID, a.AreaDesc, t.ThresholdKey, t.ThresholdValue FROM prk.AreaThresholds t
  LEFT JOIN prk.Areas a ON a.AreaID = t.AreaID
  WHERE ($1 IS NULL OR t.AreaID = $1) AND ($2 IS NULL OR t.ThresholdKey = $2) AND ($4 IS NULL OR t.PropertyID = $4)
    AND (COALESCE($3, false) OR a.AreaID IS NOT NULL) ORDER BY t.AreaID, t.ThresholdKey $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteAreaThreshold(ThresholdID int DEFAULT NULL, AreaID text DEFAULT NULL,
  ThresholdKey text DEFAULT NULL, ThresholdValue int DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF prk.g3_status
LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $6 = 1 THEN
    INSERT INTO prk.AreaThresholds (AreaID, ThresholdKey, ThresholdValue, PropertyID) VALUES ($2::int, $3, $4, COALESCE($5, 1))
    RETURNING prk.AreaThresholds.ThresholdID INTO id;
    rc := 1;
  ELSIF $6 = 2 THEN
    UPDATE prk.AreaThresholds t SET AreaID = COALESCE($2::int, t.AreaID), ThresholdKey = COALESCE($3, t.ThresholdKey),
      ThresholdValue = COALESCE($4, t.ThresholdValue) WHERE t.ThresholdID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $6 = 3 THEN
    DELETE FROM prk.AreaThresholds t WHERE t.ThresholdID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteAreaThreshold', SQLSTATE, SQLERRM);
END $$;

-- J3.7 Lane display messages (an empty lane type matches all)
CREATE TABLE prk.AriaMessages (MessageID serial PRIMARY KEY, LaneType text, MessageText text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveAriaMessages(MessageID int DEFAULT NULL, PropertyID int DEFAULT NULL, LaneType text DEFAULT NULL)
RETURNS SETOF prk.AriaMessages LANGUAGE sql AS $$
  SELECT * FROM prk.AriaMessages m WHERE ($1 IS NULL OR m.MessageID = $1) AND ($2 IS NULL OR m.PropertyID = $2)
    AND (NULLIF($3, '') IS NULL OR m.LaneType = $3) ORDER BY m.MessageID $$;

-- J3.8 Arrival-list log; J3.9 cash-drawer openings; J3.10 cash-machine activity
CREATE TABLE prk.ArrivalListLog (ArrivalListLogID serial PRIMARY KEY, CreatedDatetime text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddArrivalListLog(CreatedDatetime text DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, PropertyID int DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.ArrivalListLog (CreatedDatetime, PropertyID) VALUES ($1, COALESCE($4, 1)) RETURNING ArrivalListLogID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;
CREATE TABLE prk.OpenCashDrawerLog (OpenCashDrawerID serial PRIMARY KEY, UserID int, Message text,
  OpenDateTime timestamp DEFAULT now(), PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddOpenCashDrawer(UserID int DEFAULT NULL, Message text DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, PropertyID int DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.OpenCashDrawerLog (UserID, Message, PropertyID) VALUES ($1, $2, COALESCE($5, 1)) RETURNING OpenCashDrawerID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;
CREATE TABLE prk.CashMachineActivity (CashMachineActivityID serial PRIMARY KEY, DeviceID int, CashMachineActivityTypeID int,
  CashMachineActivityDescription text, ActivityDateTime timestamp DEFAULT now());
CREATE OR REPLACE FUNCTION prk.RetrieveCashMachineActivity(CashMachineActivityID int DEFAULT NULL)
RETURNS SETOF prk.CashMachineActivity LANGUAGE sql AS $$
  SELECT * FROM prk.CashMachineActivity c WHERE COALESCE($1, 0) = 0 OR c.CashMachineActivityID = $1
  ORDER BY c.CashMachineActivityID $$;
CREATE OR REPLACE FUNCTION prk.AddCashMachineActivity(DeviceID int DEFAULT NULL, CashMachineActivityTypeID int DEFAULT NULL,
  CashMachineActivityDescription text DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL)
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
CREATE OR REPLACE FUNCTION prk.RetrieveCash_transaction(ParkingTransID int DEFAULT NULL, TicketNumber text DEFAULT NULL,
  RetrieveType int DEFAULT NULL) RETURNS SETOF prk.Cash_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Cash_Transactions c WHERE ($3 = 1 AND c.ParkingTransID = $1) OR ($3 = 2 AND c.TicketNumber = $2)
  ORDER BY c.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCashTransaction(TransactionID int DEFAULT NULL, UserID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, StatusCode text DEFAULT NULL, TransactionDateTime timestamp DEFAULT NULL,
  ParkingTransID text DEFAULT NULL, TicketNumber text DEFAULT NULL, LocationID int DEFAULT NULL, TipAmount numeric DEFAULT NULL,
  AmountTendered numeric DEFAULT NULL, ReferenceNumber text DEFAULT NULL, RateID text DEFAULT NULL, CashTypeID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, Username text DEFAULT NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $14 = 1 THEN
    INSERT INTO prk.Cash_Transactions (UserID, Amount, StatusCode, TransactionDateTime, ParkingTransID, TicketNumber, LocationID,
      TipAmount, AmountTendered, ReferenceNumber, RateID, CashTypeID, UserName)
    VALUES ($2, $3, $4, $5, NULLIF($6, '')::bigint, $7, $8, $9, $10, $11, $12, $13, $17)
    RETURNING prk.Cash_Transactions.TransactionID INTO id;
    rc := 1;
  ELSIF $14 = 2 THEN
    UPDATE prk.Cash_Transactions c SET UserID = $2, Amount = $3, StatusCode = $4, TransactionDateTime = $5,
      ParkingTransID = NULLIF($6, '')::bigint, TicketNumber = $7, LocationID = $8, TipAmount = $9, AmountTendered = $10,
      ReferenceNumber = $11, RateID = $12, CashTypeID = COALESCE($13, c.CashTypeID), UserName = $17 WHERE c.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $14 = 3 THEN
    DELETE FROM prk.Cash_Transactions c WHERE c.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteCashTransaction', SQLSTATE, SQLERRM);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveComp_transaction(ParkingTransID int DEFAULT NULL, TicketNumber text DEFAULT NULL,
  RetrieveType int DEFAULT NULL) RETURNS SETOF prk.Comp_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Comp_Transactions c WHERE ($3 = 1 AND c.ParkingTransID = $1) OR ($3 = 2 AND c.TicketNumber = $2)
  ORDER BY c.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCompTransaction(TransactionID int DEFAULT NULL, UserID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, StatusCode text DEFAULT NULL, TransactionDateTime timestamp DEFAULT NULL,
  ParkingTransID text DEFAULT NULL, TicketNumber text DEFAULT NULL, LocationID int DEFAULT NULL, PlayerCard text DEFAULT NULL,
  ReferenceNumber text DEFAULT NULL, RateID text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, Username text DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $12 = 1 THEN
    INSERT INTO prk.Comp_Transactions (UserID, Amount, StatusCode, TransactionDateTime, ParkingTransID, TicketNumber, LocationID,
      PlayerCard, ReferenceNumber, RateID, UserName)
    VALUES ($2, $3, $4, $5, NULLIF($6, '')::bigint, $7, $8, $9, $10, $11, $15) RETURNING prk.Comp_Transactions.TransactionID INTO id;
    rc := 1;
  ELSIF $12 = 2 THEN
    UPDATE prk.Comp_Transactions c SET UserID = $2, Amount = $3, StatusCode = $4, TransactionDateTime = $5,
      ParkingTransID = NULLIF($6, '')::bigint, TicketNumber = $7, LocationID = $8, PlayerCard = $9, ReferenceNumber = $10,
      RateID = $11, UserName = $15 WHERE c.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $12 = 3 THEN
    DELETE FROM prk.Comp_Transactions c WHERE c.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteCompTransaction', SQLSTATE, SQLERRM);
END $$;

-- RetrieveType 1: by parking transaction; 2: by transaction number; 3: by ticket number.
CREATE OR REPLACE FUNCTION prk.RetrieveEftpos_transaction(ParkingTransID int DEFAULT NULL, TransactionNumber text DEFAULT NULL,
  TicketNumber text DEFAULT NULL, RetrieveType int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Eftpos_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.Eftpos_Transactions e WHERE (($4 = 1 AND e.ParkingTransID = $1) OR ($4 = 2 AND e.TransactionNumber = $2)
    OR ($4 = 3 AND e.TicketNumber = $3)) AND ($5 IS NULL OR e.PropertyID = $5) ORDER BY e.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteEftposTransaction(TransactionID int DEFAULT NULL, TransactionType text DEFAULT NULL,
  UserID int DEFAULT NULL, Comment text DEFAULT NULL, CardLast4Numbers text DEFAULT NULL, ExpirationDate text DEFAULT NULL,
  Amount numeric DEFAULT NULL, Approval text DEFAULT NULL, ZipCode text DEFAULT NULL, Address text DEFAULT NULL,
  StatusCode text DEFAULT NULL, TransactionDateTime timestamp DEFAULT NULL, ParkingTransID text DEFAULT NULL,
  CardToken text DEFAULT NULL, CustomerName text DEFAULT NULL, TicketNumber text DEFAULT NULL, TransactionNumber text DEFAULT NULL,
  LocationID int DEFAULT NULL, TipAmount numeric DEFAULT NULL, ReferenceNumber text DEFAULT NULL, RateID text DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, Username text DEFAULT NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $22 = 1 THEN
    INSERT INTO prk.Eftpos_Transactions (TransactionType, UserID, Comment, CardLast4Numbers, ExpirationDate, Amount, Approval,
      ZipCode, Address, StatusCode, TransactionDateTime, ParkingTransID, CardToken, CustomerName, TicketNumber,
      TransactionNumber, LocationID, TipAmount, ReferenceNumber, RateID, UserName)
    VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, NULLIF($13, '')::bigint, $14, $15, $16, $17, $18, $19, $20, $21, $25)
    RETURNING prk.Eftpos_Transactions.TransactionID INTO id;
    rc := 1;
  ELSIF $22 = 2 THEN
    UPDATE prk.Eftpos_Transactions e SET TransactionType = $2, UserID = $3, Comment = $4, CardLast4Numbers = $5,
      ExpirationDate = $6, Amount = $7, Approval = $8, ZipCode = $9, Address = $10, StatusCode = $11,
      TransactionDateTime = $12, ParkingTransID = NULLIF($13, '')::bigint, CardToken = $14, CustomerName = $15,
      TicketNumber = $16, TransactionNumber = $17, LocationID = $18, TipAmount = $19, ReferenceNumber = $20, RateID = $21,
      UserName = $25 WHERE e.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $22 = 3 THEN
    DELETE FROM prk.Eftpos_Transactions e WHERE e.TransactionID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteEftposTransaction', SQLSTATE, SQLERRM);
END $$;

-- A tax line of a payment: written (or rewritten) and answered with 1.
CREATE OR REPLACE FUNCTION prk.g3_set_tax(tbl text, TransactionID bigint, TaxID int, Amount numeric, ApplyOrder int)
RETURNS TABLE(Result int) LANGUAGE plpgsql AS $$
BEGIN
  EXECUTE format('INSERT INTO prk.%I VALUES ($1, $2, $3, $4) ON CONFLICT (TransactionID, TaxID) DO UPDATE
    SET Amount = EXCLUDED.Amount, ApplyOrder = EXCLUDED.ApplyOrder', tbl) USING $2, $3, $4, $5;
  RETURN QUERY SELECT 1;
END $$;
CREATE OR REPLACE FUNCTION prk.UpdateCashTaxAmount(TransactionID bigint DEFAULT NULL, TaxID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, ApplyOrder int DEFAULT NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('cash_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.UpdateCompTaxAmount(TransactionID bigint DEFAULT NULL, TaxID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, ApplyOrder int DEFAULT NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('comp_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.UpdateEftposTaxAmount(TransactionID bigint DEFAULT NULL, TaxID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, ApplyOrder int DEFAULT NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('eftpos_taxes', $1, $2, $3, $4) $$;

-- The amount paid on the ticket up to the given time ('yyyy-MM-dd HH:mm:ss'); NULL when nothing was.
CREATE OR REPLACE FUNCTION prk.GetPrepaidCashAmount(TicketNumber text DEFAULT NULL, PaidDateTime text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(c.Amount) FROM prk.Cash_Transactions c WHERE c.TicketNumber = $1 AND c.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR c.PropertyID = $3) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidCompAmount(TicketNumber text DEFAULT NULL, PaidDateTime text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(c.Amount) FROM prk.Comp_Transactions c WHERE c.TicketNumber = $1 AND c.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR c.PropertyID = $3) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidEftposAmount(TicketNumber text DEFAULT NULL, PaidDateTime text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(e.Amount) FROM prk.Eftpos_Transactions e WHERE e.TicketNumber = $1 AND e.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR e.PropertyID = $3) $$;

-- J3.13 Card-processor responses
CREATE TABLE prk.CreditCard_Response (ResponseID serial PRIMARY KEY, TransactionID int, ResponseXML text);
CREATE OR REPLACE FUNCTION prk.RetrieveCreditCard_Response(ResponseID int DEFAULT NULL, TransactionID text DEFAULT NULL)
RETURNS SETOF prk.CreditCard_Response LANGUAGE sql AS $$
  SELECT * FROM prk.CreditCard_Response r WHERE ($1 IS NULL OR r.ResponseID = $1) AND ($2 IS NULL OR r.TransactionID = $2::int)
  ORDER BY r.ResponseID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteCreditCardResponse(ResponseID int DEFAULT NULL, TransactionID int DEFAULT NULL,
  ResponseXML text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int;
BEGIN
  IF $4 = 1 THEN
    INSERT INTO prk.CreditCard_Response (TransactionID, ResponseXML) VALUES ($2, $3) RETURNING prk.CreditCard_Response.ResponseID INTO id;
    rc := 1;
  ELSIF $4 = 2 THEN
    UPDATE prk.CreditCard_Response r SET TransactionID = $2, ResponseXML = $3 WHERE r.ResponseID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $4 = 3 THEN
    DELETE FROM prk.CreditCard_Response r WHERE r.ResponseID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteCreditCardResponse', SQLSTATE, SQLERRM);
END $$;

-- J3.14 Damage types
CREATE TABLE prk.DamageTypes (DamageTypeID serial PRIMARY KEY, DamageTypeDesc text);
CREATE OR REPLACE FUNCTION prk.RetrieveDamageTypes() RETURNS SETOF prk.DamageTypes LANGUAGE sql AS $$
  SELECT * FROM prk.DamageTypes ORDER BY DamageTypeID $$;

-- J3.16 Frequent-parker activity (the same procedure serves the local and the master database)
CREATE TABLE val.FrequentParkerActivity (FrequentParkerActivityID bigserial PRIMARY KEY, MasterFrequentParkerActivityID bigint,
  MasterDriverID bigint, MasterVehicleID bigint, CheckIn_DateTime timestamp, PaidDateTime timestamp, LotID text, Points int,
  TotalFee numeric(19,4), Status int, TicketNumber text, ParkingTransID bigint, UserName text);
CREATE OR REPLACE FUNCTION val.RetrieveFrequentParkerActivity(FrequentParkerActivityID bigint DEFAULT NULL,
  ParkingTransID bigint DEFAULT NULL, TicketNumber text DEFAULT NULL, MasterDriverID bigint DEFAULT NULL,
  StartDate timestamp DEFAULT NULL, EndDate timestamp DEFAULT NULL) RETURNS SETOF val.FrequentParkerActivity LANGUAGE sql AS $$
  SELECT * FROM val.FrequentParkerActivity f WHERE ($1 IS NULL OR f.FrequentParkerActivityID = $1)
    AND ($2 IS NULL OR f.ParkingTransID = $2) AND ($3 IS NULL OR f.TicketNumber = $3) AND ($4 IS NULL OR f.MasterDriverID = $4)
    AND ($5 IS NULL OR f.CheckIn_DateTime >= $5) AND ($6 IS NULL OR f.CheckIn_DateTime <= $6)
  ORDER BY f.CheckIn_DateTime, f.FrequentParkerActivityID $$;
CREATE OR REPLACE FUNCTION val.AddUpdateOrDeleteFrequentParkerActivity(FrequentParkerActivityID bigint DEFAULT NULL,
  MasterDriverID bigint DEFAULT NULL, MasterVehicleID bigint DEFAULT NULL, CheckIn_DateTime timestamp DEFAULT NULL,
  PaidDateTime timestamp DEFAULT NULL, LotID text DEFAULT NULL, Points int DEFAULT NULL, TotalFee numeric DEFAULT NULL,
  Status int DEFAULT NULL, TicketNumber text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  MasterFrequentParkerActivityID bigint DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, Username text DEFAULT NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id bigint;
BEGIN
  IF $13 = 1 THEN
    INSERT INTO val.FrequentParkerActivity (MasterFrequentParkerActivityID, MasterDriverID, MasterVehicleID, CheckIn_DateTime,
      PaidDateTime, LotID, Points, TotalFee, Status, TicketNumber, ParkingTransID, UserName)
    VALUES ($12, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $16) RETURNING val.FrequentParkerActivity.FrequentParkerActivityID INTO id;
    rc := 1;
  ELSIF $13 = 2 THEN
    UPDATE val.FrequentParkerActivity f SET MasterDriverID = $2, MasterVehicleID = $3, CheckIn_DateTime = $4,
      PaidDateTime = $5, LotID = $6, Points = $7, TotalFee = $8, Status = $9, TicketNumber = $10, ParkingTransID = $11,
      UserName = $16 WHERE f.FrequentParkerActivityID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $13 = 3 THEN
    DELETE FROM val.FrequentParkerActivity f WHERE f.FrequentParkerActivityID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteFrequentParkerActivity', SQLSTATE, SQLERRM);
END $$;

-- J3.17 Fronting-area settings (one row per area, keyed by the area's ID)
CREATE TABLE prk.FrontingAreas (AreaID int PRIMARY KEY, GroupAValets int, GroupAMinutes int, GroupBValets int, GroupBMinutes int,
  GroupCValets int, GroupCMinutes int, FrontsWaiting int, ValetsLoggedIn int, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveFrontingAreas(AreaID int DEFAULT NULL) RETURNS SETOF prk.FrontingAreas LANGUAGE sql AS $$
  SELECT * FROM prk.FrontingAreas f WHERE $1 IS NULL OR f.AreaID = $1 ORDER BY f.AreaID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteFrontingAreas(AreaID int DEFAULT NULL, GroupAValets int DEFAULT NULL,
  GroupAMinutes int DEFAULT NULL, GroupBValets int DEFAULT NULL, GroupBMinutes int DEFAULT NULL, GroupCValets int DEFAULT NULL,
  GroupCMinutes int DEFAULT NULL, FrontsWaiting int DEFAULT NULL, ValetsLoggedIn int DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0;
BEGIN
  IF $11 = 1 THEN
    INSERT INTO prk.FrontingAreas VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, COALESCE($10, 1));
    rc := 1;
  ELSIF $11 = 2 THEN
    UPDATE prk.FrontingAreas f SET GroupAValets = $2, GroupAMinutes = $3, GroupBValets = $4, GroupBMinutes = $5,
      GroupCValets = $6, GroupCMinutes = $7, FrontsWaiting = $8, ValetsLoggedIn = $9 WHERE f.AreaID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $11 = 3 THEN
    DELETE FROM prk.FrontingAreas f WHERE f.AreaID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, CASE WHEN $11 = 1 THEN $1 END);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteFrontingAreas', SQLSTATE, SQLERRM);
END $$;

-- J3.18 Valets waiting in an area to bring cars out, first queued first. GreaterBalance keeps
-- those with fronts owed (Balance > 0), NotOnBreak drops those on a break, ForMonitor adds the
-- minutes each has waited.
CREATE TABLE prk.FrontingValets (AreaID int, EmployeeID int, Balance int DEFAULT 0, IsOnBreak boolean DEFAULT false,
  QueuedDateTime timestamp DEFAULT now(), PropertyID int DEFAULT 1, PRIMARY KEY (AreaID, EmployeeID));
CREATE OR REPLACE FUNCTION prk.RetrieveFrontingEmployees(AreaID int DEFAULT NULL, EmployeeID int DEFAULT NULL,
  GreaterBalance boolean DEFAULT NULL, NotOnBreak boolean DEFAULT NULL, ForMonitor boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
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
CREATE OR REPLACE FUNCTION prk.RetrieveGarageAccess(GarageAccessID bigint DEFAULT NULL, DeviceID int DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.GarageAccess LANGUAGE sql AS $$
  SELECT * FROM prk.GarageAccess g WHERE ($1 IS NULL OR g.GarageAccessID = $1) AND ($2 IS NULL OR g.DeviceID = $2)
    AND ($3 IS NULL OR g.PropertyID = $3) ORDER BY g.GarageAccessID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteGarageAccess(GarageAccessID int DEFAULT NULL, DeviceID int DEFAULT NULL,
  EmployeeNumber text DEFAULT NULL, TicketNumber text DEFAULT NULL, GarageAccessDateTime timestamp DEFAULT NULL,
  IsSuccess boolean DEFAULT NULL, Message text DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL) RETURNS SETOF prk.g3_status
LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id bigint;
BEGIN
  IF $9 = 1 THEN
    INSERT INTO prk.GarageAccess (DeviceID, EmployeeNumber, TicketNumber, GarageAccessDateTime, IsSuccess, Message, UserName, PropertyID)
    VALUES ($2, $3, $4, COALESCE($5, now()), $6, $7, $12, COALESCE($8, 1)) RETURNING prk.GarageAccess.GarageAccessID INTO id;
    rc := 1;
  ELSIF $9 = 2 THEN
    UPDATE prk.GarageAccess g SET DeviceID = COALESCE($2, g.DeviceID), EmployeeNumber = $3, TicketNumber = $4,
      GarageAccessDateTime = COALESCE($5, g.GarageAccessDateTime), IsSuccess = $6, Message = $7, UserName = $12
    WHERE g.GarageAccessID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $9 = 3 THEN
    DELETE FROM prk.GarageAccess g WHERE g.GarageAccessID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteGarageAccess', SQLSTATE, SQLERRM);
END $$;

-- J3.20 Guest types and system guest types. A guest type's tickets run from TicketStart to
-- TicketEnd (numbers, with TicketPrefix); ranges of one prefix may not overlap (ErrorNumber 1030).
-- One guest type per property is the default. TicketNext is the next number to issue (J3.21).
CREATE TABLE IF NOT EXISTS syst.SystemGuestTypes (SystemGuestTypeID int PRIMARY KEY, SystemGuestTypeDesc text);
INSERT INTO syst.SystemGuestTypes VALUES (1, 'Transient'), (2, 'Hotel'), (3, 'Monthly'), (4, 'Employee') ON CONFLICT DO NOTHING;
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
CREATE OR REPLACE FUNCTION prk.RetrieveGuestTypes(GuestTypeID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.vGuestTypes LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE ($1 IS NULL OR g.GuestTypeID = $1) AND ($2 IS NULL OR g.PropertyID = $2)
  ORDER BY g.GuestTypeID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveDefaultGuestType(PropertyID int DEFAULT NULL) RETURNS SETOF prk.vGuestTypes
LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE g.UseAsDefault AND g.PropertyID = COALESCE($1, 1) ORDER BY g.GuestTypeID LIMIT 1 $$;
CREATE OR REPLACE FUNCTION prk.RetrieveGuestTypeByTicketRange(TicketNumber int DEFAULT NULL, TicketPrefix text DEFAULT NULL,
  PropertyID int DEFAULT NULL) RETURNS SETOF prk.vGuestTypes LANGUAGE sql AS $$
  SELECT * FROM prk.vGuestTypes g WHERE COALESCE(g.TicketPrefix, '') = COALESCE($2, '') AND g.PropertyID = COALESCE($3, 1)
    AND $1 BETWEEN prk.g3_num(g.TicketStart) AND prk.g3_num(g.TicketEnd) ORDER BY g.GuestTypeID LIMIT 1 $$;
CREATE OR REPLACE FUNCTION syst.RetrieveSystemGuestTypes(SystemGuestTypeID int DEFAULT NULL)
RETURNS SETOF syst.SystemGuestTypes LANGUAGE sql AS $$
  SELECT * FROM syst.SystemGuestTypes s WHERE $1 IS NULL OR s.SystemGuestTypeID = $1 ORDER BY s.SystemGuestTypeID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteGuestTypes(GuestTypeID int DEFAULT NULL, GuestTypeDesc text DEFAULT NULL,
  SystemGuestTypeID int DEFAULT NULL, TicketPrefix text DEFAULT NULL, TicketStart text DEFAULT NULL, TicketEnd text DEFAULT NULL,
  DefaultRateID int DEFAULT NULL, RequestPriority int DEFAULT NULL, AllowValetPleaseRequest boolean DEFAULT NULL,
  AllowSMSRequest boolean DEFAULT NULL, UseAsDefault boolean DEFAULT NULL, AutomaticallyRetrieveAndDeliver boolean DEFAULT NULL,
  IsSelfParking boolean DEFAULT NULL, Shift4AuthToken text DEFAULT NULL, Shift4AccessToken text DEFAULT NULL,
  SixCardMerchantNumber text DEFAULT NULL, SixCardValidationCode text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int; other text;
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
  IF $19 = 1 THEN
    INSERT INTO prk.GuestTypes (GuestTypeDesc, SystemGuestTypeID, TicketPrefix, TicketStart, TicketEnd, TicketNext, DefaultRateID,
      RequestPriority, AllowValetPleaseRequest, AllowSMSRequest, UseAsDefault, AutomaticallyRetrieveAndDeliver, IsSelfParking,
      Shift4AuthToken, Shift4AccessToken, SixCardMerchantNumber, SixCardValidationCode, PropertyID)
    VALUES ($2, $3, $4, $5, $6, $5, $7, $8, COALESCE($9, false), COALESCE($10, false), COALESCE($11, false), COALESCE($12, false),
      COALESCE($13, false), $14, $15, $16, $17, COALESCE($18, 1)) RETURNING prk.GuestTypes.GuestTypeID INTO id;
    rc := 1;
  ELSIF $19 = 2 THEN
    UPDATE prk.GuestTypes g SET GuestTypeDesc = COALESCE($2, g.GuestTypeDesc), SystemGuestTypeID = $3,
      TicketPrefix = COALESCE($4, g.TicketPrefix), TicketStart = $5, TicketEnd = $6,
      TicketNext = CASE WHEN prk.g3_num(g.TicketNext) BETWEEN prk.g3_num($5) AND prk.g3_num($6) THEN g.TicketNext ELSE $5 END,
      DefaultRateID = $7, RequestPriority = $8, AllowValetPleaseRequest = COALESCE($9, g.AllowValetPleaseRequest),
      AllowSMSRequest = COALESCE($10, g.AllowSMSRequest), UseAsDefault = COALESCE($11, g.UseAsDefault),
      AutomaticallyRetrieveAndDeliver = COALESCE($12, g.AutomaticallyRetrieveAndDeliver),
      IsSelfParking = COALESCE($13, g.IsSelfParking), Shift4AuthToken = COALESCE($14, g.Shift4AuthToken),
      Shift4AccessToken = COALESCE($15, g.Shift4AccessToken), SixCardMerchantNumber = COALESCE($16, g.SixCardMerchantNumber),
      SixCardValidationCode = COALESCE($17, g.SixCardValidationCode) WHERE g.GuestTypeID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $19 = 3 THEN
    DELETE FROM prk.GuestTypes g WHERE g.GuestTypeID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteGuestTypes', SQLSTATE, SQLERRM);
END $$;

-- The tax lines of a payment (read by TaxesDAL)
CREATE OR REPLACE FUNCTION prk.RetrieveCash_taxes(TransactionID bigint DEFAULT NULL) RETURNS SETOF prk.Cash_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Cash_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveComp_taxes(TransactionID bigint DEFAULT NULL) RETURNS SETOF prk.Comp_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Comp_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveEftpos_taxes(TransactionID bigint DEFAULT NULL) RETURNS SETOF prk.Eftpos_Taxes LANGUAGE sql AS $$
  SELECT * FROM prk.Eftpos_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
