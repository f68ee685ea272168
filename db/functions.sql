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
-- The payment lines (actPay with its actPayVisa lines) of the case whose word number is
-- @acmWordNum, narrowed by sub-case numbers and pay year and number where they are given (a
-- parameter left at its default, NULL, keeps every value).
CREATE FUNCTION dbo.fn_GetActSourPayDT (@acmWordNum varchar(200), @acmNo1 int = NULL, @acmNo2 int = NULL, @acpPayYear int = NULL, @acpPayNo int = NULL)
RETURNS TABLE
AS
RETURN
SELECT M.acmYear, M.acmNo, M.acmWordNum, PV.acmNo1, PV.acmNo2, P.acpPayYear, P.acpPayNo, P.acpPayNoPrv
    , PV.acvNo, PV.acvSubNo, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode, PV.acvPrePayFlag, PV.acvMoney
    , P.acpMoney, P.acpPayName, P.acpMemo
  FROM actMain M
  JOIN actPay P ON P.acmYear = M.acmYear AND P.acmNo = M.acmNo
  JOIN actPayVisa PV ON PV.acmYear = P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) = P.acmNo
       AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo
 WHERE M.acmWordNum = @acmWordNum
   AND (PV.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (PV.acmNo2 = @acmNo2 OR @acmNo2 IS NULL)
   AND (P.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (P.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
GO
-- The pieces of @str between the separators @sep, numbered from 1 in sno; an empty last piece (a
-- trailing separator) is left out, and a NULL string gives no rows.
CREATE FUNCTION dbo.fn_slip_str (@str nvarchar(4000), @sep nvarchar(10))
RETURNS @t TABLE (sno int, DATA nvarchar(4000))
AS
BEGIN
    DECLARE @sno int, @i int
    SET @sno = 0
    SET @i = CHARINDEX(@sep, @str)
    WHILE @i > 0
    BEGIN
        SET @sno = @sno + 1
        INSERT INTO @t (sno, DATA) VALUES (@sno, LEFT(@str, @i - 1))
        SET @str = SUBSTRING(@str, @i + LEN(@sep), 4000)
        SET @i = CHARINDEX(@sep, @str)
    END
    IF LEN(@str) > 0
    BEGIN
        SET @sno = @sno + 1
        INSERT INTO @t (sno, DATA) VALUES (@sno, @str)
    END
    RETURN
END
GO
