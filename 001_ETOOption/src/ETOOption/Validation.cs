/*
 * Each check reports whether the text parses and meets a sign rule; text that does not parse gives
 * false.
 */
using System.Globalization;

namespace ETOOption
{
    /// <summary>
    /// Checks of the numbers typed into the dialogs' text boxes.
    /// </summary>
    public static class Validation
    {
        public static bool IsGTZero(string text)
        {
            double value;
            // Parses in the current culture, so the decimal separator follows the user's settings;
            // IsPositive differs only in accepting 0.
            return double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value) && value > 0;
        }

        public static bool IsPositive(string text)
        {
            double value;
            return double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value) && value >= 0;
        }

        public static bool IsGTZInt(string text)
        {
            int value;
            // int.TryParse rejects fractions and values beyond the int range, so "1.5" fails here.
            return int.TryParse(text, out value) && value > 0;
        }

        public static bool IsInteger(string text)
        {
            int value;
            return int.TryParse(text, out value);
        }
    }
}
