/*
 * Static helpers for type checks, currency and file-size formatting, month arithmetic, path
 * trimming, list chunking and guessing a number's culture from its separators. FormatCurrency
 * calls IsNumeric before parsing; the other methods stand alone and share no state.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Finanzmanager.Utilities
{
	public class Common
	{
		public static bool IsNumeric(object Value)
		{
			if (Value == null || Value is DateTime)
			{
				return false;
			}

			// Boolean counts as numeric here; other types, such as byte or numeric strings, fall
			// through to Double.TryParse with the current culture.
			if (Value is Int16 || Value is Int32 || Value is Int64 || Value is Decimal || Value is Single || Value is Double || Value is Boolean)
			{
				return true;
			}

			return Double.TryParse(Value.ToString(), out _);
		}

		public static bool IsDate(object Value)
		{
			if (Value == null)
			{
				return false;
			}

			return DateTime.TryParse(Value.ToString(), out _);
		}

		public static string FormatCurrency(object Value, string CultureShortTag = null, string Format = "{0:C}")
		{
			if (Value == null || string.IsNullOrEmpty(Value.ToString()))
			{
				return "";
			}

			// Null, empty and non-numeric input all yield an empty string instead of throwing.
			if (!IsNumeric(Value))
			{
				return "";
			}

			// culture short tag e.g. de-DE
			if (string.IsNullOrEmpty(CultureShortTag))
			{
				CultureShortTag = CultureInfo.CurrentCulture.IetfLanguageTag;
			}

			if (double.TryParse(Value.ToString(), out _))
			{
				// The value is reparsed as double and formatted under that specific culture, so
				// the default "{0:C}" uses its currency symbol and separators.
				return string.Format(CultureInfo.CreateSpecificCulture(CultureShortTag), Format, double.Parse(Value.ToString()));
			}

			return Value.ToString();
		}

		public static string GetFileSize(string File = "", double Size = 0, bool HideSuffix = false)
		{
			// An existing file path wins over Size; a missing path falls back to Size.
			double FileSize = !string.IsNullOrEmpty(File) && System.IO.File.Exists(File) ? new FileInfo(File).Length : Size;

			string[] Sizes = { "B", "KB", "MB", "GB", "TB" };

			int order = 0;
			// Divides by 1024 until below 1024 or at TB, e.g. 1536 gives "1.500 KB"; HideSuffix
			// still leaves the trailing space.
			while (FileSize >= 1024 && order < Sizes.Length - 1)
			{
				order++;
				FileSize = FileSize / 1024;
			}

			return String.Format("{0:0.000} {1}", FileSize, HideSuffix ? "" : Sizes[order]);
		}

		public static int GetQuarter(DateTime dateTime)
		{
			// Maps months 1-3 to 1 through 10-12 to 4, e.g. May: (5+2)/3 = 2.
			return (dateTime.Month + 2) / 3;
		}

		public static int GetTotalMonths(DateTime s, DateTime e)
		{
			// Days are ignored; within one year an end month before the start returns 1 and the
			// same month returns 0.
			if (s.Year.Equals(e.Year))
			{
				if (e.Month - s.Month <= 0 && e.Month != s.Month)
				{
					return 1;
				}

				return System.Math.Abs(e.Month - s.Month);
			}

			// Across years, e.g. November to February of the next year gives 12+2-11 = 3.
			return System.Math.Abs(((e.Year - s.Year) * 12) + e.Month - s.Month);
		}

		public static string RemoveLeadingSlash(string value)
		{
			// Strips every leading backslash; forward slashes stay, and a null value throws.
			while (value.Length > 0 && value.Substring(0, 1).Equals(@"\"))
			{
				value = value.Substring(1);
			}

			return value;
		}

		public static List<List<T>> SplitArray<T>(List<T> objects, int targetBlockSize = 1000, int maxBlocks = 10)
		{
			var result = new List<List<T>>();

			if (objects == null || objects.Count <= 0)
			{
				return result;
			}

			int blockSize = targetBlockSize;
			// Grows the block size by 10% of the target (at least 1) until the chunk count fits
			// maxBlocks, e.g. 25000 items with defaults end at 2500 per block, 10 blocks; the last
			// block may be shorter.
			while ((int)System.Math.Ceiling((double)objects.Count / (double)blockSize) > maxBlocks)
			{
				blockSize += System.Math.Max(1, (int)System.Math.Round(targetBlockSize * 0.1, 0));
			}

			int blocksNeeded = (int)System.Math.Ceiling((double)objects.Count / (double)blockSize);
			var splitedLists = Enumerable.Range(0, blocksNeeded).Select(i => objects.Skip(i * blockSize).Take(blockSize));

			foreach (var list in splitedLists)
			{
				result.Add(list.ToList());
			}

			return result;
		}

		public static CultureInfo DetectCurrencyFormat(string amount)
		{
			if (string.IsNullOrWhiteSpace(amount))
			{
				throw new ArgumentException("The given value was empty.", "amount");
			}

			amount = amount.Trim();

			char? decimalSeparatorChar = null;

			bool containsCommaChar = amount.Contains(',');
			bool containsDotChar = amount.Contains('.');
			if (containsCommaChar)
			{
				// Any repeated comma or dot returns null, so "1.234.567" is not recognised.
				if (amount.Count(c => c == ',') > 1)
				{
					return null;
				}
			}

			if (containsDotChar)
			{
				if (amount.Count(c => c == '.') > 1)
				{
					return null;
				}
			}

			if (containsCommaChar && containsDotChar)
			{
				var lastIndexOfComma = amount.IndexOf(',');
				var lastIndexOfDot = amount.IndexOf('.');

				if (lastIndexOfDot < lastIndexOfComma)
				{
					// assuming "de-DE" since the comma comes after the dot

					decimalSeparatorChar = ',';
				}
				else
				{
					// assuming "en-US" since the dot comes after the comma

					decimalSeparatorChar = '.';
				}
			}
			else
			{
				// either the string does not contain any comma or any dot

				if (!containsCommaChar && !containsDotChar)
				{
					// assuming "de-DE" since it does not contain any grouping and both are allowed in this culture

					return new CultureInfo("de-DE");
				}
				else
				{
					// assuming "en-US" or "de-DE" since it only contains the comma or dot

					decimalSeparatorChar = containsCommaChar ? ',' : '.';
				}
			}

			// Parts are split at the chosen separator; at most two digits after it count as
			// decimals, e.g. "1.234,56" picks ',' with "56" and gives de-DE.
			var splittedValues = amount.Split(decimalSeparatorChar.Value).Select(p => p.Trim().Replace(" ", "")).ToArray();

			bool isLikelyDecimalValue = false;
			if (decimalSeparatorChar == '.')
			{
				if (splittedValues.Length == 2 && splittedValues[1].Length <= 2)
				{
					isLikelyDecimalValue = true;
				}
			}

			if (decimalSeparatorChar == ',')
			{
				if (splittedValues.Length == 2 && splittedValues[1].Length <= 2)
				{
					isLikelyDecimalValue = true;
				}
			}

			// With a single separator, three trailing digits mean grouping: "1.234" gives de-DE,
			// while "1,234" and "12.5" give en-US.
			if ((decimalSeparatorChar == ',' && isLikelyDecimalValue) || (decimalSeparatorChar == '.' && !isLikelyDecimalValue))
			{
				// "de-DE" is using the dot as thousand separator and the comma for decimal values

				return new CultureInfo("de-DE");
			}

			// "en-US" is using the comma as thousand separator and the dot for decimal values

			return new CultureInfo("en-US");
		}
	}
}
