-- Brings the reagent consumable rows of a test in line with the test: one valid reagent consumable
-- (type 1) with the test's ReagentCode, one valid TblConsumableRgtTypeMst row per reagent the test
-- uses, linked to the test in TblTestRgtUsedMst, and the rows beyond ReagentsUsed made invalid.
CREATE PROCEDURE [dbo].[StpModifyConsumableDetails]
    @TestCode INT,
    @IntLocUsrId INT,
    @IntLocErr INT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ReagentCode INT, @ReagentsUsed INT, @TestName NVARCHAR(50), @ConsumableCode INT, @ReagentType INT, @Rid INT
    SET @IntLocErr = 1
    SELECT @ReagentCode = ReagentCode, @ReagentsUsed = ReagentsUsed, @TestName = TestName FROM TblTest WHERE TestCode = @TestCode AND TestValid = 1
    IF @ReagentCode IS NULL
        RETURN
    SELECT @ConsumableCode = ConsumableCode FROM TblConsumable WHERE ReagentCode = @ReagentCode AND ConsumableTypeCode = 1 AND ConsumableValid = 1
    IF @ConsumableCode IS NULL
    BEGIN
        INSERT INTO TblConsumable (ConsumableName, ConsumableTypeCode, ReagentCode, ManufacturerName, ConsumableValid, ModifiedBy)
        VALUES (@TestName, 1, @ReagentCode, N'', 1, @IntLocUsrId)
        SET @ConsumableCode = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE TblConsumable SET ConsumableName = @TestName, ModifiedBy = @IntLocUsrId WHERE ConsumableCode = @ConsumableCode
    SET @ReagentType = 1
    WHILE @ReagentType <= 4
    BEGIN
        SET @Rid = NULL
        SELECT @Rid = RID FROM TblConsumableRgtTypeMst WHERE ConsumableCode = @ConsumableCode AND ReagentType = @ReagentType
        IF @ReagentType <= @ReagentsUsed
        BEGIN
            IF @Rid IS NULL
            BEGIN
                INSERT INTO TblConsumableRgtTypeMst (ConsumableCode, ReagentType, ISValid) VALUES (@ConsumableCode, @ReagentType, 1)
                SET @Rid = SCOPE_IDENTITY()
            END
            ELSE
                UPDATE TblConsumableRgtTypeMst SET ISValid = 1 WHERE RID = @Rid
            IF NOT EXISTS (SELECT RID FROM TblTestRgtUsedMst WHERE TestCode = @TestCode AND RID = @Rid)
                INSERT INTO TblTestRgtUsedMst (TestCode, RID) VALUES (@TestCode, @Rid)
        END
        ELSE
            UPDATE TblConsumableRgtTypeMst SET ISValid = 0 WHERE RID = @Rid
        SET @ReagentType = @ReagentType + 1
    END
    SET @IntLocErr = 0
END
GO
