using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Kim.Common.Infrastructure.Enums;
using Kim.Crypto.Interfaces.Entities;
using Kim.Crypto.UI;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Services;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.WpfUtils.Resources;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
	/// <summary>
	/// Модель визуализации шага выбора экзамена
	/// т.е. <see cref="SelectExamView"/>
	/// </summary>
	public class SelectExamViewModel : StepBaseViewModel
	{
		private readonly IDialogService _dialogService;
		private readonly IReportService _reportService;
		private readonly LogService _logService;
		private readonly LogInFormService _logInFormService;
		private readonly EndExamView _resource;

		/// <summary>
		/// Конструктор
		/// </summary>
		/// <param name="dialogService"></param>
		/// <param name="examInfo"></param>
		/// <param name="reportService"></param>
		/// <param name="logService"></param>
		/// <param name="logInFormService"></param>
		/// <param name="resource"></param>
		public SelectExamViewModel(IDialogService dialogService,
								   ExamInfo examInfo,
								   IReportService reportService,
								   LogService logService,
								   LogInFormService logInFormService,
								   EndExamView resource)
		{
			_dialogService = dialogService;
			ExamInfo = examInfo;
			_reportService = reportService;
			_logService = logService;
			_logInFormService = logInFormService;
			_resource = resource;

			// Selection is disabled while no exam is given; the commands below have no check and
			// are always enabled.
			SelectExamCommand = new RelayCommand<ExamView>(SelectExam, CanSelectExam);

			ChangeStationInfoCommand = new RelayCommand(ChangeStationInfo, CanChangeStationInfo);
			NewExamCommand = new RelayCommand(CreateNew);
			DeleteExamCommand = new RelayCommand<ExamView>(DeleteExam);
			EndExamCommand = new RelayCommand<ExamView>(EndExam);
			AboutCommand = new RelayCommand(ShowAboutView);
			UploadLogCommand = new RelayCommand(UploadLogs);
			KeyByPasswordCommand = new RelayCommand(ShowKeyByPasswordView);
			PrintDboCommand = new RelayCommand(ShowPrintDboView);
		}

		/// <summary>Команда выбора экзамена. <see cref="ExamView"/></summary>
		public ICommand SelectExamCommand { get; set; }

		/// <summary>Команда удаления экзамена. <see cref="ExamView"/></summary>
		public ICommand DeleteExamCommand { get; set; }

		/// <summary>Команда окончания экзамена. <see cref="ExamView"/></summary>
		public ICommand EndExamCommand { get; set; }

		/// <summary>Команда для создания нового экзамена. <see cref="ExamView"/></summary>
		public ICommand NewExamCommand { get; set; }

		/// <summary>Команда изменения начальных условий проведения экзамена. <see cref="ExamView"/></summary>
		public ICommand ChangeStationInfoCommand { get; set; }

		/// <summary>Команда показа формы "О программе". <see cref="ExamView"/></summary>
		public ICommand AboutCommand { get; set; }

		/// <summary>Команда отправки информации по станции на сервер. <see cref="ExamView"/></summary>
		public ICommand UploadLogCommand { get; set; }

		/// <summary>Команда показа формы "Создание ключа по паролю". <see cref="ExamView"/></summary>
		public ICommand KeyByPasswordCommand { get; set; }

		/// <summary>Команда перехода к шагу печати. <see cref="ExamView"/></summary>
		public ICommand PrintDboCommand { get; set; }

		/// <summary>Отображение экзаменов. <see cref="ExamView"/></summary>
		public List<ExamView> Exams
		{
			get => GetValue<List<ExamView>>(() => Exams);
			set => SetValue(() => Exams, value);
		}

		/// <summary>Отправка информации по станции на сервер. <see cref="ExamView"/></summary>
		private void UploadLogs() => _logService.Upload(Application.Current.MainWindow, ExamInfo.Station);

		/// <summary>Показывает форму "О программе". <see cref="ExamView"/></summary>
		private void ShowAboutView() => _dialogService.ShowDialog("AboutView");

		/// <summary>Показывает форму "Создание ключа по паролю". <see cref="ExamView"/></summary>
		private void ShowKeyByPasswordView()
		{
			// The key dialog opens only after the login form reports a valid token.
			var result = _logInFormService.ShowDialog(GetHandle());

			if (result.State == CheckTokenState.Ok)
			{
				_dialogService.ShowDialog("KeyByPasswordView");
			}
		}

		/// <summary>Переходит к шагу печати. <see cref="ExamView"/></summary>
		private void ShowPrintDboView() => MoveTo("PrintDboView");

		/// <summary>Переводит экзамен в состояние "закрыт" и создает протокол
		/// проведения экзамена. <see cref="ExamView"/></summary>
		private async void EndExam(ExamView exam)
		{
			// Определяем причину завершения экзамена
			if (!SelectEndExamReason(exam, out var reason)) return;

			// Выбираем флешку для сохранения протокола
			var driver = SelectDriver();
			// SelectDriver returns an empty string when the dialog is cancelled, and GetValue may
			// yield null, so both mean "no drive".
			if (String.IsNullOrEmpty(driver)) return;

			// Формируем протокол проведения экзамена
			try
			{
				SetIsBusy("Формирование протокола...");
				// The protocol is built before the exam is closed, so if the report fails the exam
				// stays open and can be closed again.
				var protocolFileName = await _reportService.BuildEndExamReport(ExamInfo.Station, exam, reason, driver);
				await ExamService.EndExamAsync(exam, reason);
				// Reloads the list so the closed state of the exam is shown.
				await LoadExams();
				// The busy indicator is released before the protocol dialog opens so it does not
				// stay up behind it.
				ReleaseIsBusy();
				ShowProtocol(protocolFileName);
			}
			catch (Exception ex)
			{
				ReleaseIsBusy();
				ShowError(ex);
			}
		}

		/// <summary>Определяет причину завершения экзамена. <see cref="ExamView"/></summary>
		/// <returns></returns>
		private bool SelectEndExamReason(ExamView exam, out EndExamReason reason)
		{
			var p = new DialogParameters
			{
				{"station", ExamInfo.Station},
				{"exam", exam}
			};
			var res = false;
			// Only a placeholder; it is never used, because res stays false unless OK set a real
			// reason.
			var selectedReason = EndExamReason.Success;
			// Prism's ShowDialog is modal and runs the callback before it returns, so the captured
			// locals are set by the time they are read below.
			_dialogService.ShowDialog("EndExamView", p, result =>
			{
				if (result.Result != ButtonResult.OK)
				{
					res = false;
					return;
				}

				selectedReason = result.Parameters.GetValue<EndExamReason>("reason");
				res = true;
			});
			reason = selectedReason;
			return res;
		}

		/// <summary>Выводит сообщение о сохранении на флешке протокола проведения экзамена. 
		/// <see cref="ExamView"/></summary>
		/// <param name="protocolFileName"></param>
		private void ShowProtocol(string protocolFileName)
		{
			var buttons = new List<ButtonInfo>
			{
				new ButtonInfo {Text = "Открыть папку", ButtonResult = ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocolFolder), CommandArgs = protocolFileName},
				new ButtonInfo {Text = "Открыть протокол", ButtonResult = ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocol), CommandArgs = protocolFileName},
				new ButtonInfo {Text = "ОК", ButtonResult = ButtonResult.OK}
			};
			var p = new DialogParameters
			{
				{"caption", "Протокол проведения экзамена"},
				{"message", _resource.ProtocolSavedMgs},
				{"image", MessageBoxImage.Asterisk},
				{"buttons", buttons}
			};
			// Every button closes with OK, so the callback tells them apart by the "button"
			// parameter.
			_dialogService.ShowDialog("CustomDialogView", p, CustomDialogCallback);
		}

		/// <summary>CallBack формы "CustomDialog". <see cref="ExamView"/></summary>
		/// <param name="r"></param>
		private void CustomDialogCallback(IDialogResult r)
		{
			// The parameter may be absent, and the plain "ОК" button has no command, so in both
			// cases nothing runs.
			var button = r.Parameters.GetValue<ButtonInfo>("button");
			button?.Command?.Execute(button.CommandArgs);
		}

		/// <summary>Открыть папку с файлом печатаемой формы. <see cref="ExamView"/></summary>
		/// <param name="fileName"></param>
		private void OpenProtocolFolder(object fileName) => Process.Start("explorer.exe", $@"/select, {fileName}");

		/// <summary>Открыть печатаемую форму. <see cref="ExamView"/></summary>
		/// <param name="fileName"></param>
		private void OpenProtocol(object fileName) => Process.Start($@"{fileName}");

		/// <summary>Выбор накопителя для печатаемых форм. <see cref="ExamView"/></summary>
		/// <returns></returns>
		private string SelectDriver()
		{
			var driver = String.Empty;
			// Modal, like the reason dialog, so driver is assigned before it is returned.
			_dialogService.ShowDialog("SelectDriverView", null, r =>
			{
				if (r.Result == ButtonResult.OK)
				{
					driver = r.Parameters.GetValue<string>("driver");
				}
			});

			return driver;
		}

		/// <summary>Удаляет выбранный экзамен. <see cref="ExamView"/></summary>
		/// <param name="exam"></param>
		private async void DeleteExam(ExamView exam)
		{
			var message = new StringBuilder();
			message.AppendLine("Подтвердите удаление экзамена:");
			message.AppendLine(exam.Info());

			// Anything other than OK, including closing the box, cancels the deletion.
			if (MessageBox.Show(message.ToString(), "Удаление экзамена",
					MessageBoxButton.OKCancel, MessageBoxImage.Question) != MessageBoxResult.OK)
				return;

			try
			{
				SetIsBusy("Удаление экзамена...");
				await ExamService.DeleteExamAsync(exam);
				ReleaseIsBusy();
			}
			catch (Exception ex)
			{
				ReleaseIsBusy();
				ShowError(ex);
			}

			// Runs even after a failed delete so the list shows what is actually stored.
			await LoadExams();
		}

		/// <summary>Проверка могут станция быть изменена. проверяем выбрана ли станция. 
		/// <see cref="ExamView"/></summary>
		/// <returns></returns>
		private bool CanChangeStationInfo() => ExamInfo.Station != null;

		/// <summary>Изменяет настройки начальных условий проведения экзамена. <see cref="ExamView"/></summary>
		private void ChangeStationInfo()
		{
			var p = new DialogParameters
			{
				{"examinfo", ExamInfo}
			};
			_dialogService.ShowDialog("StationInfoView", p, StationInfoChangedCallback);
		}

		/// <summary>Обработчик формы StationInfoChangedCallback. <see cref="StationInfoView"/></summary>
		/// <param name="r"></param>
		private async void StationInfoChangedCallback(IDialogResult r)
		{
			// The station is reloaded whatever the dialog result, because the dialog may have
			// saved changes to it.
			ExamInfo.Station = await ExamService.GetStationAsync();
		}

		/// <summary>Cоздает экзамен. <see cref="ExamView"/></summary>
		private void CreateNew()
		{
			// Clearing the current exam makes the creation step start empty instead of editing the
			// selected one.
			ExamInfo.CurrentExam = null;
			MoveTo("CreateExamView");
		}

		/// <summary>Проверка что экзамен выбран. <see cref="ExamView"/></summary>
		/// <param name="arg"></param>
		/// <returns></returns>
		private bool CanSelectExam(ExamView arg) => arg != null;

		/// <summary>Выбор экзамена. <see cref="ExamView"/></summary>
		/// <param name="exam"></param>
		private void SelectExam(ExamView exam)
		{
			// A closed exam is not opened directly; access goes through a separate dialog.
			if (exam.Closed)
			{
				OpenClosedExam(exam);
				return;
			}
			ExamInfo.CurrentExam = exam;
			MoveNext();
		}

		/// <summary>Вызывает форму "ClosedExamAccessView". <see cref="ExamView"/></summary>
		/// <param name="exam"></param>
		private void OpenClosedExam(ExamView exam)
		{
			var p = new DialogParameters
			{
				{"station", ExamInfo.Station},
				{"exam", exam}
			};
			_dialogService.ShowDialog("ClosedExamAccessView", p, ClosedExamAccessCallback);
		}

		/// <summary>Обратный вызов формы "ClosedExamAccessView". <see cref="ExamView"/></summary>
		/// <param name="result"></param>
		private void ClosedExamAccessCallback(IDialogResult result)
		{
			if (result.Result != ButtonResult.OK)
				return;

			// The exam is taken from the dialog result, not from the list item that was clicked.
			ExamInfo.CurrentExam = result.Parameters.GetValue<ExamView>("exam");
			MoveNext();
		}

		/// <summary>Загружает список экзаменов. <see cref="ExamView"/></summary>
		protected override async void StepLoaded()
		{
			// Base loading runs first, and the list is fetched after it.
			base.StepLoaded();
			await LoadExams();
		}

		/// <summary>Загрузка списка экзаменов. <see cref="ExamView"/></summary>
		private async Task LoadExams()
		{
			try
			{
				SetIsBusy("Загрузка списка экзаменов...");
				// The current auditory is saved before the list is fetched, so CurrentExam must
				// still refer to the previous selection at this point.
				await ExamService.SaveCurrentAuditoryAsync(ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);
				// Newest date first, then by subject code: two exams on the same day with codes 02
				// and 01 appear as 01, 02.
				Exams = (await ExamService.GetExamsAsync())
					.OrderByDescending(e => e.ExamDate)
					.ThenBy(e => e.Subject.Code)
					.ToList();
				ReleaseIsBusy();
			}
			catch (Exception ex)
			{
				ReleaseIsBusy();
				ShowError(ex);
			}
		}

		#region Properties

		/// <summary>Имя модели отображение для биндинга во View. <see cref="ExamView"/></summary>
		public override string StepName => "SelectExamView";

		/// <summary>Визуальный тип шага. <see cref="ExamView"/></summary>
		public override StepType StepType => StepType.Tech;

		/// <summary>Заголовок для биндинга во View. <see cref="ExamView"/></summary>
		public override string Title => "Выбор экзамена";

		/// <summary>Описание для биндинга во View. <see cref="ExamView"/></summary>
		public override string Description => string.Empty;

		/// <summary>Обозначает видимость "шапки" для биндинга во View. <see cref="ExamView"/></summary>
		public override bool IsHeaderVisible => false;

		/// <summary>Обозначает состояние "шага" для биндинга во View. <see cref="ExamView"/></summary>
		public override ExamState CurrentState => ExamState.Unknown;

		/// <summary>Обозначает видимость кнопок "характерных" для текущего шага. <see cref="ExamView"/></summary>
		public override bool IsControlButtonVisible => false;

		/// <summary>Обозначает видимость навигационной цепочки.
		/// Например: Выбор экзамена/Выбор участника/Тестирование. <see cref="ExamView"/></summary>
		public override bool IsBreadCrumbVisible => false;

		/// <summary>Обозначает видимость навигационных кнопок. <see cref="ExamView"/></summary>
		public override bool IsDirectOnly => true;

		/// <summary>Обозначает, показывать ли шаг в навигационной цепочке. <see cref="ExamView"/></summary>
		public override bool ShowInBreadcrumb => false;

		#endregion
	}
}
