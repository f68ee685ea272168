/*
 * Looks up and creates the user, payee, department and department-mapping rows that back a single
 * sign-on account. Lookups and key generation run through MyLibrary.DataBaseExt.SelectQueryData,
 * while each insert opens its own connection from the passed connection string. Each insert runs
 * one statement through getDatatable inside a transaction, commits, and closes the connection. New
 * keys come from a max()+1 read that runs before that connection opens. Insert_codExchangeDepCode
 * finds its actDepCode by department name, so the codDepartName row with that name must already be
 * committed or an empty code is stored.
 */
using System;
using MyLibrary;
using System.Data.SqlClient;

namespace DB.SSO.DAT
{
    public partial class SingleSignOnDB
    {
        

        /// <summary>
        /// Only the row count matters; the selected columns are never read. Any sysBaseUser row
        /// whose usrAlias equals sEmpNo gives true, and that is the value Insert_sysBaseUser writes
        /// into usrAlias.
        /// </summary>
        public Boolean Check_sysBaseUser_Exists_SSOUser(String sEmpNo)
        {
            String sqlStr = @"
SELECT  PK_usrNo, usrAlias,usrName, payCode
FROM    sysBaseUser
where usrAlias=@sEmpNo

";


            SqlParameter[] param = { new SqlParameter("@sEmpNo", sEmpNo) };
            System.Data.DataTable dt = MyLibrary.DataBaseExt.SelectQueryData(sqlStr, param);

            return dt.Rows.Count > 0 ? true : false;
        }



        /// <summary>
        /// Returns actDepCode from the first matching row, or an empty string when excDepCode has
        /// no mapping, so callers test for "" rather than null.
        /// </summary>
        public String Check_codExchangeDepCode_Exists_excDepCode(String excDepCode)
        {
            String sqlStr = @"
        SELECT  actDepCode, excDepCode, excDepName
        FROM    codExchangeDepCode
        where excDepCode=@excDepCode
        
        ";


            SqlParameter[] param = { new SqlParameter("@excDepCode", excDepCode) };
            System.Data.DataTable dt = MyLibrary.DataBaseExt.SelectQueryData(sqlStr, param);


            String rtn = "";
            if (dt.Rows.Count > 0)
            {
                rtn = dt.Rows[0]["actDepCode"].ToString();
            }


            return rtn;
        }


        /// <summary>
        /// Exact match on dptName; if several departments share the name, whichever row the server
        /// returns first supplies the code, and no match gives "".
        /// </summary>
        public String Check_codDepartName_Exists_DepName(String sDepName)
        {
            String sqlStr = @"
SELECT  dptCode
FROM    codDepartName
where dptName=@dptName

";


            SqlParameter[] param = { new SqlParameter("@dptName", sDepName) };
            System.Data.DataTable dt = MyLibrary.DataBaseExt.SelectQueryData(sqlStr, param);


            String rtn = "";
            if (dt.Rows.Count > 0)
            {
                rtn = dt.Rows[0]["dptCode"].ToString();
            }


            return rtn;
        }




        /// <summary>
        /// max() without GROUP BY always returns one row, holding NULL on an empty table, so an
        /// empty table gives 1 and a maximum of 41 gives 42. The value goes through text and
        /// Int32.Parse, so a maximum of Int32.MaxValue makes the +1 overflow.
        /// </summary>
        public Int32 GetMaxUsrNo_From_sysBaseUser()
        {
            String sqlStr = @"
SELECT  max(PK_usrNo) as PK_usrNo
FROM    sysBaseUser

";


            System.Data.DataTable dt = MyLibrary.DataBaseExt.SelectQueryData(sqlStr);


            Int32 rtn = 0;

            if (dt.Rows.Count > 0)
            {
                if (dt.Rows[0]["PK_usrNo"] == System.DBNull.Value)
                {
                    rtn = 1;
                }
                else
                {
                    rtn = Int32.Parse(dt.Rows[0]["PK_usrNo"].ToString()) + 1;
                }
            }

            return rtn;
        }


        /// <summary>
        /// An empty table gives the one-row NULL result and so "01", and the same value is the
        /// starting default.
        /// </summary>
        public String GetMaxDptCode_From_codDepartName()
        {
            String sqlStr = @"
SELECT  max(dptCode) as dptCode
FROM    codDepartName

";


            System.Data.DataTable dt = MyLibrary.DataBaseExt.SelectQueryData(sqlStr);


            String rtn = "01";

            if (dt.Rows.Count > 0)
            {
                if (dt.Rows[0]["dptCode"] == System.DBNull.Value)
                {
                    rtn = "01";
                }
                else
                {
                    // dptCode is parsed as an integer and written back zero-padded to the width it
                    // was read with: "05" gives "06", "09" gives "10". Keeping one width keeps
                    // max() on the text column numeric. A non-numeric maximum makes Int32.Parse throw.
                    rtn = (Int32.Parse(dt.Rows[0]["dptCode"].ToString()) + 1).ToString().PadLeft(dt.Rows[0]["dptCode"].ToString().Length, '0');
                }
            }

            return rtn;
        }



        /// <summary>
        /// The new PK_usrNo comes from GetMaxUsrNo_From_sysBaseUser, which queries through
        /// DataBaseExt and not through tmpConnectionTxt. sEmpNo goes into both usrAlias and
        /// payCode. The other columns are fixed: empty password and group, payKind 1, usrLevel 9,
        /// default year and month 0.
        /// </summary>
        public void Insert_sysBaseUser(String tmpConnectionTxt, String sSsoNo, String sEmpNo, String sEmpName, String depCode)
        {
            String sqlStr = @"
insert into sysBaseUser (PK_usrNo, usrAlias, usrPwd, usrName, usrUserID, payKind, payCode, usrGroup, usrLevel,  
                         usrDefYear, usrDefMonth, depCode)
                 values (@PK_usrNo, @usrAlias, @usrPwd, @usrName, @usrUserID, @payKind, @payCode, @usrGroup, @usrLevel,  
                         @usrDefYear, @usrDefMonth, @depCode)

";

            // The key is read before the connection below is opened, so the read is not part of
            // the insert's transaction.
            Int32 iNo = GetMaxUsrNo_From_sysBaseUser();

            SqlParameter[] param = { new SqlParameter("@PK_usrNo", iNo),
                                     new SqlParameter("@usrAlias", sEmpNo),
                                     new SqlParameter("@usrPwd", ""),
                                     new SqlParameter("@usrName", sEmpName),
                                     new SqlParameter("@usrUserID", sSsoNo),
                                     new SqlParameter("@payKind", 1),
                                     new SqlParameter("@payCode", sEmpNo),
                                     new SqlParameter("@usrGroup", ""),
                                     new SqlParameter("@usrLevel", 9),
                                     new SqlParameter("@usrDefYear", Convert.ToInt32(0)),
                                     new SqlParameter("@usrDefMonth", Convert.ToInt32(0)),
                                     new SqlParameter("@depCode", depCode)
                                   };



            // The transaction is committed only if getDatatable returns. An exception is rethrown
            // unchanged, and the finally block closes the connection, which ends any uncommitted
            // transaction without saving it.
            SqlConnection objConnection = new SqlConnection(tmpConnectionTxt);
            SqlTransaction objTransaction = null;

            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
                // The returned table is not used; getDatatable takes the connection by ref and
                // runs the statement under objTransaction.
                System.Data.DataTable dt = getDatatable(sqlStr, ref objConnection, objTransaction, param);
                objTransaction.Commit();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                objConnection.Close();
            }


        }


        /// <summary>
        /// Adds the payee row that matches Insert_sysBaseUser. sEmpNo becomes payCode, the same
        /// value that method stores in sysBaseUser.payCode. sSsoNo fills both payID and payAliasNo,
        /// payKind is fixed at 1, and depCode is stored as dptCode.
        /// </summary>
        public void Insert_basPayName(String tmpConnectionTxt, String sSsoNo, String sEmpNo, String sEmpName, String depCode)
        {
            String sqlStr = @"
insert into basPayName (payCode, payKind, payID, payName, payAliasNo, dptCode)
                 values (@payCode, @payKind, @payID, @payName, @payAliasNo, @dptCode)

";


            SqlParameter[] param = { new SqlParameter("@payCode", sEmpNo),
                                     new SqlParameter("@payKind", 1),                                    
                                     new SqlParameter("@payID", sSsoNo),
                                     new SqlParameter("@payName", sEmpName),
                                     new SqlParameter("@payAliasNo", sSsoNo),
                                     new SqlParameter("@dptCode", depCode)
                                   };



            SqlConnection objConnection = new SqlConnection(tmpConnectionTxt);
            SqlTransaction objTransaction = null;

            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
                // Same transaction pattern as Insert_sysBaseUser: commit on success, close the
                // connection in every case.
                System.Data.DataTable dt = getDatatable(sqlStr, ref objConnection, objTransaction, param);
                objTransaction.Commit();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                objConnection.Close();
            }


        }






        /// <summary>
        /// The name argument becomes dptName, and dptCode is the next zero-padded code from
        /// GetMaxDptCode_From_codDepartName. For example, a current maximum of "07" gives "08".
        /// Level and stop flag are stored as the string "0", and the year as 0.
        /// </summary>
        public void Insert_codDepartName(String tmpConnectionTxt, String sEmpName)
        {
            String sqlStr = @"
insert into codDepartName (dptCode, dptName, dptLevel, dptStopFlag, ageAgentNo, dptYear)
                 values (@dptCode, @dptName, @dptLevel, @dptStopFlag, @ageAgentNo, @dptYear)

";

            String iNo = "";
            iNo = GetMaxDptCode_From_codDepartName();


            SqlParameter[] param = { new SqlParameter("@dptCode", iNo),
                                     new SqlParameter("@dptName", sEmpName),
                                     new SqlParameter("@dptLevel", "0"),                                    
                                     new SqlParameter("@dptStopFlag", "0"),
                                     new SqlParameter("@ageAgentNo", ""),
                                     new SqlParameter("@dptYear", Convert.ToInt32(0))
                                   };



            SqlConnection objConnection = new SqlConnection(tmpConnectionTxt);
            SqlTransaction objTransaction = null;

            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
                // Commit happens before the method returns, so a later name lookup through
                // DataBaseExt can see the new department.
                System.Data.DataTable dt = getDatatable(sqlStr, ref objConnection, objTransaction, param);
                objTransaction.Commit();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                objConnection.Close();
            }


        }






        /// <summary>
        /// Maps sEmpNo, as excDepCode, to the department whose dptName equals sEmpName.
        /// Check_codExchangeDepCode_Exists_excDepCode reads this mapping back.
        /// </summary>
        public void Insert_codExchangeDepCode(String tmpConnectionTxt, String sEmpNo, String sEmpName)
        {
            String sqlStr = @"
insert into codExchangeDepCode (actDepCode, excDepCode, excDepName)
                 values (@actDepCode, @excDepCode, @excDepName)

";

            // If no department has this exact name, the lookup returns "" and that empty string is
            // inserted as actDepCode. Calling Insert_codDepartName with the same name first gives
            // a real code.
            String actdptCode = Check_codDepartName_Exists_DepName(sEmpName);

            SqlParameter[] param = { new SqlParameter("@actDepCode", actdptCode),
                                     new SqlParameter("@excDepCode", sEmpNo),
                                     new SqlParameter("@excDepName", sEmpName)
                                   };



            SqlConnection objConnection = new SqlConnection(tmpConnectionTxt);
            SqlTransaction objTransaction = null;

            objConnection.Open();
            objTransaction = objConnection.BeginTransaction();
            try
            {
                // One statement per transaction, so this insert commits independently of the
                // department insert it depends on.
                System.Data.DataTable dt = getDatatable(sqlStr, ref objConnection, objTransaction, param);
                objTransaction.Commit();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                objConnection.Close();
            }


        }




    }
}
