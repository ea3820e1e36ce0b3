using System;

namespace CharmCommonMethod
{
    /// <summary>
    /// Summary description for basic method.
    /// </summary>
    public class BasicMethod
    {
        /// <summary>
        /// Represents an interval of time.
        /// </summary>
        public enum DateInterval
        {
            /// <summary>
            /// Seconds.
            /// </summary>
            Second = 0,
            /// <summary>
            /// Minutes.
            /// </summary>
            Minute = 1,
            /// <summary>
            /// Hours.
            /// </summary>
            Hour = 2,
            /// <summary>
            /// Days.
            /// </summary>
            Day = 3,
            /// <summary>
            /// Weeks.
            /// </summary>
            Week = 4,
            /// <summary>
            /// Months (30 days).
            /// </summary>
            Month = 5,
            /// <summary>
            /// Quarters (90 days).
            /// </summary>
            Quarter = 6,
            /// <summary>
            /// Years (365 days).
            /// </summary>
            Year = 7
        }

        /// <summary>
        /// Calculates the difference between two dates in the given interval.
        /// </summary>
        /// <param name="Interval">The interval.. </param>
        /// <param name="StartDate">The start date.. </param>
        /// <param name="EndDate">The end date. </param>
        /// <returns></returns>
        public static long DateDiff(DateInterval Interval, System.DateTime StartDate, System.DateTime EndDate)
        {
            long lngDateDiffValue = 0;
            System.TimeSpan TS = new System.TimeSpan(EndDate.Ticks - StartDate.Ticks);
            switch (Interval)
            {
                case DateInterval.Second:
                    lngDateDiffValue = (long)TS.TotalSeconds;
                    break;
                case DateInterval.Minute:
                    lngDateDiffValue = (long)TS.TotalMinutes;
                    break;
                case DateInterval.Hour:
                    lngDateDiffValue = (long)TS.TotalHours;
                    break;
                case DateInterval.Day:
                    lngDateDiffValue = TS.Days;
                    break;
                case DateInterval.Week:
                    lngDateDiffValue = TS.Days / 7;
                    break;
                case DateInterval.Month:
                    lngDateDiffValue = TS.Days / 30;
                    break;
                case DateInterval.Quarter:
                    lngDateDiffValue = (TS.Days / 30) / 3;
                    break;
                case DateInterval.Year:
                    lngDateDiffValue = TS.Days / 365;
                    break;
            }
            return (lngDateDiffValue);
        }
        /// <summary>
        /// Inputs the number only handle. Use 'Key-Press' event (text box, ...).
        /// </summary>
        /// <param name="sender">The sender. </param>
        /// <param name="e">The System.Windows.Forms. key-press event argument.. </param>
        public static void InputNumberOnly(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (!(char.IsDigit(e.KeyChar) || e.KeyChar == (char)System.Windows.Forms.Keys.Back))
            {
                e.Handled = true;
            }
        }
    }
}
