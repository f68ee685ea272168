/*
 * Builds tables of distinct values from a DataTable. Rows are sorted on the key fields and each
 * row is compared only with the last row kept, which works because the sort places equal values
 * next to each other. The single-field overload also adds its result to the DataSet in ds when one
 * is set. The multi-field overload only returns its table.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;

namespace DB.Base.BIZ
{
	public class DataSetHelper
	{
		/// <summary>
		/// Target for SelectDistinct(TableName, …). The table name must not already exist in this
		/// DataSet, or Tables.Add throws.
		/// </summary>
		public DataSet ds;
		public DataSetHelper(DataSet DataSet)
		{
			ds = DataSet;
		}
		
		public DataSetHelper()
		{
			ds = null;
		}
		private bool ColumnEqual(object A, object B)
		{
			// Two DBNulls count as equal, so all null values fall into one row. A DBNull compared
			// with a value counts as different.
			if (A == DBNull.Value && B == DBNull.Value)
			{
				return true;
			}

			// one OF them IS DbNull
			if (A == DBNull.Value | B == DBNull.Value)
			{
				return false;
			}
			return Operators.ConditionalCompareObjectEqual(A, B, false);
		}
		
		public DataTable SelectDistinct(string TableName, DataTable SourceTable, string FieldName)
		{
			object LastValue = null;
			DataTable dt = new DataTable(TableName);
			dt.Columns.Add(FieldName, SourceTable.Columns[FieldName].DataType);
			foreach (DataRow dr in SourceTable.Select("", FieldName))
			{
				// LastValue starts as null, so the first sorted row is always kept.
				if (LastValue == null || !ColumnEqual(LastValue, dr[FieldName]))
				{
					LastValue = dr[FieldName];
					dt.Rows.Add(new[] {LastValue});
				}
			}

			if (ds != null)
				ds.Tables.Add(dt);
			return dt;
		}
		
		public System.Data.DataTable SelectDistinct(System.Data.DataTable SourceTable, string[] FieldNames)
		{
			object[] lastValues;
			System.Data.DataTable newTable;
			string fieldName;
			// An empty or null list of fields throws before any table is built.
			if (FieldNames == null || FieldNames.Length == 0)
				throw new ArgumentNullException("FieldNames");
			lastValues = new object[FieldNames.Length];
			newTable = new System.Data.DataTable();
			foreach (var currentFieldName in FieldNames)
			{
				fieldName = currentFieldName;
				newTable.Columns.Add(fieldName, SourceTable.Columns[fieldName].DataType);
			}

			foreach (System.Data.DataRow dRow in SourceTable.Select("", string.Join(", ", FieldNames)))
			{
				// lastValues starts all null, and fieldValuesAreEqual treats null as different, so
				// the first row is always added. Any field that differs from the previous row adds
				// a new row.
				if (!fieldValuesAreEqual(lastValues, dRow, FieldNames))
				{
					newTable.Rows.Add(createRowClone(dRow, newTable.NewRow(), FieldNames));
					setLastValues(lastValues, dRow, FieldNames);
				}
			}

			return newTable;
		}
		
		private bool fieldValuesAreEqual(object[] lastValues, System.Data.DataRow currentRow, string[] fieldNames)
		{
			bool areEqual = true;
			for (int i = 0, loopTo = fieldNames.Length - 1; i <= loopTo; i++)
			{
				// Equals compares boxed values, so the column types must match for values to count
				// as equal.
				if (!(lastValues[i] != null && lastValues[i].Equals(currentRow[fieldNames[i]])))
				{
					areEqual = false;
					break;
				}
			}

			return areEqual;
		}
		
		private System.Data.DataRow createRowClone(System.Data.DataRow sourceRow, System.Data.DataRow newRow, string[] fieldNames)
		{
			string field;
			foreach (var currentfield in fieldNames)
			{
				field = currentfield;
				newRow[field] = sourceRow[field];
			}
			return newRow;
		}
		
		private void setLastValues(object[] lastValues, System.Data.DataRow sourceRow, string[] fieldNames)
		{
			for (int i = 0, loopTo = fieldNames.Length - 1; i <= loopTo; i++)
				lastValues[i] = sourceRow[fieldNames[i]];
		}
		
		private object getFieldNames(ref System.Data.DataTable DT)
		{
			string NameStr = "";
			for (int i = 0, loopTo = DT.Columns.Count - 1; i <= loopTo; i++)
			{
				if (Operators.CompareString(NameStr, "", false) != 0)
					NameStr = NameStr + ",";
				NameStr = NameStr + DT.Columns[i].ColumnName;
			}

			// Joining the names and then splitting on commas gives the column names in column
			// order, as a string[] returned as object.
			return NameStr.Split(',');
		}

	}

}
