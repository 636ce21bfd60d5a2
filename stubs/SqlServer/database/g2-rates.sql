-- Stands in for the SQL Server database (ALRIRIX) in PostgreSQL: the tables and procedures of
-- the rates, rate schedules, switch rules, hotel groups, discounts, validations, ticket discounts,
-- hotel postings and hotel registrations (RatesHandler: RatesDAL, RateSwitchRuleDAL,
-- DiscountsDAL, PostingDAL). Loaded after 00-base.sql.
-- Every procedure takes the parameters the DAL sends, by name, each defaulting to NULL; a filter
-- left NULL matches all rows. PropertyID, when sent, scopes reads and is stored on writes (1 when
-- not sent). Writes answer one status row (see prk.rates_status).

-- ---------------------------------------------------------------------------------------------
-- Tables (those other groups may share: CREATE TABLE IF NOT EXISTS, then the columns used here)
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS prk.Rates (RateID serial PRIMARY KEY);
ALTER TABLE prk.Rates ADD COLUMN IF NOT EXISTS RateDesc text, ADD COLUMN IF NOT EXISTS Notes text,
  ADD COLUMN IF NOT EXISTS IsEnabled boolean, ADD COLUMN IF NOT EXISTS IsManuallySelectable boolean,
  ADD COLUMN IF NOT EXISTS SundayRateScheduleID int, ADD COLUMN IF NOT EXISTS MondayRateScheduleID int,
  ADD COLUMN IF NOT EXISTS TuesdayRateScheduleID int, ADD COLUMN IF NOT EXISTS WednesdayRateScheduleID int,
  ADD COLUMN IF NOT EXISTS ThursdayRateScheduleID int, ADD COLUMN IF NOT EXISTS FridayRateScheduleID int,
  ADD COLUMN IF NOT EXISTS SaturdayRateScheduleID int, ADD COLUMN IF NOT EXISTS IsRestrictFrontPrinting boolean,
  ADD COLUMN IF NOT EXISTS RequestPriority int, ADD COLUMN IF NOT EXISTS PromoteAfterMinutes int,
  ADD COLUMN IF NOT EXISTS DefaultDiscountID int, ADD COLUMN IF NOT EXISTS IsAllowAutoChangeRate boolean,
  ADD COLUMN IF NOT EXISTS IsAllowFreeDays boolean, ADD COLUMN IF NOT EXISTS AddFreeDays int,
  ADD COLUMN IF NOT EXISTS EveryDays int, ADD COLUMN IF NOT EXISTS IsAllowTicketRange boolean,
  ADD COLUMN IF NOT EXISTS TicketStart text, ADD COLUMN IF NOT EXISTS TicketEnd text,
  ADD COLUMN IF NOT EXISTS ChargeEveryXHours int, ADD COLUMN IF NOT EXISTS RespectTaxesOrder boolean,
  ADD COLUMN IF NOT EXISTS NumberOfReceipts int, ADD COLUMN IF NOT EXISTS PrintReceiptWhenFree boolean,
  ADD COLUMN IF NOT EXISTS OpenCashDrawer boolean, ADD COLUMN IF NOT EXISTS PostingBucketNumber int,
  ADD COLUMN IF NOT EXISTS MinimumCharge numeric, ADD COLUMN IF NOT EXISTS MaximumDays int,
  ADD COLUMN IF NOT EXISTS MaximumCharge numeric, ADD COLUMN IF NOT EXISTS AllowMileage boolean,
  ADD COLUMN IF NOT EXISTS UseOriginalRateBeforeSwitch boolean, ADD COLUMN IF NOT EXISTS OpenCashDrawerWhenFree boolean,
  ADD COLUMN IF NOT EXISTS OpenCashDrawerForNonCashPayment boolean, ADD COLUMN IF NOT EXISTS PlayerCardRanking text,
  ADD COLUMN IF NOT EXISTS PreventPlayerCardFromChangingRate int, ADD COLUMN IF NOT EXISTS CompAllRevenue int,
  ADD COLUMN IF NOT EXISTS UseValidDates boolean, ADD COLUMN IF NOT EXISTS ValidStartDateTime timestamp,
  ADD COLUMN IF NOT EXISTS ValidEndDateTime timestamp, ADD COLUMN IF NOT EXISTS RequireMemberCard int,
  ADD COLUMN IF NOT EXISTS IsEventRate boolean, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

CREATE TABLE IF NOT EXISTS prk.Taxes (TaxID serial PRIMARY KEY);
ALTER TABLE prk.Taxes ADD COLUMN IF NOT EXISTS TaxDesc text, ADD COLUMN IF NOT EXISTS TaxRate numeric,
  ADD COLUMN IF NOT EXISTS IsPercentage boolean, ADD COLUMN IF NOT EXISTS TaxPerDay boolean,
  ADD COLUMN IF NOT EXISTS ApplyTaxWhenFree boolean, ADD COLUMN IF NOT EXISTS TaxIncludedInFee boolean,
  ADD COLUMN IF NOT EXISTS TaxIncludedInServiceFees boolean, ADD COLUMN IF NOT EXISTS TaxAppliedAfterDiscount boolean,
  ADD COLUMN IF NOT EXISTS IncludeOtherTaxesInTaxCalculation boolean, ADD COLUMN IF NOT EXISTS ApplyTaxOnlyWithPaymentMethod boolean,
  ADD COLUMN IF NOT EXISTS ApplyTaxPaymentMethodID int, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

CREATE TABLE IF NOT EXISTS prk.RateTaxes (
  RateID int NOT NULL, TaxID int NOT NULL, ApplyOrder int);

CREATE TABLE IF NOT EXISTS prk.RateSchedules (
  RateScheduleID serial PRIMARY KEY, RateScheduleTypeID int, RateScheduleDesc text, FlatAmount numeric,
  EarlyBirdEntryStart text, EarlyBirdEntryEnd text, EarlyBirdExitStart text, EarlyBirdExitEnd text,
  OvernightEntryAfter text, OvernightExitBefore text, MaxAmount numeric, MaxBilledAmount numeric,
  MaxTotalHrs int, DelayedStartTime text, DropOutRateID int, ChargeMaximumOverMidnight boolean,
  PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.RateScheduleTimeframes (
  RateScheduleTimeFrameID serial PRIMARY KEY, RateScheduleID int, RateScheduleTimeframeTypeID int,
  TimeframeStart text, TimeframeEnd text, Amount numeric, BilledAmount numeric, TimeframeRecurrenceMinutes int,
  SequenceNumber int, ChargePartialInterval boolean, RoundPartialInterval boolean, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.AriaDisplayRate (
  AriaDisplayRateID serial PRIMARY KEY, RateID int, Line1Label text, Line1Value text, Line2Label text,
  Line2Value text, Line3Label text, Line3Value text, Line4Label text, Line4Value text, Line5Label text,
  Line5Value text, Line6Label text, Line6Value text, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS htl.HotelGroups (
  GroupID serial PRIMARY KEY, GroupCode text, RateID int, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.RateSwitchingRules (
  RateSwitchID serial PRIMARY KEY, RateSwitchName text, RateSwitchDescription text, IsActive boolean,
  RateIDFrom int, RateIDTo int, RateSwitchType text, Operator text, RateSwitchValue1 text,
  RateSwitchValue2 text, DaysOrHours text, NextDay boolean, ValidDays text, LastDay boolean,
  UseCheckoutDate boolean, BeginDateTime timestamp, EndDateTime timestamp, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.DiscountsCompanies (
  DiscountCompanyID serial PRIMARY KEY, CompanyName text, CreationDateTime timestamp, AddressLine1 text,
  AddressLine2 text, City text, StateAbbrev text, PostalCode text, PrimaryPhone text, SecondaryPhone text,
  Email text, IsPayAtActivation boolean, POCName text, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.DiscountsGroups (
  DiscountGroupID serial PRIMARY KEY, DiscountGroupDesc text, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.DiscountsReasons (
  DiscountReasonID serial PRIMARY KEY, DiscountReasonDesc text, PropertyID int DEFAULT 1);

CREATE TABLE IF NOT EXISTS prk.Discounts (DiscountID serial PRIMARY KEY);
ALTER TABLE prk.Discounts ADD COLUMN IF NOT EXISTS DiscountGroupID int, ADD COLUMN IF NOT EXISTS DiscountDesc text,
  ADD COLUMN IF NOT EXISTS DiscountFlatFee numeric, ADD COLUMN IF NOT EXISTS DiscountPercentage numeric,
  ADD COLUMN IF NOT EXISTS DiscountRateID int, ADD COLUMN IF NOT EXISTS DiscountComplimentaryHours numeric,
  ADD COLUMN IF NOT EXISTS Notes text, ADD COLUMN IF NOT EXISTS ScanNumber text,
  ADD COLUMN IF NOT EXISTS ScanCode text, ADD COLUMN IF NOT EXISTS SelfParkingCode text,
  ADD COLUMN IF NOT EXISTS IsActive boolean, ADD COLUMN IF NOT EXISTS IsManuallySelectable boolean,
  ADD COLUMN IF NOT EXISTS ValidHours int, ADD COLUMN IF NOT EXISTS RequirePlayerCard boolean,
  ADD COLUMN IF NOT EXISTS CreateDateTime timestamp, ADD COLUMN IF NOT EXISTS CreatedByUserID int,
  ADD COLUMN IF NOT EXISTS EstimatedValue numeric, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

CREATE TABLE IF NOT EXISTS prk.DiscountsSold (
  DiscountIssueID serial PRIMARY KEY, DiscountCompanyID int, DiscountID int, UseSequentialRange boolean,
  SequentialNumberPrefix text, SequentialNumberStart int, SequentialNumberEnd int, NonSequentialCount int,
  Notes text, AllowMultipleUse boolean, IsActive boolean, SoldByUserID int, SoldDateTime timestamp,
  ExpirationDateTime timestamp, ValidStartTime text, ValidEndTime text, ValidDays text, ValidGuestTypes text,
  MaxNumOfUsages int, PropertyID int DEFAULT 1);

-- A printed validation code of a sold batch, with the validation number(s) it carries.
CREATE TABLE IF NOT EXISTS prk.DiscountsSoldPrinted (
  DiscountSoldPrintedID serial PRIMARY KEY, DiscountIssueID int, HexCode text, SequentialNumber text,
  PrintedCount int, LastPrintedDateTime timestamp);

CREATE TABLE IF NOT EXISTS val.TicketDiscounts (TicketDiscountID bigserial PRIMARY KEY);
ALTER TABLE val.TicketDiscounts ADD COLUMN IF NOT EXISTS ParkingTransID bigint, ADD COLUMN IF NOT EXISTS DiscountID int,
  ADD COLUMN IF NOT EXISTS DiscountAmount numeric, ADD COLUMN IF NOT EXISTS DiscountNumber text,
  ADD COLUMN IF NOT EXISTS DiscountIssueID int, ADD COLUMN IF NOT EXISTS IsFromOnlineValidations boolean,
  ADD COLUMN IF NOT EXISTS Cash_TransactionID int, ADD COLUMN IF NOT EXISTS CreditCard_TransactionID int,
  ADD COLUMN IF NOT EXISTS MobilePayment_TransactionID int, ADD COLUMN IF NOT EXISTS PlayerCard_TransactionID int,
  ADD COLUMN IF NOT EXISTS Posting_TransactionID bigint, ADD COLUMN IF NOT EXISTS Eftpos_TransactionID bigint,
  ADD COLUMN IF NOT EXISTS Comp_TransactionID bigint, ADD COLUMN IF NOT EXISTS RecordedUserID int,
  ADD COLUMN IF NOT EXISTS RecordedDatetime timestamp, ADD COLUMN IF NOT EXISTS CostCenter text,
  ADD COLUMN IF NOT EXISTS CostCenterDescription text, ADD COLUMN IF NOT EXISTS CustomerMRN text,
  ADD COLUMN IF NOT EXISTS DiscountReasonID int, ADD COLUMN IF NOT EXISTS DiscountReasonFreeText text,
  ADD COLUMN IF NOT EXISTS DiscountSoldPrintedID bigint, ADD COLUMN IF NOT EXISTS UserName text,
  ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

CREATE TABLE IF NOT EXISTS htl.Postings (PostingID bigserial PRIMARY KEY);
ALTER TABLE htl.Postings ADD COLUMN IF NOT EXISTS TicketNumber text, ADD COLUMN IF NOT EXISTS Posted int,
  ADD COLUMN IF NOT EXISTS PostedDateTime timestamp, ADD COLUMN IF NOT EXISTS RegistrationNumber text,
  ADD COLUMN IF NOT EXISTS PostedMethod text, ADD COLUMN IF NOT EXISTS FailedPostReason text,
  ADD COLUMN IF NOT EXISTS GuestName text, ADD COLUMN IF NOT EXISTS PostedBy text,
  ADD COLUMN IF NOT EXISTS PostingAmount numeric, ADD COLUMN IF NOT EXISTS RoomNumber text,
  ADD COLUMN IF NOT EXISTS ParkingTransID bigint, ADD COLUMN IF NOT EXISTS OriginalTicketNumber text,
  ADD COLUMN IF NOT EXISTS PostedEmployeeID int, ADD COLUMN IF NOT EXISTS LocationID int,
  ADD COLUMN IF NOT EXISTS TipAmount numeric, ADD COLUMN IF NOT EXISTS ReferenceNumber text,
  ADD COLUMN IF NOT EXISTS RateID text, ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

CREATE TABLE IF NOT EXISTS htl.PostingTaxes (
  PostingID bigint NOT NULL, TaxID int NOT NULL, Amount numeric, ApplyOrder int);

CREATE TABLE IF NOT EXISTS htl.HotelRegistrations (RegistrationID bigserial PRIMARY KEY);
ALTER TABLE htl.HotelRegistrations ADD COLUMN IF NOT EXISTS GuestName text, ADD COLUMN IF NOT EXISTS RoomNumber text,
  ADD COLUMN IF NOT EXISTS RegistrationNumber text, ADD COLUMN IF NOT EXISTS RoomStatus text,
  ADD COLUMN IF NOT EXISTS GroupCode text, ADD COLUMN IF NOT EXISTS ArrivalDate timestamp,
  ADD COLUMN IF NOT EXISTS DepartureDate timestamp, ADD COLUMN IF NOT EXISTS PlayerCardNumber text,
  ADD COLUMN IF NOT EXISTS RoomKey text, ADD COLUMN IF NOT EXISTS GarageStatus text,
  ADD COLUMN IF NOT EXISTS RoomKeyStatus text, ADD COLUMN IF NOT EXISTS HotelID int,
  ADD COLUMN IF NOT EXISTS ClaimCheck text, ADD COLUMN IF NOT EXISTS BagsCount int,
  ADD COLUMN IF NOT EXISTS PropertyID int DEFAULT 1;

-- ---------------------------------------------------------------------------------------------
-- The status row of every write. Identity comes first: UpdateTicketDiscounts reads the first
-- column of prk.AddUpdateOrDeleteDiscounts as the new DiscountID; the others read by name.
-- ---------------------------------------------------------------------------------------------
DROP TYPE IF EXISTS prk.rates_status CASCADE;
CREATE TYPE prk.rates_status AS (Identity int, ErrorNumber int, ErrorSeverity int, ErrorState int,
  ErrorProcedure text, ErrorLine int, ErrorMessage text, RowCount int);

CREATE OR REPLACE FUNCTION prk.rates_status(proc text, rc bigint, id bigint DEFAULT NULL, err int DEFAULT 0, msg text DEFAULT NULL)
RETURNS prk.rates_status LANGUAGE sql AS $$
  SELECT ROW(id, err, CASE WHEN err = 0 THEN 0 ELSE 16 END, CASE WHEN err = 0 THEN 0 ELSE 1 END,
             proc, 0, msg, CASE WHEN err = 0 THEN rc ELSE 0 END)::prk.rates_status $$;

-- ---------------------------------------------------------------------------------------------
-- Rates (RatesDAL)
-- ---------------------------------------------------------------------------------------------
-- List: the rates of the event type ('NORMAL' the non-event rates, 'EVENT' the event rates, any
-- other value all). By ID: the rate, its taxes, its day schedules, their timeframes, its display
-- text, as five result sets.
CREATE OR REPLACE FUNCTION prk.RetrieveRates(RateID int DEFAULT NULL, EventType text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE c0 refcursor; c1 refcursor; c2 refcursor; c3 refcursor; c4 refcursor; s int[];
BEGIN
  IF RateID IS NULL THEN
    OPEN c0 FOR SELECT r.* FROM prk.Rates r
      WHERE (PropertyID IS NULL OR r.PropertyID = PropertyID)
        AND (upper(COALESCE(EventType, '')) NOT IN ('NORMAL', 'EVENT')
             OR COALESCE(r.IsEventRate, false) = (upper(EventType) = 'EVENT'))
      ORDER BY r.RateID;
    RETURN NEXT c0;
    RETURN;
  END IF;
  SELECT ARRAY[r.SundayRateScheduleID, r.MondayRateScheduleID, r.TuesdayRateScheduleID, r.WednesdayRateScheduleID,
               r.ThursdayRateScheduleID, r.FridayRateScheduleID, r.SaturdayRateScheduleID]
    INTO s FROM prk.Rates r WHERE r.RateID = RateID;
  OPEN c0 FOR SELECT r.* FROM prk.Rates r WHERE r.RateID = RateID;
  RETURN NEXT c0;
  OPEN c1 FOR SELECT t.TaxID, t.TaxDesc, t.TaxRate, t.IsPercentage, t.TaxPerDay, t.ApplyTaxWhenFree, t.TaxIncludedInFee,
      t.TaxIncludedInServiceFees, t.TaxAppliedAfterDiscount, t.IncludeOtherTaxesInTaxCalculation,
      t.ApplyTaxOnlyWithPaymentMethod, t.ApplyTaxPaymentMethodID, rt.ApplyOrder
    FROM prk.RateTaxes rt JOIN prk.Taxes t ON t.TaxID = rt.TaxID WHERE rt.RateID = RateID ORDER BY rt.ApplyOrder, t.TaxID;
  RETURN NEXT c1;
  OPEN c2 FOR SELECT x.* FROM prk.RateSchedules x WHERE x.RateScheduleID = ANY (s) ORDER BY x.RateScheduleID;
  RETURN NEXT c2;
  OPEN c3 FOR SELECT f.* FROM prk.RateScheduleTimeframes f WHERE f.RateScheduleID = ANY (s)
    ORDER BY f.RateScheduleID, f.SequenceNumber, f.RateScheduleTimeFrameID;
  RETURN NEXT c3;
  OPEN c4 FOR SELECT a.* FROM prk.AriaDisplayRate a WHERE a.RateID = RateID ORDER BY a.AriaDisplayRateID;
  RETURN NEXT c4;
END $$;

-- Action 1 adds, 2 updates (a field left off keeps its value), 3 deletes the rate with its taxes
-- and display text. @TaxesList (RateID, TaxID, ApplyOrder) replaces the rate's taxes and
-- @AriaDisplayRate (RateID, Line1Label, Line1Value, ... Line6Value) its display text; their rows
-- come keyed by column position (c0, c1, ...), and go under the saved rate's ID, so an add files
-- them under the new one. A description
-- already used by another rate of the property answers ErrorNumber 1030.
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteRates(RateID int DEFAULT NULL, RateDesc text DEFAULT NULL,
  Notes text DEFAULT NULL, IsEnabled boolean DEFAULT NULL, IsManuallySelectable boolean DEFAULT NULL,
  SundayRateScheduleID int DEFAULT NULL, MondayRateScheduleID int DEFAULT NULL, TuesdayRateScheduleID int DEFAULT NULL,
  WednesdayRateScheduleID int DEFAULT NULL, ThursdayRateScheduleID int DEFAULT NULL, FridayRateScheduleID int DEFAULT NULL,
  SaturdayRateScheduleID int DEFAULT NULL, IsRestrictFrontPrinting boolean DEFAULT NULL, RequestPriority int DEFAULT NULL,
  PromoteAfterMinutes int DEFAULT NULL, DefaultDiscountID int DEFAULT NULL, IsAllowAutoChangeRate boolean DEFAULT NULL,
  IsAllowFreeDays boolean DEFAULT NULL, AddFreeDays int DEFAULT NULL, EveryDays int DEFAULT NULL,
  IsAllowTicketRange boolean DEFAULT NULL, TicketStart text DEFAULT NULL, TicketEnd text DEFAULT NULL,
  ChargeEveryXHours int DEFAULT NULL, RespectTaxesOrder boolean DEFAULT NULL, NumberOfReceipts int DEFAULT NULL,
  PrintReceiptWhenFree boolean DEFAULT NULL, OpenCashDrawer boolean DEFAULT NULL, PostingBucketNumber int DEFAULT NULL,
  MinimumCharge numeric DEFAULT NULL, MaximumDays int DEFAULT NULL, MaximumCharge numeric DEFAULT NULL,
  AllowMileage boolean DEFAULT NULL, UseOriginalRateBeforeSwitch boolean DEFAULT NULL,
  OpenCashDrawerWhenFree boolean DEFAULT NULL, OpenCashDrawerForNonCashPayment boolean DEFAULT NULL,
  PlayerCardRanking text DEFAULT NULL, PreventPlayerCardFromChangingRate int DEFAULT NULL,
  CompAllRevenue int DEFAULT NULL, UseValidDates boolean DEFAULT NULL, ValidStartDateTime timestamp DEFAULT NULL,
  ValidEndDateTime timestamp DEFAULT NULL, RequireMemberCard int DEFAULT NULL, IsEventRate boolean DEFAULT NULL,
  TaxesList jsonb DEFAULT NULL, AriaDisplayRate jsonb DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteRates'; id int := RateID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.RateTaxes x WHERE x.RateID = id;
    DELETE FROM prk.AriaDisplayRate x WHERE x.RateID = id;
    DELETE FROM prk.Rates r WHERE r.RateID = id AND (PropertyID IS NULL OR r.PropertyID = PropertyID);
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action NOT IN (1, 2) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  IF EXISTS (SELECT 1 FROM prk.Rates r WHERE lower(r.RateDesc) = lower(RateDesc) AND r.PropertyID = COALESCE(PropertyID, 1)
             AND (Action = 1 OR r.RateID <> id)) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 1030, 'Duplicated rate description: ' || RateDesc);
    RETURN;
  END IF;
  IF Action = 1 THEN
    INSERT INTO prk.Rates AS r (RateDesc, PropertyID) VALUES (RateDesc, COALESCE(PropertyID, 1)) RETURNING r.RateID INTO id;
    newid := id;
  END IF;
  UPDATE prk.Rates r SET RateDesc = COALESCE(RateDesc, r.RateDesc), Notes = COALESCE(Notes, r.Notes),
    IsEnabled = COALESCE(IsEnabled, r.IsEnabled), IsManuallySelectable = COALESCE(IsManuallySelectable, r.IsManuallySelectable),
    SundayRateScheduleID = COALESCE(SundayRateScheduleID, r.SundayRateScheduleID),
    MondayRateScheduleID = COALESCE(MondayRateScheduleID, r.MondayRateScheduleID),
    TuesdayRateScheduleID = COALESCE(TuesdayRateScheduleID, r.TuesdayRateScheduleID),
    WednesdayRateScheduleID = COALESCE(WednesdayRateScheduleID, r.WednesdayRateScheduleID),
    ThursdayRateScheduleID = COALESCE(ThursdayRateScheduleID, r.ThursdayRateScheduleID),
    FridayRateScheduleID = COALESCE(FridayRateScheduleID, r.FridayRateScheduleID),
    SaturdayRateScheduleID = COALESCE(SaturdayRateScheduleID, r.SaturdayRateScheduleID),
    IsRestrictFrontPrinting = COALESCE(IsRestrictFrontPrinting, r.IsRestrictFrontPrinting),
    RequestPriority = COALESCE(RequestPriority, r.RequestPriority),
    PromoteAfterMinutes = COALESCE(PromoteAfterMinutes, r.PromoteAfterMinutes),
    DefaultDiscountID = COALESCE(DefaultDiscountID, r.DefaultDiscountID),
    IsAllowAutoChangeRate = COALESCE(IsAllowAutoChangeRate, r.IsAllowAutoChangeRate),
    IsAllowFreeDays = COALESCE(IsAllowFreeDays, r.IsAllowFreeDays), AddFreeDays = COALESCE(AddFreeDays, r.AddFreeDays),
    EveryDays = COALESCE(EveryDays, r.EveryDays), IsAllowTicketRange = COALESCE(IsAllowTicketRange, r.IsAllowTicketRange),
    TicketStart = COALESCE(TicketStart, r.TicketStart), TicketEnd = COALESCE(TicketEnd, r.TicketEnd),
    ChargeEveryXHours = COALESCE(ChargeEveryXHours, r.ChargeEveryXHours),
    RespectTaxesOrder = COALESCE(RespectTaxesOrder, r.RespectTaxesOrder),
    NumberOfReceipts = COALESCE(NumberOfReceipts, r.NumberOfReceipts),
    PrintReceiptWhenFree = COALESCE(PrintReceiptWhenFree, r.PrintReceiptWhenFree),
    OpenCashDrawer = COALESCE(OpenCashDrawer, r.OpenCashDrawer),
    PostingBucketNumber = COALESCE(PostingBucketNumber, r.PostingBucketNumber),
    MinimumCharge = COALESCE(MinimumCharge, r.MinimumCharge), MaximumDays = COALESCE(MaximumDays, r.MaximumDays),
    MaximumCharge = COALESCE(MaximumCharge, r.MaximumCharge), AllowMileage = COALESCE(AllowMileage, r.AllowMileage),
    UseOriginalRateBeforeSwitch = COALESCE(UseOriginalRateBeforeSwitch, r.UseOriginalRateBeforeSwitch),
    OpenCashDrawerWhenFree = COALESCE(OpenCashDrawerWhenFree, r.OpenCashDrawerWhenFree),
    OpenCashDrawerForNonCashPayment = COALESCE(OpenCashDrawerForNonCashPayment, r.OpenCashDrawerForNonCashPayment),
    PlayerCardRanking = COALESCE(PlayerCardRanking, r.PlayerCardRanking),
    PreventPlayerCardFromChangingRate = COALESCE(PreventPlayerCardFromChangingRate, r.PreventPlayerCardFromChangingRate),
    CompAllRevenue = COALESCE(CompAllRevenue, r.CompAllRevenue), UseValidDates = COALESCE(UseValidDates, r.UseValidDates),
    ValidStartDateTime = COALESCE(ValidStartDateTime, r.ValidStartDateTime),
    ValidEndDateTime = COALESCE(ValidEndDateTime, r.ValidEndDateTime),
    RequireMemberCard = COALESCE(RequireMemberCard, r.RequireMemberCard), IsEventRate = COALESCE(IsEventRate, r.IsEventRate)
  WHERE r.RateID = id AND (PropertyID IS NULL OR r.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  IF n > 0 AND TaxesList IS NOT NULL THEN
    DELETE FROM prk.RateTaxes x WHERE x.RateID = id;
    INSERT INTO prk.RateTaxes (RateID, TaxID, ApplyOrder)
      SELECT id, (e->>'c1')::int, (e->>'c2')::int FROM jsonb_array_elements(TaxesList) e;
  END IF;
  IF n > 0 AND AriaDisplayRate IS NOT NULL THEN
    DELETE FROM prk.AriaDisplayRate x WHERE x.RateID = id;
    INSERT INTO prk.AriaDisplayRate (RateID, Line1Label, Line1Value, Line2Label, Line2Value, Line3Label, Line3Value,
        Line4Label, Line4Value, Line5Label, Line5Value, Line6Label, Line6Value, PropertyID)
      SELECT id, e->>'c1', e->>'c2', e->>'c3', e->>'c4', e->>'c5', e->>'c6', e->>'c7', e->>'c8', e->>'c9', e->>'c10',
        e->>'c11', e->>'c12',
        COALESCE(PropertyID, 1)
      FROM jsonb_array_elements(AriaDisplayRate) e;
  END IF;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveRateSchedules(RateScheduleID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.RateSchedules LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT x.* FROM prk.RateSchedules x
    WHERE (RateScheduleID IS NULL OR x.RateScheduleID = RateScheduleID) AND (PropertyID IS NULL OR x.PropertyID = PropertyID)
    ORDER BY x.RateScheduleID;
END $$;

-- Filters by schedule: every timeframe of the schedule, in sequence.
CREATE OR REPLACE FUNCTION prk.RetrieveRateScheduleTimeframes(RateScheduleID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.RateScheduleTimeframes LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT f.* FROM prk.RateScheduleTimeframes f
    WHERE (RateScheduleID IS NULL OR f.RateScheduleID = RateScheduleID) AND (PropertyID IS NULL OR f.PropertyID = PropertyID)
    ORDER BY f.RateScheduleID, f.SequenceNumber, f.RateScheduleTimeFrameID;
END $$;

-- Deleting a schedule deletes its timeframes too.
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteRateSchedules(RateScheduleID int DEFAULT NULL, RateScheduleTypeID int DEFAULT NULL,
  FlatAmount numeric DEFAULT NULL, EarlyBirdEntryStart text DEFAULT NULL, EarlyBirdEntryEnd text DEFAULT NULL,
  EarlyBirdExitStart text DEFAULT NULL, EarlyBirdExitEnd text DEFAULT NULL, OvernightEntryAfter text DEFAULT NULL,
  OvernightExitBefore text DEFAULT NULL, MaxAmount numeric DEFAULT NULL, MaxBilledAmount numeric DEFAULT NULL,
  MaxTotalHrs int DEFAULT NULL, DelayedStartTime text DEFAULT NULL, DropOutRateID int DEFAULT NULL,
  RateScheduleDesc text DEFAULT NULL, ChargeMaximumOverMidnight boolean DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteRateSchedules'; id int := RateScheduleID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.RateScheduleTimeframes f WHERE f.RateScheduleID = id;
    DELETE FROM prk.RateSchedules x WHERE x.RateScheduleID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action = 1 THEN
    INSERT INTO prk.RateSchedules AS x (RateScheduleTypeID, PropertyID) VALUES (RateScheduleTypeID, COALESCE(PropertyID, 1))
      RETURNING x.RateScheduleID INTO id;
    newid := id;
  ELSIF Action IS DISTINCT FROM 2 THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  UPDATE prk.RateSchedules x SET RateScheduleTypeID = COALESCE(RateScheduleTypeID, x.RateScheduleTypeID),
    FlatAmount = COALESCE(FlatAmount, x.FlatAmount), EarlyBirdEntryStart = COALESCE(EarlyBirdEntryStart, x.EarlyBirdEntryStart),
    EarlyBirdEntryEnd = COALESCE(EarlyBirdEntryEnd, x.EarlyBirdEntryEnd), EarlyBirdExitStart = COALESCE(EarlyBirdExitStart, x.EarlyBirdExitStart),
    EarlyBirdExitEnd = COALESCE(EarlyBirdExitEnd, x.EarlyBirdExitEnd), OvernightEntryAfter = COALESCE(OvernightEntryAfter, x.OvernightEntryAfter),
    OvernightExitBefore = COALESCE(OvernightExitBefore, x.OvernightExitBefore), MaxAmount = COALESCE(MaxAmount, x.MaxAmount),
    MaxBilledAmount = COALESCE(MaxBilledAmount, x.MaxBilledAmount), MaxTotalHrs = COALESCE(MaxTotalHrs, x.MaxTotalHrs),
    DelayedStartTime = COALESCE(DelayedStartTime, x.DelayedStartTime), DropOutRateID = COALESCE(DropOutRateID, x.DropOutRateID),
    RateScheduleDesc = COALESCE(RateScheduleDesc, x.RateScheduleDesc),
    ChargeMaximumOverMidnight = COALESCE(ChargeMaximumOverMidnight, x.ChargeMaximumOverMidnight)
  WHERE x.RateScheduleID = id AND (PropertyID IS NULL OR x.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteRateSchedulesTimeFrames(RateScheduleTimeframeID int DEFAULT NULL,
  RateScheduleID int DEFAULT NULL, RateScheduleTimeframeTypeID int DEFAULT NULL, TimeframeStart text DEFAULT NULL,
  TimeframeEnd text DEFAULT NULL, Amount numeric DEFAULT NULL, BilledAmount numeric DEFAULT NULL,
  TimeframeRecurrenceMinutes int DEFAULT NULL, SequenceNumber int DEFAULT NULL, ChargePartialInterval boolean DEFAULT NULL,
  RoundPartialInterval boolean DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteRateSchedulesTimeFrames'; id int := RateScheduleTimeframeID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.RateScheduleTimeframes f WHERE f.RateScheduleTimeFrameID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action = 1 THEN
    IF NOT EXISTS (SELECT 1 FROM prk.RateSchedules x WHERE x.RateScheduleID = RateScheduleID) THEN
      RETURN NEXT prk.rates_status(p, 0, NULL, 547, 'No rate schedule ' || COALESCE(RateScheduleID::text, 'NULL'));
      RETURN;
    END IF;
    INSERT INTO prk.RateScheduleTimeframes AS f (RateScheduleID, PropertyID) VALUES (RateScheduleID, COALESCE(PropertyID, 1))
      RETURNING f.RateScheduleTimeFrameID INTO id;
    newid := id;
  ELSIF Action IS DISTINCT FROM 2 THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  UPDATE prk.RateScheduleTimeframes f SET RateScheduleID = COALESCE(RateScheduleID, f.RateScheduleID),
    RateScheduleTimeframeTypeID = COALESCE(RateScheduleTimeframeTypeID, f.RateScheduleTimeframeTypeID),
    TimeframeStart = COALESCE(TimeframeStart, f.TimeframeStart), TimeframeEnd = COALESCE(TimeframeEnd, f.TimeframeEnd),
    Amount = COALESCE(Amount, f.Amount), BilledAmount = COALESCE(BilledAmount, f.BilledAmount),
    TimeframeRecurrenceMinutes = COALESCE(TimeframeRecurrenceMinutes, f.TimeframeRecurrenceMinutes),
    SequenceNumber = COALESCE(SequenceNumber, f.SequenceNumber),
    ChargePartialInterval = COALESCE(ChargePartialInterval, f.ChargePartialInterval),
    RoundPartialInterval = COALESCE(RoundPartialInterval, f.RoundPartialInterval)
  WHERE f.RateScheduleTimeFrameID = id AND (PropertyID IS NULL OR f.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- The rates a ticket on RateID can switch to: the targets of the active switching rules from it.
CREATE OR REPLACE FUNCTION prk.RetrieveSwitchRates(RateID int DEFAULT NULL)
RETURNS TABLE (RateSwitchID int, RateSwitchName text, RateIDFrom int, RateIDTo int, RateDesc text)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT w.RateSwitchID, w.RateSwitchName, w.RateIDFrom, w.RateIDTo, r.RateDesc
    FROM prk.RateSwitchingRules w JOIN prk.Rates r ON r.RateID = w.RateIDTo
    WHERE COALESCE(w.IsActive, false) AND (RateID IS NULL OR w.RateIDFrom = RateID)
    ORDER BY w.RateIDFrom, r.RateDesc, w.RateSwitchID;
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveAriaDisplayRate(AriaDisplayRateID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.AriaDisplayRate LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT a.* FROM prk.AriaDisplayRate a
    WHERE (AriaDisplayRateID IS NULL OR a.AriaDisplayRateID = AriaDisplayRateID) AND (PropertyID IS NULL OR a.PropertyID = PropertyID)
    ORDER BY a.AriaDisplayRateID;
END $$;

-- ---------------------------------------------------------------------------------------------
-- Hotel groups (RatesDAL): a hotel group code mapped to a rate
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION htl.RetrieveHotelGroups(GroupID int DEFAULT NULL, GroupCode text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF htl.HotelGroups LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT g.* FROM htl.HotelGroups g
    WHERE (GroupID IS NULL OR g.GroupID = GroupID) AND (GroupCode IS NULL OR lower(g.GroupCode) = lower(GroupCode))
      AND (PropertyID IS NULL OR g.PropertyID = PropertyID)
    ORDER BY g.GroupCode, g.GroupID;
END $$;

CREATE OR REPLACE FUNCTION htl.AddUpdateOrDeleteHotelGroups(GroupID int DEFAULT NULL, GroupCode text DEFAULT NULL,
  RateID int DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'htl.AddUpdateOrDeleteHotelGroups'; n int; newid int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO htl.HotelGroups AS g (GroupCode, RateID, PropertyID) VALUES (GroupCode, RateID, COALESCE(PropertyID, 1))
      RETURNING g.GroupID INTO newid;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE htl.HotelGroups g SET GroupCode = COALESCE(GroupCode, g.GroupCode), RateID = COALESCE(RateID, g.RateID)
      WHERE g.GroupID = GroupID AND (PropertyID IS NULL OR g.PropertyID = PropertyID);
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM htl.HotelGroups g WHERE g.GroupID = GroupID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- ---------------------------------------------------------------------------------------------
-- Rate switch rules (RateSwitchRuleDAL)
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION prk.RetrieveRatesSwitchRules(RateSwitchRuleID int DEFAULT NULL, IsActive boolean DEFAULT NULL,
  RateIDFrom int DEFAULT NULL)
RETURNS SETOF prk.RateSwitchingRules LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT w.* FROM prk.RateSwitchingRules w
    WHERE (RateSwitchRuleID IS NULL OR w.RateSwitchID = RateSwitchRuleID)
      AND (IsActive IS NULL OR COALESCE(w.IsActive, false) = IsActive) AND (RateIDFrom IS NULL OR w.RateIDFrom = RateIDFrom)
    ORDER BY w.RateSwitchID;
END $$;

-- Begin and end come as text (yyyy-MM-dd HH:mm:ss). A name already used by another rule of the
-- property answers ErrorNumber 1030.
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteRatesSwitchingRules(RateSwitchID int DEFAULT NULL,
  RateSwitchName text DEFAULT NULL, RateSwitchDescription text DEFAULT NULL, IsActive boolean DEFAULT NULL,
  RateIDFrom int DEFAULT NULL, RateIDTo int DEFAULT NULL, RateSwitchType text DEFAULT NULL, Operator text DEFAULT NULL,
  RateSwitchValue1 text DEFAULT NULL, RateSwitchValue2 text DEFAULT NULL, DaysOrHours text DEFAULT NULL,
  NextDay boolean DEFAULT NULL, ValidDays text DEFAULT NULL, LastDay boolean DEFAULT NULL,
  UseCheckoutDate boolean DEFAULT NULL, BeginDateTime text DEFAULT NULL, EndDateTime text DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteRatesSwitchingRules'; id int := RateSwitchID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.RateSwitchingRules w WHERE w.RateSwitchID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action NOT IN (1, 2) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  IF EXISTS (SELECT 1 FROM prk.RateSwitchingRules w WHERE lower(w.RateSwitchName) = lower(RateSwitchName)
             AND w.PropertyID = COALESCE(PropertyID, 1) AND (Action = 1 OR w.RateSwitchID <> id)) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 1030, 'Duplicated rate switch name: ' || RateSwitchName);
    RETURN;
  END IF;
  IF Action = 1 THEN
    INSERT INTO prk.RateSwitchingRules AS w (RateSwitchName, PropertyID) VALUES (RateSwitchName, COALESCE(PropertyID, 1))
      RETURNING w.RateSwitchID INTO id;
    newid := id;
  END IF;
  UPDATE prk.RateSwitchingRules w SET RateSwitchName = COALESCE(RateSwitchName, w.RateSwitchName),
    RateSwitchDescription = COALESCE(RateSwitchDescription, w.RateSwitchDescription), IsActive = COALESCE(IsActive, w.IsActive),
    RateIDFrom = COALESCE(RateIDFrom, w.RateIDFrom), RateIDTo = COALESCE(RateIDTo, w.RateIDTo),
    RateSwitchType = COALESCE(RateSwitchType, w.RateSwitchType), Operator = COALESCE(Operator, w.Operator),
    RateSwitchValue1 = COALESCE(RateSwitchValue1, w.RateSwitchValue1), RateSwitchValue2 = COALESCE(RateSwitchValue2, w.RateSwitchValue2),
    DaysOrHours = COALESCE(DaysOrHours, w.DaysOrHours), NextDay = COALESCE(NextDay, w.NextDay),
    ValidDays = COALESCE(ValidDays, w.ValidDays), LastDay = COALESCE(LastDay, w.LastDay),
    UseCheckoutDate = COALESCE(UseCheckoutDate, w.UseCheckoutDate),
    BeginDateTime = COALESCE(BeginDateTime::timestamp, w.BeginDateTime), EndDateTime = COALESCE(EndDateTime::timestamp, w.EndDateTime)
  WHERE w.RateSwitchID = id AND (PropertyID IS NULL OR w.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- ---------------------------------------------------------------------------------------------
-- Discount companies, groups and reasons (DiscountsDAL)
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION prk.RetrieveDiscountsCompanies(DiscountCompanyID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.DiscountsCompanies LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT c.* FROM prk.DiscountsCompanies c
    WHERE (DiscountCompanyID IS NULL OR c.DiscountCompanyID = DiscountCompanyID) AND (PropertyID IS NULL OR c.PropertyID = PropertyID)
    ORDER BY c.CompanyName, c.DiscountCompanyID;
END $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteDiscountCompanies(DiscountCompanyID int DEFAULT NULL,
  CompanyName text DEFAULT NULL, CreationDateTime timestamp DEFAULT NULL, AddressLine1 text DEFAULT NULL,
  AddressLine2 text DEFAULT NULL, City text DEFAULT NULL, StateAbbrev text DEFAULT NULL, PostalCode text DEFAULT NULL,
  PrimaryPhone text DEFAULT NULL, SecondaryPhone text DEFAULT NULL, Email text DEFAULT NULL,
  IsPayAtActivation boolean DEFAULT NULL, POCName text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteDiscountCompanies'; id int := DiscountCompanyID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.DiscountsCompanies c WHERE c.DiscountCompanyID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action = 1 THEN
    INSERT INTO prk.DiscountsCompanies AS c (CompanyName, PropertyID) VALUES (CompanyName, COALESCE(PropertyID, 1))
      RETURNING c.DiscountCompanyID INTO id;
    newid := id;
  ELSIF Action IS DISTINCT FROM 2 THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  UPDATE prk.DiscountsCompanies c SET CompanyName = COALESCE(CompanyName, c.CompanyName),
    CreationDateTime = COALESCE(CreationDateTime, c.CreationDateTime), AddressLine1 = COALESCE(AddressLine1, c.AddressLine1),
    AddressLine2 = COALESCE(AddressLine2, c.AddressLine2), City = COALESCE(City, c.City),
    StateAbbrev = COALESCE(StateAbbrev, c.StateAbbrev), PostalCode = COALESCE(PostalCode, c.PostalCode),
    PrimaryPhone = COALESCE(PrimaryPhone, c.PrimaryPhone), SecondaryPhone = COALESCE(SecondaryPhone, c.SecondaryPhone),
    Email = COALESCE(Email, c.Email), IsPayAtActivation = COALESCE(IsPayAtActivation, c.IsPayAtActivation),
    POCName = COALESCE(POCName, c.POCName)
  WHERE c.DiscountCompanyID = id AND (PropertyID IS NULL OR c.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveDiscountsGroups(DiscountGroupID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.DiscountsGroups LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT g.* FROM prk.DiscountsGroups g
    WHERE (DiscountGroupID IS NULL OR g.DiscountGroupID = DiscountGroupID) AND (PropertyID IS NULL OR g.PropertyID = PropertyID)
    ORDER BY g.DiscountGroupDesc, g.DiscountGroupID;
END $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteDiscountGroups(DiscountGroupID int DEFAULT NULL,
  DiscountGroupDesc text DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteDiscountGroups'; n int; newid int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.DiscountsGroups AS g (DiscountGroupDesc, PropertyID) VALUES (DiscountGroupDesc, COALESCE(PropertyID, 1))
      RETURNING g.DiscountGroupID INTO newid;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.DiscountsGroups g SET DiscountGroupDesc = COALESCE(DiscountGroupDesc, g.DiscountGroupDesc)
      WHERE g.DiscountGroupID = DiscountGroupID AND (PropertyID IS NULL OR g.PropertyID = PropertyID);
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.DiscountsGroups g WHERE g.DiscountGroupID = DiscountGroupID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveDiscountsReasons(DiscountReasonID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.DiscountsReasons LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT r.* FROM prk.DiscountsReasons r
    WHERE (DiscountReasonID IS NULL OR r.DiscountReasonID = DiscountReasonID) AND (PropertyID IS NULL OR r.PropertyID = PropertyID)
    ORDER BY r.DiscountReasonDesc, r.DiscountReasonID;
END $$;

-- An empty description (the delete sends one) counts as not given.
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteDiscountReasons(DiscountReasonID int DEFAULT NULL,
  DiscountReasonDesc text DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteDiscountReasons'; n int; newid int;
BEGIN
  IF Action = 1 THEN
    INSERT INTO prk.DiscountsReasons AS r (DiscountReasonDesc, PropertyID) VALUES (NULLIF(DiscountReasonDesc, ''), COALESCE(PropertyID, 1))
      RETURNING r.DiscountReasonID INTO newid;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE prk.DiscountsReasons r SET DiscountReasonDesc = COALESCE(NULLIF(DiscountReasonDesc, ''), r.DiscountReasonDesc)
      WHERE r.DiscountReasonID = DiscountReasonID AND (PropertyID IS NULL OR r.PropertyID = PropertyID);
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM prk.DiscountsReasons r WHERE r.DiscountReasonID = DiscountReasonID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- ---------------------------------------------------------------------------------------------
-- Discounts (DiscountsDAL)
-- ---------------------------------------------------------------------------------------------
-- JustActive true keeps the active ones (false: all); ManuallySelectable keeps those that match.
CREATE OR REPLACE FUNCTION prk.RetrieveDiscounts(DiscountID int DEFAULT NULL, JustActive boolean DEFAULT NULL,
  ManuallySelectable boolean DEFAULT NULL, ScanCode text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF prk.Discounts LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT d.* FROM prk.Discounts d
    WHERE (DiscountID IS NULL OR d.DiscountID = DiscountID) AND (NOT COALESCE(JustActive, false) OR COALESCE(d.IsActive, false))
      AND (ManuallySelectable IS NULL OR COALESCE(d.IsManuallySelectable, false) = ManuallySelectable)
      AND (ScanCode IS NULL OR d.ScanCode = ScanCode) AND (PropertyID IS NULL OR d.PropertyID = PropertyID)
    ORDER BY d.DiscountDesc, d.DiscountID;
END $$;

CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteDiscounts(DiscountID int DEFAULT NULL, DiscountGroupID int DEFAULT NULL,
  DiscountDesc text DEFAULT NULL, DiscountFlatFee numeric DEFAULT NULL, DiscountPercentage numeric DEFAULT NULL,
  DiscountRateID int DEFAULT NULL, DiscountComplimentaryHours numeric DEFAULT NULL, Notes text DEFAULT NULL,
  ScanNumber text DEFAULT NULL, IsActive boolean DEFAULT NULL, IsManuallySelectable boolean DEFAULT NULL,
  ValidHours int DEFAULT NULL, RequirePlayerCard boolean DEFAULT NULL, CreateDateTime timestamp DEFAULT NULL,
  SelfParkingCode text DEFAULT NULL, ScanCode text DEFAULT NULL, CreatedByUserID int DEFAULT NULL,
  EstimatedValue numeric DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteDiscounts'; id int := DiscountID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.Discounts d WHERE d.DiscountID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action = 1 THEN
    INSERT INTO prk.Discounts AS d (DiscountDesc, CreateDateTime, PropertyID)
      VALUES (DiscountDesc, COALESCE(CreateDateTime, localtimestamp), COALESCE(PropertyID, 1)) RETURNING d.DiscountID INTO id;
    newid := id;
  ELSIF Action IS DISTINCT FROM 2 THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  UPDATE prk.Discounts d SET DiscountGroupID = COALESCE(DiscountGroupID, d.DiscountGroupID),
    DiscountDesc = COALESCE(DiscountDesc, d.DiscountDesc), DiscountFlatFee = COALESCE(DiscountFlatFee, d.DiscountFlatFee),
    DiscountPercentage = COALESCE(DiscountPercentage, d.DiscountPercentage), DiscountRateID = COALESCE(DiscountRateID, d.DiscountRateID),
    DiscountComplimentaryHours = COALESCE(DiscountComplimentaryHours, d.DiscountComplimentaryHours),
    Notes = COALESCE(Notes, d.Notes), ScanNumber = COALESCE(ScanNumber, d.ScanNumber), IsActive = COALESCE(IsActive, d.IsActive),
    IsManuallySelectable = COALESCE(IsManuallySelectable, d.IsManuallySelectable), ValidHours = COALESCE(ValidHours, d.ValidHours),
    RequirePlayerCard = COALESCE(RequirePlayerCard, d.RequirePlayerCard), SelfParkingCode = COALESCE(SelfParkingCode, d.SelfParkingCode),
    ScanCode = COALESCE(ScanCode, d.ScanCode), CreatedByUserID = COALESCE(CreatedByUserID, d.CreatedByUserID),
    EstimatedValue = COALESCE(EstimatedValue, d.EstimatedValue)
  WHERE d.DiscountID = id AND (PropertyID IS NULL OR d.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- ---------------------------------------------------------------------------------------------
-- Sold validation batches, their printed codes, validation numbers (DiscountsDAL)
-- ---------------------------------------------------------------------------------------------
-- A validation number: the number of a sequential range, or one of the numbers a printed code of
-- the batch carries (SequentialNumber, one number or a comma-separated list).
CREATE OR REPLACE FUNCTION prk.rates_batch_has_number(s prk.DiscountsSold, num bigint)
RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT (COALESCE(s.UseSequentialRange, false) AND num BETWEEN s.SequentialNumberStart AND s.SequentialNumberEnd)
      OR EXISTS (SELECT 1 FROM prk.DiscountsSoldPrinted x WHERE x.DiscountIssueID = s.DiscountIssueID
                 AND num::text = ANY (string_to_array(replace(x.SequentialNumber, ' ', ''), ','))) $$;

-- ValidationID is a validation number: it finds the batch that sold it.
CREATE OR REPLACE FUNCTION prk.RetrieveDiscountsSold(DiscountIssueID int DEFAULT NULL, ValidationID int DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS SETOF prk.DiscountsSold LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT s.* FROM prk.DiscountsSold s
    WHERE (DiscountIssueID IS NULL OR s.DiscountIssueID = DiscountIssueID)
      AND (ValidationID IS NULL OR prk.rates_batch_has_number(s, ValidationID))
      AND (PropertyID IS NULL OR s.PropertyID = PropertyID)
    ORDER BY s.DiscountIssueID;
END $$;

-- ValidStartTime and ValidEndTime keep the time of day (HH24:MI:SS).
CREATE OR REPLACE FUNCTION prk.AddUpdateOrDeleteDiscountSold(DiscountIssueID int DEFAULT NULL,
  DiscountCompanyID int DEFAULT NULL, DiscountID int DEFAULT NULL, UseSequentialRange boolean DEFAULT NULL,
  SequentialNumberPrefix text DEFAULT NULL, SequentialNumberStart int DEFAULT NULL, SequentialNumberEnd int DEFAULT NULL,
  NonSequentialCount int DEFAULT NULL, Notes text DEFAULT NULL, AllowMultipleUse boolean DEFAULT NULL,
  IsActive boolean DEFAULT NULL, SoldByUserID int DEFAULT NULL, SoldDateTime timestamp DEFAULT NULL,
  ExpirationDateTime timestamp DEFAULT NULL, ValidStartTime timestamp DEFAULT NULL, ValidEndTime timestamp DEFAULT NULL,
  ValidDays text DEFAULT NULL, ValidGuestTypes text DEFAULT NULL, PropertyID int DEFAULT NULL,
  MaxNumOfUsages int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateOrDeleteDiscountSold'; id int := DiscountIssueID; n int; newid int;
BEGIN
  IF Action = 3 THEN
    DELETE FROM prk.DiscountsSoldPrinted x WHERE x.DiscountIssueID = id;
    DELETE FROM prk.DiscountsSold s WHERE s.DiscountIssueID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action = 1 THEN
    INSERT INTO prk.DiscountsSold AS s (PropertyID) VALUES (COALESCE(PropertyID, 1)) RETURNING s.DiscountIssueID INTO id;
    newid := id;
  ELSIF Action IS DISTINCT FROM 2 THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  UPDATE prk.DiscountsSold s SET DiscountCompanyID = COALESCE(DiscountCompanyID, s.DiscountCompanyID),
    DiscountID = COALESCE(DiscountID, s.DiscountID), UseSequentialRange = COALESCE(UseSequentialRange, s.UseSequentialRange),
    SequentialNumberPrefix = COALESCE(SequentialNumberPrefix, s.SequentialNumberPrefix),
    SequentialNumberStart = COALESCE(SequentialNumberStart, s.SequentialNumberStart),
    SequentialNumberEnd = COALESCE(SequentialNumberEnd, s.SequentialNumberEnd),
    NonSequentialCount = COALESCE(NonSequentialCount, s.NonSequentialCount), Notes = COALESCE(Notes, s.Notes),
    AllowMultipleUse = COALESCE(AllowMultipleUse, s.AllowMultipleUse), IsActive = COALESCE(IsActive, s.IsActive),
    SoldByUserID = COALESCE(SoldByUserID, s.SoldByUserID), SoldDateTime = COALESCE(SoldDateTime, s.SoldDateTime),
    ExpirationDateTime = COALESCE(ExpirationDateTime, s.ExpirationDateTime),
    ValidStartTime = COALESCE(to_char(ValidStartTime, 'HH24:MI:SS'), s.ValidStartTime),
    ValidEndTime = COALESCE(to_char(ValidEndTime, 'HH24:MI:SS'), s.ValidEndTime),
    ValidDays = COALESCE(ValidDays, s.ValidDays), ValidGuestTypes = COALESCE(ValidGuestTypes, s.ValidGuestTypes),
    MaxNumOfUsages = COALESCE(MaxNumOfUsages, s.MaxNumOfUsages)
  WHERE s.DiscountIssueID = id AND (PropertyID IS NULL OR s.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- Records a printed code of a batch, or counts one more (+) or one fewer (-) print of it. Action 1
-- adds the code when it is new; Action 2 needs it to exist (ErrorNumber 100 otherwise); Action 3
-- removes it. An unknown batch answers ErrorNumber 100. ReturnError false answers no row.
CREATE OR REPLACE FUNCTION prk.AddUpdateDiscountSoldPrinted(DiscountIssueID int DEFAULT NULL, HexCode text DEFAULT NULL,
  SequencialNumber text DEFAULT NULL, IncreaseOrDecrease text DEFAULT NULL, ReturnError boolean DEFAULT NULL,
  Action int DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'prk.AddUpdateDiscountSoldPrinted'; st prk.rates_status; n int; newid int;
  d int := CASE WHEN IncreaseOrDecrease = '-' THEN -1 ELSE 1 END;
BEGIN
  IF NOT EXISTS (SELECT 1 FROM prk.DiscountsSold s WHERE s.DiscountIssueID = DiscountIssueID) THEN
    st := prk.rates_status(p, 0, NULL, 100, 'No sold validation batch ' || COALESCE(DiscountIssueID::text, 'NULL'));
  ELSIF Action = 3 THEN
    DELETE FROM prk.DiscountsSoldPrinted x WHERE x.DiscountIssueID = DiscountIssueID AND x.HexCode = HexCode;
    GET DIAGNOSTICS n = ROW_COUNT;
    st := prk.rates_status(p, n);
  ELSE
    UPDATE prk.DiscountsSoldPrinted x SET PrintedCount = greatest(COALESCE(x.PrintedCount, 0) + d, 0),
        SequentialNumber = COALESCE(SequencialNumber, x.SequentialNumber), LastPrintedDateTime = localtimestamp
      WHERE x.DiscountIssueID = DiscountIssueID AND x.HexCode = HexCode;
    GET DIAGNOSTICS n = ROW_COUNT;
    IF n = 0 AND Action = 1 THEN
      INSERT INTO prk.DiscountsSoldPrinted AS x (DiscountIssueID, HexCode, SequentialNumber, PrintedCount, LastPrintedDateTime)
        VALUES (DiscountIssueID, HexCode, SequencialNumber, greatest(d, 0), localtimestamp) RETURNING x.DiscountSoldPrintedID INTO newid;
      n := 1;
    END IF;
    st := CASE WHEN n = 0 THEN prk.rates_status(p, 0, NULL, 100, 'No printed code ' || COALESCE(HexCode, 'NULL'))
               ELSE prk.rates_status(p, n, newid) END;
  END IF;
  IF COALESCE(ReturnError, true) THEN
    RETURN NEXT st;
  END IF;
END $$;

CREATE OR REPLACE FUNCTION prk.RetrieveDiscountsSoldPrinted(DiscountIssueID int DEFAULT NULL, ValidationID int DEFAULT NULL)
RETURNS SETOF prk.DiscountsSoldPrinted LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT x.* FROM prk.DiscountsSoldPrinted x
    WHERE (DiscountIssueID IS NULL OR x.DiscountIssueID = DiscountIssueID)
      AND (ValidationID IS NULL OR ValidationID::text = ANY (string_to_array(replace(x.SequentialNumber, ' ', ''), ',')))
    ORDER BY x.DiscountSoldPrintedID;
END $$;

-- The last validation number sold (the end of the highest sequential range), NULL when none.
CREATE OR REPLACE FUNCTION prk.GetNextValidationNumber(PropertyID int DEFAULT NULL)
RETURNS TABLE (ValidationNumber int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT max(s.SequentialNumberEnd) FROM prk.DiscountsSold s
    WHERE COALESCE(s.UseSequentialRange, false) AND (PropertyID IS NULL OR s.PropertyID = PropertyID);
END $$;

-- True when the range is well formed and overlaps no sequential range already sold.
CREATE OR REPLACE FUNCTION prk.IsValidationRangeValid(RangeStart bigint DEFAULT NULL, RangeEnd bigint DEFAULT NULL)
RETURNS TABLE (IsValid boolean) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT RangeStart IS NOT NULL AND RangeEnd IS NOT NULL AND RangeStart <= RangeEnd
    AND NOT EXISTS (SELECT 1 FROM prk.DiscountsSold s WHERE COALESCE(s.UseSequentialRange, false)
                    AND s.SequentialNumberStart <= RangeEnd AND s.SequentialNumberEnd >= RangeStart);
END $$;

-- The discount of the batch that sold the validation number ValidationID.
CREATE OR REPLACE FUNCTION prk.RetrieveDiscountValidation(ValidationID int DEFAULT NULL)
RETURNS SETOF prk.Discounts LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT d.* FROM prk.DiscountsSold s JOIN prk.Discounts d ON d.DiscountID = s.DiscountID
    WHERE prk.rates_batch_has_number(s, ValidationID) ORDER BY s.DiscountIssueID LIMIT 1;
END $$;

-- A scanned validation (a printed code, or a number of a sequential range with its prefix) is used
-- once the tickets carrying it reach the uses its batch allows: 1, or MaxNumOfUsages when the
-- batch allows multiple use (0: no limit).
CREATE OR REPLACE FUNCTION val.IsValidationUsed_v2(ValidationScan text DEFAULT NULL)
RETURNS TABLE (IsUsed boolean) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE uses bigint; lim int := 1; s prk.DiscountsSold;
BEGIN
  SELECT count(*) INTO uses FROM val.TicketDiscounts t WHERE t.DiscountNumber = ValidationScan;
  SELECT b.* INTO s FROM prk.DiscountsSold b
    WHERE b.DiscountIssueID IN (SELECT x.DiscountIssueID FROM prk.DiscountsSoldPrinted x WHERE x.HexCode = ValidationScan)
       OR (COALESCE(b.UseSequentialRange, false) AND ValidationScan ~ ('^' || COALESCE(b.SequentialNumberPrefix, '') || '[0-9]{1,9}$')
           AND substr(ValidationScan, length(COALESCE(b.SequentialNumberPrefix, '')) + 1)::int
               BETWEEN b.SequentialNumberStart AND b.SequentialNumberEnd)
    ORDER BY b.DiscountIssueID LIMIT 1;
  IF FOUND AND COALESCE(s.AllowMultipleUse, false) THEN
    lim := NULLIF(COALESCE(s.MaxNumOfUsages, 0), 0);
  END IF;
  RETURN QUERY SELECT lim IS NOT NULL AND uses >= lim;
END $$;

-- ---------------------------------------------------------------------------------------------
-- Ticket discounts (DiscountsDAL)
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION val.RetrieveTicketDiscounts(ParkingTransID bigint DEFAULT NULL)
RETURNS TABLE (DiscountID int, DiscountDesc text, DiscountGroupID int, ActualAmount numeric, DiscountNumber text,
  DiscountIssueID int, IsFromOnlineValidations boolean, Cash_TransactionID int, CreditCard_TransactionID int,
  MobilePayment_TransactionID int, PlayerCard_TransactionID int, Posting_TransactionID bigint, Eftpos_TransactionID bigint,
  Comp_TransactionID bigint, RecordedUserID int, RecordedDatetime timestamp, CostCenter text, CostCenterDescription text,
  CustomerMRN text, DiscountReasonID int, DiscountReasonFreeText text, DiscountSoldPrintedID bigint,
  ConfigFlatFee numeric, ConfigPercentage numeric, ConfigRateID int, ConfigComplimentaryHours int, ScanNumber text, Notes text)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT t.DiscountID, d.DiscountDesc, d.DiscountGroupID, t.DiscountAmount, t.DiscountNumber, t.DiscountIssueID,
      t.IsFromOnlineValidations, t.Cash_TransactionID, t.CreditCard_TransactionID, t.MobilePayment_TransactionID,
      t.PlayerCard_TransactionID, t.Posting_TransactionID, t.Eftpos_TransactionID, t.Comp_TransactionID, t.RecordedUserID,
      t.RecordedDatetime, t.CostCenter, t.CostCenterDescription, t.CustomerMRN, t.DiscountReasonID, t.DiscountReasonFreeText,
      t.DiscountSoldPrintedID, d.DiscountFlatFee, d.DiscountPercentage, d.DiscountRateID, d.DiscountComplimentaryHours::int,
      d.ScanNumber, d.Notes
    FROM val.TicketDiscounts t LEFT JOIN prk.Discounts d ON d.DiscountID = t.DiscountID
    WHERE t.ParkingTransID = ParkingTransID ORDER BY t.TicketDiscountID;
END $$;

-- Writes one discount of a ticket (keyed by discount and number) and answers 1. DiscountID -1
-- clears the ticket's discounts and answers how many were removed.
CREATE OR REPLACE FUNCTION val.UpdateTicketDiscountAmount(ParkingTransID bigint DEFAULT NULL, DiscountID int DEFAULT NULL,
  DiscountAmount numeric DEFAULT NULL, DiscountNumber text DEFAULT NULL, DiscountIssueID int DEFAULT NULL,
  IsFromOnlineValidations boolean DEFAULT NULL, Cash_TransactionID int DEFAULT NULL, CreditCard_TransactionID int DEFAULT NULL,
  MobilePayment_TransactionID int DEFAULT NULL, PlayerCard_TransactionID int DEFAULT NULL,
  Posting_TransactionID bigint DEFAULT NULL, Eftpos_TransactionID bigint DEFAULT NULL, Comp_TransactionID bigint DEFAULT NULL,
  RecordedUserID int DEFAULT NULL, RecordedDatetime text DEFAULT NULL, CostCenter text DEFAULT NULL,
  CostCenterDescription text DEFAULT NULL, CustomerMRN text DEFAULT NULL, DiscountReasonID int DEFAULT NULL,
  DiscountReasonFreeText text DEFAULT NULL, DiscountSoldPrintedID bigint DEFAULT NULL, UserName text DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS TABLE (Result int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int;
BEGIN
  IF ParkingTransID IS NULL OR DiscountID IS NULL THEN
    RETURN QUERY SELECT -1;
    RETURN;
  END IF;
  IF DiscountID = -1 THEN
    DELETE FROM val.TicketDiscounts t WHERE t.ParkingTransID = ParkingTransID;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT n;
    RETURN;
  END IF;
  DELETE FROM val.TicketDiscounts t WHERE t.ParkingTransID = ParkingTransID AND t.DiscountID = DiscountID
    AND COALESCE(t.DiscountNumber, '') = COALESCE(DiscountNumber, '');
  INSERT INTO val.TicketDiscounts (ParkingTransID, DiscountID, DiscountAmount, DiscountNumber, DiscountIssueID,
      IsFromOnlineValidations, Cash_TransactionID, CreditCard_TransactionID, MobilePayment_TransactionID,
      PlayerCard_TransactionID, Posting_TransactionID, Eftpos_TransactionID, Comp_TransactionID, RecordedUserID,
      RecordedDatetime, CostCenter, CostCenterDescription, CustomerMRN, DiscountReasonID, DiscountReasonFreeText,
      DiscountSoldPrintedID, UserName, PropertyID)
    VALUES (ParkingTransID, DiscountID, DiscountAmount, DiscountNumber, DiscountIssueID, COALESCE(IsFromOnlineValidations, false),
      Cash_TransactionID, CreditCard_TransactionID, MobilePayment_TransactionID, PlayerCard_TransactionID,
      Posting_TransactionID, Eftpos_TransactionID, Comp_TransactionID, RecordedUserID, RecordedDatetime::timestamp, CostCenter,
      CostCenterDescription, CustomerMRN, DiscountReasonID, DiscountReasonFreeText, DiscountSoldPrintedID, UserName,
      COALESCE(PropertyID, 1));
  RETURN QUERY SELECT 1;
END $$;

-- ---------------------------------------------------------------------------------------------
-- Hotel postings (PostingDAL)
-- ---------------------------------------------------------------------------------------------
-- Adding a posted (Posted = 1) charge for a ticket that already has one answers ErrorNumber 100.
CREATE OR REPLACE FUNCTION htl.AddUpdateOrDeletePosting(PostingID bigint DEFAULT NULL, TicketNumber text DEFAULT NULL,
  Posted int DEFAULT NULL, PostedDateTime timestamp DEFAULT NULL, RegistrationNumber text DEFAULT NULL,
  PostedMethod text DEFAULT NULL, FailedPostReason text DEFAULT NULL, GuestName text DEFAULT NULL, PostedBy text DEFAULT NULL,
  PostingAmount numeric DEFAULT NULL, RoomNumber text DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  OriginalTicketNumber text DEFAULT NULL, PostedEmployeeID int DEFAULT NULL, LocationID int DEFAULT NULL,
  TipAmount numeric DEFAULT NULL, ReferenceNumber text DEFAULT NULL, RateID text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'htl.AddUpdateOrDeletePosting'; id bigint := PostingID; n int; newid bigint;
BEGIN
  IF Action = 3 THEN
    DELETE FROM htl.PostingTaxes x WHERE x.PostingID = id;
    DELETE FROM htl.Postings h WHERE h.PostingID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action NOT IN (1, 2) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  END IF;
  IF Posted = 1 AND EXISTS (SELECT 1 FROM htl.Postings h WHERE h.TicketNumber = TicketNumber AND h.Posted = 1
                            AND (Action = 1 OR h.PostingID <> id)) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 100, 'Ticket ' || TicketNumber || ' is already posted');
    RETURN;
  END IF;
  IF Action = 1 THEN
    INSERT INTO htl.Postings AS h (TicketNumber, PropertyID) VALUES (TicketNumber, COALESCE(PropertyID, 1)) RETURNING h.PostingID INTO id;
    newid := id;
  END IF;
  UPDATE htl.Postings h SET TicketNumber = COALESCE(TicketNumber, h.TicketNumber), Posted = COALESCE(Posted, h.Posted),
    PostedDateTime = COALESCE(PostedDateTime, h.PostedDateTime), RegistrationNumber = COALESCE(RegistrationNumber, h.RegistrationNumber),
    PostedMethod = COALESCE(PostedMethod, h.PostedMethod), FailedPostReason = COALESCE(FailedPostReason, h.FailedPostReason),
    GuestName = COALESCE(GuestName, h.GuestName), PostedBy = COALESCE(PostedBy, h.PostedBy),
    PostingAmount = COALESCE(PostingAmount, h.PostingAmount), RoomNumber = COALESCE(RoomNumber, h.RoomNumber),
    ParkingTransID = COALESCE(ParkingTransID, h.ParkingTransID),
    OriginalTicketNumber = COALESCE(OriginalTicketNumber, h.OriginalTicketNumber),
    PostedEmployeeID = COALESCE(PostedEmployeeID, h.PostedEmployeeID), LocationID = COALESCE(LocationID, h.LocationID),
    TipAmount = COALESCE(TipAmount, h.TipAmount), ReferenceNumber = COALESCE(ReferenceNumber, h.ReferenceNumber),
    RateID = COALESCE(RateID, h.RateID)
  WHERE h.PostingID = id;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- RetrieveType 2: the postings of the ticket, as the ticket or as its original ticket.
CREATE OR REPLACE FUNCTION htl.RetrievePostings(TicketNumber text DEFAULT NULL, RetrieveType int DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS SETOF htl.Postings LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT h.* FROM htl.Postings h
    WHERE (TicketNumber IS NULL OR h.TicketNumber = TicketNumber
           OR (RetrieveType = 2 AND h.OriginalTicketNumber = TicketNumber))
      AND (PropertyID IS NULL OR h.PropertyID = PropertyID)
    ORDER BY h.PostedDateTime, h.PostingID;
END $$;

-- The amount posted to the room for the ticket's payment: its posted charges from the payment on.
CREATE OR REPLACE FUNCTION htl.GetHotelPostingAmount(TicketNumber text DEFAULT NULL, PaidDateTime text DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS TABLE (PostingAmount numeric) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT sum(h.PostingAmount) FROM htl.Postings h
    WHERE h.TicketNumber = TicketNumber AND h.Posted = 1 AND h.PostedDateTime >= PaidDateTime::timestamp
      AND (PropertyID IS NULL OR h.PropertyID = PropertyID);
END $$;

-- Sets one tax amount of a posting; answers 1, or 0 when there is no such posting.
CREATE OR REPLACE FUNCTION htl.UpdatePostingTaxAmount(PostingID bigint DEFAULT NULL, TaxID int DEFAULT NULL,
  Amount numeric DEFAULT NULL, ApplyOrder int DEFAULT NULL)
RETURNS TABLE (Result int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  IF NOT EXISTS (SELECT 1 FROM htl.Postings h WHERE h.PostingID = PostingID) THEN
    RETURN QUERY SELECT 0;
    RETURN;
  END IF;
  DELETE FROM htl.PostingTaxes x WHERE x.PostingID = PostingID AND x.TaxID = TaxID;
  INSERT INTO htl.PostingTaxes (PostingID, TaxID, Amount, ApplyOrder) VALUES (PostingID, TaxID, Amount, ApplyOrder);
  RETURN QUERY SELECT 1;
END $$;

-- ---------------------------------------------------------------------------------------------
-- Hotel registrations (PostingDAL)
-- ---------------------------------------------------------------------------------------------
-- Adding a registration number the hotel already has answers ErrorNumber 100. An update keeps
-- the fields it is not sent (the bell desk sends fewer).
CREATE OR REPLACE FUNCTION htl.AddUpdateOrDeleteHotelRegistration(RegistrationID bigint DEFAULT NULL,
  GuestName text DEFAULT NULL, RoomNumber text DEFAULT NULL, RegistrationNumber text DEFAULT NULL,
  RoomStatus text DEFAULT NULL, GroupCode text DEFAULT NULL, ArrivalDate timestamp DEFAULT NULL,
  DepartureDate timestamp DEFAULT NULL, PlayerCardNumber text DEFAULT NULL, RoomKey text DEFAULT NULL,
  GarageStatus text DEFAULT NULL, RoomKeyStatus text DEFAULT NULL, ClaimCheck text DEFAULT NULL, BagsCount int DEFAULT NULL,
  HotelID int DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE p constant text := 'htl.AddUpdateOrDeleteHotelRegistration'; id bigint := RegistrationID; n int; newid bigint;
BEGIN
  IF Action = 3 THEN
    DELETE FROM htl.HotelRegistrations g WHERE g.RegistrationID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN NEXT prk.rates_status(p, n);
    RETURN;
  ELSIF Action NOT IN (1, 2) THEN
    RETURN NEXT prk.rates_status(p, 0, NULL, 50000, 'Unknown action ' || COALESCE(Action::text, 'NULL'));
    RETURN;
  ELSIF Action = 1 THEN
    IF COALESCE(RegistrationNumber, '') <> '' AND EXISTS (SELECT 1 FROM htl.HotelRegistrations g
        WHERE g.RegistrationNumber = RegistrationNumber AND g.HotelID IS NOT DISTINCT FROM HotelID
          AND g.PropertyID = COALESCE(PropertyID, 1)) THEN
      RETURN NEXT prk.rates_status(p, 0, NULL, 100, 'Registration ' || RegistrationNumber || ' already exists');
      RETURN;
    END IF;
    INSERT INTO htl.HotelRegistrations AS g (RegistrationNumber, PropertyID) VALUES (RegistrationNumber, COALESCE(PropertyID, 1))
      RETURNING g.RegistrationID INTO id;
    newid := id;
  END IF;
  UPDATE htl.HotelRegistrations g SET GuestName = COALESCE(GuestName, g.GuestName), RoomNumber = COALESCE(RoomNumber, g.RoomNumber),
    RegistrationNumber = COALESCE(RegistrationNumber, g.RegistrationNumber), RoomStatus = COALESCE(RoomStatus, g.RoomStatus),
    GroupCode = COALESCE(GroupCode, g.GroupCode), ArrivalDate = COALESCE(ArrivalDate, g.ArrivalDate),
    DepartureDate = COALESCE(DepartureDate, g.DepartureDate), PlayerCardNumber = COALESCE(PlayerCardNumber, g.PlayerCardNumber),
    RoomKey = COALESCE(RoomKey, g.RoomKey), GarageStatus = COALESCE(GarageStatus, g.GarageStatus),
    RoomKeyStatus = COALESCE(RoomKeyStatus, g.RoomKeyStatus), ClaimCheck = COALESCE(ClaimCheck, g.ClaimCheck),
    BagsCount = COALESCE(BagsCount, g.BagsCount), HotelID = COALESCE(HotelID, g.HotelID)
  WHERE g.RegistrationID = id AND (PropertyID IS NULL OR g.PropertyID = PropertyID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT prk.rates_status(p, n, newid);
END $$;

-- Name matches part of the guest name, without case.
CREATE OR REPLACE FUNCTION htl.RetrieveHotelRegistrations(RegistrationID bigint DEFAULT NULL, RoomNumber text DEFAULT NULL,
  RegistrationNumber text DEFAULT NULL, Name text DEFAULT NULL, HotelID int DEFAULT NULL, RoomKey text DEFAULT NULL,
  RoomStatus text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF htl.HotelRegistrations LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  RETURN QUERY SELECT g.* FROM htl.HotelRegistrations g
    WHERE (RegistrationID IS NULL OR g.RegistrationID = RegistrationID) AND (RoomNumber IS NULL OR g.RoomNumber = RoomNumber)
      AND (RegistrationNumber IS NULL OR g.RegistrationNumber = RegistrationNumber)
      AND (Name IS NULL OR g.GuestName ILIKE '%' || Name || '%') AND (HotelID IS NULL OR g.HotelID = HotelID)
      AND (RoomKey IS NULL OR g.RoomKey = RoomKey) AND (RoomStatus IS NULL OR g.RoomStatus = RoomStatus)
      AND (PropertyID IS NULL OR g.PropertyID = PropertyID)
    ORDER BY g.GuestName, g.RegistrationID;
END $$;

-- No registration with the ID answers ErrorNumber 100.
CREATE OR REPLACE FUNCTION htl.UpdateRoomKeyGarageStatus(RegistrationID int DEFAULT NULL, GarageStatus text DEFAULT NULL,
  RowCount int DEFAULT NULL)
RETURNS SETOF prk.rates_status LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE n int;
BEGIN
  UPDATE htl.HotelRegistrations g SET GarageStatus = GarageStatus WHERE g.RegistrationID = RegistrationID;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN NEXT CASE WHEN n = 0 THEN prk.rates_status('htl.UpdateRoomKeyGarageStatus', 0, NULL, 100, 'No registration ' || COALESCE(RegistrationID::text, 'NULL'))
                   ELSE prk.rates_status('htl.UpdateRoomKeyGarageStatus', n) END;
END $$;
