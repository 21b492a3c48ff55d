/*
 * Copies the SecureString into unmanaged memory and reads a managed string from it. The finally
 * block zeroes and frees that unmanaged copy even if reading throws. The returned string itself is
 * ordinary managed memory.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace WpfUtils.Helpers
{
    public static class SecureStringExtensions
    {
        /// <summary>
        /// The plain text of a SecureString; null gives null.
        /// </summary>
        public static string ToPlainString(this SecureString value)
        {
            if (value == null) return null;
            var ptr = Marshal.SecureStringToGlobalAllocUnicode(value);
            try
            {
                return Marshal.PtrToStringUni(ptr);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(ptr);
            }
        }
    }
}
