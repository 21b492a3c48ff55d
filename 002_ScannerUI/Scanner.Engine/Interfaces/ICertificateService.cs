using System;
using System.Threading.Tasks;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    public interface ICertificateService
    {
        Task<CertPackage> Get();

        /// <summary>
        /// Throws CertificatePackageExpiredException for an expired package.
        /// </summary>
        CertPackage Save(string fileName, Station station);

        Task Delete(Guid examId);
    }
}
