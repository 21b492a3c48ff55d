// Stand-in for the station's form recognition: no image is recognized. What recognition finds on a
// page (form type, barcode, subject, room) is read from the page file's name, key=value tokens
// between underscores (0001_type=Registration_barcode=2000001_subject=1.png), or from a sidecar text
// file of the same name with the extension .txt, one key=value a line, which wins over the name.
// The type is a BlankBarcodeType name, or Calibration / StaffCalibration for a calibration sheet.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core
{
    internal static class FormRecognition
    {
        public static string Sidecar(string page) => Path.ChangeExtension(page, ".txt");

        public static Dictionary<string, string> Read(string page)
        {
            var sidecar = Sidecar(page);
            var tokens = Path.GetFileNameWithoutExtension(page).Split('_')
                .Concat(File.Exists(sidecar) ? File.ReadAllLines(sidecar) : new string[0]);
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var pair in tokens.Select(t => t.Split(new[] { '=' }, 2)).Where(p => p.Length == 2))
                keys[pair[0].Trim()] = pair[1].Trim();
            return keys;
        }

        /// <summary>
        /// A page that is no blank type, or none known, is a blank not recognized.
        /// </summary>
        public static Scan Recognize(string page)
        {
            var keys = Read(page);
            keys.TryGetValue("type", out var name);
            keys.TryGetValue("barcode", out var barcode);
            var known = Enum.TryParse(name, true, out BlankBarcodeType type) && Enum.IsDefined(typeof(BlankBarcodeType), type);
            return new Scan
            {
                Id = Guid.NewGuid(),
                BlankType = known ? type : BlankBarcodeType.Bad,
                Barcode = barcode,
                SubjectCode = Number(keys, "subject"),
                AuditoryCode = Number(keys, "auditory"),
                Image = new ScanImage { Data = File.ReadAllBytes(page) }
            };
        }

        private static int Number(Dictionary<string, string> keys, string key) =>
            keys.TryGetValue(key, out var value) && int.TryParse(value, out var number) ? number : 0;
    }
}
