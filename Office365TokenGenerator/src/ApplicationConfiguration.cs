namespace Office365TokenGenerator
{
    internal static class ApplicationConfiguration
    {
        /// <summary>
        ///  Initializes common application configuration.
        /// </summary>
        public static void Initialize()
        {
            Application.EnableVisualStyles();
            // Must run before the first window is created, or it throws.
            Application.SetCompatibleTextRenderingDefault(false);
#if NET5_0_OR_GREATER
            Application.SetHighDpiMode(HighDpiMode.SystemAware);
#endif
        }
    }
}
