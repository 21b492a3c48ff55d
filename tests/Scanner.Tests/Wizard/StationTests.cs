/*
 * Tests of the station's wizard steps, dialogs and helpers, built from the same container
 * registrations as the program over a fresh temporary data store. The test class itself acts as
 * region manager, dialog service, step builder and container provider. It records each request in
 * _requests or _steps, so a test can check what a view model asked for. Dialogs are resolved and
 * opened by Open, and their closing result is caught in _closed.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using System.Threading.Tasks;
using CommonServiceLocator;
using Kim.Common.Infrastructure.Enums;
using Kim.Common.Infrastructure.Enums.Common;
using Kim.Crypto.Interfaces;
using Kim.Crypto.Rsa.Entity;
using Kim.Extension;
using Kim.ValidationMessage.Enums;
using Prism.Ioc;
using Prism.Regions;
using Prism.Services.Dialogs;
using Prism.Unity;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.TestScans;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Dto;
using Scanner.UI.Services;
using Scanner.UI.Wizard.Helpers;
using Scanner.UI.Wizard.ViewModels;
using Scheduler.Core.Enums;
using Xunit;

namespace Scanner.Tests.Wizard
{
	/// <summary>
	/// The station's view models on its services as the program registers them, on a data store in a
	/// new temporary folder. Regions, dialog windows and the steps' views are WPF, which Mono lacks:
	/// here the regions, the dialog service and the step builder record what is asked of them, and a
	/// dialog is its own view model, opened and driven by the test. The real step builder gets its
	/// steps from the test unconstructed, as most steps' constructors need WPF.
	/// </summary>
	public class StationTests : IRegionManager, IDialogService, IWizardStepBuilder, IContainerProvider
	{
		private readonly UnityContainerExtension _container = new UnityContainerExtension();
		/// <summary>
		/// Step view models created by the container-provider stub, keyed by type name such as
		/// "SelectExamViewModel".
		/// </summary>
		private readonly Dictionary<string, StepBaseViewModel> _steps = new Dictionary<string, StepBaseViewModel>();
		/// <summary>
		/// Navigation, dialog and step-move requests in the order they were made. Tests check the
		/// last entry.
		/// </summary>
		private readonly List<string> _requests = new List<string>();
		private readonly ExamView _exam = new ExamView { Id = Guid.NewGuid(), ExamDate = new DateTime(2027, 5, 27), Subject = new Subject { Code = 1, Name = "Русский язык" } };
		/// <summary>
		/// The result passed by the open dialog's RequestClose. It stays null while the dialog is
		/// still open.
		/// </summary>
		private IDialogResult _closed;

		public StationTests()
		{
			// These instances are registered before StationServices.Register, so the services it
			// registers get this class's recording versions.
			_container.RegisterInstance<IRegionManager>(this);
			_container.RegisterInstance<IDialogService>(this);
			StationServices.Register(_container, new DataStore(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))));
			// Registered after StationServices.Register, so the container resolves this recording
			// builder for IWizardStepBuilder.
			_container.RegisterInstance<IWizardStepBuilder>(this);
			// Code that resolves through the static ServiceLocator gets the same container as the
			// tests.
			ServiceLocator.SetLocatorProvider(() => new UnityServiceLocatorAdapter(_container.Instance));
		}

		private T Resolve<T>() => _container.Resolve<T>();

		/// <summary>
		/// Copies the given pairs into dialog parameters and calls OnDialogOpened after
		/// RequestClose is hooked, just as a dialog service would. _closed is reset first so each
		/// test sees only this dialog's result.
		/// </summary>
		private T Open<T>(params (string Key, object Value)[] parameters) where T : IDialogAware
		{
			var dialog = Resolve<T>();
			_closed = null;
			dialog.RequestClose += result => _closed = result;
			var dialogParameters = new DialogParameters();
			foreach (var (key, value) in parameters)
				dialogParameters.Add(key, value);
			dialog.OnDialogOpened(dialogParameters);
			return dialog;
		}

		private Task<Auditory> Room(int code) => Resolve<IExamService>().AddOrUpdateAuditory(new Auditory { ExamId = _exam.Id, Code = code });

		[Fact]
		public async Task ANewExamOfTheReferenceDataBecomesTheCurrentExamAndTheWizardGoesOn()
		{
			// The default date is the first listed date not before today. Create stays disabled
			// until a subject is chosen. After creation, the step asks the builder for the next
			// step, which the stub records as "> next".
			var step = Resolve<CreateExamViewModel>();
			step.Enter();
			Assert.Equal(step.ExamDates.First(d => d >= DateTime.Today), step.SelectedExamDate);
			Assert.False(step.CreateCommand.CanExecute(null));

			step.SelectedSubject = step.Subjects.Single(s => s.Code == 1);
			step.CreateCommand.Execute(null);

			var exam = Assert.Single(await Resolve<IExamService>().GetExamsAsync());
			Assert.Equal(exam.Id, Resolve<ExamInfo>().CurrentExam.Id);
			Assert.True(exam.Subject.Code == 1 && exam.ExamDate == step.SelectedExamDate);
			Assert.Equal("CreateExamView > next", _requests.Last());
		}

		[Fact]
		public async Task OnItsFirstStartTheStationIsAskedForAndSaved()
		{
			// On a first start the region can still be chosen, and commit waits for region and
			// PPE. After saving, the stored station no longer allows its region to change.
			var dialog = Open<StationInfoViewModel>(("examinfo", Resolve<ExamInfo>()));
			Assert.True(dialog.Station.CanChangeRegion);
			Assert.False(dialog.CommitCommand.CanExecute(null));

			dialog.Station.Region = dialog.Regions.Single(r => r.Code == 77).Code;
			dialog.Station.Ppe = 1234;
			dialog.CommitCommand.Execute(null);

			Assert.Equal(ButtonResult.OK, _closed.Result);
			var station = await Resolve<IExamService>().GetStationAsync();
			Assert.True(station.Ppe == 1234 && !station.CanChangeRegion);
		}

		[Fact]
		public async Task AnExamEndsAsHeldOnlyWithBlanksOrWithTheStaffFormsOfARoomScanningRegion()
		{
			// Region 50 does not allow a standard reason. Region 77 allows it only once the staff
			// room 7777, which already exists for the exam, has counted staff forms.
			Assert.False(Open<EndExamViewModel>(("exam", _exam), ("station", new Station { Region = 50, Ppe = 1 })).AllowStardartReason);
			var inRooms = new Station { Region = 77, Ppe = 1 };
			Assert.False(Open<EndExamViewModel>(("exam", _exam), ("station", inRooms)).AllowStardartReason);

			var staff = await Resolve<IExamService>().GetAuditoryAsync(_exam.Id, 7777);
			staff.Statistic = new AuditoryStatistic { All = 1, Forms = 1 };
			await Resolve<IExamService>().AddOrUpdateAuditory(staff);
			var dialog = Open<EndExamViewModel>(("exam", _exam), ("station", inRooms));
			Assert.True(dialog.AllowStardartReason);

			// Commit stays disabled until a reason is chosen. The chosen reason is returned under
			// "reason".
			Assert.False(dialog.CommitCommand.CanExecute(null));
			dialog.SelectReasonCommand.Execute(EndExamReason.NotHeld);
			dialog.CommitCommand.Execute(null);
			Assert.Equal(EndExamReason.NotHeld, _closed.Parameters.GetValue<EndExamReason>("reason"));
		}

		[Fact]
		public void AKeyPasswordIsValidOnlyWithTheCheckCodeOfItsDigits()
		{
			// The check value may come in lower case. Extra digits, a check value alone and null
			// are all refused.
			var keys = new PasswordsKeyService();
			var digits = "1234567890123456789012345";
			Assert.True(keys.CheckEAN(digits.EAN().ToLower() + digits));
			Assert.False(keys.CheckEAN("00" + digits));
			Assert.False(keys.CheckEAN(digits.EAN()));
			Assert.False(keys.CheckEAN(null));
		}

		[Fact]
		public void TheTestScanIsCompletedDespiteWarningsButNotWithErrors()
		{
			// A warning node still lets the test scan be committed. A critical failure disables
			// commit.
			var summary = Open<TestScanSummaryViewModel>(("items", new List<TreeViewNode> { new TreeViewNode { State = CheckRuleResult.Warning } }));
			summary.CommitCommand.Execute(null);
			Assert.Equal(ButtonResult.OK, _closed.Result);

			summary = Open<TestScanSummaryViewModel>(("items", new List<TreeViewNode> { new TreeViewNode { State = CheckRuleResult.CriticalFailed } }));
			Assert.False(summary.CommitCommand.CanExecute(null));
		}

		[Fact]
		public void DroppingAThumbnailReportsTheScanItNowPrecedesOrFollows()
		{
			// Drop takes a target index counted in the list before the item moves. Dropping
			// items[1] at 3 gives 0, 2, 1, 3 and reports the item it now precedes. Index 4, the
			// count, puts an item last and reports the item it follows. Drops that change nothing,
			// or use index -1, raise no event.
			var list = new ImageListViewModel();
			var items = Enumerable.Range(0, 4).Select(i => new ImageItemViewModel { ScanKey = Guid.NewGuid() }).ToList();
			list.Images = new ObservableCollection<ImageItemViewModel>(items);
			BlankMovedEventArgs moved = null;
			list.OnBlankMoved += (s, e) => moved = e;

			list.Drop(items[1], 3);
			Assert.Equal(new[] { items[0], items[2], items[1], items[3] }, list.Images);
			Assert.True(moved.Moved == items[1].ScanKey && moved.MoveBefore == items[3].ScanKey && moved.MoveAfter == null);

			list.Drop(items[0], 4);
			Assert.Equal(items[0], list.Images.Last());
			Assert.True(moved.MoveAfter == items[3].ScanKey && moved.MoveBefore == null);

			moved = null;
			list.Drop(items[2], 0);
			list.Drop(items[0], 4);
			list.Drop(items[3], -1);
			Assert.Null(moved);
		}

		[Fact]
		public async Task ARoomIsAddedWithACodeNoOtherRoomHasAndTheStaffKeepsItsCode()
		{
			// Code 10000 is refused outright. Code 101 is already used, so commit sets Error and
			// leaves the dialog open. Code 102 closes it with a new room that is ready to scan.
			var dialog = Open<AddEditAuditoryViewModel>(("examId", _exam.Id), ("auditories", new List<int> { 101, 7777 }));
			dialog.Code = 10000;
			Assert.False(dialog.CommitCommand.CanExecute(null));
			dialog.Code = 101;
			dialog.CommitCommand.Execute(null);
			Assert.True(_closed == null && dialog.Error != null);

			dialog.Code = 102;
			dialog.ParticipantCount = 15;
			dialog.CommitCommand.Execute(null);
			var room = _closed.Parameters.GetValue<Auditory>("auditory");
			Assert.True(room.ExamId == _exam.Id && room.Code == 102 && room.ParticipantCount == 15 && room.ReadyToScan);

			var staff = await Room(7777);
			// Editing the staff room 7777 does not allow its code to change.
			Assert.False(Open<AddEditAuditoryViewModel>(("auditory", staff), ("auditories", new List<int> { 7777 })).CanChangeCode);
		}

		[Fact]
		public void NotificationsAreIgnoredOnlyWithTheTechniciansPassword()
		{
			// The technician's password is case-sensitive. A failed attempt sets Error, clears the
			// password field and keeps the dialog open.
			var dialog = Open<ActivationCodeViewModel>();
			dialog.Login.Password = Secure("tech-2027");
			dialog.Login.CommitCommand.Execute(null);
			Assert.True(_closed == null && dialog.Login.Error != null && dialog.Login.Password == null);

			dialog.Login.Password = Secure("Tech-2027");
			dialog.Login.CommitCommand.Execute(null);
			Assert.Equal(ButtonResult.OK, _closed.Result);
		}

		[Fact]
		public async Task ACommentIsReturnedToTheCallerOrDeletedWithItsKeys()
		{
			var room = await Room(101);
			var scan = new Scan { Id = Guid.NewGuid(), AuditoryId = room.Id, BlankType = BlankBarcodeType.Bad, Comment = "Помарка" };
			// The scan is stored with the exam, and the exam and room are made current, so
			// deleting the comment can reach the stored scan.
			Resolve<DataStore>().Change(s => { s.Exams.Add(_exam); s.Scans.Add(scan); return s; });
			var examInfo = Resolve<ExamInfo>();
			examInfo.CurrentExam = _exam;
			examInfo.CurrentAuditory = room;
			var keys = new List<Guid> { scan.Id };

			// An empty comment cannot be committed. A changed comment is returned under "comment".
			var dialog = Open<SetCommentViewModel>(("comment", "Помарка"), ("keys", keys));
			dialog.Comment = "";
			Assert.False(dialog.CommitCommand.CanExecute(null));
			dialog.Comment = "Разрыв листа";
			dialog.CommitCommand.Execute(null);
			Assert.Equal("Разрыв листа", _closed.Parameters.GetValue<string>("comment"));

			dialog = Open<SetCommentViewModel>(("comment", "Помарка"), ("keys", keys));
			// Delete returns the same key list without a comment and clears the comment of the
			// stored scan.
			dialog.DeleteCommand.Execute(null);
			Assert.True(_closed.Result == ButtonResult.OK && _closed.Parameters.GetValue<List<Guid>>("keys") == keys && !_closed.Parameters.ContainsKey("comment"));
			Assert.Null((await Resolve<IScanService>().GetScanAsync(scan.Id)).Comment);
		}

		[Fact]
		public void TheBlankTypeOffersTheSubjectsBlanksButNotTheStationsExtendedForms()
		{
			// An Oms subject offers its answer blank and the markers form, in that order. Commit
			// waits until a type is chosen.
			var dialog = Open<SelectBlankTypeViewModel>(("subject", new Subject { BlankSetType = BlankSetType.Oms }));
			Assert.Equal(new[] { BlankBarcodeType.AnswerBlank1, BlankBarcodeType.MarkersForm }, dialog.AllowedTypes.ToArray());
			Assert.False(dialog.CommitCommand.CanExecute(null));
			dialog.SelectCommand.Execute(BlankBarcodeType.AnswerBlank1);
			dialog.CommitCommand.Execute(null);
			Assert.Equal(BlankBarcodeType.AnswerBlank1, _closed.Parameters.GetValue<BlankBarcodeType>("blankType"));
		}

		[Fact]
		public void TheExportSummaryNamesTheExportedRoomsWithTheirRemarksAndTheRoomsLeftOut()
		{
			// The staff room is named "Штаб". Each room's remarks follow it indented by four
			// spaces, rooms not exported are listed by padded code, and the blank types come from
			// the flags passed.
			var staff = new Auditory { Code = 7777, Statistic = new AuditoryStatistic { All = 2, Forms = 2 } };
			var room = new Auditory { Code = 101, Statistic = new AuditoryStatistic { All = 5, Works = 2 } };
			var left = new Auditory { Code = 102 };
			var notifications = new Dictionary<Auditory, IEnumerable<NotificationItem>>
			{
				[room] = new[] { new NotificationItem { Message = "Комплектов бланков 2, участников 3." } },
				[staff] = new NotificationItem[0],
				[left] = new NotificationItem[0]
			};

			var text = ExportSummary.Build(new List<Auditory> { staff, room }, new List<Auditory> { staff, room, left },
				BlankBarcodeType.Registration | BlankBarcodeType.AnswerBlank1, notifications).ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.None);

			Assert.Equal(new[]
			{
				"Экспортируется аудиторий: 2 из 3.",
				"Аудитория Штаб: работ 0, изображений 2.",
				"Аудитория 0101: работ 2, изображений 5.",
				"    Комплектов бланков 2, участников 3.",
				"Не экспортируются: 0102.",
				"Бланки экзамена: Бланк регистрации, Бланк ответов № 1."
			}, text);
		}

		[Fact]
		public void APrintedRunIsConfirmedForItsNumbersAndATrainingRunIsMarked()
		{
			// The count comes from the numbers passed. Translated blanks outside the standard wave
			// are labelled as training.
			var dialog = Open<PrintResultViewModel>(("numbers", (object)new[] { "1", "2" }), ("blankKind", BlankKind.Translated), ("IsStandartWaveType", false));
			Assert.Equal(2, dialog.NumbersCount);
			Assert.Equal("Бланки с переводом (тренировка)", dialog.BlankKindText);
			dialog.CommitCommand.Execute(null);
			Assert.Equal(ButtonResult.OK, _closed.Result);
		}

		[Fact]
		public void BackLeadsToTheStepAStepWasReachedFromGoingForward()
		{
			// The real builder gets this class both as its region manager and as its container
			// provider. Build therefore fills _steps with step objects created without running
			// their constructors.
			var wizard = new WizardStepBuilder(this, this, Resolve<ExamInfo>());
			wizard.Build();
			StepBaseViewModel Step(string view) => _steps[view + "Model"];
			string Back(string view) => wizard.GetPrevious(Step(view));
			void Move(string from, string to) => wizard.MoveTo(Step(from), to);
			wizard.GetStartup();

			// Going back from LoadKeyAndJournalsView must not change where TechRequirementsView
			// came from.
			Move("SelectExamView", "TechRequirementsView");
			Move("TechRequirementsView", "LoadKeyAndJournalsView");
			Move("LoadKeyAndJournalsView", Back("LoadKeyAndJournalsView"));
			Assert.Equal("SelectExamView", Back("TechRequirementsView"));

			// Reaching TechRequirementsView through CreateExamView makes back return there, while
			// CreateExamView still leads back to SelectExamView.
			Move("SelectExamView", "CreateExamView");
			Move("CreateExamView", "TechRequirementsView");
			Move("TechRequirementsView", Back("TechRequirementsView"));
			Assert.Equal("SelectExamView", Back("CreateExamView"));
		}

		[Fact]
		public void ATokenFileGivesTheStationsCodesAndOpensOnlyWithItsPin()
		{
			// The token file is copied to the test output folder. It is expected to hold region 77
			// and station 1234 and to open its private key only with PIN 1234.
			var token = (OgeTokenPfxContainer)Resolve<ITokenReader>().Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Token", "token.tkn"));
			Assert.Equal((77, 1234), (token.RegionCode, token.StationCode));

			var crypto = Resolve<ICryptoService>();
			crypto.LoadContainer(token);
			Assert.False(crypto.Login("4321"));
			Assert.True(crypto.Login("1234") && crypto.GetCertificate().HasPrivateKey);
		}

		/// <summary>
		/// Login view models take a SecureString, so the test text is copied in character by
		/// character.
		/// </summary>
		private static SecureString Secure(string text)
		{
			var secure = new SecureString();
			foreach (var c in text)
				secure.AppendChar(c);
			return secure;
		}

		IRegionManager IRegionManager.CreateRegionManager() => this;

		/// <summary>
		/// Every navigation overload records only region and target as "region:uri". Callbacks are
		/// never invoked.
		/// </summary>
		void IRegionManager.RequestNavigate(string regionName, Uri source) => _requests.Add($"{regionName}:{source}");

		void IRegionManager.RequestNavigate(string regionName, Uri source, NavigationParameters navigationParameters) => _requests.Add($"{regionName}:{source}");

		void IRegionManager.RequestNavigate(string regionName, Uri source, Action<NavigationResult> navigationCallback, NavigationParameters navigationParameters) =>
			_requests.Add($"{regionName}:{source}");

		/// <summary>
		/// Both dialog methods record only the dialog name and never call the callback. Tests open
		/// dialogs themselves through Open.
		/// </summary>
		void IDialogService.Show(string name, IDialogParameters parameters, Action<IDialogResult> callback) => _requests.Add(name);

		void IDialogService.ShowDialog(string name, IDialogParameters parameters, Action<IDialogResult> callback) => _requests.Add(name);

		/// <summary>
		/// The stub builder has no steps. GetStartup returns null and the breadcrumbs are empty,
		/// and only the step builder test uses the real builder.
		/// </summary>
		void IWizardStepBuilder.Build()
		{
		}

		StepBaseViewModel IWizardStepBuilder.GetStartup() => null;

		List<StepItem> IWizardStepBuilder.GetBreadcrumbItems() => new List<StepItem>();

		/// <summary>
		/// Records the move as "step &gt; target", which step tests check through _requests.
		/// </summary>
		void IWizardStepBuilder.MoveTo(StepBaseViewModel from, string stepName) => _requests.Add($"{from.StepName} > {stepName}");

		/// <summary>
		/// Fixed answers, so a step's request to go on is recorded as "&gt; next" and going back as
		/// "&gt; back".
		/// </summary>
		string IWizardStepBuilder.GetNext(StepBaseViewModel step) => "next";

		string IWizardStepBuilder.GetPrevious(StepBaseViewModel step) => "back";

		/// <summary>
		/// Creates the step without running its constructor and keeps it under its type name. The
		/// test then looks it up by view name plus "Model".
		/// </summary>
		object IContainerProvider.Resolve(Type type) => _steps[type.Name] = (StepBaseViewModel)FormatterServices.GetUninitializedObject(type);

		object IContainerProvider.Resolve(Type type, string name) => throw new NotSupportedException();
	}
}
