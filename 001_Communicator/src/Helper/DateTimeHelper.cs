using System;
using System.Globalization;

namespace Communicator.Helper
{

    public static class DateTimeHelper
    {
        private const string format = "yyyyMMddHHmmss";

        /// <summary>
        /// Get the current year into the format yyyy and return it as a string
        /// </summary>
        /// <returns>
        /// The current year as a string.
        /// </returns>
        public static string GetCurrentYear()
        {
            return DateTime.Now.Year.ToString();
        }
        /// <summary>
        /// This function takes a string in the format yyyyMMddHHmmss and returns a string of the
        /// parsed date
        /// </summary>
        /// <param name="input">The input string that you want to format.</param>
        /// <returns>
        /// The formatted date.
        /// </returns>
        public static string GetFormatedDateTimeString(string input)
        {
            if (input == string.Empty)
            {
                return input;
            }
            return DateTime.ParseExact(input, format, CultureInfo.InvariantCulture).ToString();
        }

        /// <summary>
        /// It takes the current date and time, subtracts seven days from it, and then returns the
        /// result as a string
        /// </summary>
        /// <returns>
        /// A string of the date and time seven days before the current date and time.
        /// </returns>
        public static string GetSevenDaysBefore()
        {
            return DateTime.Now.AddDays(-7).ToString(format);
        }

        /// <summary>
        /// This function returns the current date and time in the format yyyyMMddHHmmss
        /// </summary>
        /// <returns>
        /// A string that represents the current date and time.
        /// </returns>
        public static string GetDateTimeString()
        {
            return DateTime.Now.ToString(format);
        }
    }
}
