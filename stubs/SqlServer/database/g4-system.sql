-- Stands in for the SQL Server database: the tables and procedures of the system jobs (G4:
-- applications, configuration, devices, log-in/out, permissions, properties, ratings, recipients,
-- service schedules, sync, tuning, users and profiles). PostgreSQL dialect, loaded after 00-base.sql.
CREATE SCHEMA IF NOT EXISTS ov;

-- The status row the write procedures answer; RowCount and Identity feed the output parameters.
DO $$ BEGIN
  IF to_regtype('syst.saveresult') IS NULL THEN
    CREATE TYPE syst.SaveResult AS (ErrorNumber int, ErrorSeverity int, ErrorState int, ErrorProcedure text,
                                    ErrorLine int, ErrorMessage text, RowCount int, Identity int);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION syst.SaveOk(rc int, ident bigint DEFAULT NULL) RETURNS syst.SaveResult
LANGUAGE sql AS $$ SELECT ROW(0, 0, 0, NULL::text, 0, NULL::text, rc, ident::int)::syst.SaveResult $$;
CREATE OR REPLACE FUNCTION syst.SaveError(num int, proc text, msg text) RETURNS syst.SaveResult
LANGUAGE sql AS $$ SELECT ROW(num, 16, 1, proc, 0, msg, 0, NULL::int)::syst.SaveResult $$;
-- The rows of an (iKey, iValue) table-valued parameter.
CREATE OR REPLACE FUNCTION syst.KeyValues(list jsonb) RETURNS TABLE(iKey int, iValue text)
LANGUAGE sql AS $$ SELECT (e->>'iKey')::int, e->>'iValue' FROM jsonb_array_elements(coalesce(list, '[]'::jsonb)) e $$;

-- ===== Tables ======================================================================================
CREATE TABLE IF NOT EXISTS syst.Applications (ApplicationID int PRIMARY KEY);
ALTER TABLE syst.Applications ADD COLUMN IF NOT EXISTS ApplicationName text;
CREATE TABLE IF NOT EXISTS rpt.AutomatedReportItems (ARIID serial PRIMARY KEY, AutomatedReportItem text, Title text,
  CreatedDateTime timestamp DEFAULT localtimestamp);
CREATE TABLE IF NOT EXISTS rpt.Automated_Reports (GroupID bigint);
ALTER TABLE rpt.Automated_Reports ADD COLUMN IF NOT EXISTS ConfigKey text, ADD COLUMN IF NOT EXISTS ConfigValue text,
  ADD COLUMN IF NOT EXISTS NextRunDateTime timestamp;
CREATE TABLE IF NOT EXISTS prk.Employee_Shifts (ShiftNumber int PRIMARY KEY);
ALTER TABLE prk.Employee_Shifts ADD COLUMN IF NOT EXISTS StartTime text, ADD COLUMN IF NOT EXISTS EndTime text,
  ADD COLUMN IF NOT EXISTS Description text;
CREATE TABLE IF NOT EXISTS prk.CashTypes (CashTypeID int PRIMARY KEY);
ALTER TABLE prk.CashTypes ADD COLUMN IF NOT EXISTS CashTypeDesc text;
CREATE TABLE IF NOT EXISTS syst.ConfigSystem (ConfigID serial PRIMARY KEY, ConfigKey text NOT NULL, ConfigValue text,
  ConfigSystemTypeID int, DeviceID int, PropertyID int, ForMaintenance boolean DEFAULT false, LastUpdateBy text);
CREATE TABLE IF NOT EXISTS syst.ConfigSystemTypeValues (ConfigSystemTypeValueID serial PRIMARY KEY,
  ConfigSystemTypeID int, TypeValue text, TypeValueDesc text);
CREATE TABLE IF NOT EXISTS syst.Country_Codes (ISO text PRIMARY KEY, CountryName text, DialCode text);
INSERT INTO syst.Country_Codes VALUES ('USA', 'United States', '1'), ('CAN', 'Canada', '1'), ('MEX', 'Mexico', '52')
  ON CONFLICT DO NOTHING;
CREATE TABLE IF NOT EXISTS prk.CreditCardTypes (CreditCardTypeID serial PRIMARY KEY);
ALTER TABLE prk.CreditCardTypes ADD COLUMN IF NOT EXISTS CreditCardTypeDesc text, ADD COLUMN IF NOT EXISTS BINStart int,
  ADD COLUMN IF NOT EXISTS BINEnd int, ADD COLUMN IF NOT EXISTS IsActive boolean DEFAULT true;
CREATE TABLE IF NOT EXISTS syst.CustomProviders (CustomProviderID serial PRIMARY KEY, CustomName text,
  IsDefault boolean DEFAULT false);
CREATE TABLE IF NOT EXISTS syst.Devices (DeviceID serial PRIMARY KEY);
ALTER TABLE syst.Devices ADD COLUMN IF NOT EXISTS DeviceName text, ADD COLUMN IF NOT EXISTS MAC text,
  ADD COLUMN IF NOT EXISTS DeviceTypeID int, ADD COLUMN IF NOT EXISTS Notes text, ADD COLUMN IF NOT EXISTS DeviceModel text,
  ADD COLUMN IF NOT EXISTS iOSVersion text, ADD COLUMN IF NOT EXISTS IsActive boolean DEFAULT true,
  ADD COLUMN IF NOT EXISTS ActivationCode text, ADD COLUMN IF NOT EXISTS EntryExit text, ADD COLUMN IF NOT EXISTS Major text,
  ADD COLUMN IF NOT EXISTS Minor text, ADD COLUMN IF NOT EXISTS MobileGateVend boolean DEFAULT false,
  ADD COLUMN IF NOT EXISTS ProximityID text, ADD COLUMN IF NOT EXISTS BeaconDistance text,
  ADD COLUMN IF NOT EXISTS PropertyID int, ADD COLUMN IF NOT EXISTS LastUpdateBy text;
CREATE TABLE IF NOT EXISTS syst.SessionKeys (SessionKey text);
ALTER TABLE syst.SessionKeys ADD COLUMN IF NOT EXISTS UserID int, ADD COLUMN IF NOT EXISTS ApplicationID int,
  ADD COLUMN IF NOT EXISTS MAC text;
CREATE TABLE IF NOT EXISTS syst.DeviceNotes (DeviceNoteID serial PRIMARY KEY, EmployeeID int, DeviceNotes text,
  CreatedDateTime timestamp DEFAULT localtimestamp);
CREATE TABLE IF NOT EXISTS syst.LogInOut (LogInOutID serial PRIMARY KEY, UserID int, DeviceID int,
  LogInDateTime timestamp, LogOutDateTime timestamp, PropertyID int);
CREATE TABLE IF NOT EXISTS syst.Permissions (PermissionID serial PRIMARY KEY, ApplicationID int, PermissionName text,
  PermissionDesc text, PermissionParentID int, IsCategory boolean DEFAULT false);
CREATE TABLE IF NOT EXISTS syst.UserProfiles (UserProfileID serial PRIMARY KEY, UserProfileDesc text, PropertyID int,
  LastUpdateBy text);
-- What a profile (OwnerType 'P') or a user (OwnerType 'U') may reach, one row an item:
-- ItemType PERMISSION, REPORT, DISCOUNT, RATE, REASON, APPLICATION (user access) or ACCESSREPORT (user access).
CREATE TABLE IF NOT EXISTS syst.AccessItems (OwnerType char(1), OwnerID int, ItemType text, ItemID int, AccessLevel int,
  PRIMARY KEY (OwnerType, OwnerID, ItemType, ItemID));
CREATE TABLE IF NOT EXISTS syst.LanguageLabels (LanguageID int, LabelName text, Value text, PRIMARY KEY (LanguageID, LabelName));
CREATE TABLE IF NOT EXISTS syst.ValetAppPrefs (EmployeeID int PRIMARY KEY, Preference text);
CREATE TABLE IF NOT EXISTS syst.Properties (PropertyID serial PRIMARY KEY, PropertyName text, URL text, LastUpdateBy text);
-- The parking transactions (tickets), shared with the ticket jobs.
CREATE TABLE IF NOT EXISTS val.ParkingTransactions (ParkingTransID bigserial PRIMARY KEY);
ALTER TABLE val.ParkingTransactions ADD COLUMN IF NOT EXISTS TicketNumber text, ADD COLUMN IF NOT EXISTS PropertyID int,
  ADD COLUMN IF NOT EXISTS ArrivalDateTime timestamp, ADD COLUMN IF NOT EXISTS IsContractParker boolean DEFAULT false;
CREATE TABLE IF NOT EXISTS val.ParkingTransactions_Archive (ParkingTransID bigint PRIMARY KEY, TicketNumber text,
  ArrivalDateTime timestamp, PropertyID int, RowData jsonb, ArchivedDateTime timestamp DEFAULT localtimestamp,
  MovedByRange boolean DEFAULT false);
CREATE TABLE IF NOT EXISTS syst.Ratings (RatingID bigserial PRIMARY KEY, ParkingTransID bigint, Rating int, Module text,
  Comments text, PropertyID int, CreatedDateTime timestamp DEFAULT localtimestamp);
-- Alert definitions; the ratings alert is AlertKey 'RATING', sent when a rating is at or below Threshold.
CREATE TABLE IF NOT EXISTS syst.Alerts (AlertID serial PRIMARY KEY, AlertKey text, AlertName text, Threshold int,
  TemplateEmail text, EmailSubject text, IsActive boolean DEFAULT true);
CREATE TABLE IF NOT EXISTS syst.Recipients (RecipientId bigserial PRIMARY KEY, FullName text, EmailAddress text,
  PhoneNumber text, DeviceID int, PropertyID int);
CREATE TABLE IF NOT EXISTS syst.AlertRecipients (AlertID int, RecipientId bigint, SendByEmail boolean DEFAULT true,
  SendBySMS boolean DEFAULT false, PRIMARY KEY (AlertID, RecipientId));
CREATE TABLE IF NOT EXISTS syst.ServiceScheduleConfiguration (TaskID text PRIMARY KEY, StartDateTime timestamp,
  IsEnabled boolean, IsDaily boolean, EveryXMinutes int, EveryXDays int, IsWeekly boolean, EveryXWeeks int,
  OnSunday boolean, OnMonday boolean, OnTuesday boolean, OnWednesday boolean, OnThursday boolean, OnFriday boolean,
  OnSaturday boolean, IsMonthly boolean, EveryXMonths int, MonthDay int, PropertyID int, LastUpdateBy text);
CREATE TABLE IF NOT EXISTS syst.ServiceStatus (ServiceStatusID serial PRIMARY KEY, ServiceName text, Status text,
  LastRunDateTime timestamp, Message text);
-- Records waiting to be synchronised, one row a record of a table.
CREATE TABLE IF NOT EXISTS syst.SyncRecords (SyncID serial PRIMARY KEY, ClientID text, TableName text, RecordID text,
  RecordData text, IsSynced boolean DEFAULT false, SyncDateTime timestamp);
CREATE TABLE IF NOT EXISTS syst.MaintenanceLog (LogID serial PRIMARY KEY, Operation text, Detail text,
  RunDateTime timestamp DEFAULT localtimestamp);
CREATE TABLE IF NOT EXISTS syst.DatabaseBackups (BackupID serial PRIMARY KEY, FileName text, Directory text,
  IsLogBackup boolean, BackupDateTime timestamp DEFAULT localtimestamp);
CREATE TABLE IF NOT EXISTS prk.Employees (EmployeeID serial PRIMARY KEY);
ALTER TABLE prk.Employees ADD COLUMN IF NOT EXISTS EmployeeNumber text, ADD COLUMN IF NOT EXISTS FirstName text,
  ADD COLUMN IF NOT EXISTS LastName text, ADD COLUMN IF NOT EXISTS Title text;
CREATE TABLE IF NOT EXISTS syst.Users (UserID serial PRIMARY KEY);
ALTER TABLE syst.Users ADD COLUMN IF NOT EXISTS UserProfileID int, ADD COLUMN IF NOT EXISTS EmployeeID int,
  ADD COLUMN IF NOT EXISTS FirstName text, ADD COLUMN IF NOT EXISTS LastName text, ADD COLUMN IF NOT EXISTS Username text,
  ADD COLUMN IF NOT EXISTS PWD text, ADD COLUMN IF NOT EXISTS PasswordExpirationDate timestamp,
  ADD COLUMN IF NOT EXISTS DomainAccount text, ADD COLUMN IF NOT EXISTS EmailAddress text,
  ADD COLUMN IF NOT EXISTS PhoneNumber text, ADD COLUMN IF NOT EXISTS Address1 text, ADD COLUMN IF NOT EXISTS Address2 text,
  ADD COLUMN IF NOT EXISTS Address3 text, ADD COLUMN IF NOT EXISTS Status text DEFAULT 'Active',
  ADD COLUMN IF NOT EXISTS LogonAttempts int DEFAULT 0, ADD COLUMN IF NOT EXISTS CreatedBy text,
  ADD COLUMN IF NOT EXISTS LastUpdateBy text, ADD COLUMN IF NOT EXISTS PropertyID int;
CREATE TABLE IF NOT EXISTS syst.UserFailedAttempts (AttemptID serial PRIMARY KEY, UserID int, UserName text, Reason text,
  AttemptDateTime timestamp DEFAULT localtimestamp);

-- ===== Applications, automated-report queue, shift times (ApplicationsDAL) =========================
CREATE OR REPLACE FUNCTION syst.GetApplications(ApplicationID int DEFAULT NULL)
RETURNS TABLE(ApplicationID int, ApplicationName text) LANGUAGE sql AS $$
  SELECT a.ApplicationID, a.ApplicationName FROM syst.Applications a
  WHERE GetApplications.ApplicationID IS NULL OR a.ApplicationID = GetApplications.ApplicationID ORDER BY 1 $$;
-- The applications a user may open: the user's APPLICATION access rows with a level above none.
CREATE OR REPLACE FUNCTION syst.GetUserApplications(UserID int DEFAULT NULL)
RETURNS TABLE(ApplicationID int, ApplicationName text) LANGUAGE sql AS $$
  SELECT a.ApplicationID, a.ApplicationName FROM syst.Applications a
  JOIN syst.AccessItems i ON i.OwnerType = 'U' AND i.OwnerID = GetUserApplications.UserID
   AND i.ItemType = 'APPLICATION' AND i.ItemID = a.ApplicationID AND i.AccessLevel > 0 ORDER BY 1 $$;

CREATE OR REPLACE FUNCTION rpt.RetrieveAutomatedReportItems()
RETURNS TABLE(ARIID int, AutomatedReportItem text, Title text) LANGUAGE sql AS $$
  SELECT i.ARIID, i.AutomatedReportItem, i.Title FROM rpt.AutomatedReportItems i ORDER BY i.ARIID $$;
-- Action 1 queues an item (its Title read from the XML) and answers its ARIID; 3 removes one item,
-- 4 removes them all; both answer the number removed.
CREATE OR REPLACE FUNCTION rpt.AddUpdateOrDeleteAutomatedReportItems(Action int DEFAULT NULL,
  AutomatedReportItem text DEFAULT NULL, ARIID int DEFAULT NULL)
RETURNS TABLE(Result bigint) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n bigint; x text := AddUpdateOrDeleteAutomatedReportItems.AutomatedReportItem;
BEGIN
  IF Action = 1 THEN
    INSERT INTO rpt.AutomatedReportItems(AutomatedReportItem, Title)
    VALUES (x, (xpath('/*/Title/text()', regexp_replace(x, '^<\?xml[^>]*\?>', '')::xml))[1]::text)
    RETURNING rpt.AutomatedReportItems.ARIID INTO n;
  ELSIF Action = 3 THEN
    DELETE FROM rpt.AutomatedReportItems i WHERE i.ARIID = AddUpdateOrDeleteAutomatedReportItems.ARIID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 4 THEN
    DELETE FROM rpt.AutomatedReportItems; GET DIAGNOSTICS n = ROW_COUNT;
  ELSE RAISE EXCEPTION 'Unknown action %', Action;
  END IF;
  RETURN QUERY SELECT n;
END $$;
CREATE OR REPLACE FUNCTION rpt.RetrieveConfigValueFromAutomatedReport(ConfigKey text DEFAULT NULL, GroupID bigint DEFAULT NULL)
RETURNS TABLE(ConfigValue text) LANGUAGE sql AS $$
  SELECT r.ConfigValue FROM rpt.Automated_Reports r
  WHERE r.GroupID = RetrieveConfigValueFromAutomatedReport.GroupID AND r.ConfigKey = RetrieveConfigValueFromAutomatedReport.ConfigKey $$;
-- NextRunDateTime arrives as text 'yyyy/MM/dd hh:mm:ss AM'.
CREATE OR REPLACE FUNCTION rpt.UpdateAutomatedReportNextRunDateTime(NextRunDateTime text DEFAULT NULL, GroupID bigint DEFAULT NULL)
RETURNS TABLE(RowCount int) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  UPDATE rpt.Automated_Reports r SET NextRunDateTime = to_timestamp(UpdateAutomatedReportNextRunDateTime.NextRunDateTime, 'YYYY/MM/DD HH12:MI:SS AM')::timestamp
  WHERE r.GroupID = UpdateAutomatedReportNextRunDateTime.GroupID;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN QUERY SELECT n;
END $$;
-- The start or end time of a shift; the end-time call sends its flags as bigint.
CREATE OR REPLACE FUNCTION prk.RetrieveShiftTimes(ShiftNumber int DEFAULT NULL, ReturnStartTime boolean DEFAULT NULL,
  ReturnEndTime boolean DEFAULT NULL)
RETURNS TABLE(ShiftTime text) LANGUAGE sql AS $$
  SELECT CASE WHEN coalesce(RetrieveShiftTimes.ReturnEndTime, false) AND NOT coalesce(RetrieveShiftTimes.ReturnStartTime, false)
              THEN s.EndTime::text ELSE s.StartTime::text END
  FROM prk.Employee_Shifts s WHERE s.ShiftNumber = RetrieveShiftTimes.ShiftNumber $$;
CREATE OR REPLACE FUNCTION prk.RetrieveShiftTimes(ShiftNumber int, ReturnStartTime bigint, ReturnEndTime bigint DEFAULT NULL)
RETURNS TABLE(ShiftTime text) LANGUAGE sql AS $$
  SELECT * FROM prk.RetrieveShiftTimes(ShiftNumber, ReturnStartTime <> 0, ReturnEndTime <> 0) $$;

-- ===== Cash types, country codes, credit-card types, custom providers ===============================
CREATE OR REPLACE FUNCTION prk.RetrieveCashTypes() RETURNS TABLE(CashTypeID int, CashTypeDesc text) LANGUAGE sql AS $$
  SELECT c.CashTypeID, c.CashTypeDesc FROM prk.CashTypes c ORDER BY 1 $$;
CREATE OR REPLACE FUNCTION syst.RetrieveCountry_Codes(ISO text DEFAULT NULL)
RETURNS TABLE(ISO text, CountryName text, DialCode text) LANGUAGE sql AS $$
  SELECT c.ISO, c.CountryName, c.DialCode FROM syst.Country_Codes c
  WHERE RetrieveCountry_Codes.ISO IS NULL OR upper(c.ISO) = upper(RetrieveCountry_Codes.ISO) ORDER BY c.CountryName $$;
CREATE OR REPLACE FUNCTION prk.RetrieveCreditCardTypes(ActiveOnly boolean DEFAULT NULL)
RETURNS TABLE(CreditCardTypeID int, CreditCardTypeDesc text, BINStart int, BINEnd int, IsActive boolean) LANGUAGE sql AS $$
  SELECT t.CreditCardTypeID, t.CreditCardTypeDesc, t.BINStart, t.BINEnd, t.IsActive FROM prk.CreditCardTypes t
  WHERE NOT coalesce(RetrieveCreditCardTypes.ActiveOnly, false) OR t.IsActive ORDER BY 1 $$;
CREATE OR REPLACE FUNCTION prk.RetrieveCreditCardTypeByBIN(BIN int DEFAULT NULL)
RETURNS TABLE(CreditCardTypeID int, CreditCardTypeDesc text, BINStart int, BINEnd int, IsActive boolean) LANGUAGE sql AS $$
  SELECT t.CreditCardTypeID, t.CreditCardTypeDesc, t.BINStart, t.BINEnd, t.IsActive FROM prk.CreditCardTypes t
  WHERE RetrieveCreditCardTypeByBIN.BIN BETWEEN t.BINStart AND t.BINEnd ORDER BY t.BINEnd - t.BINStart, 1 $$;
CREATE OR REPLACE FUNCTION syst.RetrieveDefaultCustomProviders()
RETURNS TABLE(CustomProviderID int, CustomName text, IsDefault boolean) LANGUAGE sql AS $$
  SELECT p.CustomProviderID, p.CustomName, p.IsDefault FROM syst.CustomProviders p ORDER BY p.IsDefault DESC, 1 $$;

-- ===== System configuration (ConfigSystemItemsDAL) ==================================================
-- A device sees the rows of its own DeviceID and, for keys it does not override, the general rows.
CREATE OR REPLACE FUNCTION syst.ConfigForDevice(DeviceID int, PropertyID int)
RETURNS SETOF syst.ConfigSystem LANGUAGE sql AS $$
  SELECT c.* FROM syst.ConfigSystem c
  WHERE (ConfigForDevice.PropertyID IS NULL OR coalesce(c.PropertyID, 1) = ConfigForDevice.PropertyID)
    AND ((ConfigForDevice.DeviceID IS NOT NULL AND c.DeviceID = ConfigForDevice.DeviceID)
      OR (c.DeviceID IS NULL AND NOT EXISTS (SELECT 1 FROM syst.ConfigSystem d WHERE d.ConfigKey = c.ConfigKey
            AND ConfigForDevice.DeviceID IS NOT NULL AND d.DeviceID = ConfigForDevice.DeviceID))) $$;
-- The start-up bundle of a device: its configuration, then its device row.
CREATE OR REPLACE FUNCTION syst.RetrieveIntialConfiguration(DeviceID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c1 refcursor := 'config'; c2 refcursor := 'device';
BEGIN
  OPEN c1 FOR SELECT c.ConfigID, c.ConfigKey, c.ConfigValue, c.ConfigSystemTypeID, c.DeviceID
    FROM syst.ConfigForDevice(RetrieveIntialConfiguration.DeviceID, RetrieveIntialConfiguration.PropertyID) c ORDER BY c.ConfigKey;
  RETURN NEXT c1;
  OPEN c2 FOR SELECT * FROM syst.Devices d WHERE d.DeviceID = RetrieveIntialConfiguration.DeviceID;
  RETURN NEXT c2;
END $$;
CREATE OR REPLACE FUNCTION syst.GetConfigSystemByKeyPrefixOrConfigKey(KeyPrefix text DEFAULT NULL, ConfigKey text DEFAULT NULL,
  DeviceID int DEFAULT NULL, ForMaintenance boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(ConfigID int, ConfigKey text, ConfigValue text, ConfigSystemTypeID int, DeviceID int) LANGUAGE sql AS $$
  SELECT c.ConfigID, c.ConfigKey, c.ConfigValue, c.ConfigSystemTypeID, c.DeviceID
  FROM syst.ConfigForDevice(GetConfigSystemByKeyPrefixOrConfigKey.DeviceID, GetConfigSystemByKeyPrefixOrConfigKey.PropertyID) c
  WHERE (GetConfigSystemByKeyPrefixOrConfigKey.KeyPrefix IS NULL OR c.ConfigKey ILIKE GetConfigSystemByKeyPrefixOrConfigKey.KeyPrefix || '%')
    AND (GetConfigSystemByKeyPrefixOrConfigKey.ConfigKey IS NULL OR lower(c.ConfigKey) = lower(GetConfigSystemByKeyPrefixOrConfigKey.ConfigKey))
    AND (NOT coalesce(GetConfigSystemByKeyPrefixOrConfigKey.ForMaintenance, false) OR c.ForMaintenance)
  ORDER BY c.ConfigKey $$;
CREATE OR REPLACE FUNCTION syst.RetrieveConfigSystem(DeviceID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(ConfigID int, ConfigKey text, ConfigValue text, ConfigSystemTypeID int, DeviceID int) LANGUAGE sql AS $$
  SELECT c.ConfigID, c.ConfigKey, c.ConfigValue, c.ConfigSystemTypeID, c.DeviceID
  FROM syst.ConfigForDevice(RetrieveConfigSystem.DeviceID, RetrieveConfigSystem.PropertyID) c ORDER BY c.ConfigKey $$;
-- ConfigKey holds several keys separated by commas.
CREATE OR REPLACE FUNCTION syst.GetConfigByKey(ConfigKey text DEFAULT NULL, DeviceID int DEFAULT NULL)
RETURNS TABLE(ConfigKey text, ConfigValue text) LANGUAGE sql AS $$
  SELECT c.ConfigKey, c.ConfigValue FROM syst.ConfigForDevice(GetConfigByKey.DeviceID, NULL) c
  WHERE lower(c.ConfigKey) IN (SELECT lower(trim(k)) FROM unnest(string_to_array(GetConfigByKey.ConfigKey, ',')) k)
  ORDER BY c.DeviceID NULLS LAST, c.ConfigKey $$;
CREATE OR REPLACE FUNCTION syst.GetConfigSystemTypeValues()
RETURNS TABLE(ConfigSystemTypeValueID int, ConfigSystemTypeID int, TypeValue text, TypeValueDesc text) LANGUAGE sql AS $$
  SELECT v.ConfigSystemTypeValueID, v.ConfigSystemTypeID, v.TypeValue, v.TypeValueDesc
  FROM syst.ConfigSystemTypeValues v ORDER BY v.ConfigSystemTypeID, v.ConfigSystemTypeValueID $$;
-- Action 1 adds, 2 edits, 3 removes, 7 sets each (iKey ConfigID, iValue ConfigValue) of ConfigSystemList.
CREATE OR REPLACE FUNCTION syst.AddUpdateConfigSystem(ConfigID int DEFAULT NULL, ConfigKey text DEFAULT NULL,
  ConfigValue text DEFAULT NULL, ConfigSystemTypeID int DEFAULT NULL, DeviceID int DEFAULT NULL,
  ConfigSystemList jsonb DEFAULT NULL, PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int := 0; id int; a syst.ConfigSystem;
BEGIN
  SELECT * INTO a FROM syst.ConfigSystem c WHERE c.ConfigID = AddUpdateConfigSystem.ConfigID;
  IF Action = 1 THEN
    INSERT INTO syst.ConfigSystem(ConfigKey, ConfigValue, ConfigSystemTypeID, DeviceID, PropertyID, LastUpdateBy)
    VALUES (AddUpdateConfigSystem.ConfigKey, AddUpdateConfigSystem.ConfigValue, AddUpdateConfigSystem.ConfigSystemTypeID,
            AddUpdateConfigSystem.DeviceID, AddUpdateConfigSystem.PropertyID, UserName)
    RETURNING syst.ConfigSystem.ConfigID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.ConfigSystem c SET ConfigKey = coalesce(AddUpdateConfigSystem.ConfigKey, c.ConfigKey),
      ConfigValue = AddUpdateConfigSystem.ConfigValue,
      ConfigSystemTypeID = coalesce(AddUpdateConfigSystem.ConfigSystemTypeID, c.ConfigSystemTypeID),
      DeviceID = AddUpdateConfigSystem.DeviceID, LastUpdateBy = UserName
    WHERE c.ConfigID = AddUpdateConfigSystem.ConfigID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.ConfigSystem c WHERE c.ConfigID = AddUpdateConfigSystem.ConfigID;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 7 THEN
    UPDATE syst.ConfigSystem c SET ConfigValue = l.iValue, LastUpdateBy = UserName
    FROM syst.KeyValues(AddUpdateConfigSystem.ConfigSystemList) l WHERE c.ConfigID = l.iKey;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateConfigSystem', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, coalesce(id, AddUpdateConfigSystem.ConfigID));
END $$;

-- ===== Devices (DeviceDAL) ==========================================================================
CREATE OR REPLACE FUNCTION syst.RetrieveDevices(DeviceId int DEFAULT NULL, DeviceTypeID int DEFAULT NULL, IsActive boolean DEFAULT NULL)
RETURNS SETOF syst.Devices LANGUAGE sql AS $$
  SELECT d.* FROM syst.Devices d
  WHERE (RetrieveDevices.DeviceId IS NULL OR d.DeviceID = RetrieveDevices.DeviceId)
    AND (RetrieveDevices.DeviceTypeID IS NULL OR d.DeviceTypeID = RetrieveDevices.DeviceTypeID)
    AND (RetrieveDevices.IsActive IS NULL OR d.IsActive = RetrieveDevices.IsActive) ORDER BY d.DeviceID $$;
-- MACAddresses: one or more addresses separated by commas; the first registered device among them.
CREATE OR REPLACE FUNCTION syst.RetrieveDeviceByMACAddresses(MACAddresses text DEFAULT NULL)
RETURNS SETOF syst.Devices LANGUAGE sql AS $$
  SELECT d.* FROM syst.Devices d
  WHERE upper(d.MAC) IN (SELECT upper(trim(m)) FROM unnest(string_to_array(RetrieveDeviceByMACAddresses.MACAddresses, ',')) m)
  ORDER BY d.IsActive DESC, d.DeviceID $$;
-- The lane devices: those set up as an entry or exit.
CREATE OR REPLACE FUNCTION syst.RetrieveDevices_Lanes() RETURNS SETOF syst.Devices LANGUAGE sql AS $$
  SELECT d.* FROM syst.Devices d WHERE coalesce(d.EntryExit, '') <> '' ORDER BY d.DeviceID $$;
-- Action 1 registers (error 100 when the MAC is already registered), 2 updates, 3 deletes by ID,
-- 6 deletes by MAC.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteDevice(DeviceID int DEFAULT NULL, DeviceName text DEFAULT NULL,
  MAC text DEFAULT NULL, DeviceTypeID int DEFAULT NULL, Notes text DEFAULT NULL, DeviceModel text DEFAULT NULL,
  iOSVersion text DEFAULT NULL, IsActive boolean DEFAULT NULL, ActivationCode text DEFAULT NULL, EntryExit text DEFAULT NULL,
  Major text DEFAULT NULL, Minor text DEFAULT NULL, MobileGateVend boolean DEFAULT NULL, ProximityID text DEFAULT NULL,
  BeaconDistance text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL,
  UserName text DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int := 0; id int; p ALIAS FOR $1;
BEGIN
  IF Action = 1 THEN
    IF EXISTS (SELECT 1 FROM syst.Devices d WHERE upper(d.MAC) = upper(AddUpdateOrDeleteDevice.MAC)) THEN
      RETURN NEXT syst.SaveError(100, 'syst.AddUpdateOrDeleteDevice', 'The MAC address is already registered.'); RETURN;
    END IF;
    INSERT INTO syst.Devices(DeviceName, MAC, DeviceTypeID, Notes, DeviceModel, iOSVersion, IsActive, ActivationCode,
      EntryExit, Major, Minor, MobileGateVend, ProximityID, BeaconDistance, LastUpdateBy)
    VALUES (AddUpdateOrDeleteDevice.DeviceName, AddUpdateOrDeleteDevice.MAC, AddUpdateOrDeleteDevice.DeviceTypeID,
      AddUpdateOrDeleteDevice.Notes, AddUpdateOrDeleteDevice.DeviceModel, AddUpdateOrDeleteDevice.iOSVersion,
      coalesce(AddUpdateOrDeleteDevice.IsActive, true), AddUpdateOrDeleteDevice.ActivationCode, AddUpdateOrDeleteDevice.EntryExit,
      AddUpdateOrDeleteDevice.Major, AddUpdateOrDeleteDevice.Minor, coalesce(AddUpdateOrDeleteDevice.MobileGateVend, false),
      AddUpdateOrDeleteDevice.ProximityID, AddUpdateOrDeleteDevice.BeaconDistance, UserName)
    RETURNING syst.Devices.DeviceID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Devices d SET DeviceName = AddUpdateOrDeleteDevice.DeviceName, MAC = AddUpdateOrDeleteDevice.MAC,
      DeviceTypeID = AddUpdateOrDeleteDevice.DeviceTypeID, Notes = AddUpdateOrDeleteDevice.Notes,
      DeviceModel = AddUpdateOrDeleteDevice.DeviceModel, iOSVersion = AddUpdateOrDeleteDevice.iOSVersion,
      IsActive = coalesce(AddUpdateOrDeleteDevice.IsActive, d.IsActive), ActivationCode = AddUpdateOrDeleteDevice.ActivationCode,
      EntryExit = AddUpdateOrDeleteDevice.EntryExit, Major = AddUpdateOrDeleteDevice.Major, Minor = AddUpdateOrDeleteDevice.Minor,
      MobileGateVend = coalesce(AddUpdateOrDeleteDevice.MobileGateVend, d.MobileGateVend),
      ProximityID = AddUpdateOrDeleteDevice.ProximityID, BeaconDistance = AddUpdateOrDeleteDevice.BeaconDistance,
      LastUpdateBy = UserName
    WHERE d.DeviceID = p;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Devices d WHERE d.DeviceID = p; GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 6 THEN
    DELETE FROM syst.Devices d WHERE upper(d.MAC) = upper(AddUpdateOrDeleteDevice.MAC); GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeleteDevice', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, coalesce(id, p));
END $$;
-- True when the session key was opened from a device with this MAC address.
CREATE OR REPLACE FUNCTION syst.DeviceMACMatchesSessionMAC(MACAddress text DEFAULT NULL, SessionKey text DEFAULT NULL)
RETURNS TABLE(Matches boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM syst.SessionKeys s WHERE s.SessionKey = DeviceMACMatchesSessionMAC.SessionKey
                 AND upper(s.MAC) = upper(DeviceMACMatchesSessionMAC.MACAddress)) $$;
-- Stores the notes and answers the new note's ID.
CREATE OR REPLACE FUNCTION syst.SendDeviceNotes(EmployeeID int DEFAULT NULL, DeviceNotes text DEFAULT NULL)
RETURNS TABLE(DeviceNoteID int) LANGUAGE sql AS $$
  INSERT INTO syst.DeviceNotes(EmployeeID, DeviceNotes) VALUES (SendDeviceNotes.EmployeeID, SendDeviceNotes.DeviceNotes)
  RETURNING DeviceNoteID $$;

-- ===== Log-in/log-out (LogInOutDAL) =================================================================
-- Action 1 records a log-in, 2 closes it with the log-out time; answers 1 when a row was written.
CREATE OR REPLACE FUNCTION syst.AddOrUpdateLogInOut(UserID int DEFAULT NULL, DeviceID int DEFAULT NULL,
  LogInDateTime timestamp DEFAULT NULL, LogOutDateTime timestamp DEFAULT NULL, Action int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(Result int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int := 0;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.LogInOut(UserID, DeviceID, LogInDateTime, PropertyID)
    VALUES (AddOrUpdateLogInOut.UserID, AddOrUpdateLogInOut.DeviceID, AddOrUpdateLogInOut.LogInDateTime, AddOrUpdateLogInOut.PropertyID);
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.LogInOut l SET LogOutDateTime = AddOrUpdateLogInOut.LogOutDateTime
    WHERE l.UserID = AddOrUpdateLogInOut.UserID AND l.DeviceID = AddOrUpdateLogInOut.DeviceID
      AND l.LogInDateTime = AddOrUpdateLogInOut.LogInDateTime AND l.LogOutDateTime IS NULL;
    GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT CASE WHEN n > 0 THEN 1 ELSE 0 END;
END $$;

-- ===== Permissions, profile and user access (PermissionsDAL) ========================================
CREATE OR REPLACE FUNCTION syst.RetrievePermissions(PermissionID int DEFAULT NULL, ApplicationID int DEFAULT NULL,
  PermissionParentID int DEFAULT NULL)
RETURNS SETOF syst.Permissions LANGUAGE sql AS $$
  SELECT p.* FROM syst.Permissions p
  WHERE (RetrievePermissions.PermissionID IS NULL OR p.PermissionID = RetrievePermissions.PermissionID)
    AND (RetrievePermissions.ApplicationID IS NULL OR p.ApplicationID = RetrievePermissions.ApplicationID)
    AND (RetrievePermissions.PermissionParentID IS NULL OR p.PermissionParentID = RetrievePermissions.PermissionParentID)
  ORDER BY p.PermissionID $$;
CREATE OR REPLACE FUNCTION syst.GetPermissions(ApplicationID int DEFAULT NULL) RETURNS SETOF syst.Permissions LANGUAGE sql AS $$
  SELECT * FROM syst.RetrievePermissions(NULL, GetPermissions.ApplicationID, NULL) $$;
-- The permissions a user holds through the profile or as additional ones (the higher level wins).
CREATE OR REPLACE FUNCTION syst.UserAccess(UserID int, ItemType text)
RETURNS TABLE(ItemID int, AccessLevel int) LANGUAGE sql AS $$
  SELECT i.ItemID, max(i.AccessLevel) FROM syst.AccessItems i
  WHERE i.ItemType = UserAccess.ItemType AND ((i.OwnerType = 'U' AND i.OwnerID = UserAccess.UserID)
     OR (i.OwnerType = 'P' AND i.OwnerID = (SELECT u.UserProfileID FROM syst.Users u WHERE u.UserID = UserAccess.UserID)))
  GROUP BY i.ItemID $$;
CREATE OR REPLACE FUNCTION syst.GetUserPermissions(UserID int DEFAULT NULL)
RETURNS TABLE(PermissionID int, ApplicationID int, PermissionName text, PermissionDesc text, PermissionParentID int,
  IsCategory boolean, AccessLevel int) LANGUAGE sql AS $$
  SELECT p.PermissionID, p.ApplicationID, p.PermissionName, p.PermissionDesc, p.PermissionParentID, p.IsCategory, a.AccessLevel
  FROM syst.Permissions p JOIN syst.UserAccess(GetUserPermissions.UserID, 'PERMISSION') a ON a.ItemID = p.PermissionID
  WHERE a.AccessLevel > 0 ORDER BY p.PermissionID $$;
-- Action 1 adds, 2 updates, 3 deletes a permission.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeletePermissions(UserName text DEFAULT NULL, PermissionID int DEFAULT NULL,
  ApplicationID int DEFAULT NULL, PermissionName text DEFAULT NULL, PermissionDesc text DEFAULT NULL,
  PermissionParentID int DEFAULT NULL, IsCategory boolean DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL,
  Identity int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int := 0; id int; p ALIAS FOR $2;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Permissions(ApplicationID, PermissionName, PermissionDesc, PermissionParentID, IsCategory)
    VALUES (AddUpdateOrDeletePermissions.ApplicationID, AddUpdateOrDeletePermissions.PermissionName,
      AddUpdateOrDeletePermissions.PermissionDesc, AddUpdateOrDeletePermissions.PermissionParentID,
      coalesce(AddUpdateOrDeletePermissions.IsCategory, false))
    RETURNING syst.Permissions.PermissionID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Permissions x SET ApplicationID = coalesce(AddUpdateOrDeletePermissions.ApplicationID, x.ApplicationID),
      PermissionName = coalesce(AddUpdateOrDeletePermissions.PermissionName, x.PermissionName),
      PermissionDesc = coalesce(AddUpdateOrDeletePermissions.PermissionDesc, x.PermissionDesc),
      PermissionParentID = coalesce(AddUpdateOrDeletePermissions.PermissionParentID, x.PermissionParentID),
      IsCategory = coalesce(AddUpdateOrDeletePermissions.IsCategory, x.IsCategory)
    WHERE x.PermissionID = p;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Permissions x WHERE x.PermissionID = p; GET DIAGNOSTICS n = ROW_COUNT;
    DELETE FROM syst.AccessItems i WHERE i.ItemType = 'PERMISSION' AND i.ItemID = p;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeletePermissions', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, coalesce(id, p));
END $$;
-- One access result set: the rows of ItemType owned by (OwnerType, OwnerID), under the name of the
-- entity's key column.
CREATE OR REPLACE FUNCTION syst.OpenAccessItems(c refcursor, OwnerType text, OwnerID int, ItemType text, KeyName text)
RETURNS refcursor LANGUAGE plpgsql AS $$
BEGIN
  OPEN c FOR EXECUTE format('SELECT i.ItemID AS %I, i.AccessLevel, i.OwnerID AS %I FROM syst.AccessItems i
    WHERE i.OwnerType = $1 AND i.OwnerID = $2 AND i.ItemType = $3 ORDER BY i.ItemID', KeyName,
    CASE OwnerType WHEN 'P' THEN 'UserProfileID' ELSE 'UserID' END) USING OwnerType, OwnerID, ItemType;
  RETURN c;
END $$;
-- A profile's bundle: permissions, reports, discounts, rates, discount reasons; with a ClientID only
-- the discounts and the discount reasons.
CREATE OR REPLACE FUNCTION syst.RetrievePermissionByUserProfile(UserProfileID int DEFAULT NULL, ClientID text DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor := 'permissions'; id int := UserProfileID;
BEGIN
  IF ClientID IS NULL THEN
    OPEN c FOR SELECT p.*, i.AccessLevel FROM syst.Permissions p
      JOIN syst.AccessItems i ON i.OwnerType = 'P' AND i.OwnerID = id AND i.ItemType = 'PERMISSION' AND i.ItemID = p.PermissionID
      ORDER BY p.PermissionID;
    RETURN NEXT c;
    RETURN NEXT syst.OpenAccessItems('reports', 'P', id, 'REPORT', 'ReportID');
  END IF;
  RETURN NEXT syst.OpenAccessItems('discounts', 'P', id, 'DISCOUNT', 'DiscountID');
  IF ClientID IS NULL THEN RETURN NEXT syst.OpenAccessItems('rates', 'P', id, 'RATE', 'RateID'); END IF;
  RETURN NEXT syst.OpenAccessItems('reasons', 'P', id, 'REASON', 'DiscountReasonID');
END $$;
-- A user's additional access: the same sets, then the application and report access.
CREATE OR REPLACE FUNCTION syst.RetrievePermissionByUserID(UserID int DEFAULT NULL, ClientID text DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor := 'permissions'; id int := UserID;
BEGIN
  IF ClientID IS NULL THEN
    OPEN c FOR SELECT p.*, i.AccessLevel FROM syst.Permissions p
      JOIN syst.AccessItems i ON i.OwnerType = 'U' AND i.OwnerID = id AND i.ItemType = 'PERMISSION' AND i.ItemID = p.PermissionID
      ORDER BY p.PermissionID;
    RETURN NEXT c;
    RETURN NEXT syst.OpenAccessItems('reports', 'U', id, 'REPORT', 'ReportID');
  END IF;
  RETURN NEXT syst.OpenAccessItems('discounts', 'U', id, 'DISCOUNT', 'DiscountID');
  IF ClientID IS NULL THEN RETURN NEXT syst.OpenAccessItems('rates', 'U', id, 'RATE', 'RateID'); END IF;
  RETURN NEXT syst.OpenAccessItems('reasons', 'U', id, 'REASON', 'DiscountReasonID');
  IF ClientID IS NULL THEN
    RETURN NEXT syst.OpenAccessItems('applications', 'U', id, 'APPLICATION', 'AccessID');
    RETURN NEXT syst.OpenAccessItems('accessreports', 'U', id, 'ACCESSREPORT', 'AccessID');
  END IF;
END $$;
-- Action 1 grants an additional permission to a user, 2 changes its level, 3 takes it away.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteUserProfilePermissionsAdditionals(UserName text DEFAULT NULL,
  AccessLevel int DEFAULT NULL, PermissionID int DEFAULT NULL, UserID int DEFAULT NULL, Action int DEFAULT NULL,
  RowCount int DEFAULT NULL, Identity int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; lvl int := $2; perm int := $3; uid int := $4;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.AccessItems VALUES ('U', uid, 'PERMISSION', perm, lvl) ON CONFLICT DO NOTHING;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 2 THEN
    UPDATE syst.AccessItems i SET AccessLevel = lvl
    WHERE i.OwnerType = 'U' AND i.OwnerID = uid AND i.ItemType = 'PERMISSION' AND i.ItemID = perm;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.AccessItems i WHERE i.OwnerType = 'U' AND i.OwnerID = uid AND i.ItemType = 'PERMISSION'
      AND (perm IS NULL OR i.ItemID = perm);
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeleteUserProfilePermissionsAdditionals', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, NULL);
END $$;
-- Replaces the access rows of one kind of an owner by those of an (iKey, iValue) list.
CREATE OR REPLACE FUNCTION syst.SetAccessItems(OwnerType text, OwnerID int, ItemType text, list jsonb)
RETURNS void LANGUAGE sql AS $$
  DELETE FROM syst.AccessItems i WHERE list IS NOT NULL AND i.OwnerType = SetAccessItems.OwnerType
    AND i.OwnerID = SetAccessItems.OwnerID AND i.ItemType = SetAccessItems.ItemType;
  INSERT INTO syst.AccessItems SELECT OwnerType, OwnerID, ItemType, l.iKey, l.iValue::int FROM syst.KeyValues(list) l
    ON CONFLICT DO NOTHING $$;

-- ===== Language labels, valet-app preferences, properties ===========================================
CREATE OR REPLACE FUNCTION syst.RetrieveLanguageLabels(LanguageID int DEFAULT NULL)
RETURNS TABLE(LabelName text, Value text) LANGUAGE sql AS $$
  SELECT l.LabelName, l.Value FROM syst.LanguageLabels l WHERE l.LanguageID = RetrieveLanguageLabels.LanguageID ORDER BY 1 $$;
CREATE OR REPLACE FUNCTION syst.RetrieveValetAppPrefs(EmployeeID int DEFAULT NULL)
RETURNS TABLE(EmployeeID int, Preference text) LANGUAGE sql AS $$
  SELECT p.EmployeeID, p.Preference FROM syst.ValetAppPrefs p
  WHERE RetrieveValetAppPrefs.EmployeeID IS NULL OR p.EmployeeID = RetrieveValetAppPrefs.EmployeeID ORDER BY 1 $$;
-- Stores the employee's preference and answers it as stored.
CREATE OR REPLACE FUNCTION syst.SetValetAppPrefs(EmployeeID int DEFAULT NULL, Preference text DEFAULT NULL)
RETURNS TABLE(Preference text) LANGUAGE sql AS $$
  INSERT INTO syst.ValetAppPrefs AS p VALUES (SetValetAppPrefs.EmployeeID, SetValetAppPrefs.Preference)
  ON CONFLICT (EmployeeID) DO UPDATE SET Preference = excluded.Preference RETURNING p.Preference $$;
-- By ID, or the property of a ticket.
CREATE OR REPLACE FUNCTION syst.RetrieveProperties(PropertyID int DEFAULT NULL, TicketNumber text DEFAULT NULL)
RETURNS TABLE(PropertyID int, PropertyName text, URL text) LANGUAGE sql AS $$
  SELECT p.PropertyID, p.PropertyName, p.URL FROM syst.Properties p
  WHERE (RetrieveProperties.PropertyID IS NULL OR p.PropertyID = RetrieveProperties.PropertyID)
    AND (RetrieveProperties.TicketNumber IS NULL OR p.PropertyID IN (SELECT t.PropertyID FROM val.ParkingTransactions t
         WHERE t.TicketNumber = RetrieveProperties.TicketNumber))
  ORDER BY p.PropertyID $$;
CREATE OR REPLACE FUNCTION syst.RetrievePropertiesFromCentral()
RETURNS TABLE(PropertyID int, PropertyName text, URL text) LANGUAGE sql AS $$ SELECT * FROM syst.RetrieveProperties() $$;
CREATE OR REPLACE FUNCTION syst.RetrievePropertyByDeviceID(DeviceID int DEFAULT NULL)
RETURNS TABLE(PropertyID int, PropertyName text, URL text) LANGUAGE sql AS $$
  SELECT p.PropertyID, p.PropertyName, p.URL FROM syst.Properties p
  JOIN syst.Devices d ON d.PropertyID = p.PropertyID WHERE d.DeviceID = RetrievePropertyByDeviceID.DeviceID $$;
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteProperties(PropertyID int DEFAULT NULL, PropertyName text DEFAULT NULL,
  Url text DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; id int; p int := $1; nm text := $2; u text := $3;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Properties(PropertyName, URL, LastUpdateBy) VALUES (nm, u, UserName) RETURNING syst.Properties.PropertyID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Properties x SET PropertyName = coalesce(nm, x.PropertyName), URL = coalesce(u, x.URL), LastUpdateBy = UserName
    WHERE x.PropertyID = p;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Properties x WHERE x.PropertyID = p; GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeleteProperties', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, coalesce(id, p));
END $$;

-- ===== Guest ratings (RatingsDAL) ===================================================================
-- Answers the status row (with SendAlert), then for an alert: the alert row, its e-mail recipients
-- and the e-mail template. The active RATING alert fires when the rating is at or below its Threshold.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteRatings(RatingID bigint DEFAULT NULL, ParkingTransID bigint DEFAULT NULL,
  Rating int DEFAULT NULL, Module text DEFAULT NULL, Comments text DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, SendAlert boolean DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE n int := 0; id bigint := $1; al int; s syst.SaveResult;
  c0 refcursor := 'status'; c1 refcursor := 'alert'; c2 refcursor := 'recipients'; c3 refcursor := 'template';
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Ratings(ParkingTransID, Rating, Module, Comments, PropertyID) VALUES ($2, $3, $4, $5, $6)
    RETURNING syst.Ratings.RatingID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Ratings r SET ParkingTransID = $2, Rating = $3, Module = $4, Comments = $5 WHERE r.RatingID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.Ratings r WHERE r.RatingID = id; GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  IF Action IN (1, 2) AND n > 0 THEN
    SELECT a.AlertID INTO al FROM syst.Alerts a WHERE a.AlertKey = 'RATING' AND a.IsActive AND $3 <= a.Threshold
    ORDER BY a.AlertID LIMIT 1;
  END IF;
  s := CASE WHEN Action IN (1, 2, 3) THEN syst.SaveOk(n, id)
            ELSE syst.SaveError(50000, 'syst.AddUpdateOrDeleteRatings', 'Unknown action ' || Action) END;
  OPEN c0 FOR SELECT s.*, al IS NOT NULL AS SendAlert;
  RETURN NEXT c0;
  OPEN c1 FOR SELECT a.AlertID, a.AlertName, a.Threshold FROM syst.Alerts a WHERE a.AlertID = al;
  RETURN NEXT c1;
  OPEN c2 FOR SELECT r.EmailAddress, ar.SendByEmail FROM syst.AlertRecipients ar
    JOIN syst.Recipients r ON r.RecipientId = ar.RecipientId WHERE ar.AlertID = al ORDER BY r.RecipientId;
  RETURN NEXT c2;
  OPEN c3 FOR SELECT a.TemplateEmail, a.EmailSubject FROM syst.Alerts a WHERE a.AlertID = al;
  RETURN NEXT c3;
END $$;
-- The ratings of a parking transaction or of a ticket number.
CREATE OR REPLACE FUNCTION syst.RetrieveRating(ParkingTransID bigint DEFAULT NULL, TicketNumber text DEFAULT NULL)
RETURNS TABLE(RatingID bigint, ParkingTransID bigint, Rating int, Module text, Comments text) LANGUAGE sql AS $$
  SELECT r.RatingID, r.ParkingTransID, r.Rating, r.Module, r.Comments FROM syst.Ratings r
  WHERE (RetrieveRating.ParkingTransID IS NULL OR r.ParkingTransID = RetrieveRating.ParkingTransID)
    AND (RetrieveRating.TicketNumber IS NULL OR r.ParkingTransID IN (SELECT t.ParkingTransID FROM val.ParkingTransactions t
         WHERE t.TicketNumber = RetrieveRating.TicketNumber))
  ORDER BY r.RatingID $$;

-- ===== Alert recipients (RecipientDAL) ==============================================================
-- With an AlertId: the recipients of that alert, or with ReturnAllAndShowSelected all of them with
-- IsSelected telling which belong to it.
CREATE OR REPLACE FUNCTION syst.RetrieveRecipients(AlertId int DEFAULT NULL, DeviceID int DEFAULT NULL,
  RecipientId int DEFAULT NULL, ReturnAllAndShowSelected boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(RecipientId bigint, FullName text, EmailAddress text, PhoneNumber text, DeviceID int, IsSelected boolean,
  SendByEmail boolean, SendBySMS boolean) LANGUAGE sql AS $$
  SELECT r.RecipientId, r.FullName, r.EmailAddress, r.PhoneNumber, r.DeviceID, ar.AlertID IS NOT NULL,
         coalesce(ar.SendByEmail, false), coalesce(ar.SendBySMS, false)
  FROM syst.Recipients r LEFT JOIN syst.AlertRecipients ar ON ar.RecipientId = r.RecipientId AND ar.AlertID = RetrieveRecipients.AlertId
  WHERE (RetrieveRecipients.AlertId IS NULL OR ar.AlertID IS NOT NULL OR coalesce(RetrieveRecipients.ReturnAllAndShowSelected, false))
    AND (RetrieveRecipients.DeviceID IS NULL OR r.DeviceID = RetrieveRecipients.DeviceID)
    AND (RetrieveRecipients.RecipientId IS NULL OR r.RecipientId = RetrieveRecipients.RecipientId)
    AND (RetrieveRecipients.PropertyID IS NULL OR coalesce(r.PropertyID, 1) = RetrieveRecipients.PropertyID)
  ORDER BY r.RecipientId $$;
-- Answers 1 when a row was written (0 otherwise), and the new ID.
DO $$ BEGIN
  IF to_regtype('syst.recipientresult') IS NULL THEN CREATE TYPE syst.RecipientResult AS (Result int, Identity bigint); END IF;
END $$;
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteRecipient(RecipientId int DEFAULT NULL, FullName text DEFAULT NULL,
  EmailAddress text DEFAULT NULL, PhoneNumber text DEFAULT NULL, DeviceID int DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, Identity bigint DEFAULT NULL)
RETURNS SETOF syst.RecipientResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; id bigint := $1;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.Recipients(FullName, EmailAddress, PhoneNumber, DeviceID, PropertyID) VALUES ($2, $3, $4, $5, $6)
    RETURNING syst.Recipients.RecipientId INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Recipients r SET FullName = $2, EmailAddress = $3, PhoneNumber = $4, DeviceID = $5 WHERE r.RecipientId = id;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.AlertRecipients ar WHERE ar.RecipientId = id;
    DELETE FROM syst.Recipients r WHERE r.RecipientId = id; GET DIAGNOSTICS n = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT CASE WHEN n > 0 THEN 1 ELSE 0 END, id;
END $$;

-- ===== Service task schedules and status ============================================================
CREATE OR REPLACE FUNCTION syst.RetrieveServiceScheduleConfiguration() RETURNS SETOF syst.ServiceScheduleConfiguration
LANGUAGE sql AS $$ SELECT * FROM syst.ServiceScheduleConfiguration ORDER BY TaskID $$;
-- Action 1 adds the task's schedule (error 2627 when it exists), 2 updates it, 3 deletes it.
CREATE OR REPLACE FUNCTION syst.AddUpdateServiceScheduleConfiguration(TaskID text DEFAULT NULL,
  StartDateTime timestamp DEFAULT NULL, IsEnabled boolean DEFAULT NULL, IsDaily boolean DEFAULT NULL,
  EveryXMinutes int DEFAULT NULL, EveryXDays int DEFAULT NULL, IsWeekly boolean DEFAULT NULL, EveryXWeeks int DEFAULT NULL,
  OnSunday boolean DEFAULT NULL, OnMonday boolean DEFAULT NULL, OnTuesday boolean DEFAULT NULL,
  OnWednesday boolean DEFAULT NULL, OnThursday boolean DEFAULT NULL, OnFriday boolean DEFAULT NULL,
  OnSaturday boolean DEFAULT NULL, IsMonthly boolean DEFAULT NULL, EveryXMonths int DEFAULT NULL, MonthDay int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL, UserName text DEFAULT NULL,
  PropertyID int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; t text := $1;
BEGIN
  IF Action IN (1, 2) THEN
    IF Action = 1 AND EXISTS (SELECT 1 FROM syst.ServiceScheduleConfiguration s WHERE s.TaskID = t) THEN
      RETURN NEXT syst.SaveError(2627, 'syst.AddUpdateServiceScheduleConfiguration', 'Task ' || t || ' already has a schedule.');
      RETURN;
    END IF;
    DELETE FROM syst.ServiceScheduleConfiguration s WHERE s.TaskID = t;
    GET DIAGNOSTICS n = ROW_COUNT;
    IF Action = 1 OR n > 0 THEN
      INSERT INTO syst.ServiceScheduleConfiguration VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15,
        $16, $17, $18, $23, $22);
      n := 1;
    END IF;
  ELSIF Action = 3 THEN
    DELETE FROM syst.ServiceScheduleConfiguration s WHERE s.TaskID = t; GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateServiceScheduleConfiguration', 'Unknown action ' || Action); RETURN;
  END IF;
  RETURN NEXT syst.SaveOk(n, NULL);
END $$;
CREATE OR REPLACE FUNCTION syst.RetrieveServiceStatus(ServiceStatusID int DEFAULT NULL) RETURNS SETOF syst.ServiceStatus
LANGUAGE sql AS $$
  SELECT s.* FROM syst.ServiceStatus s WHERE RetrieveServiceStatus.ServiceStatusID IS NULL
    OR s.ServiceStatusID = RetrieveServiceStatus.ServiceStatusID ORDER BY s.ServiceStatusID $$;

-- ===== Sync (SyncDAL) ===============================================================================
-- An index set ("TableName", one row a table with records waiting), then one set a table with its
-- waiting records. UpdateSync marks the records handed out as synchronised.
CREATE OR REPLACE FUNCTION syst.RetrieveSyncTables(UpdateSync boolean DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor; t text; i int := 0; ids int[];
BEGIN
  SELECT array_agg(SyncID) INTO ids FROM syst.SyncRecords WHERE NOT IsSynced;
  c := 'sync_index';
  OPEN c FOR SELECT DISTINCT r.TableName AS "TableName" FROM syst.SyncRecords r WHERE r.SyncID = ANY(ids) ORDER BY 1;
  RETURN NEXT c;
  FOR t IN SELECT DISTINCT r.TableName FROM syst.SyncRecords r WHERE r.SyncID = ANY(ids) ORDER BY 1 LOOP
    i := i + 1; c := 'sync_' || i;
    OPEN c FOR SELECT r.SyncID, r.ClientID, r.TableName, r.RecordID, r.RecordData FROM syst.SyncRecords r
      WHERE r.SyncID = ANY(ids) AND r.TableName = t ORDER BY r.SyncID;
    RETURN NEXT c;
  END LOOP;
  IF coalesce(UpdateSync, false) THEN
    UPDATE syst.SyncRecords r SET IsSynced = true, SyncDateTime = localtimestamp WHERE r.SyncID = ANY(ids);
  END IF;
END $$;
-- The tables with sync records: how many wait and when the last one was synchronised.
CREATE OR REPLACE FUNCTION val.RetrieveTableSyncs()
RETURNS TABLE(TableName text, PendingRecords int, LastSyncDateTime timestamp) LANGUAGE sql AS $$
  SELECT r.TableName, (count(*) FILTER (WHERE NOT r.IsSynced))::int, max(r.SyncDateTime)
  FROM syst.SyncRecords r GROUP BY r.TableName ORDER BY 1 $$;
-- Loads records (ClientID, TableName, RecordID, RecordData) to be synchronised; answers them with their SyncID.
CREATE OR REPLACE FUNCTION dbo.LoadSync(LoadRecords jsonb DEFAULT NULL)
RETURNS TABLE(SyncID int, ClientID text, TableName text, RecordID text) LANGUAGE sql AS $$
  INSERT INTO syst.SyncRecords AS r (ClientID, TableName, RecordID, RecordData)
  SELECT e->>'ClientID', e->>'TableName', e->>'RecordID', e->>'RecordData'
  FROM jsonb_array_elements(coalesce(LoadRecords, '[]'::jsonb)) e
  RETURNING r.SyncID, r.ClientID, r.TableName, r.RecordID $$;
-- Marks the records (SyncID) confirmed by the central database; answers how many were marked.
CREATE OR REPLACE FUNCTION dbo.UpdateSyncRecords(UpdateSyncRecords jsonb DEFAULT NULL)
RETURNS TABLE(UpdatedRecords int) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  UPDATE syst.SyncRecords r SET IsSynced = true, SyncDateTime = localtimestamp
  WHERE NOT r.IsSynced AND r.SyncID IN (SELECT (e->>'SyncID')::int FROM jsonb_array_elements(coalesce($1, '[]'::jsonb)) e);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN QUERY SELECT n;
END $$;
-- Removes the waiting records of a client that repeat an earlier one (same table, record and data).
CREATE OR REPLACE FUNCTION ov.RemoveDuplicateRecords(ClientID text DEFAULT NULL)
RETURNS TABLE(RemovedRecords int) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  DELETE FROM syst.SyncRecords r WHERE r.ClientID = $1 AND NOT r.IsSynced AND EXISTS (SELECT 1 FROM syst.SyncRecords o
    WHERE o.ClientID = r.ClientID AND o.TableName = r.TableName AND o.RecordID IS NOT DISTINCT FROM r.RecordID
      AND o.RecordData IS NOT DISTINCT FROM r.RecordData AND NOT o.IsSynced AND o.SyncID < r.SyncID);
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN QUERY SELECT n;
END $$;

-- ===== Tuning, parking archive, backups, employee import (TunningDAL) ================================
CREATE OR REPLACE FUNCTION syst.Tuning() RETURNS TABLE(LogID int, Operation text, Detail text) LANGUAGE plpgsql AS $$
BEGIN
  ANALYZE syst.ConfigSystem; ANALYZE syst.Devices; ANALYZE syst.Users; ANALYZE val.ParkingTransactions;
  RETURN QUERY INSERT INTO syst.MaintenanceLog AS l (Operation, Detail)
    VALUES ('Tuning', 'Statistics updated') RETURNING l.LogID, l.Operation, l.Detail;
END $$;
-- Copies the parking transactions that match Condition (SQL text over val.ParkingTransactions p) to
-- the archive; with Move they also leave val.ParkingTransactions.
CREATE OR REPLACE FUNCTION syst.ArchiveRows(Condition text, Move boolean) RETURNS int LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  EXECUTE format('INSERT INTO val.ParkingTransactions_Archive(ParkingTransID, TicketNumber, ArrivalDateTime, PropertyID, RowData, MovedByRange)
    SELECT p.ParkingTransID, p.TicketNumber, p.ArrivalDateTime, p.PropertyID, to_jsonb(p), %L FROM val.ParkingTransactions p
    WHERE %s ON CONFLICT DO NOTHING', Move, Condition);
  GET DIAGNOSTICS n = ROW_COUNT;
  IF Move THEN
    DELETE FROM val.ParkingTransactions p USING val.ParkingTransactions_Archive a
    WHERE a.ParkingTransID = p.ParkingTransID AND a.MovedByRange;
  END IF;
  INSERT INTO syst.MaintenanceLog(Operation, Detail) VALUES ('Archive', n || ' transactions archived where ' || Condition);
  RETURN n;
END $$;
CREATE OR REPLACE FUNCTION syst.ArchiveParking(Condition text DEFAULT NULL) RETURNS TABLE(ArchivedRecords int) LANGUAGE sql AS $$
  SELECT syst.ArchiveRows(coalesce(nullif(Condition, ''), 'false'), false) $$;
-- Removes from val.ParkingTransactions the transactions ArchiveParking copied to the archive.
CREATE OR REPLACE FUNCTION syst.ArchiveParking_MoveData() RETURNS TABLE(MovedRecords int) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  DELETE FROM val.ParkingTransactions p USING val.ParkingTransactions_Archive a WHERE a.ParkingTransID = p.ParkingTransID;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN QUERY SELECT n;
END $$;
-- Moves the transactions that arrived before DateTimeLimit, or those of the ticket range; ExcludeCPV
-- keeps the contract parkers.
CREATE OR REPLACE FUNCTION syst.ArchiveParking_MoveData_ByRange(DateTimeLimit text DEFAULT NULL, BeginTicket text DEFAULT NULL,
  EndTicket text DEFAULT NULL, ExcludeCPV boolean DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(ArchivedRecords int) LANGUAGE sql AS $$
  SELECT syst.ArchiveRows(CASE WHEN DateTimeLimit IS NOT NULL THEN format('p.ArrivalDateTime < %L::timestamp', DateTimeLimit)
      ELSE format('p.TicketNumber BETWEEN %L AND %L', BeginTicket, EndTicket) END
    || CASE WHEN coalesce(ExcludeCPV, false) THEN ' AND NOT coalesce(p.IsContractParker, false)' ELSE '' END
    || CASE WHEN PropertyID IS NOT NULL THEN format(' AND coalesce(p.PropertyID, 1) = %s', PropertyID) ELSE '' END, true) $$;
-- Puts back the transactions moved by range.
CREATE OR REPLACE FUNCTION syst.ArchiveParking_MoveData_ByRange_Revert(PropertyID int DEFAULT NULL)
RETURNS TABLE(RestoredRecords int) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  WITH m AS (DELETE FROM val.ParkingTransactions_Archive a WHERE a.MovedByRange
               AND ($1 IS NULL OR coalesce(a.PropertyID, 1) = $1) RETURNING a.RowData)
  INSERT INTO val.ParkingTransactions SELECT (jsonb_populate_record(NULL::val.ParkingTransactions, m.RowData)).* FROM m;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN QUERY SELECT n;
END $$;
-- Records a backup of the database (a log backup with JustLog) under a file name in Directory.
CREATE OR REPLACE FUNCTION syst.DatabaseBackup_v1(Directory text DEFAULT NULL, JustLog boolean DEFAULT NULL,
  CurrentFileName text DEFAULT NULL)
RETURNS TABLE(CurrentFileName text) LANGUAGE sql AS $$
  INSERT INTO syst.DatabaseBackups AS b (FileName, Directory, IsLogBackup)
  VALUES (rtrim($1, '/\') || '/ALRIRIX_' || to_char(clock_timestamp(), 'YYYYMMDD_HH24MISS_US')
          || CASE WHEN coalesce($2, false) THEN '.trn' ELSE '.bak' END, $1, coalesce($2, false))
  RETURNING b.FileName $$;
CREATE OR REPLACE FUNCTION syst.DatabaseBackup_GetLastBackupFileName() RETURNS TABLE(FileName text) LANGUAGE sql AS $$
  SELECT b.FileName FROM syst.DatabaseBackups b ORDER BY b.BackupID DESC LIMIT 1 $$;
-- Field01 employee number, Field02 first name, Field03 last name, Field04 title: adds new numbers,
-- updates known ones.
CREATE OR REPLACE FUNCTION prk.ImportEmployees(EmployeesList jsonb DEFAULT NULL) RETURNS TABLE(ImportedRecords int)
LANGUAGE plpgsql AS $$
DECLARE n int := 0; e jsonb;
BEGIN
  FOR e IN SELECT * FROM jsonb_array_elements(coalesce($1, '[]'::jsonb)) LOOP
    CONTINUE WHEN coalesce(e->>'Field01', '') = '';
    UPDATE prk.Employees x SET FirstName = e->>'Field02', LastName = e->>'Field03', Title = e->>'Field04'
    WHERE x.EmployeeNumber = e->>'Field01';
    IF NOT FOUND THEN
      INSERT INTO prk.Employees(EmployeeNumber, FirstName, LastName, Title)
      VALUES (e->>'Field01', e->>'Field02', e->>'Field03', e->>'Field04');
    END IF;
    n := n + 1;
  END LOOP;
  RETURN QUERY SELECT n;
END $$;

-- ===== Users (UserDAL) ==============================================================================
CREATE OR REPLACE FUNCTION syst.RetrieveUsers(UserID int DEFAULT NULL, FilterFirstName text DEFAULT NULL,
  FilterLastName text DEFAULT NULL, FilterUserName text DEFAULT NULL, ActiveUsers boolean DEFAULT NULL,
  DisableUsers boolean DEFAULT NULL, PropertyID int DEFAULT NULL, ReturnAllUsers boolean DEFAULT NULL)
RETURNS SETOF syst.Users LANGUAGE sql AS $$
  SELECT u.* FROM syst.Users u
  WHERE ($1 IS NULL OR u.UserID = $1) AND ($2 IS NULL OR u.FirstName ILIKE $2 || '%')
    AND ($3 IS NULL OR u.LastName ILIKE $3 || '%') AND ($4 IS NULL OR u.Username ILIKE $4 || '%')
    AND ($7 IS NULL OR coalesce(u.PropertyID, 1) = $7)
    AND (coalesce($8, false) OR (coalesce($5, false) = coalesce($6, false))
      OR (coalesce($5, false) AND coalesce(u.Status, 'Active') <> 'Disabled')
      OR (coalesce($6, false) AND u.Status = 'Disabled'))
  ORDER BY u.UserID $$;
CREATE OR REPLACE FUNCTION syst.RetrieveUserByUsername(Username text DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS SETOF syst.Users LANGUAGE sql AS $$
  SELECT u.* FROM syst.Users u WHERE lower(u.Username) = lower($1) AND ($2 IS NULL OR coalesce(u.PropertyID, 1) = $2)
  ORDER BY u.UserID $$;
-- Action 1 adds, 2 updates, 3 deletes a user. An e-mail address in use fails as a duplicate key (or,
-- when its user is disabled, as such); an employee may belong to one user only. The lists replace
-- the user's additional access of that kind.
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteUser(UserID int DEFAULT NULL, UpdatePassword boolean DEFAULT NULL,
  PasswordExpirationDays int DEFAULT NULL, UserProfileID int DEFAULT NULL, EmployeeID int DEFAULT NULL,
  FirstName text DEFAULT NULL, LastName text DEFAULT NULL, Username text DEFAULT NULL, Password text DEFAULT NULL,
  PWD text DEFAULT NULL, PermissionsList jsonb DEFAULT NULL, ReportsList jsonb DEFAULT NULL, DiscountsList jsonb DEFAULT NULL,
  DiscountReasonsList jsonb DEFAULT NULL, RatesList jsonb DEFAULT NULL, UserAccessApplicationList jsonb DEFAULT NULL,
  UserAccessReportList jsonb DEFAULT NULL, DomainAccount text DEFAULT NULL, UserNameAction text DEFAULT NULL,
  EmailAddress text DEFAULT NULL, PhoneNumber text DEFAULT NULL, Address1 text DEFAULT NULL, Address2 text DEFAULT NULL,
  Address3 text DEFAULT NULL, Status text DEFAULT NULL, LogonAttempts int DEFAULT NULL, PropertyID int DEFAULT NULL,
  Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; id int := $1; other syst.Users; pw boolean := coalesce($2, false) AND $10 IS NOT NULL;
BEGIN
  IF Action IN (1, 2) THEN
    SELECT * INTO other FROM syst.Users u WHERE lower(u.EmailAddress) = lower($20) AND u.UserID IS DISTINCT FROM id LIMIT 1;
    IF FOUND THEN
      RETURN NEXT syst.SaveError(CASE WHEN other.Status = 'Disabled' THEN 50000 ELSE 2601 END, 'syst.AddUpdateOrDeleteUser',
        CASE WHEN other.Status = 'Disabled' THEN 'User Already created current status disable'
             ELSE 'Cannot insert duplicate key row in object ''syst.Users'' with unique index ''IX_Users''.' END);
      RETURN;
    END IF;
    IF $5 IS NOT NULL AND EXISTS (SELECT 1 FROM syst.Users u WHERE u.EmployeeID = $5 AND u.UserID IS DISTINCT FROM id) THEN
      RETURN NEXT syst.SaveError(50001, 'syst.AddUpdateOrDeleteUser', 'Employee Already assigned'); RETURN;
    END IF;
  END IF;
  IF Action = 1 THEN
    INSERT INTO syst.Users(UserProfileID, EmployeeID, FirstName, LastName, Username, PWD, PasswordExpirationDate,
      DomainAccount, EmailAddress, PhoneNumber, Address1, Address2, Address3, Status, LogonAttempts, CreatedBy, PropertyID)
    VALUES ($4, $5, $6, $7, $8, $10, CASE WHEN pw THEN localtimestamp + make_interval(days => coalesce($3, 0)) END,
      $18, $20, $21, $22, $23, $24, coalesce($25, 'Active'), coalesce($26, 0), $19, $27)
    RETURNING syst.Users.UserID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.Users u SET UserProfileID = coalesce($4, u.UserProfileID), EmployeeID = $5,
      FirstName = coalesce($6, u.FirstName), LastName = coalesce($7, u.LastName), Username = coalesce($8, u.Username),
      PWD = CASE WHEN pw THEN $10 ELSE u.PWD END,
      PasswordExpirationDate = CASE WHEN pw THEN localtimestamp + make_interval(days => coalesce($3, 0)) ELSE u.PasswordExpirationDate END,
      DomainAccount = coalesce($18, u.DomainAccount), EmailAddress = coalesce($20, u.EmailAddress),
      PhoneNumber = coalesce($21, u.PhoneNumber), Address1 = coalesce($22, u.Address1), Address2 = coalesce($23, u.Address2),
      Address3 = coalesce($24, u.Address3), Status = coalesce($25, u.Status), LogonAttempts = coalesce($26, u.LogonAttempts),
      LastUpdateBy = $19
    WHERE u.UserID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.AccessItems i WHERE i.OwnerType = 'U' AND i.OwnerID = id;
    DELETE FROM syst.Users u WHERE u.UserID = id; GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeleteUser', 'Unknown action ' || Action); RETURN;
  END IF;
  IF Action IN (1, 2) AND n > 0 THEN
    PERFORM syst.SetAccessItems('U', id, 'PERMISSION', $11), syst.SetAccessItems('U', id, 'REPORT', $12),
      syst.SetAccessItems('U', id, 'DISCOUNT', $13), syst.SetAccessItems('U', id, 'REASON', $14),
      syst.SetAccessItems('U', id, 'RATE', $15), syst.SetAccessItems('U', id, 'APPLICATION', $16),
      syst.SetAccessItems('U', id, 'ACCESSREPORT', $17);
  END IF;
  RETURN NEXT syst.SaveOk(n, id);
END $$;
-- Logs a failed log-in and counts it on the user.
CREATE OR REPLACE FUNCTION syst.AddUserFailedAttempts(UserID int DEFAULT NULL, UserName text DEFAULT NULL,
  Reason text DEFAULT NULL, RowCount int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE id int := coalesce($1, (SELECT u.UserID FROM syst.Users u WHERE lower(u.Username) = lower($2) ORDER BY 1 LIMIT 1));
BEGIN
  INSERT INTO syst.UserFailedAttempts(UserID, UserName, Reason) VALUES (id, $2, $3);
  UPDATE syst.Users u SET LogonAttempts = coalesce(u.LogonAttempts, 0) + 1 WHERE u.UserID = id;
  RETURN NEXT syst.SaveOk(1, NULL);
END $$;
-- True when the user reaches the discount, permission or rate through the profile or as additional access.
CREATE OR REPLACE FUNCTION syst.CheckAccessByUserID(UserID int DEFAULT NULL, DiscountID int DEFAULT NULL,
  PermissionID int DEFAULT NULL, RateID int DEFAULT NULL)
RETURNS TABLE(HasAccess boolean) LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM syst.UserAccess($1, CASE WHEN $2 IS NOT NULL THEN 'DISCOUNT' WHEN $3 IS NOT NULL THEN 'PERMISSION'
    ELSE 'RATE' END) a WHERE a.ItemID = coalesce($2, $3, $4) AND a.AccessLevel > 0) $$;

-- ===== User profiles (UserProfileDAL) ===============================================================
CREATE OR REPLACE FUNCTION syst.RetrieveUserProfiles(UserProfileID int DEFAULT NULL, PropertyID int DEFAULT NULL)
RETURNS TABLE(UserProfileID int, UserProfileDesc text) LANGUAGE sql AS $$
  SELECT p.UserProfileID, p.UserProfileDesc FROM syst.UserProfiles p
  WHERE ($1 IS NULL OR p.UserProfileID = $1) AND ($2 IS NULL OR coalesce(p.PropertyID, 1) = $2) ORDER BY 1 $$;
CREATE OR REPLACE FUNCTION syst.AddUpdateOrDeleteUserProfile(UserProfileID int DEFAULT NULL, UserName text DEFAULT NULL,
  UserProfileDesc text DEFAULT NULL, PermissionsList jsonb DEFAULT NULL, ReportsList jsonb DEFAULT NULL,
  DiscountsList jsonb DEFAULT NULL, RatesList jsonb DEFAULT NULL, DiscountReasonsList jsonb DEFAULT NULL,
  PropertyID int DEFAULT NULL, Action int DEFAULT NULL, RowCount int DEFAULT NULL, Identity int DEFAULT NULL)
RETURNS SETOF syst.SaveResult LANGUAGE plpgsql AS $$
DECLARE n int := 0; id int := $1;
BEGIN
  IF Action = 1 THEN
    INSERT INTO syst.UserProfiles(UserProfileDesc, PropertyID, LastUpdateBy) VALUES ($3, $9, $2)
    RETURNING syst.UserProfiles.UserProfileID INTO id;
    n := 1;
  ELSIF Action = 2 THEN
    UPDATE syst.UserProfiles p SET UserProfileDesc = coalesce($3, p.UserProfileDesc), LastUpdateBy = $2 WHERE p.UserProfileID = id;
    GET DIAGNOSTICS n = ROW_COUNT;
  ELSIF Action = 3 THEN
    DELETE FROM syst.AccessItems i WHERE i.OwnerType = 'P' AND i.OwnerID = id;
    DELETE FROM syst.UserProfiles p WHERE p.UserProfileID = id; GET DIAGNOSTICS n = ROW_COUNT;
  ELSE
    RETURN NEXT syst.SaveError(50000, 'syst.AddUpdateOrDeleteUserProfile', 'Unknown action ' || Action); RETURN;
  END IF;
  IF Action IN (1, 2) AND n > 0 THEN
    PERFORM syst.SetAccessItems('P', id, 'PERMISSION', $4), syst.SetAccessItems('P', id, 'REPORT', $5),
      syst.SetAccessItems('P', id, 'DISCOUNT', $6), syst.SetAccessItems('P', id, 'RATE', $7),
      syst.SetAccessItems('P', id, 'REASON', $8);
  END IF;
  RETURN NEXT syst.SaveOk(n, id);
END $$;
