namespace Proxy_Multiply
{
    /// <summary>
    /// Removes HTML markup from text.
    /// </summary>
    public static class HtmlRemoval
    {
        /// <summary>
        /// Drops every character from a '&lt;' through the next '&gt;' and keeps the rest.
        /// </summary>
        public static string StripTagsCharArray(string source)
        {
            char[] array = new char[source.Length];
            int arrayIndex = 0;
            bool inside = false;
            foreach (char let in source)
            {
                if (let == '<')
                    inside = true;
                else if (let == '>')
                    inside = false;
                else if (!inside)
                    array[arrayIndex++] = let;
            }
            return new string(array, 0, arrayIndex);
        }
    }
}
