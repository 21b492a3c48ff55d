using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Kim.Common.Infrastructure.Enums.Common;
using Microsoft.WindowsAPICodePack.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The key of the DBO No.2 blanks: a file (JSON) issued for a station with the numbers of
    /// standard and translated (Chinese) blanks. Each number is handed out for print once, then
    /// printed in a run and marked a success or a reject.
    /// </summary>
    public class Dbo2KeyService
    {
        private readonly DataStore _store;

        public Dbo2KeyService(DataStore store)
        {
            _store = store;
        }

        public event Action<Dbo2KeyInfo> OnKeyLoaded;

        public event Action<Dbo2KeyLoadStatus, string> OnError;

        public Task<Dbo2KeyInfo> GetKey() => Read(s => s.Dbo2.Key);

        /// <summary>
        /// A key is loaded and numbers of it are still free.
        /// </summary>
        public Task<bool> HasKey() => Read(s => s.Dbo2.Key != null && s.Dbo2.Numbers.Any(n => n.Status == Dbo2NumberStatus.Free));

        /// <summary>
        /// One entry with the free numbers of each kind; none without a key.
        /// </summary>
        public Task<Dbo2NumbersInfo[]> GetNumbersInfo() => Read(s => s.Dbo2.Key == null
            ? new Dbo2NumbersInfo[0]
            : new[]
            {
                new Dbo2NumbersInfo
                {
                    AvalibleStandart = Free(s, BlankKind.Default).Count(),
                    AvalibleChine = Free(s, BlankKind.Translated).Count()
                }
            });

        public Task<PrintStatistic[]> GetPrintStatistic() => Read(s => s.Dbo2.Sessions.ToArray());

        /// <summary>
        /// Hands out count free numbers of the kind, or none when fewer are free.
        /// </summary>
        public Task<string[]> GetNumbersForPrint(BlankKind kind, int count) => Change(s =>
        {
            var numbers = Free(s, kind).Take(count).ToList();
            if (numbers.Count < count)
                return new string[0];
            numbers.ForEach(n => n.Status = Dbo2NumberStatus.Allotted);
            return numbers.Select(n => n.Number).ToArray();
        });

        /// <summary>
        /// Records the numbers as one print run.
        /// </summary>
        public Task SetNumbersPrinted(string[] numbers) => Change(s =>
        {
            var session = new PrintStatistic { SessionId = Guid.NewGuid(), Count = numbers.Length };
            foreach (var number in Find(s, numbers))
            {
                number.Status = Dbo2NumberStatus.Printed;
                number.SessionId = session.SessionId;
            }
            s.Dbo2.Sessions.Add(session);
            return session;
        });

        public Task SetNumbersStatusSuccess(string[] numbers) => SetStatus(s => Find(s, numbers), Dbo2NumberStatus.Success);

        public Task SetNumbersStatusReject(string[] numbers) => SetStatus(s => Find(s, numbers), Dbo2NumberStatus.Reject);

        public Task SetStatusSuccess(Guid sessionId) => SetStatus(s => s.Dbo2.Numbers.Where(n => n.SessionId == sessionId), Dbo2NumberStatus.Success);

        public Task SetStatusReject(Guid sessionId) => SetStatus(s => s.Dbo2.Numbers.Where(n => n.SessionId == sessionId), Dbo2NumberStatus.Reject);

        /// <summary>
        /// Asks for the key file and loads it; the result comes through OnKeyLoaded or OnError.
        /// </summary>
        public Task LoadKey()
        {
            using (var dlg = new CommonOpenFileDialog { Multiselect = false, EnsureFileExists = true })
            {
                dlg.Filters.Add(new CommonFileDialogFilter("Ключ для ДБО №2", "dat"));
                if (dlg.ShowDialog(Application.Current?.MainWindow) == CommonFileDialogResult.Ok)
                    LoadKey(dlg.FileName);
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// A new key replaces the numbers of the old one that were not printed.
        /// </summary>
        public void LoadKey(string fileName)
        {
            var file = ExamFile.Read<KeyFile>(fileName);
            if (file?.Numbers == null)
            {
                OnError?.Invoke(Dbo2KeyLoadStatus.WrongFormat, fileName);
                return;
            }
            var key = _store.Change(s =>
            {
                if (file.RegionCode != s.Station?.Region || file.StationCode != s.Station?.Ppe)
                    return null;
                var numbers = s.Dbo2.Numbers;
                numbers.RemoveAll(n => n.Status == Dbo2NumberStatus.Free || n.Status == Dbo2NumberStatus.Allotted);
                numbers.AddRange(file.Numbers.Select(n => new Dbo2Number { Number = n, Kind = BlankKind.Default })
                    .Concat((file.ChineNumbers ?? new List<string>()).Select(n => new Dbo2Number { Number = n, Kind = BlankKind.Translated }))
                    .Where(n => numbers.All(old => old.Number != n.Number)).ToList());
                return s.Dbo2.Key = new Dbo2KeyInfo { FileName = fileName, IsStandartWaveType = file.IsStandartWaveType };
            });
            if (key == null)
                OnError?.Invoke(Dbo2KeyLoadStatus.WrongStation, fileName);
            else
                OnKeyLoaded?.Invoke(key);
        }

        private static IEnumerable<Dbo2Number> Free(StationState s, BlankKind kind) =>
            s.Dbo2.Numbers.Where(n => n.Kind == kind && n.Status == Dbo2NumberStatus.Free);

        private static IEnumerable<Dbo2Number> Find(StationState s, string[] numbers) => s.Dbo2.Numbers.Where(n => numbers.Contains(n.Number));

        private Task SetStatus(Func<StationState, IEnumerable<Dbo2Number>> numbers, Dbo2NumberStatus status) => Change(s =>
        {
            // A reject is final.
            foreach (var number in numbers(s).Where(n => n.Status != Dbo2NumberStatus.Reject))
                number.Status = status;
            return status;
        });

        private Task<T> Read<T>(Func<StationState, T> read) => Task.FromResult(_store.Read(read));

        private Task<T> Change<T>(Func<StationState, T> change) => Task.FromResult(_store.Change(change));

        private class KeyFile
        {
            public int RegionCode { get; set; }

            public int StationCode { get; set; }

            public bool IsStandartWaveType { get; set; }

            public List<string> Numbers { get; set; }

            public List<string> ChineNumbers { get; set; }
        }
    }
}
