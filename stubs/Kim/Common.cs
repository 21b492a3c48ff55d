// Stand-in for the maker's Kim.* shared libraries (also spelled Evvetia.* by some callers): the log,
// the enum description and check-code extensions, the system disk's free space and the exceptions.
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;

namespace Kim.Common.Infrastructure
{
    public interface ILogger
    {
        void Info(string message);
        void Error(string message, bool critical = false);
        void Error(Exception exception, bool critical = false);
    }

    /// <summary>Appends timestamped lines to a log file.</summary>
    public class FileLogger : ILogger
    {
        private readonly string _path;

        public FileLogger(string path)
        {
            _path = path;
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
        }

        public void Info(string message) => Write("INFO", message);

        public void Error(string message, bool critical = false) => Write(critical ? "CRITICAL" : "ERROR", message);

        public void Error(Exception exception, bool critical = false) => Error(exception.ToString(), critical);

        private void Write(string level, string message)
        {
            lock (this)
                File.AppendAllText(_path, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {level} {message}{Environment.NewLine}", Encoding.UTF8);
        }
    }
}

namespace Kim.Extension
{
    public static class EnumExtensions
    {
        /// <summary>The [Description] text of an enum member, else its name.</summary>
        public static string GetDescription(this Enum value)
        {
            var field = value.GetType().GetField(value.ToString());
            var attribute = field?.GetCustomAttributes(typeof(DescriptionAttribute), false).OfType<DescriptionAttribute>().FirstOrDefault();
            return attribute?.Description ?? value.ToString();
        }
    }

    public static class StringExtensions
    {
        private const string Alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

        /// <summary>Two check characters of a code: its characters weighted 1 and 3 in turn, as EAN does, summed modulo 36².</summary>
        public static string EAN(this string code)
        {
            var sum = code.ToUpperInvariant().Select((c, i) => c * (i % 2 == 0 ? 1 : 3)).Sum() % (Alphabet.Length * Alphabet.Length);
            return new string(new[] { Alphabet[sum / Alphabet.Length], Alphabet[sum % Alphabet.Length] });
        }
    }
}

namespace Kim.Common.Utils
{
    /// <summary>Free and total space of the system disk, in megabytes.</summary>
    public class SysDiscInfo
    {
        public string Name { get; set; }
        public long FreeSpace { get; set; }
        public long TotalSpace { get; set; }
        public int Limit { get; set; }
        public bool IsLow => FreeSpace < Limit;
    }

    public static class SystemDiscManager
    {
        /// <summary>Measures the system disk against a limit of free megabytes.</summary>
        public static SysDiscInfo Calculate(int limit)
        {
            var system = Environment.SystemDirectory;
            var drive = new DriveInfo(Path.GetPathRoot(string.IsNullOrEmpty(system) ? AppDomain.CurrentDomain.BaseDirectory : system));
            return new SysDiscInfo
            {
                Name = drive.Name,
                FreeSpace = drive.AvailableFreeSpace / (1024 * 1024),
                TotalSpace = drive.TotalSize / (1024 * 1024),
                Limit = limit
            };
        }
    }
}

namespace Kim.Common.Exceptions
{
    public class CertificatePackageExpiredException : Exception
    {
        public CertificatePackageExpiredException(string message) : base(message)
        {
        }
    }
}
