-- CabineTRACK database: stored procedures (T-SQL, batches split by GO).
-- The four cabinetrack station writers do their work under SET NOCOUNT ON and end with one counted statement that
-- logs a failure to tLog: it touches no row on success, so the caller's ExecuteNonQuery() = 0.

-- The station that holds this token.
CREATE PROCEDURE dbo.CabineTRACK_GetSetting
    @AuthToken nvarchar(100)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT * FROM dbo.StationConfig WHERE AuthToken = @AuthToken;
END
GO

-- Saves a station by serial number: updates the known one, adds an unknown one.
CREATE PROCEDURE dbo.Stations_upd
    @name nvarchar(50),
    @serial_number nvarchar(50),
    @last_auth datetime,
    @activation_key nvarchar(1300),
    @ip_address nvarchar(50)
AS
BEGIN
    UPDATE dbo.StationConfig SET Name = @name, AuthTimestamp = @last_auth, ActivationKey = @activation_key, IPAddress = COALESCE(@ip_address, '')
        WHERE SerialNumber = @serial_number;
    INSERT INTO dbo.StationConfig (Name, SerialNumber, IPAddress, AuthTimestamp, ActivationKey, CreationDate)
        SELECT @name, @serial_number, COALESCE(@ip_address, ''), @last_auth, @activation_key, GETDATE()
        WHERE NOT EXISTS (SELECT 1 FROM dbo.StationConfig WHERE SerialNumber = @serial_number);
END
GO

-- The station that holds this activation key (AuthenticateStation passes the key as @AuthToken).
CREATE PROCEDURE cabinetrack.prGetAuthenticatedStationMaster
    @AuthToken nvarchar(1300)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT Name, SerialNumber, IPAddress, StationNumber, AuthToken, AuthTimestamp, ActivationKey, LicenseKey
        FROM dbo.StationConfig WHERE ActivationKey = @AuthToken;
END
GO

-- The authentication: the station's address, token and token time.
CREATE PROCEDURE cabinetrack.prActivateStationMaster
    @IPAddress nvarchar(50),
    @AuthToken nvarchar(100),
    @AuthTimestamp datetime,
    @SerialNumber nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.StationConfig SET IPAddress = COALESCE(@IPAddress, ''), AuthToken = @AuthToken, AuthTimestamp = @AuthTimestamp
        WHERE SerialNumber = @SerialNumber;
    SET NOCOUNT OFF;
    INSERT INTO dbo.tLog (Timestamp, Level, Message)
        SELECT GETDATE(), 2, N'prActivateStationMaster: no station with this serial number'
        WHERE NOT EXISTS (SELECT 1 FROM dbo.StationConfig WHERE SerialNumber = @SerialNumber);
END
GO

-- The disconnect: the token is cleared, the time kept.
CREATE PROCEDURE cabinetrack.prUpdateAuthToken
    @AuthTimestamp datetime,
    @SerialNumber nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.StationConfig SET AuthToken = NULL, AuthTimestamp = @AuthTimestamp WHERE SerialNumber = @SerialNumber;
    SET NOCOUNT OFF;
    INSERT INTO dbo.tLog (Timestamp, Level, Message)
        SELECT GETDATE(), 2, N'prUpdateAuthToken: no station with this serial number'
        WHERE NOT EXISTS (SELECT 1 FROM dbo.StationConfig WHERE SerialNumber = @SerialNumber);
END
GO

-- The log-on: the station takes its station number.
CREATE PROCEDURE cabinetrack.prDeactivateStationMaster
    @StationNumber int,
    @SerialNumber nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.StationConfig SET StationNumber = @StationNumber WHERE SerialNumber = @SerialNumber;
    SET NOCOUNT OFF;
    INSERT INTO dbo.tLog (Timestamp, Level, Message)
        SELECT GETDATE(), 2, N'prDeactivateStationMaster: no station with this serial number'
        WHERE NOT EXISTS (SELECT 1 FROM dbo.StationConfig WHERE SerialNumber = @SerialNumber);
END
GO

-- The log-off: the station number goes back to 0.
CREATE PROCEDURE cabinetrack.prDeleteStationMaster
    @SerialNumber nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.StationConfig SET StationNumber = 0 WHERE SerialNumber = @SerialNumber;
    SET NOCOUNT OFF;
    INSERT INTO dbo.tLog (Timestamp, Level, Message)
        SELECT GETDATE(), 2, N'prDeleteStationMaster: no station with this serial number'
        WHERE NOT EXISTS (SELECT 1 FROM dbo.StationConfig WHERE SerialNumber = @SerialNumber);
END
GO

CREATE PROCEDURE dbo.AddStation
    @Name nvarchar(50),
    @SerialNumber nvarchar(50),
    @ActivationKey nvarchar(1300),
    @LicenseKey nvarchar(1300),
    @CreationDate datetime
AS
BEGIN
    INSERT INTO dbo.StationConfig (Name, SerialNumber, ActivationKey, LicenseKey, CreationDate)
        VALUES (@Name, @SerialNumber, @ActivationKey, @LicenseKey, @CreationDate);
END
GO

CREATE PROCEDURE dbo.UpdateStationByActivationKey
    @LicenseKey nvarchar(1300),
    @ActivationKey nvarchar(1300)
AS
BEGIN
    UPDATE dbo.StationConfig SET LicenseKey = @LicenseKey WHERE ActivationKey = @ActivationKey;
END
GO

CREATE PROCEDURE dbo.DeleteStation
    @ActivationKey nvarchar(1300)
AS
BEGIN
    DELETE FROM dbo.StationConfig WHERE ActivationKey = @ActivationKey;
END
GO

CREATE PROCEDURE dbo.ClearAuthToken
    @SerialNumber nvarchar(50)
AS
BEGIN
    UPDATE dbo.StationConfig SET AuthToken = NULL WHERE SerialNumber = @SerialNumber;
END
GO

-- A scan of a bar code at a station, once.
CREATE PROCEDURE dbo.InsertInterfaceBarcodeNoDupes
    @Bar_Code nvarchar(50),
    @StationNum int,
    @Bar_Code2 nvarchar(50),
    @visualind nvarchar(50),
    @Scan_Date datetime,
    @Result nvarchar(50),
    @SPart nvarchar(50),
    @tag_id nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO dbo.tInterfaceBarcode (Bar_Code, StationNum, Bar_Code2, visualind, Scan_Date, Result, SPart, tag_id)
        SELECT @Bar_Code, @StationNum, @Bar_Code2, @visualind, @Scan_Date, @Result, @SPart, @tag_id
        WHERE NOT EXISTS (SELECT 1 FROM dbo.tInterfaceBarcode
            WHERE Bar_Code = @Bar_Code AND StationNum = @StationNum AND Scan_Date = @Scan_Date AND tag_id = @tag_id);
END
GO

-- A tag observation's reason, once.
CREATE PROCEDURE dbo.InsertInterfaceReasonNoDupes
    @Bar_Code nvarchar(50),
    @Scan_Date datetime,
    @Scan_Time nvarchar(50),
    @visualind nvarchar(50),
    @StationNum int,
    @Manual_Override int,
    @Calibrate nvarchar(50),
    @Err_Process nvarchar(50),
    @Bar_Code2 nvarchar(50),
    @tag_id nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO dbo.tInterfaceReason (Bar_Code, Scan_Date, Scan_Time, visualind, StationNum, Manual_Override, Calibrate, Err_Process, Bar_Code2, tag_id)
        SELECT @Bar_Code, @Scan_Date, @Scan_Time, @visualind, @StationNum, @Manual_Override, @Calibrate, @Err_Process, @Bar_Code2, @tag_id
        WHERE NOT EXISTS (SELECT 1 FROM dbo.tInterfaceReason
            WHERE Bar_Code = @Bar_Code AND Scan_Date = @Scan_Date AND Scan_Time = @Scan_Time AND StationNum = @StationNum
                AND Manual_Override = @Manual_Override AND tag_id = @tag_id);
END
GO

-- Counts a post for the station and keeps the flags of the last one.
CREATE PROCEDURE dbo.spPostCountWrite
    @StationRef bigint,
    @ConsolidateByBIN bit,
    @ConsolidateBinSequence bit,
    @ConsolidateBySku bit,
    @ConsolidateByLot bit,
    @ConsolidateByTagFlag bit
AS
BEGIN
    -- The station's one post count row is counted, updated or added, so the caller's ExecuteNonQuery() > 0.
    UPDATE dbo.tPostCount SET PostCount = PostCount + 1, ConsolidateByBIN = @ConsolidateByBIN, ConsolidateBinSequence = @ConsolidateBinSequence,
            ConsolidateBySku = @ConsolidateBySku, ConsolidateByLot = @ConsolidateByLot, ConsolidateByTagFlag = @ConsolidateByTagFlag, LastPost = GETDATE()
        WHERE StationRef = @StationRef;
    INSERT INTO dbo.tPostCount (StationRef, ConsolidateByBIN, ConsolidateBinSequence, ConsolidateBySku, ConsolidateByLot, ConsolidateByTagFlag, PostCount, LastPost)
        SELECT @StationRef, @ConsolidateByBIN, @ConsolidateBinSequence, @ConsolidateBySku, @ConsolidateByLot, @ConsolidateByTagFlag, 1, GETDATE()
        WHERE NOT EXISTS (SELECT 1 FROM dbo.tPostCount WHERE StationRef = @StationRef);
END
GO
