/*
 * Percentage change and rounded average, each returning a fixed value instead of dividing by zero.
 */
using System;

namespace Finanzmanager.Utilities
{
	public class Math
	{
		public static double PercentageChange(double oldValue, double newValue, bool assumeZeroAsHundred = true)
		{
			if (oldValue == 0)
			{
				return assumeZeroAsHundred ? 100 : 0;
			}

			// Dividing by |old| keeps the change's sign, e.g. -50 to -25 gives 50.
			return ((newValue - oldValue) / System.Math.Abs(oldValue)) * 100;
		}

		public static double Average(double value, double count, int digits = 2)
		{
			if (count <= 0)
			{
				return 0;
			}

			return System.Math.Round(value / count, digits);
		}
	}
}
