/*
 * Reads and updates rows of the actPay table, each found by four integer keys: acmYear, acmNo,
 * acpPayYear and acpPayNo. getactPayData returns the matching rows as a DataTable.
 * UpdateactPayData takes a DataRow that has those four key columns and the six acpPass columns,
 * and writes back only the acpPass columns. The two helper methods turn missing row values into
 * DBNull, so that the parameters send SQL NULL.
 */
using System;
using System.Linq;
using MyLibrary;
using System.Data;
using System.Data.SqlClient;

namespace DB.WebService.DAT
{
    public class actPay
    {

        public System.Data.DataTable getactPayData(int tmpacmYear, int tmpacmNo, int tmpacpPayYear, int tmpacpPayNo)
        {
            string strSQL = @"
Select * from actPay as p
where p.acmYear =@acmYear
AND   p.acmNo =@acmNo 
AND   p.acpPayYear=@acpPayYear             
AND   p.acpPayNo=@acpPayNo";
          // The values are bound as parameters instead of being pasted into the SQL text, so the
          // integers are sent with their own types.
          SqlParameter[] pars ={ 
            new SqlParameter("@acmYear", tmpacmYear),
            new SqlParameter("@acmNo", tmpacmNo),
            new SqlParameter("@acpPayYear", tmpacpPayYear),
            new SqlParameter("@acpPayNo", tmpacpPayNo)
            }; 

            return DataBaseExt.SelectQueryData(strSQL,pars);
        }


        /// <summary>
        /// tmpRow must hold columns with exactly these ten names, or the DataRow indexer throws
        /// ArgumentException.
        /// </summary>
        public void UpdateactPayData(DataRow tmpRow)
        {
            // SET assigns only the six acpPass columns and leaves every other column as it was.
            // TOP(1) limits the change to a single row, even if several rows share the four keys.
            string strSQL = @"
UPDATE TOP(1) [NORVIREX].[dbo].[actPay] 
SET 
--[acmYear]='103', 
--[acmNo]='10', 
--[acpPayYear]='103', 
--[acpPayNo]='1', 
--[acpPayMonth]='2', 
--[acpPayDay]='18', 
--[acpPayKind]='0', 
--[acpBgtUnitNo]='09', 
--[acpMarkDate]='2014-02-18 00:00:00.000', 
--[acpTeaCode]=NULL,
--[acpMarkUnitNo]='14',
--[acpMarkUnitSubNo]=NULL,
--[acpMarkUserNo]=N'程式維護人員',
--[acpMoney]='4500.0000',
--[acpMemo]=N'最有利決標、限制性招標課程--王小明、李大同1030900035',
--[acpDtlMoney]=NULL, 
--[acpPayCnt]='0',
--[acpProdVisaKind]='0',
--[acpGroupNo]=NULL,
--[acpCreateDTime]='2014-02-18 14:50:29.793',
--[acpCreateUser]=N'程式維護人員',
--[acpModifyDTime]='2014-02-18 14:53:50.000',
--[acpModifyUser]=N'程式維護人員-(代)',
[acpPassFlag]=  @acpPassFlag        , --'1',
[acpPassDate]= @acpPassDate       ,-- '2014-02-18 00:00:00.000',
[acpPassMoney]=    @acpPassMoney  , -- NULL, 
--[acpPassBat]='0',
[acpPassMemo]=   @acpPassMemo  , --NULL, 
[acpPassDTime]=  @acpPassDTime , -- 2014-02-18 14:53:50.773', 
[acpPassUser]=   @acpPassUser   --N'程式維護人員', 
--[acpBasePrice]=NULL, [acmNo1]='0', 
--[acpPayName]=N'範例顧問有限公司', 
--[acmDate]='2014-02-18 00:00:00.000', 
--[acpUnitPassFlag]='1', 
--[acpUnitPassDate]='2014-02-18 00:00:00.000', 
--[acpUnitPassDTime]='2014-02-18 14:53:50.000', 
--[acpUnitPassUser]=N'程式維護人員-(代)', 
--[acpUnitPassMoney]=NULL, 
--[acpUnitPassMemo]=NULL, 
--[FK_VisaNo]=NULL, 
--[acpAutoPrePayFlag]='0', 
--[acpEtcPayment]='0', 
--[acpSubMemo]=N'最有利決標、限制性招標課程--王小明、李大同1030900035', 
--[acpReadyFlag]='0', 
--[acpUserModifyDTime]=NULL, 
--[acpPayHour]=NULL, 
--[acpReturnDate]=NULL, 
--[acpPrePayDate]=NULL, 
--[acpEtcPayWordNum]=NULL, 
--[acpPayNo_Old]=NULL, 
--[acpBatchMemo]=NULL, 
--[acpPayNoPrv]='1', 
--[acpProcessType]=NULL, 
--[acmAutoPrePayFlag]=NULL, 
--[acpDirectPay]='1', 
--[acpPrePayName]=NULL, 
--[acpAutoShouldPayFlag]=NULL 


where
 
acmYear =@acmYear
AND   acmNo =@acmNo 
AND   acpPayYear=@acpPayYear             
AND   acpPayNo=@acpPayNo";

            // The keys are passed as they are read from the row. The pass fields go through the
            // helpers because a parameter whose value is null counts as not supplied, so it must
            // be DBNull to write SQL NULL.
            SqlParameter[] pars ={
            new SqlParameter("@acmYear", tmpRow["acmYear"]), 
            new SqlParameter("@acmNo", tmpRow["acmNo"]), 
            new SqlParameter("@acpPayYear", tmpRow["acpPayYear"]), 
            new SqlParameter("@acpPayNo", tmpRow["acpPayNo"]),
            new SqlParameter("@acpPassFlag",NullToDBNullValue(tmpRow["acpPassFlag"])),
            new SqlParameter("@acpPassDate",NullToDBNullValue_DateTime(tmpRow["acpPassDate"])),
            new SqlParameter("@acpPassMoney",NullToDBNullValue(tmpRow["acpPassMoney"])),
            new SqlParameter("@acpPassMemo",NullToDBNullValue(tmpRow["acpPassMemo"])),
            new SqlParameter("@acpPassDTime",NullToDBNullValue_DateTime(tmpRow["acpPassDTime"])),
            new SqlParameter("@acpPassUser",NullToDBNullValue(tmpRow["acpPassUser"]))
            }; 
            // The UPDATE runs through the same helper as the query, and its return value is not
            // read.
            DataBaseExt.SelectQueryData(strSQL, pars);

        }

        public object NullToDBNullValue(object originalObject)
        {
            // Only a real null is replaced. DBNull and every other value pass through unchanged.
            return ((originalObject == null) ? ((object)System.DBNull.Value) : (originalObject));
        }
        public object NullToDBNullValue_DateTime(object originalObject)
        {
          // Both null and DBNull are caught here, because Convert.ToDateTime would turn null into
          // DateTime.MinValue and would throw InvalidCastException on DBNull.
          return ((originalObject == null) || (originalObject== System.DBNull.Value)) ? ((object)System.DBNull.Value) : (Convert.ToDateTime(originalObject));
        }
    }
}
