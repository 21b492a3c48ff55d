/*
 * Lets the user choose a blank type for a subject. When the dialog opens, the statistic service
 * returns the allowed types as one flag set, which is expanded into the individual enum values it
 * contains. SelectCommand sets the selection, and Commit returns it as "blankType"; CanCommit
 * allows this only for a value from that list.
 */
using Kim.Common.Infrastructure.Enums;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scheduler.Core.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using Prism.Regions;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class SelectBlankTypeViewModel : DialogViewModel
    {
        private readonly IStatisticService _statisticService;

        public SelectBlankTypeViewModel(IConfigurationService configurationService, IStatisticService statisticService)
        {
            _statisticService = statisticService;
            // Read once at construction and not refreshed afterwards.
            ExamType = configurationService.ExamType;
            SelectCommand = new RelayCommand<BlankBarcodeType>(Select);
        }
        public ExamType ExamType { get; set; }

        public Subject Subject { get => GetValue<Subject>(() => Subject); set => SetValue(() => Subject, value); }
        public List<BlankBarcodeType> AllowedTypes { get => GetValue<List<BlankBarcodeType>>(() => AllowedTypes); set => SetValue(() => AllowedTypes, value); }
        public override void OnDialogOpened(IDialogParameters parameters)
        {
            Subject = parameters.GetValue<Subject>("subject");
            var allowedTypes = _statisticService.GetAllowedBlankTypes(Subject);
            // A value is kept when all of its bits are set in allowedTypes, so composite enum
            // members also appear when every part is allowed. AdvancedMarkersForm and
            // AuditoryStatistics are always left out.
            AllowedTypes = Enum.GetValues(typeof(BlankBarcodeType)).OfType<BlankBarcodeType>()
                .Where(t => allowedTypes.HasFlag(t) && t != BlankBarcodeType.AdvancedMarkersForm && t != BlankBarcodeType.AuditoryStatistics).ToList();
        }

        public override string Title => "Изменение типа бланка";

        public BlankBarcodeType SelectedBlankType { get => GetValue<BlankBarcodeType>(() => SelectedBlankType); set => SetValue(() => SelectedBlankType, value); }

        public ICommand SelectCommand { get; set; }

        protected override bool CanCommit()
        {
            // Returns false before the dialog opens, because AllowedTypes is still null, and while
            // the selection is a value outside the list, such as the enum's default.
            return AllowedTypes?.Contains(SelectedBlankType) ?? false;
        }

        protected override void Commit()
        {
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("blankType", SelectedBlankType);
            RaiseRequestClose(result);
        }

        private void Select(BlankBarcodeType obj)
        {
            SelectedBlankType = obj;
        }
    }
}
