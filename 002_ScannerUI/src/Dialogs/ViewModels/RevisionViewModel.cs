/*
 * Lets the user pick a folder and reads the metadata header of every .bnk file in it and in its
 * subfolders. It keeps only archive packages whose region, station, exam date and subject match
 * the current exam, then shows each auditorium's scanned document counts in Items.
 * SelectPathCommand runs LoadPackages, which uses ReadHeader to map each file path to its
 * metadata, or to null when a file cannot be read. Folder errors abort the load with a message and
 * a log entry. Commit only closes the dialog with OK.
 */
using Data.Transfer.Enities;
using Kim.Common.Infrastructure;
using Kim.Common.Infrastructure.Enums;
using Microsoft.WindowsAPICodePack.Dialogs;
using Prism.Services.Dialogs;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Dto;
using Scanner.UI.Core;
using Scanner.UI.Dto;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class RevisionViewModel : DialogViewModel
    {
        /// <summary>
        /// Supplies the current exam and station that every package is matched against in
        /// LoadPackages.
        /// </summary>
        private readonly ExamInfo _examInfo;
        private readonly ILogger _logger;
        private readonly IDataPackageSerialiser _dataPackageSerialiser;
        private readonly Kim.Serializer.Serializer.IBSerializer _serializer;

        public override void OnDialogOpened(IDialogParameters parameters)
        {
        }


        public override string Title => "Сводная ведомость по данным пакетов с бланками участников";

        protected override void Commit()
        {
            RaiseRequestClose(new DialogResult(ButtonResult.OK));
        }


        public ExamView Exam => _examInfo.CurrentExam;
        public Engine.Dto.Station Station => _examInfo.Station;

        /// <summary>
        /// Replaced as a whole on each successful load; a cancelled, failed or empty load leaves
        /// the previous rows shown.
        /// </summary>
        public List<VerificationAuditoriumItem> Items
        {
            get => GetValue<List<VerificationAuditoriumItem>>(() => Items);
            set => SetValue(() => Items, value);
        }

        public string SelectedPath
        {
            get => GetValue<string>(() => SelectedPath);
            set => SetValue(() => SelectedPath, value);
        }

        public ICommand SelectPathCommand { get; set; }


        public RevisionViewModel(ExamInfo examInfo, ILogger logger, IDataPackageSerialiser dataPackageSerialiser,  Kim.Serializer.Serializer.IBSerializer serializer)
        {
            _examInfo = examInfo;
            _logger = logger;
            _dataPackageSerialiser = dataPackageSerialiser;
            _serializer = serializer;

            SelectPathCommand = new RelayCommand(LoadPackages);
        }

        private void LoadPackages()
        {
            var dialog = new CommonOpenFileDialog()
            {
                Title = "Выберите папку с пакетами бланков",
                IsFolderPicker = true,
                EnsurePathExists = true,
            };

            // Disposes the picker. On cancel, the method returns before SelectedPath is changed,
            // so the previous path and rows stay.
            using (dialog)
            {
                var result = dialog.ShowDialog(Application.Current.MainWindow);

                if (result != CommonFileDialogResult.Ok)
                {
                    return;
                }

                SelectedPath = dialog.FileName;
            }

            KeyValuePair<string, DataPackage>[] dataPackages = null;
            try
            {
                // The search is recursive, so one inaccessible subfolder throws
                // UnauthorizedAccessException and aborts the whole load rather than skipping that
                // folder.
                var filesInFolder = Directory.GetFiles(SelectedPath, "*.bnk", SearchOption.AllDirectories);
                var packages = ReadHeader(filesInFolder);
                // Null entries are the files ReadHeader could not read, so they are dropped here.
                // The exam date is compared as text in day.month.year form with two-digit day and
                // month.
                dataPackages = packages
                    .Where(x => 
                        x.Value != null &&
                        x.Value.RegionCode == Station.Region &&
                        x.Value.StationCode == Station.Ppe &&
                        x.Value.ExamDate == $"{Exam.ExamDate:dd.MM.yyyy}" &&
                        x.Value.SubjectCode == Exam.Subject.Code &&
                        x.Value.File == TypeFile.Archive)
                    .ToArray();
            }
            catch (UnauthorizedAccessException ex)
            {
                ShowError(Application.Current.MainWindow, $"Ошибка доступа к папкам/файлам. Убедитесь, что Вы имеете доступ ко всем вложенным файлам и папкам в {SelectedPath}.");
                _logger.Error(ex);
                return;
            }

            catch (Exception ex)
            {
                ShowError(Application.Current.MainWindow, $"Произошла ошибка при считывании пакета с бланками участников экзамена.");
                _logger.Error(ex);
                return;
            }


            // Reached with an empty array when no file matched the current exam, including when
            // the folder has no .bnk files at all.
            if (dataPackages == null || dataPackages.Length == 0)
            {
                MessageBox.Show(Application.Current.MainWindow,
                        "В папке " + SelectedPath +
                        " не найдены пакеты с бланками участников экзамена, соответствующие текущему экзамену. Выберите другую папку, содержащие необходимые пакеты.",
                        "Пакеты с бланками не найдены", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }


            // Each auditorium is paired with the path of its package file. OfType skips elements
            // that are not AuditoryPackage. Staff auditoriums and codes of zero or below are left
            // out. Counts use HasFlag, so a document whose type combines several flags is counted
            // in every matching column. ParticipantCount is always 0 here. Sorting by code, then
            // file name, keeps rows for the same auditorium from several files next to each other.
            var items = dataPackages.SelectMany(x => x.Value.Auditorium.OfType<AuditoryPackage>(), (x, v) => new { Key = x.Key, v = v })
                                .Where(x => x.v.AuditoryCode != AuditoryCodes.Staff && x.v.AuditoryCode > 0)
                                .Select(x => new VerificationAuditoriumItem()
                                {
                                    AuditoriumCode = x.v.AuditoryCode,
                                    RegistrationCount = x.v.ScanDocuments.Count(b => b.DocType.HasFlag(BlankBarcodeType.Registration)),
                                    Blank1Count = x.v.ScanDocuments.Count(b => b.DocType.HasFlag(BlankBarcodeType.AnswerBlank1)),
                                    Blank2Sh1Count = x.v.ScanDocuments.Count(b => b.DocType.HasFlag(BlankBarcodeType.AnswerBlankAdditional)),
                                    Blank2Sh2Count = x.v.ScanDocuments.Count(b => b.DocType.HasFlag(BlankBarcodeType.AnswerBlankAdditional2)),
                                    DopBlankCount = x.v.ScanDocuments.Count(b => b.DocType.HasFlag(BlankBarcodeType.MarkersForm)),
                                    ParticipantCount = 0,
                                    Absence = x.v.Absence,
                                    Aborted = x.v.Aborted,
                                    Deleted = x.v.Deleted,
                                    FileName = Path.GetFileName(x.Key),
                                })
                              .OrderBy(x => x.AuditoriumCode)
                              .ThenBy(x => x.FileName)
                              .ToList();



            Items = items;
        }

        /// <summary>
        /// Opens each file read-only and reads only the package metadata. Any failure, including
        /// failing to open the file, stores null under that path, so one bad file does not stop the
        /// others. Keys are the full paths from the directory search.
        /// </summary>
        private Dictionary<string, DataPackage> ReadHeader(string[] fileNames)
        {
            Dictionary<string, DataPackage> data = new Dictionary<string, DataPackage>();

            foreach (var item in fileNames)
            {
                try
                {
                    using (var fs = new FileStream(item, FileMode.Open, FileAccess.Read))
                    {
                        var dataPackage = _dataPackageSerialiser.ReadDataPackageMetadata(fs);
                        data[item] = dataPackage;
                    }
                }
                catch
                {
                    data[item] = null;
                }
            }

            return data;
        }




    }
}
