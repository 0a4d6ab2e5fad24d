using System;
using System.Security.Cryptography;
using System.Text;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Zentraler, symmetrischer Schutz fuer lokal gespeicherte
    /// Geheimnisse (SQL-Passwort etc.).
    ///
    /// Protect verschluesselt per DPAPI mit
    /// <see cref="DataProtectionScope.LocalMachine"/> + Entropy und
    /// schreibt <c>"DPAPI:" + Base64(ciphertext)</c>.
    ///
    /// Unprotect prueft:
    ///   <list type="bullet">
    ///     <item>Prefix <c>"DPAPI:"</c> -> DPAPI-Unprotect mit LocalMachine,
    ///           bei Fehler Fallback <c>CurrentUser</c>.</item>
    ///     <item>sonst: AesEncryption.Decrypt -&gt; bei Fehler Base64Decode
    ///           -&gt; wenn UTF8-valide: Klartext; sonst Encoding.Default;
    ///           ist der Wert kein Base64, wird er unveraendert geliefert.</item>
    ///   </list>
    /// </summary>
    public static class SecureStorage
    {
        /// <summary>
        /// Marks DPAPI values. Changing it sends existing stored values into the legacy branch.
        /// </summary>
        private const string DpapiPrefix = "DPAPI:";
        /// <summary>
        /// Must stay byte-identical. Values protected with different entropy cannot be unprotected.
        /// </summary>
        private static readonly byte[] Entropy =
            Encoding.UTF8.GetBytes("WK.DataCube.Secure.v1");

        /// <summary>
        /// Verschluesselt <paramref name="plainText"/> per DPAPI und
        /// schreibt den Wert als <c>"DPAPI:" + Base64(ciphertext)</c>.
        /// </summary>
        public static string Protect(string plainText)
        {
            // Null and empty are stored without a prefix, and Unprotect returns them unchanged.
            if (string.IsNullOrEmpty(plainText)) return plainText;

            byte[] plainBytes = Encoding.UTF8.GetBytes(plainText);
            // LocalMachine scope lets any account on this machine unprotect the value. The value
            // cannot be read on another machine.
            byte[] cipher = ProtectedData.Protect(plainBytes, Entropy,
                DataProtectionScope.LocalMachine);
            return DpapiPrefix + Convert.ToBase64String(cipher);
        }

        /// <summary>
        /// Entschluesselt einen gespeicherten Wert und erkennt dabei das
        /// Format. Alle Legacy-Formate werden abwaertskompatibel gelesen.
        /// </summary>
        public static string Unprotect(string storedValue)
        {
            if (string.IsNullOrEmpty(storedValue)) return storedValue;

            if (storedValue.StartsWith(DpapiPrefix))
            {
                // DPAPI-Format: Praefix strippen, Base64 decoden, unschutzen.
                byte[] cipher;
                try
                {
                    cipher = Convert.FromBase64String(
                        storedValue.Substring(DpapiPrefix.Length));
                }
                catch (Exception e)
                {
                    ErrorLogger.Log(
                        "SecureStorage.Unprotect: DPAPI-Wert ist kein " +
                        "gueltiges Base64.", e);
                    // Invalid Base64 after the prefix throws instead of falling through to the
                    // legacy readers.
                    throw new InvalidOperationException(
                        "Entschluesselung fehlgeschlagen - der gespeicherte " +
                        "Wert ist beschaedigt.", e);
                }

                // Versuch 1: LocalMachine
                try
                {
                    return Encoding.UTF8.GetString(
                        ProtectedData.Unprotect(cipher, Entropy,
                            DataProtectionScope.LocalMachine));
                }
                catch (CryptographicException)
                {
                    // Fallback 2: CurrentUser
                    try
                    {
                        // Reads values that were protected in CurrentUser scope with the same
                        // entropy.
                        return Encoding.UTF8.GetString(
                            ProtectedData.Unprotect(cipher, Entropy,
                                DataProtectionScope.CurrentUser));
                    }
                    catch (CryptographicException)
                    {
                        ErrorLogger.Log(
                            "SecureStorage.Unprotect: DPAPI-Entschluesselung " +
                            "fehlgeschlagen (Wert stammt vermutlich von " +
                            "einem anderen Rechner).", null);
                        // Both scopes failed. Profile.Base64Decode turns this exception into null.
                        throw new InvalidOperationException(
                            "Entschluesselung fehlgeschlagen - der Wert wurde " +
                            "vermutlich auf einem anderen Rechner " +
                            "verschluesselt.");
                    }
                }
            }

            // Legacy-Format (AES-GCM Base64 ODER Base64-Klartext):
            // 1) direkt als AES-GCM-Base64 lesen
            try
            {
                string aes = AesEncryption.Decrypt(storedValue);
                // An empty AES result falls through to the Base64 step.
                if (!string.IsNullOrEmpty(aes)) return aes;
            }
            catch (CryptographicException)
            {
                // GCM-Tag-Fehler -> kein AES-Wert
            }
            catch
            {
                // andere Decode-Fehler -> kein AES-Wert
            }

            // 2) Legacy-Klartext: Base64(UTF8(x)).
            //    Strikte UTF8-Dekodierung, bei ungueltigen Bytes
            //    Fallback auf Encoding.Default.
            try
            {
                byte[] bytes = Convert.FromBase64String(storedValue);
                try
                {
                    // Strict decoding throws on invalid bytes, so non-UTF-8 legacy bytes are read
                    // with the system code page instead of becoming replacement characters.
                    return new UTF8Encoding(false, true).GetString(bytes);
                }
                catch (DecoderFallbackException)
                {
                    return Encoding.Default.GetString(bytes);
                }
            }
            catch
            {
                // kein valides Base64 -> Klartext zurueckgeben (Fallback)
            }

            // Text that is not Base64 comes back as stored. Text that happens to be valid Base64
            // is decoded instead, so "YWJj" returns "abc".
            return storedValue;
        }
    }
}
