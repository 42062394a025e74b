/*
 * Builds an MSAL v3 token cache for one user as a JSON string, for tests to write into a .bin3
 * file. Make derives the account ids, client_info and an unsigned ID token from its arguments, and
 * B64 base64url-encodes those parts.
 */
using System;
using System.Text;

namespace Office365TokenGenerator.Tests
{
    /// <summary>
    ///  Makes an MSAL v3 token cache (JSON) that AcquireTokenSilent answers offline: Account, IdToken,
    ///  an unexpired AccessToken for the scopes, RefreshToken and AppMetadata of one client and tenant.
    /// </summary>
    internal static class CacheJson
    {
        /// <summary>
        /// Space-separated; the AccessToken entry key uses its lowercase form, while the entry's
        /// target field keeps the original case.
        /// </summary>
        public const string Scopes = "offline_access email https://outlook.office.com/IMAP.AccessAsUser.All "
            + "https://outlook.office.com/POP.AccessAsUser.All https://outlook.office.com/SMTP.Send";

        public static string Make(string clientId, string tenantId, string userName)
        {
            const string env = "login.microsoftonline.com";
            // Fixed uid reused as the client_info uid, the ID token's oid and the
            // local_account_id, so every section points at the same account.
            string uid = "00000000-0000-0000-66f3-3332eca7ea81";
            string home = uid + "." + tenantId;
            // Tokens expire one hour after creation, so the cache stays unexpired while a test
            // runs.
            long now = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), exp = now + 3600;
            string clientInfo = B64("{\"uid\":\"" + uid + "\",\"utid\":\"" + tenantId + "\"}");
            // Header, claims and a literal sig part joined by dots; preferred_username carries the
            // user name that the loaded account later reports.
            string idToken = B64("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + B64(
                "{\"aud\":\"" + clientId + "\",\"iss\":\"https://" + env + "/" + tenantId + "/v2.0\",\"iat\":" + now
                + ",\"nbf\":" + now + ",\"exp\":" + exp + ",\"name\":\"Test User\",\"oid\":\"" + uid
                + "\",\"preferred_username\":\"" + userName + "\",\"sub\":\"sub\",\"tid\":\"" + tenantId
                + "\",\"ver\":\"2.0\"}") + ".sig";
            string common = "\"home_account_id\":\"" + home + "\",\"environment\":\"" + env + "\",\"client_id\":\"" + clientId + "\"";

            // Entry keys join home id, environment, credential type, client, realm and target with
            // dashes; the refresh token has empty realm and target, hence its trailing "--".
            return "{"
                + "\"Account\":{\"" + home + "-" + env + "-" + tenantId + "\":{\"home_account_id\":\"" + home
                + "\",\"environment\":\"" + env + "\",\"realm\":\"" + tenantId + "\",\"local_account_id\":\"" + uid
                + "\",\"username\":\"" + userName + "\",\"authority_type\":\"MSSTS\",\"client_info\":\"" + clientInfo + "\"}},"
                + "\"IdToken\":{\"" + home + "-" + env + "-idtoken-" + clientId + "-" + tenantId + "-\":{" + common
                + ",\"credential_type\":\"IdToken\",\"realm\":\"" + tenantId + "\",\"secret\":\"" + idToken + "\"}},"
                + "\"AccessToken\":{\"" + home + "-" + env + "-accesstoken-" + clientId + "-" + tenantId + "-" + Scopes.ToLowerInvariant()
                + "\":{" + common + ",\"credential_type\":\"AccessToken\",\"realm\":\"" + tenantId + "\",\"target\":\"" + Scopes
                + "\",\"secret\":\"at-secret\",\"token_type\":\"Bearer\",\"cached_at\":\"" + now + "\",\"expires_on\":\"" + exp
                + "\",\"extended_expires_on\":\"" + exp + "\"}},"
                + "\"RefreshToken\":{\"" + home + "-" + env + "-refreshtoken-" + clientId + "--\":{" + common
                + ",\"credential_type\":\"RefreshToken\",\"secret\":\"rt-secret\"}},"
                + "\"AppMetadata\":{\"appmetadata-" + env + "-" + clientId + "\":{\"environment\":\"" + env
                + "\",\"client_id\":\"" + clientId + "\"}}"
                + "}";
        }

        /// <summary>
        /// Base64url without padding: "a" encodes to "YQ==" and comes out as "YQ".
        /// </summary>
        private static string B64(string s) =>
            Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
    }
}
