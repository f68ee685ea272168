/*
 * Reads, adds and removes rows of the lorveRel table, where rows are grouped by a key string plus
 * a report type number; each method passes parameterized SQL to DataBaseExt.SelectQueryData.
 */
using System.Linq;
using System.Data;
using MyLibrary;
using System.Data.SqlClient;

namespace DB.lorveRel.DAT
{
	public class lorveRel
	{
		/// <summary>
		/// Returns all columns of the rows whose key and report type both match the arguments.
		/// </summary>
		public DataTable GetlorveRelDT(string tmptsbKeys, int tmptsbRptType)
		{
			string SQL = @"
     SELECT  *
from lorveRel as PA
WHERE PA.cysalinKeys=@cysalinKeys
 AND  PA.cysalinRptType=@cysalinRptType ";
			SqlParameter[] param =
            {
                new SqlParameter("@cysalinKeys", tmptsbKeys),
                new SqlParameter("@cysalinRptType", tmptsbRptType)};
			return DataBaseExt.SelectQueryData(SQL, param);
		}

		/// <summary>
		/// Stores one field name and content pair as a new row; the SQL does not check for an
		/// existing row with the same key, type and field name.
		/// </summary>
		public void InsertPayAttPaidFrom(string tmptsbKeys, int tmptsbRptType, string tmptsbFieldName, string tmptsbContent)
		{
			string SQL = @"
     INSERT INTO lorveRel 

(cysalinKeys, cysalinRptType, cysalinFieldName, cysalinContent) 

VALUES (@cysalinKeys, @cysalinRptType, @cysalinFieldName, @cysalinContent); ";
			SqlParameter[] param =
            {
                new SqlParameter("@cysalinKeys", tmptsbKeys),
                new SqlParameter("@cysalinRptType", tmptsbRptType),
                new SqlParameter("@cysalinFieldName", tmptsbFieldName),
                new SqlParameter("@cysalinContent", tmptsbContent)};
			DataBaseExt.SelectQueryData(SQL, param);
		}

		/// <summary>
		/// Removes every row for this key and report type pair, whatever its field name.
		/// </summary>
		public void DeletePayAttPaidFrom(string tmptsbKeys, int tmptsbRptType)
		{
			string SQL = @"
     Delete  
from lorveRel 
WHERE cysalinKeys=@cysalinKeys
 AND  cysalinRptType=@cysalinRptType ";
			SqlParameter[] param =
            {
                new SqlParameter("@cysalinKeys", tmptsbKeys),
                new SqlParameter("@cysalinRptType", tmptsbRptType)};
			DataBaseExt.SelectQueryData(SQL, param);
		}
	}
}
