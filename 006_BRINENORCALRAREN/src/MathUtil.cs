/*
 * Converts time spans into fractional years of 365.2422 days, measuring from now unless a start is
 * given; the date overloads drop the time of day first.
 */
using System;
using System.Diagnostics.Contracts;

namespace BRINENOR.CALRAREN
{
    public static class MathUtil
    {
        public static double CalculateYearsToDate(DateTime date)
        {
            return CalculateYearsToDate(date, DateTime.Now);
        }

        public static double CalculateYearsToDate(DateTime date, DateTime startingAt)
        {
            return CalculateYearsToTime(date.Date, startingAt.Date);
        }

        public static double CalculateYearsToTime(DateTime time)
        {
            return CalculateYearsToTime(time, DateTime.Now);
        }

        public static double CalculateYearsToTime(DateTime time, DateTime startingAt)
        {
            //+0.5 to figure in the fact that we nothing to say
            // about the time on expire day
            var a = time.Subtract(startingAt).TotalDays + 0.5;
            var b = 1.0 / 365.2422;

            return a * b;
        }
    }
}
