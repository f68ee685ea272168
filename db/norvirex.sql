-- The budget database under the name NORVIREX, which 019's payment pass update (actPay.cs) names
-- as [NORVIREX].[dbo].[actPay]: a catalog whose actPay is the budget database's own table, reached
-- through a synonym. Loaded by the SQL Server stand-in after schema.sql.
CREATE DATABASE NORVIREX
GO
USE NORVIREX
GO
CREATE SYNONYM [actPay] FOR [Budget].[dbo].[actPay]
GO
