/*
 * Holds one shared static string value.
 */
namespace LibLorbeto
{
    public static class modCompatGlobals
    {
        /// <summary>
        /// Contains a single U+0000 character, so its length is 1.
        /// </summary>
        public static string vbNullString = System.Convert.ToChar(0).ToString();
    }
}
