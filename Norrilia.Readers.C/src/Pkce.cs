using System.Security.Cryptography;
using System.Text;

namespace Norrilia.Readers
{
    /// <summary>
    /// Helpers for the PKCE verifier and challenge used in the browser sign-in flow.
    /// </summary>
    public static class Pkce
    {
        /// <summary>
        /// Generates a secret string that can be used to authenticate a user.
        /// </summary>
        /// <param name="size">The size of the string returned</param>
        /// <returns>A string containing only characters found in unreserved URL characters.</returns>
        public static string GenerateCodeVerifier(uint size = 128)
        {
            // Sizes outside 43 to 128 fall back to 128 rather than throwing.
            if(size < 43 || size > 128)
            {
                // unreasonable size set to default
                // https://datatracker.ietf.org/doc/html/rfc7636#section-4.1
                size = 128;
            }

            const string characters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~";

            char[] stringChars = new char[size];

            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                byte[] buffer = new byte[1];
                // Rejection sampling keeps the choice unbiased. With 66 characters the limit is
                // 256 - 256 % 66 = 198, so bytes 198 to 255 are drawn again.
                int limit = 256 - (256 % characters.Length);

                for (int i = 0; i < stringChars.Length; i++)
                {
                    do
                    {
                        random.GetBytes(buffer);
                    }
                    while (buffer[0] >= limit);

                    stringChars[i] = characters[buffer[0] % characters.Length];
                }
            }

            return new string(stringChars);
        }

        /// <summary>
        /// Returns the raw SHA-256 bytes of the ASCII verifier. Callers must encode them for the
        /// request.
        /// </summary>
        public static byte[] GenerateCodeChallenge(string codeVerifier)
        {
            using (SHA256 sha256Hash = SHA256.Create())
            {
                var bytes = sha256Hash.ComputeHash(Encoding.ASCII.GetBytes(codeVerifier));
                return bytes;
            }
        }
    }
}
