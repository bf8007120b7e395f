/*
 * Decodes a key string into a non-negative whole number by reading two coefficients from fixed
 * character positions and a number starting at index 9, then solving a quadratic for it; one
 * overload also sets a floating-license flag from the first character.
 */
namespace MIVERIX.Operational.Security
{
    public class Licensing
    {
        static public int decrypt(string enc, ref bool floatLicense)
        {
            double u = (System.Convert.ToDouble((int)enc[3]) - 90);
            double m = (System.Convert.ToDouble((int)enc[8]) - 90) ;
            double t;
            double x;
            string chars = "-1234567890";
            // j is the first index from 9 on that is not a digit or dash, so t is the run of
            // digits and dashes starting there.
            int j = findFirstNotOf(enc, chars.ToCharArray(), 9);
            t = System.Convert.ToDouble(enc.Substring(9, j - 9));
            // Root term of u·x² + m·x − t = 0; for example u=1, m=2, t=3 gives k=4.
            double k = System.Math.Sqrt((m * m) + 4 * u * t);
            // An odd code at index 1 picks the minus root: with u=1, m=2, k=4 that is −3, so 0 is
            // returned, while the plus root gives 1.
            if ((int)enc[1] % 2 == 1)
            {
                x = (0 - m - k) / (2 * u);
            }
            else
            {
                x = (0 - m + k) / (2 * u);
            }
            // Fractional or negative roots return 0 before floatLicense is touched, so the
            // caller's flag keeps its value.
            if (x - (int)x != 0 || x < 0)
            {
                return 0;
            }
            if (((int)enc[0] % 3) == 0)
            {
                floatLicense = true;
            }
            else
            {
                floatLicense = false;
            }
            return (int)x;
        }

        static public int decrypt(string enc)
        {
            bool f = false;
            return decrypt(enc, ref f);
        }

        static public bool licenseIsFloat(string enc)
        {
            return (enc[0] == 0);
        }

        /// <summary>
        /// Returns -1 when every character from startIndex to the end is in anyOf.
        /// </summary>
        static private int findFirstNotOf(string str, char[] anyOf, int startIndex)
        {
            while (startIndex < str.Length && str.IndexOfAny(anyOf, startIndex) == startIndex)
            {
                ++startIndex;
            }
            return (startIndex >= str.Length) ? -1 : startIndex;
        }
    }
}
