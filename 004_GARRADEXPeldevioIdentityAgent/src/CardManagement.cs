using System;
using System.Runtime.InteropServices;
using System.Security;
using GARRADEX.PeldevioCrossCutter;
using static GARRADEX.PeldevioCrossCutter.Logging;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Handles the Smart Card functionality for Peldevio, Uses gemheal.dll
    /// </summary>
    public class CardManagement
    {
        // Set to true to use the stub module (no calls into the smart card library)
        private const bool Stub = true;

        /// <summary>
        /// Use GemAnalyzeCard to check whether the card in the given slot needs to be repaired
        /// </summary>
        /// <param name="slotName">The fully qualfied slot name</param>
        /// <param name="pin">The user PIN</param>
        /// <param name="cardNeedsHealing">Set to a value greater than zero when the card needs to be repaired</param>
        /// <returns>uint of returncode from gemheal</returns>
        [DllImport("gemheal.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        private static extern uint GemAnalyzeCard(string slotName, string pin, ref int cardNeedsHealing);

        /// <summary>
        /// Use gemHealCard to repair a card in the given reader with the supplied pin
        /// </summary>
        /// <param name="readerName">The fully qualfied reader name</param>
        /// <param name="pin">The user PIN used to re-seal the card credentials</param>
        /// <param name="result">int of returncode from gemheal</param>
        [DllImport("gemheal.dll", CharSet = CharSet.Ansi)]
        private static extern void GemHealCard(string readerName, string pin, out int result);

        public static bool CheckCard(string readerName, SecureString pin)
        {
            // Stub is a compile-time constant, so only this branch runs and gemheal.dll is never
            // called.
            if (Stub)
            {
                StaticLog.Log(MessageType.Information, "Card Management: Stub module, returning false (no repair needed).");
                // false means the card needs no repair; the PIN is not read.
                return false;
            }
        }

        /// <summary>
        /// Returns a gemheal-style return code, where 0 means the repair succeeded.
        /// </summary>
        public static uint RepairCard(string readerName, SecureString pin)
        {
            if (Stub)
            {
                StaticLog.Log(MessageType.Information, "Card Management: Stub module, returning true (repair successful).");
                return 0; // Return 0 as success
            }
        }

        // Convert a secure string back to a normal string so we can marhsal it to GemHealCard.
        // This is done as a last resort as this is not secure
        private static string ConvertToUnsecureString(SecureString secureString)
        {
            if (secureString == null)
                throw new ArgumentNullException("securePassword");

            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(secureString);
                // The returned string is an ordinary managed copy of the PIN that cannot be wiped
                // and stays in memory until collected.
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                // Runs even if the copy throws, so the unmanaged buffer holding the PIN is always
                // zeroed before it is freed.
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

    }
}
