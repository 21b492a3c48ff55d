/*
 * Stores an uploaded certificate package in the data store and removes it again. Save reads the
 * file, imports its certificates through Certificates, takes the earliest NotAfter as the
 * package's expiry and refuses an expired package before anything is stored. Certificates is also
 * called by ExportService to build encryption recipients. Delete clears the package and marks the
 * exam's check list as lacking it.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Kim.Common.Exceptions;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The regional centre's certificate package (*.crs: certificates as DER, PKCS#7 or PKCS#12
    /// without password), kept in the <see cref="DataStore"/>. It is valid until the first of its
    /// certificates expires.
    /// </summary>
    public class CertificateService : ICertificateService
    {
        private readonly DataStore _store;

        public CertificateService(DataStore store)
        {
            _store = store;
        }

        public Task<CertPackage> Get() => Task.FromResult(_store.Read(s => s.CertPackage));

        public CertPackage Save(string fileName, Station station)
        {
            var data = File.ReadAllBytes(fileName);
            var certificates = Certificates(data);
            var package = new CertPackage
            {
                FileName = Path.GetFileName(fileName),
                ValidTo = certificates.Cast<X509Certificate2>().Min(c => c.NotAfter),
                Data = data
            };
            // Compared in local time; because the throw comes before Change, the store keeps
            // whatever package it held before.
            if (package.ValidTo < DateTime.Now)
                throw new CertificatePackageExpiredException($"Срок действия пакета сертификатов {package.FileName} истёк {package.ValidTo:dd.MM.yyyy}.");
            return _store.Change(s => s.CertPackage = package);
        }

        internal static X509Certificate2Collection Certificates(byte[] package)
        {
            var certificates = new X509Certificate2Collection();
            // Import takes the raw bytes in any of the package's formats; unreadable data throws
            // from here.
            certificates.Import(package);
            // Without this check an empty collection would reach Min in Save and fail there with a
            // less readable error.
            if (certificates.Count == 0)
                throw new CryptographicException("Файл не содержит сертификатов.");
            return certificates;
        }

        public Task Delete(Guid examId) => Task.FromResult(_store.Change(s =>
        {
            // Only this exam's list changes here; other exams' lists keep their flag until their
            // next Change in CheckRequirementsService recomputes it.
            if (s.CheckLists.TryGetValue(examId, out var checkList))
                checkList.CertificatePackageLoaded = false;
            return s.CertPackage = null;
        }));
    }
}
