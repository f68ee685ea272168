/*
 * Loads, for one absence number, the main travel record joined with its domestic and foreign
 * detail lines as a single DataTable. Each detail line carries one summed TotalMoney. The SQL is
 * run through a shared helper inside a transaction on a connection opened from the configured
 * TrlSqlDbConnStr string, and that connection is closed on every exit path.
 */
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;

namespace DB.BriraVia.DAT
{
    public class TrlData
    {
        /// <summary>
        /// Grouping includes acptrlseq, so each detail row keeps its own total rather than merging
        /// with rows that share a date. A NULL in any added column makes that row's TotalMoney
        /// NULL. An unknown number yields an empty table.
        /// </summary>
        public DataTable getTrlData(string tmpacpTrlAbsenceNo)
        {
            // Both halves return the same column layout so they can be combined; UNION ALL keeps
            // every detail line, even two with the same date, description and total. ORDER BY
            // applies to the combined result: month ascending, then day descending within each month.
            var sSQL = @"
--Declare @acpTrlAbsenceNo As varchar(20)
--Set @acpTrlAbsenceNo = '104050417472127A2005'

SELECT A.acptrlabsenceno, 
       A.acptrlkind, 
       A.acptrlmemo,
       B.acdtrlmonth, 
       B.acdtrlday, 
       B.acdtrldesc, 
       Sum(B.acdtrlthsrc + acdtrltcar + B.acdtrlttrain 
           + B.acdtrltboats + B.acdtrlfmisce + B.acdtrlstay 
           + B.acdtrlswitht) AS TotalMoney 
FROM   z_trldatamain A 
       INNER JOIN z_trldomesticdtl B 
               ON A.acptrlabsenceno = B.acptrlabsenceno 
WHERE  A.acptrlabsenceno = @acpTrlAbsenceNo 
GROUP  BY A.acptrlabsenceno, 
          B.acptrlseq, 
          A.acptrlkind, 
          A.acptrlmemo,
          B.acdtrlday, 
          B.acdtrlmonth, 
          B.acdtrldesc 
UNION ALL 
SELECT A.acptrlabsenceno, 
       A.acptrlkind, 
       A.acptrlmemo,
       C.acdtrlmonth, 
       C.acdtrlday, 
       C.acdtrldesc, 
       Sum(C.acdtrltair + C.acdtrltboats + acdtrltrail 
           + C.acdtrllivingcost + C.acdtrlfagency 
           + C.acdtrlfinsurance + C.acdtrlfadmin 
           + C.acdtrlfentertain + C.acdtrlfmisce) AS TotalMoney 
FROM   z_trldatamain A 
       INNER JOIN z_trlforeigndtl C 
               ON A.acptrlabsenceno = C.acptrlabsenceno 
WHERE  A.acptrlabsenceno = @acpTrlAbsenceNo 
GROUP  BY A.acptrlabsenceno, 
          C.acptrlseq, 
          A.acptrlkind, 
          A.acptrlmemo,
          C.acdtrlday, 
          C.acdtrldesc, 
          C.acdtrlmonth 
ORDER  BY acdtrlmonth, 
          acdtrlday DESC 
 ";
            List<SqlParameter> paraList = new List<SqlParameter>();
            // The number is sent as a parameter, not spliced into the SQL text.
            paraList.Add(new SqlParameter("@acpTrlAbsenceNo", tmpacpTrlAbsenceNo));

            var strTrlSqlDbConnStr = ConfigExt.GetConnectionString("TrlSqlDbConnStr");
            DataTable dt = new DataTable();

            SqlConnection objConn = new SqlConnection(strTrlSqlDbConnStr);
            SqlTransaction objTran = null;

            objConn.Open();
            // The helper takes both the connection and this transaction by reference, so the
            // transaction must already be open.
            objTran = objConn.BeginTransaction();
            try
            {
                dt = shareFunction01.DBfun.getDatatable(sSQL, ref objConn, ref objTran, paraList.ToArray());
                // Commit happens only after the rows have been read. An exception skips it and
                // goes straight to the finally block.
                objTran.Commit();
                return dt;
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs on success and failure alike, so the connection is never left open.
                objConn.Close();
            }
        }
    }
}
