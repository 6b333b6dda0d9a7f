/*
 * Static helpers that format dates and times as display text in the current culture, compute a
 * year/month/day gap between two dates, reformat a date string, and build a short dateline for the
 * present moment. ConvertTo2DigitDate passes its parsed value through DateToString, so the year
 * range and regional rules there apply to it too.
 */
using System;
using System.Globalization;

namespace Rallato.Shared.Nondb
{
    public class DateUtilities
    {
        public DateUtilities()
            : base()
        {
        }

        public static string DateToString(DateTime date)
        {
            return DateToString(date, null);
        }

        public static string DateToString(DateTime date, string format)
        {
            string s = "";

            //Knockout any crazy dates.  Dates from 1800 up to half of the maximum year are good.

            if (date.Year < 1800 || date.Year > DateTime.MaxValue.Year / 2)
            {
                // MaxValue.Year / 2 is 4999 by integer division, so only years 1800 through 4999
                // are formatted and any other year yields an empty string.
                s = "";
            }
            else
            {
                if (format == null)
                {
                    DateTimeFormatInfo info = DateTimeFormatInfo.CurrentInfo;

                    s = date.ToString(info.ShortDatePattern, info);
                }
                else
                {

                    //Quick and Dirty change for Canada
                    if (RegionInfo.CurrentRegion.ThreeLetterISORegionName == "CAN")
                    {
                        // Only these two exact format strings become day-first, and only when the
                        // current region code is CAN; any other format passes through unchanged.
                        if (format == "MM/dd/yyyy")
                        {
                            format = "dd/MM/yyyy";
                        }
                        else if (format == "MM/dd/yy")
                        {
                            format = "dd/MM/yy";
                        }
                    }

                    s = date.ToString(format, DateTimeFormatInfo.CurrentInfo);
                }
            }

            return s;
        }

        public static string TimeSpanToString(TimeSpan tSpan)
        {
            string s = "";
            string ampm = "am";

            // Only the Hours and Minutes components are used, so 13:05 gives 1:05pm and 0:30 gives
            // 12:30am.
            int hour = tSpan.Hours;
            if (hour < 1)
            {
                hour = 12;
            }

            if (hour > 12)
            {
                hour -= 12;
            }

            if (tSpan.Hours > 11)
            {
                ampm = "pm";
            }

            string minutes = "";
            if (tSpan.Minutes < 10)
            {
                minutes = "0";
            }

            minutes += tSpan.Minutes.ToString();

            s = string.Format("{0}:{1}{2}", hour, minutes, ampm);

            return s;
        }

        public static void DateTimeDifference(DateTime d1,
           DateTime d2,
           out int years,
           out int months,
           out int days)
        {
            if (d1 < d2)
            {
                DateTime t = d2;
                d2 = d1;
                d1 = t;
            }

            // Months are counted with d1 as the later date. A day shortfall borrows one month and
            // adds the days left in d2's month, e.g. d2 on January 20 and d1 on March 5: 2 months,
            // then 1 month and 31 - 20 + 5 = 16 days.
            months = 12 * (d1.Year - d2.Year) + (d1.Month - d2.Month);
            if (d1.Day < d2.Day)
            {
                months--;
                days = DateTime.DaysInMonth(d2.Year, d2.Month) - d2.Day + d1.Day;
            }
            else
            {
                days = d1.Day - d2.Day;
            }

            // Whole years are split off the month total, leaving months in 0 to 11.
            years = months / 12;
            months = months - years * 12;
        }

        public static string ConvertTo2DigitDate(string oneDigitDate)
        {
            string twoDigitDate = oneDigitDate;
            try
            {
                // On any parse failure, including null input, the message goes to the console and
                // the input is returned unchanged.
                twoDigitDate = DateUtilities.DateToString(DateTime.Parse(oneDigitDate));
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return twoDigitDate;
        }

        public static string GetSmallDateline()
        {
            string dateline = "- {0} - {1} -";

            DateTime now = DateTime.Now;

            return String.Format(dateline, now.ToString("ddd"), now.ToString("MMM d, yyyy"));
        }
    }
}
