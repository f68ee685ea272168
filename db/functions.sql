-- The SQL functions (dbo.fn_*) that the parts' SQL calls, in T-SQL, written from their callers.
-- Loaded by the SQL Server stand-in after schema.sql.
USE Budget
GO
-- The departments a user may work with under one power (010 BasicDataDT.GetActPowerDepDT): the
-- user's department and the departments under it, while one of the user's groups holds the power
-- (a function number of sysGroupData); @DepCode narrows them to one branch, @Date to the
-- departments in use on that day.
CREATE FUNCTION dbo.fn_GetActPowerDepDT (@UsrNo int, @PowerNo int, @DepCode varchar(20) = NULL, @Date datetime = NULL)
RETURNS TABLE
AS
RETURN (
    SELECT D.dptCode, D.dptName, D.dptLevel
    FROM sysBaseUser U
    JOIN codDepartName D ON D.dptCode LIKE U.depCode + '%'
    WHERE U.PK_usrNo = @UsrNo
      AND EXISTS (SELECT 1 FROM sysUserPower P JOIN sysGroupData G ON G.PK_grpNo = P.PK_grpNo
                  WHERE P.PK_usrNo = @UsrNo AND G.PK_MnuNo = @PowerNo)
      AND (@DepCode IS NULL OR D.dptCode LIKE @DepCode + '%')
      AND (@Date IS NULL OR (ISNULL(D.dptCreateDate, '') <= @Date
                             AND (ISNULL(D.dptStopFlag, '') <> '1' OR D.dptStopDate > @Date)))
)
GO
-- A Gregorian date as the ROC date "yyy/MM/dd" (year - 1911, three digits), as the application's
-- own WDateToCDate gives it; e.g. 2024-03-05 gives 113/03/05. NULL stays NULL.
CREATE FUNCTION dbo.WDateToCDate (@parDate datetime)
RETURNS varchar(10)
AS
BEGIN
    RETURN RIGHT('000' + CONVERT(varchar(4), YEAR(@parDate) - 1911), 3) + '/'
        + RIGHT('0' + CONVERT(varchar(2), MONTH(@parDate)), 2) + '/'
        + RIGHT('0' + CONVERT(varchar(2), DAY(@parDate)), 2)
END
GO
