namespace pelnevio.Common.Utilities.My.Resources
{
    /// <summary>
    /// Texts of the "My.Resources.Information" resource.
    /// </summary>
    public static class Information
    {
        /// <summary>
        /// Written as an XML comment into every sealed settings file (Sealable.VersionComment).
        /// </summary>
        public static string ConfigFileDisclaimer =>
            "Diese Datei wird vom Programm geschrieben und ist versiegelt. Wird sie von Hand geändert, verwirft das Programm sie beim Laden.";
    }
}
