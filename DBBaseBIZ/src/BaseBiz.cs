/*
 * Helper routines that turn Gregorian dates into 民國 dates (year minus 1911), format amounts, write
 * numbers in Chinese characters, split keyword strings into a string[n,3] table and apply
 * lock-date rules to UI buttons or Web messages. They also read text files and the last bracketed
 * tag from a file. Every method is static and keeps no state. Most of them return "" rather than
 * throw when the input cannot be parsed, so callers must treat "" as failure.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DB.Base.BIZ.My;
using ToolsFun;

namespace DB.Base.BIZ
{
	public class BaseBiz
	{
		#region 轉換日期格式為"民國年/月/日"
		/// <summary>
		/// 轉換日期格式為"民國年/月/日"
		/// </summary>
		/// <param name="parDate">日期字串</param>
		/// <returns>格式化日期字串</returns>
		public static string WDateToCDate(string parDate)
		{
			try
			{
				// Example: "2024/3/5" gives year 2024 - 1911 = 113, which the "0##" format pads to
				// three digits (99 becomes "099"), so the result is "113/03/05". Any parse failure
				// returns "".
				return Strings.Format(Conversions.ToDouble(Strings.Format(Conversions.ToDate(parDate), "yyyy")) - 1911, "0##") + "/" + Strings.Format(Conversions.ToDate(parDate), "MM/dd");
			}
			catch (Exception ex)
			{
				return "";
			}
		}

		#endregion

		#region 轉換日期格式為"民國年月日"
		/// <summary>
		/// 轉換日期格式為"民國年月日"
		/// </summary>
		/// <param name="parDate">日期字串</param>
		/// <returns>格式化日期字串</returns>
		public static string WDateToCDateStyle1(string parDate)
		{
			try
			{
				if (parDate != null)
				{
					// Turning - and . into / lets "2024-03-05" and "2024.03.05" parse like
					// "2024/03/05", which gives "113年03月05日".
					parDate = parDate.Replace("-", "/").Replace(".", "/");
					return Strings.Format(Conversions.ToDouble(Strings.Format(Conversions.ToDate(parDate), "yyyy")) - 1911, "0##") + "年" + Strings.Format(Conversions.ToDate(parDate), "MM月dd日");
				}
				else
				{
					return "";
				}
			}
			catch (Exception ex)
			{
				return "";
			}
		}

		#endregion

		#region 金額格式化
		/// <summary>
		/// 金額格式化
		/// </summary>
		/// <param name="parValue">格式化值</param>
		/// <param name="parDecimal">小數位數</param>
		/// <param name="parGroupFlag">千分為符號</param>
		/// <param name="parDenominator">除數</param>
		/// <returns>格式化字串</returns>
		public static string FormatBudgetValue(string parValue, int parDecimal = 0, bool parGroupFlag = true, double parDenominator = 1, bool parShowAfterZeroDigit = false)
		{
			if (parValue != null)
			{
				if (Information.IsNumeric(parValue.Replace(",", "")))
				{
					// Example: "123456" with parDenominator 1000 and parDecimal 2 gives "123.46".
					// The fifth argument turns thousands grouping on or off.
					string strTemp = Strings.FormatNumber(Conversions.ToDouble(parValue) / parDenominator, parDecimal, TriState.UseDefault, TriState.UseDefault, parGroupFlag ? TriState.True : TriState.False);
					// A zero amount comes back as "" so that blank cells show. This match only
					// happens when parDecimal is 0. For 0 with parDecimal 2 the text is "0.00",
					// which the trimming below turns into "0".
					if (strTemp == "0")
					{
						return "";
					}
					else
					{
						if (!parShowAfterZeroDigit)
						{
							if (strTemp.IndexOf(".") > 0)
							{

								// An all-zero fraction is dropped unless parShowAfterZeroDigit is
								// set. For example "1,234.00" becomes "1,234", while "1,234.50" is
								// kept as it is.
								if (Conversion.Val(strTemp.Split('.')[1]) == 0)
								{
									return strTemp.Split('.')[0];
								}
								else
								{
									return strTemp;
								}
							}
							else
							{
								return strTemp;
							}
						}
						else
						{
							return strTemp;
						}
					}
				}
				else
				{
					return "";
				}
			}
			else
			{
				return "";
			}
		}

		#endregion

		#region 關鍵字查詢陣列值動態陣列
		/// <summary>
		/// 關鍵字查詢陣列值拆解
		/// </summary>
		/// <param name="parTxt">關鍵字查詢陣列值</param>
		/// <param name="parQtyFlag">關鍵字陣列筆數</param>
		/// <param name="parSplitFlag">單一關鍵字狀態拆解符號</param>
		/// <returns>關鍵字查詢陣列值(動態)</returns>
		public static Array SplitStrInArray(string parTxt, string parQtyFlag, string parSplitFlag = null)
		{
			// Example: "name,1,abc;id,0,5" with parQtyFlag ";" and parSplitFlag "," gives the rows
			// {name, " Like ", abc} and {id, " = ", 5}. Each segment must have at least three
			// parts, otherwise indexing [2] throws.
			string[] strTemp = parTxt.Split(Conversions.ToChar(parQtyFlag));
			if (Information.UBound(strTemp, 1) >= 0)
			{
				// There is one row per segment, with the columns field, operator and value.
				// Without parSplitFlag the array is returned with every cell left null.
				string[,] strReturn = new string[Information.UBound(strTemp, 1) + 1, 3];
				if (!string.IsNullOrEmpty(parSplitFlag))
				{
					string strValueTemp;
					for (int i = 0, loopTo = Information.UBound(strTemp, 1); i <= loopTo; i++)
					{
						strReturn[i, 0] = strTemp[i].Split(Conversions.ToChar(parSplitFlag))[0];
						strValueTemp = strTemp[i].Split(Conversions.ToChar(parSplitFlag))[1];
						if (Conversions.ToDouble(strValueTemp) == 0)
						{
							strReturn[i, 1] = " = ";
						}
						else if (Conversions.ToDouble(strValueTemp) == 1)
						{
							strReturn[i, 1] = " Like ";
						}
						else
						{
							// Any code other than 0 or 1 puts the literal "3" in the operator
							// column instead of an SQL operator.
							strReturn[i, 1] = "3";
						}

						strReturn[i, 2] = strTemp[i].Split(Conversions.ToChar(parSplitFlag))[2];
					}
				}

				return strReturn;
			}
			else
			{
				return null;
			}
		}

		#endregion

		#region 數字轉換為(國字
		/// <summary>
		/// 數字轉換為國字
		/// </summary>
		public static string WNumToCNum(int parNum)
		{
			// Each digit value is used directly as the index into this table.
			string[] strCNum = new string[] { "○", "一", "二", "三", "四", "五", "六", "七", "八", "九" };
			int intTenNum = parNum;
			string strReturn = "";
			int hun;
			int one;
			int ten;
			// Digit split, e.g. 305: hun=3, ten=0 (tens), one=5 (units), giving 三百○五. For 15 this
			// gives 一十五.
			hun = intTenNum / 100;
			one = intTenNum - 100 * hun;
			ten = one / 10;
			one = one - 10 * ten;
			if (hun > 0)
				strReturn = strCNum[hun] + "百";
			// After a hundreds digit, a zero tens digit writes ○ before a nonzero unit. A zero units
			// digit writes nothing, so 300 gives 三百, 5 gives 五 and 0 gives "".
			if (ten == 0)
			{
				if (one != 0)
					strReturn = strReturn + (hun > 0 ? strCNum[ten] : "") + strCNum[one];
			}
			else
			{
				if (one != 0)
					strReturn = strReturn + strCNum[ten] + "十" + strCNum[one];
				else
				{
					strReturn = strReturn + strCNum[ten] + "十";
				}
			}

			return strReturn;
		}
		#endregion

		#region 檢驗是否有鎖定日期
		/// <summary>
		/// 檢驗是否有鎖定日期(UI)
		/// </summary>
		/// <param name="parDefUserLevelas">使用者類別(0:開發人員,1:管理人員,2:一般人員)</param>
		/// <param name="parDate">擬定日期</param>
		/// <param name="parLockDate">所帳日期</param>
		/// <param name="parBtnEdit">修改的物件</param>
		/// <param name="parBtnDel">刪除的物件</param>
		public static void CheckLockDate(string parDefUserLevelas, string parDate, string parLockDate, ref object parBtnEdit, ref object parBtnDel)
		{
			var tmpDate = "";
			// Only levels above 2 are restricted. Lower levels return without touching the
			// buttons.
			if (Conversion.Val(parDefUserLevelas) > 2)
			{
				if (Operators.CompareString(parDate, "", false) != 0)
				{
					// If WebDateFun.StrToDate returns an empty result, no check is made.
					tmpDate = WebDateFun.StrToDate(parDate, 0);
					if (Operators.CompareString(tmpDate + "", "", false) != 0)
					{


						// With a lock date, any date before it disables both buttons. The
						// late-bound Enabled set lets any control type be passed in.
						if (Operators.CompareString(parLockDate + "", "", false) != 0)
						{
							if (DateTime.Compare(Conversions.ToDate(tmpDate), Conversions.ToDate(parLockDate)) < 0)
							{
								NewLateBinding.LateSet(parBtnEdit, null, "Enabled", new object[] { false }, null, null);
								NewLateBinding.LateSet(parBtnDel, null, "Enabled", new object[] { false }, null, null);
							}
						}
						else
						{
							// Without a lock date, the cutoff is the 5th of the current month. For
							// example, in March 2024 any date up to and including 2024/3/05
							// disables editing and deleting.
							if (DateTime.Compare(Conversions.ToDate(tmpDate), Conversions.ToDate(Conversions.ToString(DateTime.Today.Year) + "/" + Conversions.ToString(DateTime.Today.Month) + "/05")) <= 0)
							{
								NewLateBinding.LateSet(parBtnEdit, null, "Enabled", new object[] { false }, null, null);
								NewLateBinding.LateSet(parBtnDel, null, "Enabled", new object[] { false }, null, null);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// 檢驗是否有鎖定日期(Web)
		/// </summary>
		/// <param name="parDefUserLevelas">使用者類別(0:開發人員,1:管理人員,2:一般人員)</param>
		/// <param name="parDate">擬定日期</param>
		/// <param name="parLockDate">所帳日期</param>
		/// <returns>訊息結果</returns>
		public static string CheckLockDate(string parDefUserLevelas, string parDate, string parLockDate)
		{
            var tmpRetrurnValue = "";
			// A blank or whitespace-only date returns "" with no message. The format check runs
			// for every user level, while the lock check runs only for levels above 2.
			if (Operators.CompareString(Strings.Trim(parDate), "", false) != 0)
			{
                var tmpDate = WebDateFun.StrToDate(parDate, 0);
				if (Operators.CompareString(tmpDate + "", "", false) == 0)
					tmpRetrurnValue = "請示日期日期格式錯誤。";
				else if (Conversion.Val(parDefUserLevelas) > 2)
				{
                    // When the lock date converts to an empty result, the lock comparison is
                    // skipped and "" is returned.
                    var tmpLockDate = WebDateFun.StrToDate(parLockDate, 0);
					if (Operators.CompareString(tmpLockDate + "", "", false) != 0)
						if (DateTime.Compare(Conversions.ToDate(tmpDate), Conversions.ToDate(tmpLockDate)) < 0)
							tmpRetrurnValue = "請示日期不得小於所帳日期。";
				}
			}

			return tmpRetrurnValue;
		}
		#endregion

		#region 在新視窗開啟Crystal Reports
		/// <summary>
		/// 在新視窗開啟Crystal Reports
		/// </summary>
		/// <param name="parPath">開新視窗路徑</param>
		/// <param name="parFrameName">Frame名稱</param>
		/// <returns>執行訊息</returns>
		public static string OpenRptInWindows(string parPath, string parFrameName = null)
		{
			// parPath and parFrameName are inserted into the script as they are. A null frame name
			// becomes '' in the window.open call.
			return "<script>window.open('" + parPath + "', '" + parFrameName + "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>";
		}
		#endregion

		#region 讀取文字檔
		/// <summary>
		/// 讀取文字檔
		/// </summary>
		/// <param name="parFilePath">實體路徑</param>
		public static string ReadFromTextFile(string parFilePath)
		{
            System.IO.StreamReader objReader = null;

			try
			{
				objReader = System.IO.File.OpenText(parFilePath);
				// The finally block closes the reader whether the read succeeds or fails.
				return objReader.ReadToEnd();
			}
			catch (Exception ex)
			{
				// Only the message is kept, so the new exception has a plain Exception type and
				// loses the inner exception.
				throw new Exception(ex.Message);
			}
			finally
			{
				if (objReader != null)
					objReader.Close();
			}
		}
		#endregion


		#region 捞會計日期
		/// <summary>
		/// 捞會計日期
		/// </summary>
		public static void GetAccountDate(string parDate, int parDefYear, int parDefMonth, ref int parMonthVal, ref int parDayVal, ref string parWDate)
		{
            var tmpDate = WebDateFun.StrToDate(parDate, 0) + "";
			parWDate = tmpDate;
			if (Operators.CompareString(tmpDate + "", "", false) != 0)
			{
				// parDefYear is a 民國 year. For example, 112 + 1911 = 2023 is compared with the
				// year part of the converted date.
				if (Conversions.ToDouble(parDefYear + 1911) == Conversions.ToDouble(tmpDate.Split('/')[0]))
				{
					// When the year matches, month and day are read from parDate itself, so
					// parDate must be "/"-separated with at least three parts.
					parMonthVal = Conversions.ToInteger(parDate.Split('/')[1]);
					parDayVal = Conversions.ToInteger(parDate.Split('/')[2]);
				}
				else if (Conversions.ToDouble(parDefYear + 1911) > Conversions.ToDouble(tmpDate.Split('/')[0]))
				{
					// A date in an earlier year clamps to 1/1 of the default year, and a later
					// year clamps to 12/31.
					parMonthVal = 1;
					parDayVal = 1;
				}
				else if (Conversions.ToDouble(parDefYear + 1911) < Conversions.ToDouble(tmpDate.Split('/')[0]))
				{
					parMonthVal = 12;
					parDayVal = 31;
				}
			}
			else
			{
                // When the date does not convert, the default month is used with day 1. parWDate
                // has already been set to the empty result.
                parMonthVal = parDefMonth;
                parDayVal = 1;
			}
		}
		#endregion

		#region 大寫數字型態轉換
		/// <summary>
		/// 大寫數字型態轉換
		/// </summary>
		/// <param name="thisNum">傳入數值</param>
		/// <returns>轉換之大寫數字型態數值</returns>
		public static string WNumToChtNum(double thisNum)
		{
            bool flag = false;
			string[] strDigits = { "零", "壹", "貳", "參", "肆", "伍", "陸", "柒", "捌", "玖" };
			string[] strUnits = { "元", "拾", "佰", "仟", "萬", "拾", "佰", "仟", "億" };
			string[] strXunits = { "萬", "拾", "佰", "仟", "億" };
			// Digits are read one character at a time from the string form of thisNum. The unit
			// index counts from the right, so strUnits reaches 億 at nine digits.
			string strChtNum = Conversions.ToString(thisNum);

			int intLen = Strings.Len(strChtNum);
			string strTemp = "";
			// With more than four digits, the leading part uses strXunits and the last four digits
			// use strUnits. Example: for 12345, the upper part "1" gives 壹萬 and the lower part
			// "2345" gives 貳仟參佰肆拾伍元.
			if (intLen > 4)
			{
				for (int i = 1, loopTo = intLen - 4; i <= loopTo; i++)
				{
					if (Conversions.ToDouble(Strings.Mid(strChtNum, i, 1)) == 0)
					{
						// A run of zeros writes a single 零. flag stays set until the next nonzero
						// digit.
						if (flag)
						{
						}
						else
						{
							flag = true;
							strTemp += strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))];
						}
					}
					else
					{
						flag = false;
						strTemp = strTemp + strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))] + strXunits[intLen - 4 - i];
					}
				}

				// A trailing 零 in the upper part is replaced by 萬, so 10000 gives 壹萬 before the
				// lower part is added. A 零 straight after 億 stays, as the ten-thousands part is all zeros.
				if (Operators.CompareString(Strings.Right(strTemp, 1), "零", false) == 0 && Operators.CompareString(Strings.Right(strTemp, 2), "億零", false) != 0)
					strTemp = Strings.Left(strTemp, Strings.Len(strTemp) - 1) + "萬";
				// If the upper part ends in 億零, flag starts set, so a leading zero in the last
				// four digits adds no second 零.
				flag = Operators.CompareString(Strings.Right(strTemp, 2), "億零", false) == 0;

				for (int i = intLen - 4 + 1, loopTo1 = intLen; i <= loopTo1; i++)
				{
					if (Conversions.ToDouble(Strings.Mid(strChtNum, i, 1)) == 0)
					{
						if (flag)
						{
						}
						else
						{
							flag = true;
							strTemp += strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))];
						}
					}
					else
					{
						flag = false;
						strTemp = strTemp + strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))] + strUnits[intLen - i];
					}
				}
			}
			else
			{
				for (int i = 1, loopTo2 = intLen; i <= loopTo2; i++)
				{
					if (Conversions.ToDouble(Strings.Mid(strChtNum, i, 1)) == 0)
					{
						if (flag)
						{
						}
						else
						{
							flag = true;
							strTemp += strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))];
						}
					}
					else
					{
						flag = false;
						strTemp = strTemp + strDigits[Conversions.ToInteger(Strings.Mid(strChtNum, i, 1))] + strUnits[intLen - i];
					}
				}
			}

			// A trailing 零 means the number ended in zeros, so it becomes 元. For example, 100
			// reads as 壹佰零 and ends as 壹佰元.
			if (Operators.CompareString(Strings.Right(strTemp, 1), "零", false) == 0)
				strTemp = Strings.Left(strTemp, Strings.Len(strTemp) - 1) + "元";
			return strTemp;
		}

		#endregion

		#region 取得基本資料之資料截止日
		/// <summary>
		/// 取得基本資料之資料截止日
		/// </summary>
		/// <param name="parWorkYear">人事年資年</param>
		/// <param name="parWorkMonth">人事年資月</param>
		/// <returns>判斷後截止日字串</returns>
		public static string GetBasicDataStopDate(int parWorkYear, int parWorkMonth)
		{
			string tmpStopDate;
			// Only the current 民國 year ends at the end of the given month. For example, 113 with
			// month 2 gives "2024/2/29". Any other year gives Dec 31. parWorkMonth must be 1–12 or
			// DaysInMonth throws.
			if (parWorkYear == (System.DateTime.Today.Year - 1911))
			{
				tmpStopDate = Conversions.ToString(parWorkYear + 1911) + "/" + parWorkMonth + "/" + DateTime.DaysInMonth(parWorkYear + 1911, parWorkMonth);
			}
			else
			{
				tmpStopDate = Conversions.ToString(parWorkYear + 1911) + "/12/31";
			}

			return tmpStopDate;
		}
		#endregion

		#region 取得DLL版次
		/// <summary>
		/// 取得DLL版次
		/// </summary>
		/// <param name="FullPath">檔案路徑</param>
		/// <param name="ErrInfo">錯誤訊息</param>
		/// <returns>版次</returns>
		public static string GetSysVer(string FullPath, ref string ErrInfo)
		{
			string rVal = default;
			string strTmpV = default;
            System.IO.StreamReader TmpOpenFile;
			string VerStr;
				try
			{
				TmpOpenFile = System.IO.File.OpenText(FullPath);
				// Every line of the file is read, and each line starting with "[" overwrites
				// strTmpV. The last such line therefore wins, cut after its first "]", for example
				// "[1.2.3]".
				while (true)
				{
					VerStr = TmpOpenFile.ReadLine();
					if (Operators.CompareString(Strings.Mid(VerStr, 1, 1), "[", false) == 0)
					{
						int strLen = VerStr.Length;
						for (int i = 1, loopTo = strLen; i <= loopTo; i++)
						{
							if (Operators.CompareString(Strings.Mid(VerStr, i, 1), "]", false) == 0)
							{
								strTmpV = Strings.Mid(VerStr, 1, i);
								break;
							}
						}
					}

					if (VerStr == null)
						break;
				}

				TmpOpenFile.Close();
				rVal = strTmpV;
			}
			catch (Exception ex)
			{
				// On any error the message goes to ErrInfo and rVal stays null. With no bracketed
				// line the result is also null.
				ErrInfo = ex.Message;
			}

			return rVal;
		}
		#endregion
	}
}
