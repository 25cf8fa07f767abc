-- Creates StpInsertDefaultParameterUtil for a database whose TblTest has SplDiluent but no TestParaVerNo.
IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[StpInsertDefaultParameterUtil]') AND type in (N'P', N'PC'))
DROP PROCEDURE [dbo].[StpInsertDefaultParameterUtil]
GO
-- Adds a new test through StpInsertDefaultParameter, copies it to TblTestInit when @IntPriInsertRecordInInit is 1
-- and makes its reagent consumables with StpModifyConsumableDetails.
CREATE PROCEDURE [dbo].[StpInsertDefaultParameterUtil]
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
    @BitSplDiluent BIT,
    @IntPriInsertRecordInInit TINYINT
AS
BEGIN
    SET NOCOUNT ON
    EXEC StpInsertDefaultParameter @ChrLocMode = @ChrLocMode, @IntLocTestCode = @IntLocTestCode, @StrLocTstName = @StrLocTstName, @StrLocTstRptName =
        @StrLocTstRptName, @StrLocTstHstName = @StrLocTstHstName, @StrLocTstUnit = @StrLocTstUnit, @ChrLocTstType =
        @ChrLocTstType, @IntLocCurveCode = @IntLocCurveCode, @IntLocTstReplicates = @IntLocTstReplicates, @IntLocStdReplicates =
        @IntLocStdReplicates, @IntLocCntrlReplicates = @IntLocCntrlReplicates, @IntLocM1Start = @IntLocM1Start, @IntLocM1End =
        @IntLocM1End, @IntLocM2Start = @IntLocM2Start, @IntLocM2End = @IntLocM2End, @IntLocFlexM2Start = @IntLocFlexM2Start,
        @IntLocFlexM2End = @IntLocFlexM2End, @IntLocWavelength1 = @IntLocWavelength1, @IntLocWavelength2 = @IntLocWavelength2,
        @IntLocMethodCode = @IntLocMethodCode, @IntLocProzoneDirection = @IntLocProzoneDirection, @IntLocProzoneLimit =
        @IntLocProzoneLimit, @IntLocControlInterval = @IntLocControlInterval, @IntLocDecPlaces = @IntLocDecPlaces,
        @DblLocTechMin = @DblLocTechMin, @DblLocTechMax = @DblLocTechMax, @IntLocUsrId = @IntLocUsrId, @IntLocRgtUsd =
        @IntLocRgtUsd, @IntLocLinearityLimit = @IntLocLinearityLimit, @DblLocDeltaAbsPerMin = @DblLocDeltaAbsPerMin, @FltLocA =
        @FltLocA, @FltLocB = @FltLocB, @IntLocReactionAbsDirection = @IntLocReactionAbsDirection, @DblLocReactionAbsLimit =
        @DblLocReactionAbsLimit, @IntLocRID1 = @IntLocRID1, @IntLocRID2 = @IntLocRID2, @IntLocRID3 = @IntLocRID3, @IntLocRID4 =
        @IntLocRID4, @IntLocErr = @IntLocErr OUTPUT, @IntLocCopyFlag = @IntLocCopyFlag, @IntLocTstId = @IntLocTstId OUTPUT,
        @IntLocRgtFlag = @IntLocRgtFlag, @DecLocRgtAbsMin = @DecLocRgtAbsMin, @DecLocRgtAbsMax = @DecLocRgtAbsMax,
        @IntLocAutoRerun = @IntLocAutoRerun, @IntLocRgtCode = @IntLocRgtCode, @ChrLastCalibFlag = @ChrLastCalibFlag,
        @BytLocOption = @BytLocOption, @BitOnlineCalib = @BitOnlineCalib, @BitCuvWashReq = @BitCuvWashReq,
        @IntLocNoOfTestsLowVol = @IntLocNoOfTestsLowVol, @BitSplDiluent = @BitSplDiluent, @IntPriInsertRecordInInit =
        @IntPriInsertRecordInInit
    IF @IntLocErr <> 0
        RETURN
    IF @IntPriInsertRecordInInit = 1
        INSERT INTO TblTestInit SELECT * FROM TblTest WHERE TestCode = @IntLocTstId
    EXEC StpModifyConsumableDetails @TestCode = @IntLocTstId, @IntLocUsrId = @IntLocUsrId, @IntLocErr = @IntLocErr OUTPUT
END
GO
