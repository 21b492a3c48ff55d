/*
 * Lets the user view, replace and delete the certificate package stored for the exam. When the
 * dialog opens, the current package is fetched from ICertificateService into CertPackage, where
 * null means none is stored. Loading picks a single .crs file and saves it for the exam station,
 * replacing the bound package. Deleting removes the package of the current exam and clears
 * CertPackage. Both actions ask for confirmation first, the load only when a package is already
 * present.
 */
using Microsoft.WindowsAPICodePack.Dialogs;
using System;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Input;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Kim.Common.Exceptions;
using Kim.Common.Infrastructure;
using WpfUtils.Base;
using WpfUtils.Helpers;
using Scanner.UI.Core;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class CertPackageViewModel : DialogViewModel
    {
        /// <summary>
        /// Supplies the station used when saving a package and the current exam id used when
        /// deleting one.
        /// </summary>
        private readonly ExamInfo _examInfo;
        #region Свойства

        /// <summary>
        ///     Заголовок окна
        /// </summary>
        public override string Title => "Загрузка и просмотр сертификатов РЦОИ";

        private readonly ICertificateService _certificateService;

        private readonly ILogger _logger;

        public ICommand LoadCertPackageCommand { get; set; }
        public ICommand DeleteCertPackageCommand { get; set; }

        #endregion

        /// <summary>
        /// Bound package; null means nothing is loaded, which is also what CanDeletePackage checks.
        /// </summary>
        public CertPackage CertPackage
        {
            get => GetValue(() => CertPackage);

            set => SetValue(() => CertPackage, value);
        }

        public CertPackageViewModel(ICertificateService certificateService, ILogger logger, ExamInfo examInfo)
        {
            _certificateService = certificateService;
            _logger = logger;
            _examInfo = examInfo;

            LoadCertPackageCommand = new RelayCommand(LoadCertPackage);
            // The delete command is enabled only while CertPackage is set, through
            // CanDeletePackage.
            DeleteCertPackageCommand = new RelayCommand(DeletePackage, CanDeletePackage);
        }

        /// <summary>
        /// Ignores the dialog parameters and fetches the stored package from the service.
        /// </summary>
        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            CertPackage = await _certificateService.Get();
        }

        private bool CanDeletePackage() => CertPackage != null;

        private async void DeletePackage()
        {
            if (MessageBox.Show("Удалить пакет сертификатов?", "Удаление пакета сертификатов", MessageBoxButton.YesNo, MessageBoxImage.Warning) != MessageBoxResult.Yes)
                return;
            try
            {
                // CertPackage is cleared only after the delete succeeds; on failure the old
                // package stays bound and the error is shown.
                await _certificateService.Delete(_examInfo.CurrentExam.Id);
                CertPackage = null;
            }
            catch (Exception e)
            {
                ShowError(e);
            }
        }

        /// <summary>
        ///     Обработчик загрузки пакета сертификатов
        /// </summary>
        private async void LoadCertPackage()
        {
            // The replace warning appears only when a package is already loaded; with none, the
            // file dialog opens directly.
            if (CertPackage != null)
            {
                if (MessageBox.Show("Ранее загруженные сертификаты будут заменены.\nПродолжить?", "Загрузка пакета с сертификатами", MessageBoxButton.YesNo,
                        MessageBoxImage.Warning) != MessageBoxResult.Yes)
                {
                    return;
                }
            }

            using (var dlg = new CommonOpenFileDialog
            {
                DefaultExtension = "crs",
                Filters = { new CommonFileDialogFilter("Контейнер сертификатов", "crs") },
                Multiselect = false
            })
            {
                // Cancelling the file dialog leaves the current package untouched.
                if (dlg.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok) return;

                try
                {
                    // Save runs synchronously and receives the station from ExamInfo; its result
                    // becomes the bound package.
                    CertPackage = _certificateService.Save(dlg.FileName, _examInfo.Station);
                }
                catch (CertificatePackageExpiredException e)
                {
                    _logger.Error(e.Message, true);
                    MessageBox.Show(e.Message, "Ошибка", MessageBoxButton.OK, MessageBoxImage.Error);
                }
                catch (Exception error)
                {
                    // Any failure other than expiry deletes the stored package of the current
                    // exam. An expired package is only logged and shown, and nothing is deleted.
                    // A failed delete is logged, and the load error is still shown.
                    try
                    {
                        await _certificateService.Delete(_examInfo.CurrentExam.Id);
                    }
                    catch (Exception deleteError)
                    {
                        _logger.Error(deleteError.Message, true);
                    }
                    MessageBox.Show(error.Message, "Ошибка!", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        #region Методы

        protected override void Commit()
        {
            // Closes with OK; nothing is saved here, since loading and deleting take effect at
            // once.
            RaiseRequestClose(new DialogResult(ButtonResult.OK));
        }

        #endregion
    }
}
