-- The instrument database of the SQL Server stand-in: made by the stand-in on its first start.
-- Tables and columns that the program reads and writes, a few seed rows and the instrument's own procedures.

CREATE TABLE TblSystemParameter (
    HostMode INT, InstrumentPortNo INT, ConsumablePrompt BIT, PromptDays INT, SBarcode BIT, RBarcode BIT, BackupMode INT,
    PatientReport INT, BackupInterval INT, StartupForm INT, LaboratoryName NVARCHAR(100), LaboratoryAddress1 NVARCHAR(100),
    LaboratoryAddress2 NVARCHAR(100), ConfirmationMessages BIT, ClearScreenUponSave BIT, ISE TINYINT, DefaultLanguage INT,
    OpenChannelTest BIT, CurrentGroupNo INT, FlexMode BIT, MinusData BIT, MultiRule BIT, CellBlankMin FLOAT, CellBlankMax FLOAT,
    RCTTempFactor FLOAT, RCTTempRange FLOAT, RGTTempFactor FLOAT, RGTTempRange FLOAT, DefaultPrintingMode INT, ExtraPolval FLOAT,
    ControlOption INT, ContainerType INT, LiISE BIT, ClotYN BIT, ClotOption INT
)
CREATE TABLE TblInstruments (
    InstrumentId INT NOT NULL, InstrumentName NVARCHAR(50), InstrumentValid BIT, SamplePositions INT, StandardDiskPositions INT,
    ReagentPositions INT, StandardPositions INT, BlankPositions INT, ControlPositions INT, ISECalibPositions INT, CycleTime INT,
    RGTrays INT, ReagentTypes SMALLINT, Cuvettes INT, InstrumentCRUs INT, InstrumentCRUARMs INT, R2DispensingCycle INT,
    InstrumentDilutionType INT, ProbeAspirationVolume FLOAT, R1MinValue INT, R1MaxValue INT, R2MinValue INT, R2MaxValue INT,
    R2StirCycle INT, R3MinValue INT, R3MaxValue INT, PostDilutionVolumeRatio FLOAT, MinimumAbs FLOAT, MaximumAbs FLOAT,
    ReactionVolMin INT, ReactionVolMax INT, SIIndex INT, SampleVolMin INT, SampleVolMax INT, SampleVolMaxDil INT, AutoStartup BIT,
    TwinRGT BIT, InstrumentArms INT, RgtAbsYN BIT, AutoSpan BIT, ISE TINYINT
)
CREATE TABLE TblTest (
    TestCode INT IDENTITY(1,1) PRIMARY KEY,
    TestName NVARCHAR(50) NOT NULL,
    TestReportName NVARCHAR(50),
    TestHostName NVARCHAR(10),
    UnitCode INT,
    TestType CHAR(1),
    ReagentsUsed INT,
    SampleVolumeType CHAR(1),
    CurveCode INT,
    TestReplicates INT,
    StdReplicates INT,
    ControlReplicates INT,
    M1Start INT,
    M1End INT,
    M2Start INT,
    M2End INT,
    FlexM2Start INT,
    FlexM2End INT,
    Wavelength1 INT,
    Wavelength2 INT,
    MethodCode INT,
    ProzoneValue INT,
    ProzoneDirection INT,
    AbsPerMinute FLOAT,
    ControlInterval INT,
    DecimalPlaces INT,
    TechnicalMin FLOAT,
    TechnicalMax FLOAT,
    LinearityLimit INT,
    CoefficientA FLOAT,
    CoefficientB FLOAT,
    DisplaySequence INT,
    ProcessSequence INT,
    ControlValid BIT,
    OpenChannelTest BIT,
    TestValid BIT,
    ReactionAbsDirection INT,
    ReactionAbsLimit DECIMAL(10,4),
    AcceptableLimit INT,
    DuplicateLimit INT,
    CalibExpiryDays INT,
    LastCalibCode INT,
    ControlIntCount INT,
    RgtAbsMin DECIMAL(10,4),
    RgtAbsMax DECIMAL(10,4),
    AutoRerun BIT,
    RID1 INT,
    RID2 INT,
    RID3 INT,
    RID4 INT,
    ReagentCode INT,
    CalibFlag CHAR(1),
    OnlineCalib BIT,
    CuvetteWash BIT,
    NoOfTestsLowVol INT,
    SplDiluent BIT,
    TestParaVerNo NVARCHAR(20),
    ModifiedBy INT
)
CREATE TABLE TblTestInit (
    TestCode INT NOT NULL,
    TestName NVARCHAR(50) NOT NULL,
    TestReportName NVARCHAR(50),
    TestHostName NVARCHAR(10),
    UnitCode INT,
    TestType CHAR(1),
    ReagentsUsed INT,
    SampleVolumeType CHAR(1),
    CurveCode INT,
    TestReplicates INT,
    StdReplicates INT,
    ControlReplicates INT,
    M1Start INT,
    M1End INT,
    M2Start INT,
    M2End INT,
    FlexM2Start INT,
    FlexM2End INT,
    Wavelength1 INT,
    Wavelength2 INT,
    MethodCode INT,
    ProzoneValue INT,
    ProzoneDirection INT,
    AbsPerMinute FLOAT,
    ControlInterval INT,
    DecimalPlaces INT,
    TechnicalMin FLOAT,
    TechnicalMax FLOAT,
    LinearityLimit INT,
    CoefficientA FLOAT,
    CoefficientB FLOAT,
    DisplaySequence INT,
    ProcessSequence INT,
    ControlValid BIT,
    OpenChannelTest BIT,
    TestValid BIT,
    ReactionAbsDirection INT,
    ReactionAbsLimit DECIMAL(10,4),
    AcceptableLimit INT,
    DuplicateLimit INT,
    CalibExpiryDays INT,
    LastCalibCode INT,
    ControlIntCount INT,
    RgtAbsMin DECIMAL(10,4),
    RgtAbsMax DECIMAL(10,4),
    AutoRerun BIT,
    RID1 INT,
    RID2 INT,
    RID3 INT,
    RID4 INT,
    ReagentCode INT,
    CalibFlag CHAR(1),
    OnlineCalib BIT,
    CuvetteWash BIT,
    NoOfTestsLowVol INT,
    SplDiluent BIT,
    TestParaVerNo NVARCHAR(20),
    ModifiedBy INT
)
CREATE TABLE TblTestVolumes (
    TestCode INT NOT NULL,
    SampleTypeCode INT NOT NULL,
    SampleVolumeNormal DECIMAL(6,1),
    SampleVolumeIncre DECIMAL(6,1),
    SampleVolumeDecre DECIMAL(6,1),
    StandardVolume DECIMAL(6,1),
    Reagent1Volume INT,
    Reagent2Volume INT,
    Reagent3Volume INT,
    Reagent4Volume INT,
    DiluentRatioNormal DECIMAL(6,1),
    DiluentRatioIncre DECIMAL(6,1),
    DiluentRatioDecre DECIMAL(6,1),
    DiluentRatioStandard DECIMAL(6,1),
    R1StirrerSpeed INT,
    R2StirrerSpeed INT,
    R3StirrerSpeed INT,
    R4StirrerSpeed INT,
    DilForCalib BIT,
    CreatedOn DATETIME,
    ModifiedOn DATETIME,
    ModifiedBy INT
)
CREATE TABLE TblTestVolumesInit (
    TestCode INT NOT NULL,
    SampleTypeCode INT NOT NULL,
    SampleVolumeNormal DECIMAL(6,1),
    SampleVolumeIncre DECIMAL(6,1),
    SampleVolumeDecre DECIMAL(6,1),
    StandardVolume DECIMAL(6,1),
    Reagent1Volume INT,
    Reagent2Volume INT,
    Reagent3Volume INT,
    Reagent4Volume INT,
    DiluentRatioNormal DECIMAL(6,1),
    DiluentRatioIncre DECIMAL(6,1),
    DiluentRatioDecre DECIMAL(6,1),
    DiluentRatioStandard DECIMAL(6,1),
    R1StirrerSpeed INT,
    R2StirrerSpeed INT,
    R3StirrerSpeed INT,
    R4StirrerSpeed INT,
    DilForCalib BIT,
    CreatedOn DATETIME,
    ModifiedOn DATETIME,
    ModifiedBy INT
)
CREATE TABLE TblTestReferenceRanges (
    TestCode INT NOT NULL,
    RangeCode INT NOT NULL,
    Gender INT NOT NULL,
    SampleTypeCode INT NOT NULL,
    MinRange DECIMAL(12,4),
    MaxRange DECIMAL(12,4),
    BufferMin DECIMAL(12,4),
    BufferMax DECIMAL(12,4),
    PanicMin DECIMAL(12,4),
    PanicMax DECIMAL(12,4),
    ModifiedBy INT
)
CREATE TABLE TblTestReferenceRangesInit (
    TestCode INT NOT NULL,
    RangeCode INT NOT NULL,
    Gender INT NOT NULL,
    SampleTypeCode INT NOT NULL,
    MinRange DECIMAL(12,4),
    MaxRange DECIMAL(12,4),
    BufferMin DECIMAL(12,4),
    BufferMax DECIMAL(12,4),
    PanicMin DECIMAL(12,4),
    PanicMax DECIMAL(12,4),
    ModifiedBy INT
)
CREATE TABLE TblUnits (UnitCode INT IDENTITY(1,1) PRIMARY KEY, UnitName NVARCHAR(20) NOT NULL, UnitValid BIT)
CREATE TABLE TblCalibCurves (CurveCode INT NOT NULL, CurveName NVARCHAR(50), CurveValid BIT)
CREATE TABLE TblWavelengths (Wavelength INT NOT NULL)
CREATE TABLE TblSampleTypes (SampleTypeCode INT NOT NULL, SampleTypeName NVARCHAR(50))
CREATE TABLE TblReferenceRangeTypes (RangeCode INT NOT NULL, RangeName NVARCHAR(50))
CREATE TABLE TblConsumableType (ConsumableTypeCode INT NOT NULL, ConsumableTypeName NVARCHAR(50), ConsumableTypeValid BIT)
CREATE TABLE TblConsumable (
    ConsumableCode INT IDENTITY(1,1) PRIMARY KEY, ConsumableName NVARCHAR(50) NOT NULL, ConsumableTypeCode INT NOT NULL,
    ReagentCode INT, ManufacturerName NVARCHAR(50), ConsumableValid BIT, ModifiedBy INT
)
CREATE TABLE TblConsumableLot (LotCode INT IDENTITY(1,1) PRIMARY KEY, ConsumableCode INT NOT NULL, LotNo NVARCHAR(20) NOT NULL, ExpiryDate DATETIME, ModifiedBy INT)
CREATE TABLE TblConsumableTestExpiry (
    LotCode INT NOT NULL, TestCode INT NOT NULL, TargetValues DECIMAL(12,3), SD FLOAT, CV FLOAT, ControlLevel INT, ModifiedBy INT
)
CREATE TABLE TblConsumableRgtTypeMst (RID INT IDENTITY(1,1) PRIMARY KEY, ConsumableCode INT NOT NULL, ReagentType INT NOT NULL, ISValid BIT)
CREATE TABLE TblTestRgtUsedMst (TestCode INT NOT NULL, RID INT NOT NULL)
GO

INSERT INTO TblSystemParameter (HostMode, ISE, LaboratoryName, DefaultLanguage) VALUES (0, 0, N'Laboratory', 0)
INSERT INTO TblInstruments (InstrumentId, InstrumentName, InstrumentValid, ReagentTypes, R2DispensingCycle, ProbeAspirationVolume,
    R1MinValue, R1MaxValue, R2MinValue, R2MaxValue, R3MinValue, R3MaxValue, ReactionVolMin, ReactionVolMax,
    SampleVolMin, SampleVolMax, SampleVolMaxDil, ISE)
    VALUES (1, N'Analyser 1', 1, 2, 10, 0.5, 20, 350, 10, 200, 10, 150, 180, 550, 2, 35, 20, 0)
INSERT INTO TblUnits (UnitName, UnitValid) VALUES (N'mg/dL', 1)
INSERT INTO TblUnits (UnitName, UnitValid) VALUES (N'mmol/L', 1)
INSERT INTO TblUnits (UnitName, UnitValid) VALUES (N'U/L', 1)
INSERT INTO TblWavelengths (Wavelength) VALUES (340)
INSERT INTO TblWavelengths (Wavelength) VALUES (405)
INSERT INTO TblWavelengths (Wavelength) VALUES (505)
INSERT INTO TblWavelengths (Wavelength) VALUES (546)
INSERT INTO TblWavelengths (Wavelength) VALUES (578)
INSERT INTO TblWavelengths (Wavelength) VALUES (630)
INSERT INTO TblCalibCurves (CurveCode, CurveName, CurveValid) VALUES (1, N'Linear', 1)
INSERT INTO TblCalibCurves (CurveCode, CurveName, CurveValid) VALUES (2, N'Two Point', 1)
INSERT INTO TblCalibCurves (CurveCode, CurveName, CurveValid) VALUES (3, N'K Factor', 1)
INSERT INTO TblCalibCurves (CurveCode, CurveName, CurveValid) VALUES (4, N'Cubic Spline', 1)
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (1, N'Serum')
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (2, N'Plasma')
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (3, N'Urine')
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (4, N'CSF')
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (5, N'Whole Blood')
INSERT INTO TblSampleTypes (SampleTypeCode, SampleTypeName) VALUES (6, N'Other')
INSERT INTO TblReferenceRangeTypes (RangeCode, RangeName) VALUES (1, N'Normal')
INSERT INTO TblReferenceRangeTypes (RangeCode, RangeName) VALUES (2, N'Paediatric')
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (0, N'Blank', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (1, N'Reagent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (2, N'Standard', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (3, N'Calibrator', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (4, N'Controls', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (5, N'Diluent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (6, N'Wash Solution', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (7, N'SI Reagent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (8, N'Urine Diluent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (9, N'Serum Diluent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (10, N'Urine ISE Diluent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (11, N'Positive Detergent', 1)
INSERT INTO TblConsumableType (ConsumableTypeCode, ConsumableTypeName, ConsumableTypeValid) VALUES (13, N'Serum ISE Diluent', 1)
GO


-- Mode M updates the test's details in TblTest; a changed curve ('Y') marks it for recalibration.
CREATE PROCEDURE StpInsertTestDetails
    @ChrLocMode CHAR(1),
    @IntLocTestCode INT,
    @StrLocTstName NVARCHAR(50),
    @StrLocTstRptName NVARCHAR(50),
    @StrLocTstHstName NVARCHAR(10),
    @StrLocTstUnit NVARCHAR(20),
    @ChrLocTstType CHAR(1),
    @IntLocCurveCode INT,
    @IntLocTstReplicates INT,
    @IntLocStdReplicates INT,
    @IntLocCntrlReplicates INT,
    @IntLocM1Start INT,
    @IntLocM1End INT,
    @IntLocM2Start INT,
    @IntLocM2End INT,
    @IntLocFlexM2Start INT,
    @IntLocFlexM2End INT,
    @IntLocWavelength1 INT,
    @IntLocWavelength2 INT,
    @IntLocMethodCode INT,
    @IntLocProzoneDirection INT,
    @IntLocProzoneLimit INT,
    @IntLocControlInterval INT,
    @IntLocDecPlaces INT,
    @DblLocTechMin FLOAT,
    @DblLocTechMax FLOAT,
    @IntLocUsrId INT,
    @IntLocRgtUsd INT,
    @IntLocLinearityLimit INT,
    @DblLocDeltaAbsPerMin FLOAT,
    @FltLocA FLOAT,
    @FltLocB FLOAT,
    @IntLocReactionAbsDirection INT,
    @DblLocReactionAbsLimit FLOAT,
    @IntLocRID1 INT,
    @IntLocRID2 INT,
    @IntLocRID3 INT,
    @IntLocRID4 INT,
    @IntLocErr INT OUTPUT,
    @IntLocCopyFlag INT,
    @IntLocTstId INT OUTPUT,
    @IntLocRgtFlag INT,
    @DecLocRgtAbsMin DECIMAL(10,4),
    @DecLocRgtAbsMax DECIMAL(10,4),
    @IntLocAutoRerun BIT,
    @ChrLastCalibFlag CHAR(1),
    @BitOnlineCalib BIT,
    @BitCuvWashReq BIT,
    @IntLocNoOfTests INT,
    @BitSplDiluent BIT,
    @TestParaVerNo NVARCHAR(20)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TblTest SET TestName = @StrLocTstName, TestReportName = @StrLocTstRptName, TestHostName = @StrLocTstHstName,
        UnitCode = @StrLocTstUnit, TestType = @ChrLocTstType, ReagentsUsed = @IntLocRgtUsd, CurveCode = @IntLocCurveCode,
        TestReplicates = @IntLocTstReplicates, StdReplicates = @IntLocStdReplicates, ControlReplicates = @IntLocCntrlReplicates,
        M1Start = @IntLocM1Start, M1End = @IntLocM1End, M2Start = @IntLocM2Start, M2End = @IntLocM2End,
        FlexM2Start = @IntLocFlexM2Start, FlexM2End = @IntLocFlexM2End, Wavelength1 = @IntLocWavelength1, Wavelength2 = @IntLocWavelength2,
        MethodCode = @IntLocMethodCode, ProzoneDirection = @IntLocProzoneDirection, ProzoneValue = @IntLocProzoneLimit,
        ControlInterval = @IntLocControlInterval, DecimalPlaces = @IntLocDecPlaces, TechnicalMin = @DblLocTechMin, TechnicalMax = @DblLocTechMax,
        LinearityLimit = @IntLocLinearityLimit, AbsPerMinute = @DblLocDeltaAbsPerMin, CoefficientA = @FltLocA, CoefficientB = @FltLocB,
        ReactionAbsDirection = @IntLocReactionAbsDirection, ReactionAbsLimit = @DblLocReactionAbsLimit,
        RID1 = @IntLocRID1, RID2 = @IntLocRID2, RID3 = @IntLocRID3, RID4 = @IntLocRID4, RgtAbsMin = @DecLocRgtAbsMin, RgtAbsMax = @DecLocRgtAbsMax,
        AutoRerun = @IntLocAutoRerun, CalibFlag = CASE WHEN @ChrLastCalibFlag = 'Y' THEN '1' ELSE CalibFlag END,
        OnlineCalib = @BitOnlineCalib, CuvetteWash = @BitCuvWashReq, NoOfTestsLowVol = @IntLocNoOfTests, SplDiluent = @BitSplDiluent,
        TestParaVerNo = @TestParaVerNo, ModifiedBy = @IntLocUsrId
    WHERE TestCode = @IntLocTestCode AND @ChrLocMode = 'M'
    SET @IntLocTstId = @IntLocTestCode
    SET @IntLocErr = 0
END
GO
-- Adds a test to TblTest, its unit (by name) to TblUnits when missing; @IntLocTstId is the new TestCode.
CREATE PROCEDURE StpInsertDefaultParameter
    @ChrLocMode CHAR(1),
    @IntLocTestCode INT,
    @StrLocTstName NVARCHAR(50),
    @StrLocTstRptName NVARCHAR(50),
    @StrLocTstHstName NVARCHAR(10),
    @StrLocTstUnit NVARCHAR(20),
    @ChrLocTstType CHAR(1),
    @IntLocCurveCode INT,
    @IntLocTstReplicates INT,
    @IntLocStdReplicates INT,
    @IntLocCntrlReplicates INT,
    @IntLocM1Start INT,
    @IntLocM1End INT,
    @IntLocM2Start INT,
    @IntLocM2End INT,
    @IntLocFlexM2Start INT,
    @IntLocFlexM2End INT,
    @IntLocWavelength1 INT,
    @IntLocWavelength2 INT,
    @IntLocMethodCode INT,
    @IntLocProzoneDirection INT,
    @IntLocProzoneLimit INT,
    @IntLocControlInterval INT,
    @IntLocDecPlaces INT,
    @DblLocTechMin FLOAT,
    @DblLocTechMax FLOAT,
    @IntLocUsrId INT,
    @IntLocRgtUsd INT,
    @IntLocLinearityLimit INT,
    @DblLocDeltaAbsPerMin FLOAT,
    @FltLocA FLOAT,
    @FltLocB FLOAT,
    @IntLocReactionAbsDirection INT,
    @DblLocReactionAbsLimit FLOAT,
    @IntLocRID1 INT,
    @IntLocRID2 INT,
    @IntLocRID3 INT,
    @IntLocRID4 INT,
    @IntLocErr INT OUTPUT,
    @IntLocCopyFlag INT,
    @IntLocTstId INT OUTPUT,
    @IntLocRgtFlag INT,
    @DecLocRgtAbsMin DECIMAL(10,4),
    @DecLocRgtAbsMax DECIMAL(10,4),
    @IntLocAutoRerun BIT,
    @IntLocRgtCode INT,
    @ChrLastCalibFlag CHAR(1),
    @BytLocOption TINYINT,
    @BitOnlineCalib BIT,
    @BitCuvWashReq BIT,
    @IntLocNoOfTestsLowVol INT,
    @BitSplDiluent BIT = 0,
    @IntPriInsertRecordInInit TINYINT,
    @TestParaVerNo NVARCHAR(20) = N''
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @UnitCode INT
    SELECT @UnitCode = UnitCode FROM TblUnits WHERE UnitName = @StrLocTstUnit AND UnitValid = 1
    IF @UnitCode IS NULL
    BEGIN
        INSERT INTO TblUnits (UnitName, UnitValid) VALUES (@StrLocTstUnit, 1)
        SET @UnitCode = SCOPE_IDENTITY()
    END
    INSERT INTO TblTest (TestName, TestReportName, TestHostName, UnitCode, TestType, ReagentsUsed, SampleVolumeType, CurveCode,
        TestReplicates, StdReplicates, ControlReplicates, M1Start, M1End, M2Start, M2End, FlexM2Start, FlexM2End, Wavelength1, Wavelength2,
        MethodCode, ProzoneValue, ProzoneDirection, AbsPerMinute, ControlInterval, DecimalPlaces, TechnicalMin, TechnicalMax, LinearityLimit,
        CoefficientA, CoefficientB, DisplaySequence, ProcessSequence, ControlValid, OpenChannelTest, TestValid, ReactionAbsDirection,
        ReactionAbsLimit, AcceptableLimit, DuplicateLimit, CalibExpiryDays, LastCalibCode, ControlIntCount, RgtAbsMin, RgtAbsMax, AutoRerun,
        RID1, RID2, RID3, RID4, ReagentCode, CalibFlag, OnlineCalib, CuvetteWash, NoOfTestsLowVol, SplDiluent, TestParaVerNo, ModifiedBy)
    VALUES (@StrLocTstName, @StrLocTstRptName, @StrLocTstHstName, @UnitCode, @ChrLocTstType, @IntLocRgtUsd, 'N', @IntLocCurveCode,
        @IntLocTstReplicates, @IntLocStdReplicates, @IntLocCntrlReplicates, @IntLocM1Start, @IntLocM1End, @IntLocM2Start, @IntLocM2End,
        @IntLocFlexM2Start, @IntLocFlexM2End, @IntLocWavelength1, @IntLocWavelength2, @IntLocMethodCode, @IntLocProzoneLimit,
        @IntLocProzoneDirection, @DblLocDeltaAbsPerMin, @IntLocControlInterval, @IntLocDecPlaces, @DblLocTechMin, @DblLocTechMax,
        @IntLocLinearityLimit, @FltLocA, @FltLocB, 1, 1, 1, 1, 1, @IntLocReactionAbsDirection, @DblLocReactionAbsLimit, 0, 0, 0, 0, 0,
        @DecLocRgtAbsMin, @DecLocRgtAbsMax, @IntLocAutoRerun, @IntLocRID1, @IntLocRID2, @IntLocRID3, @IntLocRID4, @IntLocRgtCode,
        @ChrLastCalibFlag, @BitOnlineCalib, @BitCuvWashReq, @IntLocNoOfTestsLowVol, @BitSplDiluent, @TestParaVerNo, @IntLocUsrId)
    SET @IntLocTstId = SCOPE_IDENTITY()
    SET @IntLocErr = 0
END
GO
-- Mode A adds and mode M updates the volumes of a test for one sample type.
CREATE PROCEDURE StpInsertTestVolume
    @IntLocErr INT OUTPUT,
    @ChrLocMode CHAR(1),
    @IntLocTstCode INT,
    @StrLocSampCode INT,
    @IntLocSampVolNormal FLOAT,
    @IntLocSampVolIncre FLOAT,
    @IntLocSampVolDecre FLOAT,
    @IntLocReagent1Vol INT,
    @IntLocReagent2Vol INT,
    @IntLocReagent3Vol INT,
    @IntLocReagent4Vol INT,
    @IntLocStdVol FLOAT,
    @IntLocModifiedBy INT,
    @NumLocDilRatioNormal FLOAT,
    @NumLocDilRatioIncreased FLOAT,
    @NumLocDilRatioDecreased FLOAT,
    @NumLocDilRatioStdVolume FLOAT,
    @IntLocR1StirrerSpeed INT,
    @IntLocR2StirrerSpeed INT,
    @IntLocR3StirrerSpeed INT,
    @IntLocR4StirrerSpeed INT,
    @BytLocDefaultPara TINYINT,
    @BitDilForCalib BIT
AS
BEGIN
    SET NOCOUNT ON
    IF @ChrLocMode = 'A'
        INSERT INTO TblTestVolumes (TestCode, SampleTypeCode, SampleVolumeNormal, SampleVolumeIncre, SampleVolumeDecre, StandardVolume,
            Reagent1Volume, Reagent2Volume, Reagent3Volume, Reagent4Volume, DiluentRatioNormal, DiluentRatioIncre, DiluentRatioDecre,
            DiluentRatioStandard, R1StirrerSpeed, R2StirrerSpeed, R3StirrerSpeed, R4StirrerSpeed, DilForCalib, CreatedOn, ModifiedOn, ModifiedBy)
        VALUES (@IntLocTstCode, @StrLocSampCode, @IntLocSampVolNormal, @IntLocSampVolIncre, @IntLocSampVolDecre, @IntLocStdVol,
            @IntLocReagent1Vol, @IntLocReagent2Vol, @IntLocReagent3Vol, @IntLocReagent4Vol, @NumLocDilRatioNormal, @NumLocDilRatioIncreased,
            @NumLocDilRatioDecreased, @NumLocDilRatioStdVolume, @IntLocR1StirrerSpeed, @IntLocR2StirrerSpeed, @IntLocR3StirrerSpeed,
            @IntLocR4StirrerSpeed, @BitDilForCalib, GETDATE(), GETDATE(), @IntLocModifiedBy)
    ELSE
        UPDATE TblTestVolumes SET SampleVolumeNormal = @IntLocSampVolNormal, SampleVolumeIncre = @IntLocSampVolIncre,
            SampleVolumeDecre = @IntLocSampVolDecre, StandardVolume = @IntLocStdVol, Reagent1Volume = @IntLocReagent1Vol,
            Reagent2Volume = @IntLocReagent2Vol, Reagent3Volume = @IntLocReagent3Vol, Reagent4Volume = @IntLocReagent4Vol,
            DiluentRatioNormal = @NumLocDilRatioNormal, DiluentRatioIncre = @NumLocDilRatioIncreased, DiluentRatioDecre = @NumLocDilRatioDecreased,
            DiluentRatioStandard = @NumLocDilRatioStdVolume, R1StirrerSpeed = @IntLocR1StirrerSpeed, R2StirrerSpeed = @IntLocR2StirrerSpeed,
            R3StirrerSpeed = @IntLocR3StirrerSpeed, R4StirrerSpeed = @IntLocR4StirrerSpeed, DilForCalib = @BitDilForCalib,
            ModifiedOn = GETDATE(), ModifiedBy = @IntLocModifiedBy
        WHERE TestCode = @IntLocTstCode AND SampleTypeCode = @StrLocSampCode
    SET @IntLocErr = 0
END
GO
-- Mode A adds and mode M updates one reference range of a test.
CREATE PROCEDURE StpInsertTestReferenceRange
    @IntLocErr INT OUTPUT,
    @Mode CHAR(1),
    @IntLocTstCode INT,
    @IntLocRangeCode INT,
    @IntLocGender INT,
    @IntLocSampCode INT,
    @NumLocMinRange FLOAT,
    @NumLocMaxRange FLOAT,
    @NumLocBufferMin FLOAT,
    @NumLocBufferMax FLOAT,
    @NumLocPanicMin FLOAT,
    @NumLocPanicMax FLOAT,
    @IntLocModifiedBy INT
AS
BEGIN
    SET NOCOUNT ON
    IF @Mode = 'A'
        INSERT INTO TblTestReferenceRanges (TestCode, RangeCode, Gender, SampleTypeCode, MinRange, MaxRange, BufferMin, BufferMax, PanicMin, PanicMax, ModifiedBy)
        VALUES (@IntLocTstCode, @IntLocRangeCode, @IntLocGender, @IntLocSampCode, @NumLocMinRange, @NumLocMaxRange, @NumLocBufferMin,
            @NumLocBufferMax, @NumLocPanicMin, @NumLocPanicMax, @IntLocModifiedBy)
    ELSE
        UPDATE TblTestReferenceRanges SET MinRange = @NumLocMinRange, MaxRange = @NumLocMaxRange, BufferMin = @NumLocBufferMin,
            BufferMax = @NumLocBufferMax, PanicMin = @NumLocPanicMin, PanicMax = @NumLocPanicMax, ModifiedBy = @IntLocModifiedBy
        WHERE TestCode = @IntLocTstCode AND RangeCode = @IntLocRangeCode AND Gender = @IntLocGender AND SampleTypeCode = @IntLocSampCode
    SET @IntLocErr = 0
END
GO
-- Mode A adds a unit; @IntLocUnitCode is not used for it.
CREATE PROCEDURE StpInsertUnit
    @StrLocUnitName NVARCHAR(20),
    @IntLocUnitCode INT,
    @ChrLocMode CHAR(1),
    @IntLocErr INT OUTPUT,
    @IntLocModifiedBy INT
AS
BEGIN
    SET NOCOUNT ON
    IF @ChrLocMode = 'A'
        INSERT INTO TblUnits (UnitName, UnitValid) VALUES (@StrLocUnitName, 1)
    SET @IntLocErr = 0
END
GO
-- @RetCode is 1 when the test's stored curve differs from the new one, else 0.
CREATE PROCEDURE StpCheckCalibCurveData
    @TestCode INT,
    @CurveCodeNew INT,
    @RetCode INT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @RetCode = 0
    IF EXISTS (SELECT TestCode FROM TblTest WHERE TestCode = @TestCode AND CurveCode <> @CurveCodeNew)
        SET @RetCode = 1
END
GO
-- Makes the tests named in @StrLocTestCodes valid again in TblTest, when TblTestInit holds them valid.
CREATE PROCEDURE StpInitializeTest
    @FirstTime BIT,
    @InstrumentID INT,
    @DistributorID INT,
    @ISEYesNo NVARCHAR(2),
    @IntLocUsrId INT,
    @StrLocTestCodes NVARCHAR(4000),
    @Market NVARCHAR(10),
    @ReturnCodeInitializeTest BIT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TblTest SET TestValid = 1, ModifiedBy = @IntLocUsrId
    WHERE TestCode = @StrLocTestCodes AND TestCode IN (SELECT TestCode FROM TblTestInit WHERE TestValid = 1)
    SET @ReturnCodeInitializeTest = 1
END
GO
-- Adds a control, calibrator or blank for a test: the consumable, its lot and the test's target row.
CREATE PROCEDURE StpConsumablesUpload
    @IntLocConsTypeCode INT,
    @IntLocTestCode INT,
    @StrLocConsName NVARCHAR(50),
    @StrLocMfgName NVARCHAR(50),
    @StrLocLotNumber NVARCHAR(20),
    @StrLocExpDate DATETIME,
    @StrLocTargetValue NVARCHAR(20),
    @StrLocSD FLOAT,
    @StrLocCV FLOAT,
    @IntLocCtrLvl INT,
    @IntLocPersonTypeCode INT,
    @IntLocErr INT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ConsumableCode INT, @LotCode INT
    SELECT @ConsumableCode = ConsumableCode FROM TblConsumable
    WHERE ConsumableName = @StrLocConsName AND ConsumableTypeCode = @IntLocConsTypeCode AND ConsumableValid = 1
    IF @ConsumableCode IS NULL
    BEGIN
        INSERT INTO TblConsumable (ConsumableName, ConsumableTypeCode, ManufacturerName, ConsumableValid, ModifiedBy)
        VALUES (@StrLocConsName, @IntLocConsTypeCode, @StrLocMfgName, 1, @IntLocPersonTypeCode)
        SET @ConsumableCode = SCOPE_IDENTITY()
    END
    SELECT @LotCode = LotCode FROM TblConsumableLot WHERE ConsumableCode = @ConsumableCode AND LotNo = @StrLocLotNumber
    IF @LotCode IS NULL
    BEGIN
        INSERT INTO TblConsumableLot (ConsumableCode, LotNo, ExpiryDate, ModifiedBy) VALUES (@ConsumableCode, @StrLocLotNumber, @StrLocExpDate, @IntLocPersonTypeCode)
        SET @LotCode = SCOPE_IDENTITY()
    END
    INSERT INTO TblConsumableTestExpiry (LotCode, TestCode, TargetValues, SD, CV, ControlLevel, ModifiedBy)
    VALUES (@LotCode, @IntLocTestCode, @StrLocTargetValue, @StrLocSD, @StrLocCV, @IntLocCtrLvl, @IntLocPersonTypeCode)
    SET @IntLocErr = 0
END
GO
