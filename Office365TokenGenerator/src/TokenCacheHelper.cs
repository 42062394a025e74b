using System.IO;
using Microsoft.Identity.Client;

namespace Office365TokenGenerator
{
    /// <summary>
    ///  Keeps an MSAL token cache in one plain file (MSAL v3 serialization), the format the
    ///  ElroRix service reads from its <c>&lt;user&gt;.bin3</c> files.
    /// </summary>
    public class TokenCacheHelper
    {
        private readonly object fileLock = new object();

        /// <summary>Full path of the cache file.</summary>
        public string FullFileName { get; set; }

        public void EnableSerialization(ITokenCache tokenCache)
        {
            tokenCache.SetBeforeAccess(BeforeAccessNotification);
            tokenCache.SetAfterAccess(AfterAccessNotification);
        }

        private void BeforeAccessNotification(TokenCacheNotificationArgs args)
        {
            lock (fileLock)
            {
                if (File.Exists(FullFileName))
                {
                    args.TokenCache.DeserializeMsalV3(File.ReadAllBytes(FullFileName));
                }
            }
        }

        private void AfterAccessNotification(TokenCacheNotificationArgs args)
        {
            if (args.HasStateChanged)
            {
                lock (fileLock)
                {
                    File.WriteAllBytes(FullFileName, args.TokenCache.SerializeMsalV3());
                }
            }
        }
    }
}
