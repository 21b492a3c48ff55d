using System;

namespace Scanner.Engine.Exceptions
{
    /// <summary>
    /// The certificate package uses a key algorithm that the export cannot encrypt with.
    /// </summary>
    public class CertificatePackageKeyAlgoritmException : Exception
    {
        public CertificatePackageKeyAlgoritmException(string message) : base(message)
        {
        }
    }
}
