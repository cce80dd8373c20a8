namespace Utils
{
    public static class IntHelper
    {
        /// <summary>The number that s holds, or defaultValue when it holds none.</summary>
        public static int ParseOrDefault(string s, int defaultValue) =>
            int.TryParse(s, out int value) ? value : defaultValue;
    }
}
