namespace ExceptionBase
{
    /// <summary>資料格式（Data Type）
    /// <list type="bullet">
    ///     <item>Text</item>
    ///     <item>XML</item>
    ///     <item>JSON</item>
    ///     <item>Image</item>
    ///     <item>Binary</item>
    /// </list>
    /// </summary>
    public enum DataType
    {
        /// <summary>Text</summary>
        Text = 1,

        /// <summary>XML</summary>
        XML,

        /// <summary>JSON</summary>
        JSON,

        /// <summary>Image</summary>
        Image,

        /// <summary>Binary</summary>
        Binary,
    }
}
