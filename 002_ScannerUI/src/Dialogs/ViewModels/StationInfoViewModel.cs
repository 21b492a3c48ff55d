/*
 * Dialog view model for editing station data and, under asymmetric encryption, attaching a token.
 * On open it takes the station from the ExamInfo passed as "examinfo", or creates one that allows
 * changing the region, and then loads regions and the stored token. Loading a token reads a tkn
 * file and verifies it through the login form; on success its region and station codes are copied
 * into Station. Commit saves the token when encryption is asymmetric, then saves the station and
 * returns the saved station under "station".
 */
using Kim.Common.Configurations;
using Kim.Crypto.Interfaces;
using Kim.Crypto.Interfaces.Entities;
using Kim.Crypto.Rsa.Entity;
using Kim.Crypto.UI;
using Kim.Serializer.Serializer;
using Microsoft.WindowsAPICodePack.Dialogs;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.UI.Core;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class StationInfoViewModel : DialogViewModel
    {
        /// <summary>
        /// Set in OnDialogOpened; when it is null, a new Station is used instead.
        /// </summary>
        private ExamInfo _examInfo;

        private readonly IExamService _examService;

        private readonly IConfigurationService _configurationService;

        private readonly LogInFormService _logInFormService;

        private readonly ICryptoService _cryptoService;

        private readonly IBSerializer _serializer;

        private readonly ITokenReader _tokenReader;

        private readonly IDialogService _dialogService;

        public StationInfoViewModel(IExamService examService, IConfigurationService configurationService, LogInFormService logInFormService, 
            ICryptoService cryptoService, IBSerializer serializer, ITokenReader tokenReader, IDialogService dialogService)
        {
            _examService = examService;
            _configurationService = configurationService;
            _logInFormService = logInFormService;
            _cryptoService = cryptoService;
            _serializer = serializer;
            _tokenReader = tokenReader;
            _dialogService = dialogService;

            LoadTokenCommand = new RelayCommand(LoadToken);
            CheckTokenCommand = new RelayCommand(CheckToken, CanCheckToken);
        }

        public override string Title => "Информация о ППЭ";

        public System.Windows.Input.ICommand LoadTokenCommand { get; set; }

        public System.Windows.Input.ICommand CheckTokenCommand { get; set; }

        public EncryptionType EncryptionType
        {
            get => GetValue<EncryptionType>(() => EncryptionType);
            set => SetValue(() => EncryptionType, value);
        }

        public Station Station
        {
            get => GetValue<Station>(() => Station);
            set => SetValue(() => Station, value);
        }

        public Token Token
        {
            get => GetValue<Token>(() => Token);
            set => SetValue(() => Token, value);
        }

        public ObservableCollection<Region> Regions
        {
            get => GetValue<ObservableCollection<Region>>(() => Regions);
            set => SetValue(() => Regions, value);
        }

        public string Error
        {
            get => GetValue<string>(() => Error);
            set => SetValue(() => Error, value);
        }

        private bool CanCheckToken() => Token != null;

        private void CheckToken()
        {
            // This overload only shows the login form and loads no container, so the check runs
            // against whatever container the crypto service already holds.
            var state = CheckToken(Token);

            // Cancelling or closing the login form ends here with no result shown; any other
            // state, including a failure, opens TokenCheckResultView.
            if (state == CheckTokenState.Canceled || state == CheckTokenState.Closed)
                return;
            var prms = new DialogParameters();

            prms.Add("state", state);
            prms.Add("token", Token);
            prms.Add("cert", _cryptoService.GetCertificate());

            _dialogService.ShowDialog("TokenCheckResultView", prms, null);
        }

        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            _examInfo = parameters.GetValue<ExamInfo>("examinfo");
            // When ExamInfo is present, its own Station object is the one edited, so changes show
            // there even before Commit.
            Station = _examInfo?.Station ?? new Station { CanChangeRegion = true };
            EncryptionType = _configurationService.EncryptionType;

            // Station and EncryptionType are set before the await, so the form has values while
            // regions and the token load.
            await LoadData();
        }

        private void LoadToken()
        {
            // The confirmation appears only when a token is already loaded; any answer other than
            // Yes keeps the old token.
            if (Token != null && MessageBox.Show("Внимание! Ранее загруженный токен ОГЭ будет заменен.\nПродолжить загрузку?", "Загрузка токена ОГЭ", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            Error = null;
            string fileName;
            using (var dialog = new CommonOpenFileDialog
            {
                Title = "Загрузка Токена ОГЭ",
            })
            {
                dialog.Filters.Add(new CommonFileDialogFilter("Токен ОГЭ", "tkn"));
                // The file picker is owned by the open Prism dialog window if there is one,
                // otherwise by the main window.
                var window = Application.Current.Windows.OfType<Prism.Services.Dialogs.DialogWindow>().FirstOrDefault() ?? Application.Current.MainWindow;
                if (dialog.ShowDialog(window) != CommonFileDialogResult.Ok) return;

                fileName = dialog.FileName;
            }

            LoadToken(fileName);
        }

        private void LoadToken(string fn)
        {
            // A null read and a container of another type both lead to the same error message.
            ICspProvider token = _tokenReader.Read(fn);
            if (token == null)
            {
                ShowError("Выбранный файл повреждён или не является токеном ОГЭ");

                return;
            }
            var ogeToken = token as OgeTokenPfxContainer;
            if (ogeToken != null)
            {
                // The Token is built before verification but assigned only when the check returns
                // Successed, so a failed check keeps the previous token and station codes.
                var t = new Token
                {
                    RegNumber = ogeToken.RegNumber,
                    RegionCode = ogeToken.RegionCode,
                    StationCode = ogeToken.StationCode,
                    Pfx = ogeToken.Pfx,
                    TokenBinary = _serializer.Serialize(ogeToken),
                    FileName = Path.GetFileName(fn)
                };
                if (CheckToken(ogeToken) == CheckTokenState.Successed)
                {
                    Token = t;
                    Station.Region = ogeToken.RegionCode;
                    Station.Ppe = ogeToken.StationCode;
                    // Region and Ppe are changed on the existing Station, so this view model's
                    // Station setter does not run and the notification is raised by hand.
                    NotifyPropertyChanged(() => Station);
                }
            }
            else
                ShowError("Выбранный файл повреждён или не является токеном ОГЭ");
        }

        private CheckTokenState CheckToken(Token token)
        {
            Error = null;
            IntPtr ptr = GetHandle();
            return _logInFormService.ShowDialog(false, ptr).State;
        }

        /// <summary>
        /// Unlike the Token overload, this loads the container into the crypto service and
        /// initialises the login form before showing it, so the container is loaded whatever the
        /// check's result.
        /// </summary>
        private CheckTokenState CheckToken(OgeTokenPfxContainer token)
        {
            Error = null;
            _cryptoService.LoadContainer(token);
            IntPtr ptr = GetHandle();
            _logInFormService.Init();
            return _logInFormService.ShowDialog(false, ptr).State;
        }

        private async Task LoadData()
        {
            var regions = await _examService.GetRegionsAsync();
            Regions = new ObservableCollection<Region>(regions);
            // Regions load first, then Token is replaced by the one stored in the exam service.
            Token = await _examService.GetTokenAsync();
        }

        /// <summary>
        /// Requires a valid station, and a token only under asymmetric encryption; with any other
        /// encryption type and no token, a valid station is enough.
        /// </summary>
        protected override bool CanCommit() => Station?.IsValid() == true && (_configurationService.EncryptionType != EncryptionType.Asymmetric || Token != null);

        protected override async void Commit()
        {
            if (_configurationService.EncryptionType == EncryptionType.Asymmetric)
                await _examService.SaveTokenAsync(Token);

            // The token is saved before the station, and the result carries the station returned
            // by SaveStationAsync rather than the edited object.
            var station = await _examService.SaveStationAsync(Station);
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("station", station);
            RaiseRequestClose(result);
        }
    }
}
