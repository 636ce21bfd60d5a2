-- Stands in for the SQL Server database of the parking jobs (group 3, ParkingHandler), second
-- part: the tables and stored procedures J3.21-J3.41 call, written for PostgreSQL. Loaded after
-- g3-parking.sql, whose status row (prk.g3_status, prk.g3_ok, prk.g3_err) it uses.

-- J3.21 Ticket-generation requests: the next number of the guest type's range, with its prefix,
-- padded to the width of TicketStart (as is the stored next number); ErrorNumber -110 when the
-- range is used up.
CREATE TABLE prk.GenerateTicketRequests (GenerateTicketRequestID serial PRIMARY KEY, GuestTypeID int, DeviceID int,
  TicketNumber text, RequestDateTime timestamp DEFAULT now(), UserName text, IsGenerated boolean DEFAULT false,
  GeneratedDateTime timestamp, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddGenerateTicketRequest(GuestTypeID int = NULL, DeviceID int = NULL,
  TicketNumber text = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL,
  PropertyID int = NULL) RETURNS TABLE(ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
  ErrorLine int, ErrorMessage text, "RowCount" int, "Identity" int, "TicketNumber" text) LANGUAGE plpgsql AS $$
DECLARE g prk.GuestTypes; nxt bigint; tn text; id int;
BEGIN
  SELECT * INTO g FROM prk.GuestTypes x WHERE x.GuestTypeID = $1 FOR UPDATE;
  nxt := prk.g3_num(COALESCE(g.TicketNext, g.TicketStart));
  IF NOT FOUND OR nxt IS NULL OR nxt > prk.g3_num(g.TicketEnd) THEN
    RETURN QUERY SELECT -110, 16, 1, 'AddGenerateTicketRequest', 1, 'No ticket number is left in the guest type''s range', 0, NULL::int, NULL::text;
    RETURN;
  END IF;
  tn := COALESCE(g.TicketPrefix, '') || lpad(nxt::text, length(g.TicketStart), '0');
  UPDATE prk.GuestTypes x SET TicketNext = lpad((nxt + 1)::text, greatest(length(g.TicketStart), length((nxt + 1)::text)), '0')
  WHERE x.GuestTypeID = $1;
  INSERT INTO prk.GenerateTicketRequests (GuestTypeID, DeviceID, TicketNumber, UserName, PropertyID)
  VALUES ($1, $2, tn, $6, COALESCE($7, 1)) RETURNING GenerateTicketRequestID INTO id;
  RETURN QUERY SELECT 0, 0, 0, NULL::text, 0, NULL::text, 1, id, tn;
END $$;
-- Marks the pending requests of the property as generated; answers how many were.
CREATE OR REPLACE FUNCTION prk.AddGenerateTicketRequest_Generate(PropertyID int = NULL) RETURNS TABLE(Generated int)
LANGUAGE plpgsql AS $$
DECLARE rc int;
BEGIN
  UPDATE prk.GenerateTicketRequests r SET IsGenerated = true, GeneratedDateTime = now()
  WHERE NOT r.IsGenerated AND r.PropertyID = COALESCE($1, 1);
  GET DIAGNOSTICS rc = ROW_COUNT;
  RETURN QUERY SELECT rc;
END $$;

-- J3.22 Hotel interface log. RetrievalType 1: the hotel's messages still without a response;
-- 2: the one transaction; any other: all of the hotel's.
CREATE TABLE htl.HotelInterfaceBatchTransactions (TransactionID serial PRIMARY KEY, Message text, MessageReceivedDateTime timestamp,
  Port int, Response text, ResponseDateTime timestamp, HotelID int);
CREATE OR REPLACE FUNCTION htl.RetrieveHotelInterfaceBatchTransaction(RetrievalType int = NULL, TransactionID int = NULL,
  HotelID int = NULL) RETURNS SETOF htl.HotelInterfaceBatchTransactions LANGUAGE sql AS $$
  SELECT * FROM htl.HotelInterfaceBatchTransactions t WHERE CASE $1 WHEN 2 THEN t.TransactionID = $2
    WHEN 1 THEN t.HotelID = $3 AND t.Response IS NULL ELSE t.HotelID = $3 END ORDER BY t.TransactionID $$;
CREATE OR REPLACE FUNCTION htl.AddUpdateOrDeleteHotelInterfaceBatchTransaction(TransactionID int = NULL, Message text = NULL,
  MessageReceivedDateTime timestamp = NULL, Port int = NULL, Response text = NULL,
  ResponseDateTime timestamp = NULL, HotelID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteHotelInterfaceBatchTransaction', 'htl.HotelInterfaceBatchTransactions', 'TransactionID', $1, $8,
  jsonb_build_object('Message', $2, 'MessageReceivedDateTime', $3, 'Port', $4, 'Response', $5, 'ResponseDateTime', $6,
    'HotelID', $7)) $$;
CREATE TABLE htl.InterfaceStatus (InterfaceStatusID serial PRIMARY KEY, ResultText text, StatusDateTime timestamp DEFAULT now());
CREATE OR REPLACE FUNCTION htl.AddInterfaceStatus(ResultText text = NULL, RowCount int = NULL, Identity int = NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO htl.InterfaceStatus (ResultText) VALUES ($1) RETURNING InterfaceStatusID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;

-- J3.23 Hotels (an interface port of -1 means none)
CREATE TABLE IF NOT EXISTS htl.Hotels (HotelID serial PRIMARY KEY);
ALTER TABLE htl.Hotels ADD COLUMN IF NOT EXISTS HotelDesc text, ADD COLUMN IF NOT EXISTS InterfaceType text,
  ADD COLUMN IF NOT EXISTS HotelIPAddress text, ADD COLUMN IF NOT EXISTS HotelPort text, ADD COLUMN IF NOT EXISTS InterfaceIPAddress text,
  ADD COLUMN IF NOT EXISTS InterfacePort int, ADD COLUMN IF NOT EXISTS ArrivalListURL text, ADD COLUMN IF NOT EXISTS Shift4AuthToken text,
  ADD COLUMN IF NOT EXISTS Shift4AccessToken text, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
CREATE OR REPLACE FUNCTION htl.RetrieveHotels(HotelID int = NULL, PropertyID int = NULL)
RETURNS TABLE(HotelID int, HotelDesc text, InterfaceType text, HotelIPAddress text, HotelPort text, InterfaceIPAddress text,
  InterfacePort int, ArrivalListURL text, Shift4AuthToken text, Shift4AccessToken text) LANGUAGE sql AS $$
  SELECT h.HotelID, h.HotelDesc, h.InterfaceType, h.HotelIPAddress, h.HotelPort, h.InterfaceIPAddress, h.InterfacePort, h.ArrivalListURL,
    h.Shift4AuthToken, h.Shift4AccessToken FROM htl.Hotels h
  WHERE ($1 IS NULL OR h.HotelID = $1) AND ($2 IS NULL OR h.PropertyID = $2) ORDER BY h.HotelID $$;
CREATE OR REPLACE FUNCTION htl.AddUpdateOrDeleteHotels(HotelID int = NULL, HotelDesc text = NULL,
  InterfaceType text = NULL, HotelIPAddress text = NULL, HotelPort text = NULL,
  InterfaceIPAddress text = NULL, InterfacePort int = NULL, ArrivalListURL text = NULL,
  Shift4AuthToken text = NULL, Shift4AccessToken text = NULL, PropertyID int = NULL, Action int = NULL,
  RowCount int = NULL, Identity int = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteHotels', 'htl.Hotels', 'HotelID', $1, $12,
  jsonb_build_object('HotelDesc', $2, 'InterfaceType', $3, 'HotelIPAddress', $4, 'HotelPort', $5, 'InterfaceIPAddress', $6,
    'InterfacePort', NULLIF($7, -1), 'ArrivalListURL', $8, 'Shift4AuthToken', $9, 'Shift4AccessToken', $10, 'PropertyID', $11))
    $$;

-- J3.24 Kronos export rows of the given day ('yyyy-MM-dd'): the employees' time records (J1.3), an
-- IN punch at a shift's start and an OUT punch at its end.
CREATE OR REPLACE FUNCTION prk.RetrieveKronosFileRecords(Date text = NULL)
RETURNS TABLE(EmployeeNumber text, PunchDate text, PunchTime text, PunchType text, PayCode text) LANGUAGE sql AS $$
  SELECT e.EmployeeNumber, to_char(p.At, 'MM/DD/YYYY'), to_char(p.At, 'HH24:MI'), p.Kind, NULL
  FROM prk.Employee_Time x JOIN prk.Employees e ON e.EmployeeID = x.EmployeeID
  CROSS JOIN LATERAL (VALUES (x.StartDateTime, 'IN'), (x.EndDateTime, 'OUT')) p(At, Kind)
  WHERE p.At >= $1::date AND p.At < $1::date + 1
  ORDER BY e.EmployeeNumber, p.At $$;

-- J3.25 Plate-issuing states. Duplicates answer as SQL Server words them.
CREATE TABLE prk.States (StateID serial PRIMARY KEY, StateDesc text CONSTRAINT UK_StateDesc UNIQUE, StateAbbrev text, OrderBy text);
CREATE UNIQUE INDEX IX_state ON prk.States (StateAbbrev);
CREATE OR REPLACE FUNCTION prk.RetrieveStates(StateID int = NULL) RETURNS SETOF prk.States LANGUAGE sql AS $$
  SELECT * FROM prk.States s WHERE $1 IS NULL OR s.StateID = $1 ORDER BY s.OrderBy, s.StateDesc $$;
CREATE OR REPLACE FUNCTION prk.RetrieveStateByAbbrev(StateAbbrev text = NULL) RETURNS SETOF prk.States LANGUAGE sql AS $$
  SELECT * FROM prk.States s WHERE upper(s.StateAbbrev) = upper($1) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteState(StateID int = NULL, Orderby text = NULL, StateDesc text = NULL,
  StateAbbrev text = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL,
  Username text = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE rc int := 0; id int; c text;
BEGIN
  IF $5 = 1 THEN
    INSERT INTO prk.States (StateDesc, StateAbbrev, OrderBy) VALUES ($3, $4, $2) RETURNING prk.States.StateID INTO id;
    rc := 1;
  ELSIF $5 = 2 THEN
    UPDATE prk.States s SET StateDesc = COALESCE($3, s.StateDesc), StateAbbrev = COALESCE($4, s.StateAbbrev), OrderBy = $2
    WHERE s.StateID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  ELSIF $5 = 3 THEN
    DELETE FROM prk.States s WHERE s.StateID = $1;
    GET DIAGNOSTICS rc = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, id);
EXCEPTION WHEN unique_violation THEN
  GET STACKED DIAGNOSTICS c = CONSTRAINT_NAME;
  RETURN QUERY SELECT CASE WHEN c = 'ix_state' THEN 2601 ELSE 2627 END, 14, 1, 'AddUpdateOrDeleteState', 61,
    CASE WHEN c = 'ix_state' THEN format('Cannot insert duplicate key row in object ''prk.States'' with unique index ''IX_state''. The duplicate key value is (%s).', $4)
    ELSE format('Violation of UNIQUE KEY constraint ''UK_StateDesc''. Cannot insert duplicate key in object ''prk.States''. The duplicate key value is (%s).', $3) END,
    0, NULL::int;
END $$;

-- J3.26 Locations (a property of NULL lists every property's)
CREATE TABLE IF NOT EXISTS syst.Locations (LocationID serial PRIMARY KEY);
ALTER TABLE syst.Locations ADD COLUMN IF NOT EXISTS LocationDesc text, ADD COLUMN IF NOT EXISTS LocationCode text,
  ADD COLUMN IF NOT EXISTS LocationColor text, ADD COLUMN IF NOT EXISTS LocationPrinter text, ADD COLUMN IF NOT EXISTS HotelID int,
  ADD COLUMN IF NOT EXISTS GroupArea int, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
CREATE OR REPLACE FUNCTION syst.RetrieveLocations(LocationID int = NULL, PropertyID int = NULL)
RETURNS TABLE(LocationID int, LocationDesc text, LocationCode text, LocationColor text, LocationPrinter text, HotelID int,
  GroupArea int, PropertyID int) LANGUAGE sql AS $$
  SELECT l.LocationID, l.LocationDesc, l.LocationCode, l.LocationColor, l.LocationPrinter, l.HotelID, l.GroupArea, l.PropertyID
  FROM syst.Locations l WHERE ($1 IS NULL OR l.LocationID = $1) AND ($2 IS NULL OR l.PropertyID = $2) ORDER BY l.LocationID $$;
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteLocations(LocationID int = NULL, LocationDesc text = NULL,
  LocationCode text = NULL, LocationColor text = NULL, LocationPrinter text = NULL, HotelID int = NULL,
  PropertyID int = NULL, GroupArea int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteLocations', 'syst.Locations', 'LocationID', $1, $9,
  jsonb_build_object('LocationDesc', $2, 'LocationCode', $3, 'LocationColor', $4, 'LocationPrinter', $5, 'HotelID', $6,
    'PropertyID', $7, 'GroupArea', $8)) $$;

-- J3.27 Managers' event log
CREATE TABLE prk.ManagersEventLog (EventLogID serial PRIMARY KEY, EventTypeID int, EventEmployeeID int, EventTicketNumber text,
  EventNotes text, EventDateTime timestamp DEFAULT now(), PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.AddManagersEventLog(EventTypeID int = NULL, EventEmployeeID int = NULL,
  EventTicketNumber text = NULL, EventNotes text = NULL, RowCount int = NULL, Identity int = NULL,
  PropertyID int = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE id int;
BEGIN
  INSERT INTO prk.ManagersEventLog (EventTypeID, EventEmployeeID, EventTicketNumber, EventNotes, PropertyID)
  VALUES ($1, $2, $3, $4, COALESCE($7, 1)) RETURNING EventLogID INTO id;
  RETURN QUERY SELECT * FROM prk.g3_ok(1, id);
END $$;

-- J3.28 Member records
CREATE TABLE prk.MemberRecords (MemberID serial PRIMARY KEY, MemberNumber text, FirstName text, LastName text, MemberLevel text,
  PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveMemberRecords(PropertyID int = NULL) RETURNS SETOF prk.MemberRecords LANGUAGE sql AS $$
  SELECT * FROM prk.MemberRecords m WHERE $1 IS NULL OR m.PropertyID = $1 ORDER BY m.MemberID $$;

-- J3.29 Mobile payments. RetrieveType 1: by parking transaction; 2: by transaction number;
-- 3: by ticket number; 4: by the card's last four digits.
CREATE TABLE prk.MobilePayment_Transactions (TransactionID serial PRIMARY KEY, TransactionType text, UserID int, Comment text,
  Amount numeric(19,4), ConvenienceFee double precision, Approval text, StatusCode text, TransactionDateTime timestamp,
  ParkingTransID bigint, MobilePaymentTypeID text, CustomerName text, TicketNumber text, TransactionNumber text, CardType text,
  ExpirationDate text, CardLast4Numbers text, ReferenceNumber text, TipAmount double precision, LocationID int, UserName text,
  PropertyID int DEFAULT 1);
CREATE TABLE prk.MobilePayment_Taxes (LIKE prk.Cash_Taxes INCLUDING ALL);
CREATE OR REPLACE FUNCTION prk.RetrieveMobilePayment_transaction(ParkingTransID int = NULL, TransactionNumber text = NULL,
  TicketNumber text = NULL, CardLast4Number text = NULL, RetrieveType int = NULL)
RETURNS SETOF prk.MobilePayment_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.MobilePayment_Transactions m WHERE ($5 = 1 AND m.ParkingTransID = $1) OR ($5 = 2 AND m.TransactionNumber = $2)
    OR ($5 = 3 AND m.TicketNumber = $3) OR ($5 = 4 AND m.CardLast4Numbers = $4) ORDER BY m.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteMobilePaymentTransaction(TransactionID int = NULL, TransactionType text = NULL,
  UserID int = NULL, Comment text = NULL, Amount numeric = NULL, ConvenienceFee double precision = NULL,
  Approval text = NULL, StatusCode text = NULL, TransactionDateTime timestamp = NULL, ParkingTransID text = NULL,
  MobilePaymentTypeID text = NULL, CustomerName text = NULL, TicketNumber text = NULL,
  TransactionNumber text = NULL, CardType text = NULL, ExpirationDate text = NULL,
  CardLast4Numbers text = NULL, ReferenceNumber text = NULL, TipAmount double precision = NULL,
  LocationID int = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL,
  Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteMobilePaymentTransaction', 'prk.MobilePayment_Transactions', 'TransactionID', $1, $21,
  jsonb_build_object('TransactionType', $2, 'UserID', $3, 'Comment', $4, 'Amount', $5, 'ConvenienceFee', $6, 'Approval', $7,
    'StatusCode', $8, 'TransactionDateTime', $9, 'ParkingTransID', NULLIF($10, ''), 'MobilePaymentTypeID', $11, 'CustomerName',
    $12, 'TicketNumber', $13, 'TransactionNumber', $14, 'CardType', $15, 'ExpirationDate', $16, 'CardLast4Numbers', $17,
    'ReferenceNumber', $18, 'TipAmount', $19, 'LocationID', $20, 'UserName', $24)) $$;
CREATE OR REPLACE FUNCTION prk.UpdateMobilePaymentTaxAmount(TransactionID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('mobilepayment_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidMobilePaymentAmount(TicketNumber text = NULL, PaidDateTime text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(m.Amount) FROM prk.MobilePayment_Transactions m WHERE m.TicketNumber = $1 AND m.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR m.PropertyID = $3) $$;

-- J3.30 Gate openings
CREATE TABLE prk.OpenGate (OpenGateID bigserial PRIMARY KEY, DeviceID int, COMPort int, OpenGateDateTime timestamp DEFAULT now(),
  IsGateOpen boolean, EmployeeID int, UserName text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveOpenGate(OpenGateID bigint = NULL, DeviceID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.OpenGate LANGUAGE sql AS $$
  SELECT * FROM prk.OpenGate o WHERE ($1 IS NULL OR o.OpenGateID = $1) AND ($2 IS NULL OR o.DeviceID = $2)
    AND ($3 IS NULL OR o.PropertyID = $3) ORDER BY o.OpenGateID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteOpenGate(OpenGateID int = NULL, DeviceID int = NULL, COMPort int = NULL,
  OpenGateDateTime timestamp = NULL, IsGateOpen boolean = NULL, EmployeeID int = NULL, PropertyID int = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteOpenGate', 'prk.OpenGate', 'OpenGateID', $1, $8,
  jsonb_build_object('DeviceID', $2, 'COMPort', $3, 'OpenGateDateTime', $4, 'IsGateOpen', $5, 'EmployeeID', $6, 'PropertyID',
    $7, 'UserName', $11)) $$;

-- J3.31 Parties (start and end arrive as text); a second party of the same name answers 1030.
CREATE TABLE prk.Parties (PartyID serial PRIMARY KEY, PartyDesc text, Size int, RateID int, StartDateTime timestamp,
  EndDateTime timestamp, Notes text, HostedAmount numeric(19,4), PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrieveParties(PartyID int = NULL, PropertyID int = NULL) RETURNS SETOF prk.Parties
LANGUAGE sql AS $$
  SELECT * FROM prk.Parties p WHERE ($1 IS NULL OR p.PartyID = $1) AND ($2 IS NULL OR p.PropertyID = $2) ORDER BY p.StartDateTime, p.PartyID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveAvailableParties(PartyDateTime timestamp = NULL, PropertyID int = NULL)
RETURNS SETOF prk.Parties LANGUAGE sql AS $$
  SELECT * FROM prk.Parties p WHERE $1 BETWEEN p.StartDateTime AND p.EndDateTime AND ($2 IS NULL OR p.PropertyID = $2)
  ORDER BY p.StartDateTime, p.PartyID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteParties(PartyID int = NULL, PartyDesc text = NULL, Size int = NULL,
  RateID int = NULL, StartDateTime text = NULL, EndDateTime text = NULL, Notes text = NULL,
  HostedAmount numeric = NULL, PropertyID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, UserName text = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
BEGIN
  IF $10 IN (1, 2) AND EXISTS (SELECT 1 FROM prk.Parties p WHERE p.PartyDesc = $2 AND p.PartyID <> $1 AND p.PropertyID = COALESCE($9, 1)) THEN
    RETURN QUERY SELECT * FROM prk.g3_err('AddUpdateOrDeleteParties', NULL, 'A party named ' || $2 || ' exists already', 1030);
  ELSE
    RETURN QUERY SELECT * FROM prk.g3_write('AddUpdateOrDeleteParties', 'prk.Parties', 'PartyID', $1, $10, jsonb_build_object('PartyDesc', $2,
      'Size', $3, 'RateID', $4, 'StartDateTime', $5, 'EndDateTime', $6, 'Notes', $7, 'HostedAmount', $8, 'PropertyID', $9));
  END IF;
END $$;

-- J3.32 Player-card entries; the visits of a card since the day began at StartOfDay (e.g. '12:00 AM')
CREATE TABLE prk.PlayerCardEntries (PlayerCardEntryID serial PRIMARY KEY, EntryEmployeeID int, PlayerCard text, RateID int,
  DiscountID int, ParkingTransID int, GuestName text, EntryDateTime timestamp DEFAULT now(), EntryType text, Direction text,
  LocationID int, UserName text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrievePlayerCardEntry(PlayerCardEntryID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.PlayerCardEntries LANGUAGE sql AS $$
  SELECT * FROM prk.PlayerCardEntries e WHERE ($1 IS NULL OR e.PlayerCardEntryID = $1) AND ($2 IS NULL OR e.PropertyID = $2)
  ORDER BY e.PlayerCardEntryID $$;
CREATE OR REPLACE FUNCTION prk.g3_day_start(StartOfDay text) RETURNS timestamp LANGUAGE sql AS $$
  SELECT CASE WHEN localtime >= COALESCE(NULLIF($1, '')::time, '00:00') THEN current_date ELSE current_date - 1 END
    + COALESCE(NULLIF($1, '')::time, '00:00') $$;
CREATE OR REPLACE FUNCTION prk.RetrieveNumberOfDailyVisits(PlayerCard text = NULL, StartOfDay text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Visits int) LANGUAGE sql AS $$
  SELECT count(*)::int FROM prk.PlayerCardEntries e WHERE e.PlayerCard = $1 AND e.EntryDateTime >= prk.g3_day_start($2)
    AND ($3 IS NULL OR e.PropertyID = $3) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeletePlayerCardEntry(PlayerCardEntryID int = NULL, EntryEmployeeID int = NULL,
  PlayerCard text = NULL, RateID int = NULL, DiscountID int = NULL, ParkingTransID int = NULL,
  GuestName text = NULL, EntryDateTime timestamp = NULL, EntryType text = NULL, Direction text = NULL,
  LocationID int = NULL, PropertyID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeletePlayerCardEntry', 'prk.PlayerCardEntries', 'PlayerCardEntryID', $1, $13,
  jsonb_build_object('EntryEmployeeID', $2, 'PlayerCard', $3, 'RateID', $4, 'DiscountID', $5, 'ParkingTransID', $6,
    'GuestName', $7, 'EntryDateTime', $8, 'EntryType', $9, 'Direction', $10, 'LocationID', $11, 'PropertyID', $12, 'UserName',
    $16)) $$;

-- J3.33 Players loaded from the casino's text file (a table here)
CREATE TABLE prk.PlayersFromTextFile (PlayerCard text, FirstName text, LastName text, Tier text, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrievePlayersFromTextFile(PropertyID int = NULL) RETURNS SETOF prk.PlayersFromTextFile
LANGUAGE sql AS $$ SELECT * FROM prk.PlayersFromTextFile p WHERE $1 IS NULL OR p.PropertyID = $1 ORDER BY p.LastName, p.PlayerCard $$;

-- J3.34 Player-card payments; J3.35 visits allowed a day per tier (counted from J3.32's entries)
CREATE TABLE prk.PlayerCard_Transactions (TransactionID serial PRIMARY KEY, UserID int, Notes text, PlayerCard text, PlayerCardLevel text,
  DiscountID int, Amount numeric(19,4), ParkingTransID bigint, CustomerName text, TicketNumber text, TransactionDateTime timestamp,
  PointsRedeemed text, LocationID int, TipAmount numeric(19,4), ReferenceNumber text, RateID text, UserName text, PropertyID int DEFAULT 1);
CREATE TABLE prk.PlayerCard_Taxes (LIKE prk.Cash_Taxes INCLUDING ALL);
CREATE OR REPLACE FUNCTION prk.RetrievePlayerCard_transaction(ParkingTransID int = NULL, TicketNumber text = NULL,
  RetrieveType int = NULL) RETURNS SETOF prk.PlayerCard_Transactions LANGUAGE sql AS $$
  SELECT * FROM prk.PlayerCard_Transactions p WHERE ($3 = 1 AND p.ParkingTransID = $1) OR ($3 = 2 AND p.TicketNumber = $2)
  ORDER BY p.TransactionID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeletePlayerCardTransaction(TransactionID int = NULL, UserID int = NULL,
  Notes text = NULL, PlayerCard text = NULL, PlayerCardLevel text = NULL, DiscountID int = NULL,
  Amount numeric = NULL, ParkingTransID text = NULL, CustomerName text = NULL, TicketNumber text = NULL,
  TransactionDateTime timestamp = NULL, PointsRedeemed text = NULL, LocationID int = NULL,
  TipAmount numeric = NULL, ReferenceNumber text = NULL, RateID text = NULL, Action int = NULL,
  RowCount int = NULL, Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeletePlayerCardTransaction', 'prk.PlayerCard_Transactions', 'TransactionID', $1, $17,
  jsonb_build_object('UserID', $2, 'Notes', $3, 'PlayerCard', $4, 'PlayerCardLevel', $5, 'DiscountID', $6, 'Amount', $7,
    'ParkingTransID', NULLIF($8, ''), 'CustomerName', $9, 'TicketNumber', $10, 'TransactionDateTime', $11, 'PointsRedeemed',
    $12, 'LocationID', $13, 'TipAmount', $14, 'ReferenceNumber', $15, 'RateID', $16, 'UserName', $20)) $$;
CREATE OR REPLACE FUNCTION prk.UpdatePlayerCardTaxAmount(TransactionID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  SELECT * FROM prk.g3_set_tax('playercard_taxes', $1, $2, $3, $4) $$;
CREATE OR REPLACE FUNCTION prk.GetPrepaidPlayerCardAmount(TicketNumber text = NULL, PaidDateTime text = NULL,
  PropertyID int = NULL) RETURNS TABLE(Amount numeric) LANGUAGE sql AS $$
  SELECT sum(p.Amount) FROM prk.PlayerCard_Transactions p WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2::timestamp
    AND ($3 IS NULL OR p.PropertyID = $3) $$;
CREATE TABLE prk.PlayerCardTiers (Tier text, VisitsPerDay int, PropertyID int DEFAULT 1);
-- One row (True while the card's visits today are under its tier's allowance); no row for an unknown tier.
CREATE OR REPLACE FUNCTION prk.CheckPlayerCardVisitsPerTier(Playercard text = NULL, Tier text = NULL, PropertyID int = NULL)
RETURNS TABLE(IsAllowed boolean) LANGUAGE sql AS $$
  SELECT (SELECT count(*) FROM prk.PlayerCardEntries e WHERE e.PlayerCard = $1 AND e.EntryDateTime >= current_date) < t.VisitsPerDay
  FROM prk.PlayerCardTiers t WHERE t.Tier = $2 AND t.PropertyID = COALESCE($3, 1) $$;

-- J3.36 Player interest categories
CREATE TABLE prk.PlayerInterests (PlayerInterestID serial PRIMARY KEY, InterestNumber text, PlayerInterestDesc text, TransientRateID int,
  OvernightRateID int, PropertyID int DEFAULT 1);
CREATE OR REPLACE FUNCTION prk.RetrievePlayerInterest(PlayerInterestID int = NULL, PropertyID int = NULL)
RETURNS SETOF prk.PlayerInterests LANGUAGE sql AS $$
  SELECT * FROM prk.PlayerInterests p WHERE ($1 IS NULL OR p.PlayerInterestID = $1) AND ($2 IS NULL OR p.PropertyID = $2)
  ORDER BY p.InterestNumber $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeletePlayerInterest(PlayerInterestID int = NULL, InterestNumber text = NULL,
  Description text = NULL, TransientRateID int = NULL, OvernightRateID int = NULL, PropertyID int = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeletePlayerInterest', 'prk.PlayerInterests', 'PlayerInterestID', $1, $7,
  jsonb_build_object('InterestNumber', $2, 'PlayerInterestDesc', $3, 'TransientRateID', $4, 'OvernightRateID', $5,
    'PropertyID', $6)) $$;

-- J3.37 Tax definitions; tax brackets (the tax on an amount, by rate)
CREATE TABLE IF NOT EXISTS prk.Taxes (TaxID serial PRIMARY KEY);
ALTER TABLE prk.Taxes ADD COLUMN IF NOT EXISTS TaxDesc text, ADD COLUMN IF NOT EXISTS TaxRate numeric(19,4),
  ADD COLUMN IF NOT EXISTS IsPercentage boolean, ADD COLUMN IF NOT EXISTS TaxAppliedAfterDiscount boolean,
  ADD COLUMN IF NOT EXISTS TaxIncludedInFee boolean, ADD COLUMN IF NOT EXISTS TaxIncludedInServiceFees boolean,
  ADD COLUMN IF NOT EXISTS ApplyTaxOnlyWithPaymentMethod boolean, ADD COLUMN IF NOT EXISTS ApplyTaxPaymentMethodID int,
  ADD COLUMN IF NOT EXISTS IncludeOtherTaxesInTaxCalculation boolean, ADD COLUMN IF NOT EXISTS TaxPerDay boolean,
  ADD COLUMN IF NOT EXISTS ApplyTaxWhenFree boolean, ADD COLUMN IF NOT EXISTS ApplyOrder int DEFAULT 1,
  ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;
CREATE OR REPLACE FUNCTION prk.RetrieveTaxes(TaxID int = NULL, PropertyID int = NULL)
RETURNS TABLE(TaxID int, TaxDesc text, TaxRate numeric, IsPercentage boolean, TaxAppliedAfterDiscount boolean, TaxIncludedInFee boolean,
  TaxIncludedInServiceFees boolean, ApplyTaxOnlyWithPaymentMethod boolean, ApplyTaxPaymentMethodID int,
  IncludeOtherTaxesInTaxCalculation boolean, TaxPerDay boolean, ApplyTaxWhenFree boolean, ApplyOrder int) LANGUAGE sql AS $$
  SELECT t.TaxID, t.TaxDesc, t.TaxRate, t.IsPercentage, t.TaxAppliedAfterDiscount, t.TaxIncludedInFee, t.TaxIncludedInServiceFees,
    t.ApplyTaxOnlyWithPaymentMethod, t.ApplyTaxPaymentMethodID, t.IncludeOtherTaxesInTaxCalculation, t.TaxPerDay, t.ApplyTaxWhenFree,
    t.ApplyOrder FROM prk.Taxes t WHERE ($1 IS NULL OR t.TaxID = $1) AND ($2 IS NULL OR t.PropertyID = $2) ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteTaxes(TaxID int = NULL, TaxDesc text = NULL, TaxRate numeric = NULL,
  IsPercentage boolean = NULL, TaxAppliedAfterDiscount boolean = NULL, TaxIncludedInFee boolean = NULL,
  TaxIncludedInServiceFees boolean = NULL, ApplyTaxOnlyWithPaymentMethod boolean = NULL,
  ApplyTaxPaymentMethodID int = NULL, IncludeOtherTaxesInTaxCalculation boolean = NULL, TaxPerDay boolean = NULL,
  ApplyTaxWhenFree boolean = NULL, PropertyID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteTaxes', 'prk.Taxes', 'TaxID', $1, $14,
  jsonb_build_object('TaxDesc', $2, 'TaxRate', $3, 'IsPercentage', $4, 'TaxAppliedAfterDiscount', $5, 'TaxIncludedInFee', $6,
    'TaxIncludedInServiceFees', $7, 'ApplyTaxOnlyWithPaymentMethod', $8, 'ApplyTaxPaymentMethodID', $9,
    'IncludeOtherTaxesInTaxCalculation', $10, 'TaxPerDay', $11, 'ApplyTaxWhenFree', $12, 'PropertyID', $13)) $$;
CREATE TABLE prk.TaxBrackets (TaxRate numeric(19,4), AmountFrom numeric(19,4), AmountTo numeric(19,4), TaxAmount numeric(19,4));
CREATE OR REPLACE FUNCTION prk.RetrieveTaxAmountFromBracket(TaxRate numeric = NULL, Amount numeric = NULL)
RETURNS TABLE(TaxAmount numeric) LANGUAGE sql AS $$
  SELECT b.TaxAmount FROM prk.TaxBrackets b WHERE b.TaxRate = $1 AND $2 BETWEEN b.AmountFrom AND b.AmountTo
  ORDER BY b.AmountFrom DESC LIMIT 1 $$;

-- J3.38 Taxes of a ticket, of each kind of payment, and those prepaid on a ticket by a time
CREATE TABLE IF NOT EXISTS val.TicketTaxes (ParkingTransID bigint, TaxID int, Amount numeric(19,4), ApplyOrder int,
  PRIMARY KEY (ParkingTransID, TaxID));
CREATE OR REPLACE FUNCTION val.UpdateTicketTaxAmount(ParkingTransID bigint = NULL, TaxID int = NULL,
  Amount numeric = NULL, ApplyOrder int = NULL) RETURNS TABLE(Result int) LANGUAGE sql AS $$
  INSERT INTO val.TicketTaxes VALUES ($1, $2, $3, $4)
  ON CONFLICT (ParkingTransID, TaxID) DO UPDATE SET Amount = EXCLUDED.Amount, ApplyOrder = EXCLUDED.ApplyOrder RETURNING 1 $$;
CREATE OR REPLACE FUNCTION val.RetrieveTicketTaxes(ParkingTransID bigint = NULL) RETURNS SETOF val.TicketTaxes LANGUAGE sql AS $$
  SELECT * FROM val.TicketTaxes t WHERE t.ParkingTransID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE TABLE IF NOT EXISTS prk.CreditCard_Taxes (TransactionID bigint, TaxID int, Amount numeric(19,4), ApplyOrder int,
  PRIMARY KEY (TransactionID, TaxID));
CREATE TABLE IF NOT EXISTS htl.PostingTaxes (PostingID bigint NOT NULL, TaxID int NOT NULL, Amount numeric, ApplyOrder int);
CREATE OR REPLACE FUNCTION prk.RetrieveCreditCard_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.CreditCard_Taxes
LANGUAGE sql AS $$ SELECT * FROM prk.CreditCard_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrievePlayerCard_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.PlayerCard_Taxes
LANGUAGE sql AS $$ SELECT * FROM prk.PlayerCard_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
CREATE OR REPLACE FUNCTION prk.RetrieveMobilePayment_taxes(TransactionID bigint = NULL) RETURNS SETOF prk.MobilePayment_Taxes
LANGUAGE sql AS $$ SELECT * FROM prk.MobilePayment_Taxes t WHERE t.TransactionID = $1 ORDER BY t.ApplyOrder, t.TaxID $$;
DO $$ BEGIN  -- the postings' taxes (G2's table); that group may define the reader too
  IF to_regprocedure('htl.retrieveposting_taxes(bigint)') IS NULL THEN
    CREATE FUNCTION htl.RetrievePosting_taxes(TransactionID bigint = NULL) RETURNS TABLE(TaxID int, Amount numeric, ApplyOrder int)
    LANGUAGE sql AS 'SELECT t.TaxID, t.Amount, t.ApplyOrder FROM htl.PostingTaxes t WHERE t.PostingID = $1 ORDER BY t.ApplyOrder, t.TaxID';
  END IF;
END $$;
CREATE OR REPLACE FUNCTION prk.RetrievePrepaidTaxes(TicketNumber text = NULL, PaidDateTime timestamp = NULL)
RETURNS TABLE(TaxID int, Amount numeric, ApplyOrder int) LANGUAGE sql AS $$
  SELECT x.TaxID, sum(x.Amount), min(x.ApplyOrder) FROM (
    SELECT t.TaxID, t.Amount, t.ApplyOrder FROM prk.Cash_Taxes t JOIN prk.Cash_Transactions p ON p.TransactionID = t.TransactionID
      WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2
    UNION ALL SELECT t.TaxID, t.Amount, t.ApplyOrder FROM prk.Comp_Taxes t JOIN prk.Comp_Transactions p ON p.TransactionID = t.TransactionID
      WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2
    UNION ALL SELECT t.TaxID, t.Amount, t.ApplyOrder FROM prk.Eftpos_Taxes t JOIN prk.Eftpos_Transactions p ON p.TransactionID = t.TransactionID
      WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2
    UNION ALL SELECT t.TaxID, t.Amount, t.ApplyOrder FROM prk.PlayerCard_Taxes t JOIN prk.PlayerCard_Transactions p ON p.TransactionID = t.TransactionID
      WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2
    UNION ALL SELECT t.TaxID, t.Amount, t.ApplyOrder FROM prk.MobilePayment_Taxes t JOIN prk.MobilePayment_Transactions p
      ON p.TransactionID = t.TransactionID WHERE p.TicketNumber = $1 AND p.TransactionDateTime <= $2) x
  GROUP BY x.TaxID ORDER BY min(x.ApplyOrder), x.TaxID $$;

-- J3.39 Claim types
CREATE TABLE syst.TypeClaims (TypeClaimID serial PRIMARY KEY, TypeClaimDesc text);
CREATE OR REPLACE FUNCTION syst.RetrieveTypeClaims(TypeClaimID int = NULL) RETURNS SETOF syst.TypeClaims LANGUAGE sql AS $$
  SELECT * FROM syst.TypeClaims c WHERE $1 IS NULL OR c.TypeClaimID = $1 ORDER BY c.TypeClaimDesc $$;
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteTypeClaims(TypeClaimID int = NULL, TypeClaimDesc text = NULL,
  Action int = NULL, RowCount int = NULL, Identity int = NULL, UserName text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteTypeClaims', 'syst.TypeClaims', 'TypeClaimID', $1, $3,
  jsonb_build_object('TypeClaimDesc', $2)) $$;

-- J3.40 Vehicle makes, models and colours (one make or model name each, compared without case)
CREATE TABLE IF NOT EXISTS prk.VehicleMakes (MakeID serial PRIMARY KEY);
ALTER TABLE prk.VehicleMakes ADD COLUMN IF NOT EXISTS MakeDesc text, ADD COLUMN IF NOT EXISTS ImageFileName text;
CREATE TABLE IF NOT EXISTS prk.VehicleModels (ModelID serial PRIMARY KEY);
ALTER TABLE prk.VehicleModels ADD COLUMN IF NOT EXISTS MakeID int, ADD COLUMN IF NOT EXISTS ModelDesc text,
  ADD COLUMN IF NOT EXISTS OversizedRateID int;
CREATE TABLE IF NOT EXISTS prk.VehicleColors (ColorID serial PRIMARY KEY);
ALTER TABLE prk.VehicleColors ADD COLUMN IF NOT EXISTS ColorDesc text, ADD COLUMN IF NOT EXISTS ColorHex text,
  ADD COLUMN IF NOT EXISTS LabelColorHex text;
CREATE OR REPLACE FUNCTION prk.RetrieveVehicleMakes(MakeID int = NULL) RETURNS TABLE(MakeID int, MakeDesc text, ImageFileName text)
LANGUAGE sql AS $$ SELECT m.MakeID, m.MakeDesc, m.ImageFileName FROM prk.VehicleMakes m WHERE $1 IS NULL OR m.MakeID = $1 ORDER BY m.MakeDesc $$;
CREATE OR REPLACE FUNCTION prk.RetrieveVehicleModels(ModelID int = NULL, MakeID int = NULL)
RETURNS TABLE(ModelID int, MakeID int, ModelDesc text, OversizedRateID int) LANGUAGE sql AS $$
  SELECT m.ModelID, m.MakeID, m.ModelDesc, m.OversizedRateID FROM prk.VehicleModels m WHERE ($1 IS NULL OR m.ModelID = $1)
    AND ($2 IS NULL OR m.MakeID = $2) ORDER BY m.ModelDesc $$;
CREATE OR REPLACE FUNCTION prk.RetrieveVehicleColors(ColorID int = NULL)
RETURNS TABLE(ColorID int, ColorDesc text, ColorHex text, LabelColorHex text) LANGUAGE sql AS $$
  SELECT c.ColorID, c.ColorDesc, c.ColorHex, c.LabelColorHex FROM prk.VehicleColors c WHERE $1 IS NULL OR c.ColorID = $1 ORDER BY c.ColorDesc $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteVehicleMakes(MakeID int = NULL, MakeDesc text = NULL,
  ImageFileName text = NULL, Action int = NULL, RowCount int = NULL, Identity int = NULL,
  Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteVehicleMakes', 'prk.VehicleMakes', 'MakeID', $1, $4,
  jsonb_build_object('MakeDesc', $2, 'ImageFileName', $3)) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteVehicleModels(ModelID int = NULL, MakeID int = NULL,
  ModelDesc text = NULL, OversizedRateID int = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteVehicleModels', 'prk.VehicleModels', 'ModelID', $1, $5,
  jsonb_build_object('MakeID', $2, 'ModelDesc', $3, 'OversizedRateID', $4)) $$;
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteVehicleColors(ColorID int = NULL, ColorDesc text = NULL,
  ColorHex text = NULL, LabelColorHex text = NULL, Action int = NULL, RowCount int = NULL,
  Identity int = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE sql AS $$ SELECT * FROM prk.g3_write('AddUpdateOrDeleteVehicleColors', 'prk.VehicleColors', 'ColorID', $1, $5,
  jsonb_build_object('ColorDesc', $2, 'ColorHex', $3, 'LabelColorHex', $4)) $$;
-- Adds the make and the model (of that make) when they are not there yet.
CREATE OR REPLACE FUNCTION prk.CheckAndAddMakeAndModel(MakeDesc text = NULL, ModelDesc text = NULL, Username text = NULL)
RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
DECLARE mk int; rc int := 0;
BEGIN
  SELECT m.MakeID INTO mk FROM prk.VehicleMakes m WHERE lower(m.MakeDesc) = lower($1) ORDER BY m.MakeID LIMIT 1;
  IF mk IS NULL THEN INSERT INTO prk.VehicleMakes (MakeDesc) VALUES ($1) RETURNING MakeID INTO mk; rc := 1; END IF;
  IF NOT EXISTS (SELECT 1 FROM prk.VehicleModels m WHERE m.MakeID = mk AND lower(m.ModelDesc) = lower($2)) THEN
    INSERT INTO prk.VehicleModels (MakeID, ModelDesc) VALUES (mk, $2); rc := rc + 1;
  END IF;
  RETURN QUERY SELECT * FROM prk.g3_ok(rc, mk);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('CheckAndAddMakeAndModel', SQLSTATE, SQLERRM);
END $$;

-- J3.41 VIN decode data, keyed by the VIN's pattern part and model year
CREATE TABLE prk.VIN_Data (VIN text, Year text, Make text, Model text, PRIMARY KEY (VIN, Year));
CREATE OR REPLACE FUNCTION prk.RetrieveVIN_Data(VINPart text = NULL, VINYear text = NULL) RETURNS SETOF prk.VIN_Data
LANGUAGE sql AS $$ SELECT * FROM prk.VIN_Data v WHERE upper(v.VIN) = upper($1) AND ($2 IS NULL OR v.Year = $2) $$;
CREATE OR REPLACE FUNCTION prk.AddVINData(VIN text = NULL, YEAR text = NULL, MAKE text = NULL, MODEL text = NULL,
  RowCount int = NULL) RETURNS SETOF prk.g3_status LANGUAGE plpgsql AS $$
BEGIN
  INSERT INTO prk.VIN_Data VALUES ($1, $2, $3, $4);
  RETURN QUERY SELECT * FROM prk.g3_ok(1);
EXCEPTION WHEN OTHERS THEN RETURN QUERY SELECT * FROM prk.g3_err('AddVINData', SQLSTATE, SQLERRM);
END $$;
