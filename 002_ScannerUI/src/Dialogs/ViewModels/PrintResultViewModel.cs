/*
 * Confirmation dialog shown before printing. It reads the number list, blank kind and wave type
 * from the dialog parameters, shows how many numbers will print and for which blank kind, and
 * closes with OK on commit.
 */
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Input;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Kim.Common.Infrastructure.Enums.Common;
using Kim.Extension;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class PrintResultViewModel :  DialogViewModel
    {
        public int NumbersCount
        {
            get => GetValue(() => NumbersCount);
            set => SetValue(() => NumbersCount, value);
        }
        public BlankKind BlankKind
        {
            get => GetValue(() => BlankKind);
            set => SetValue(() => BlankKind, value);
        }

        public string BlankKindText
        {
            get
            {
                // Adds the training mark when the wave is not standard; the setter ignores writes
                // because the text is derived.
                return BlankKind.GetDescription() + (IsStandartWaveType ? "" : " (тренировка)");
            }
            set
            {
            }
        }

        public bool IsStandartWaveType
        {
            get => GetValue(() => IsStandartWaveType);
            set => SetValue(() => IsStandartWaveType, value);
        }

        public bool IsShowText
        {
            get => GetValue(() => IsShowText);
            set => SetValue(() => IsShowText, value);
        }

        public ICommand ToggleTextCommand => new RelayCommand(() =>
        {
            IsShowText = !IsShowText;
        }); 

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            // The text starts hidden each time the dialog opens; ToggleTextCommand flips it.
            IsShowText = false;
            // Only the length of the numbers array is kept, so three numbers give NumbersCount 3.
            NumbersCount = parameters.GetValue<string[]>("numbers").Length;
            BlankKind = parameters.GetValue< BlankKind > ("blankKind");
            IsStandartWaveType = parameters.GetValue<bool>("IsStandartWaveType");
            // BlankKindText stores nothing, so its change is raised by hand once both of its
            // inputs are set.
            NotifyPropertyChanged(nameof(BlankKindText));
        }
        /// <summary>
        ///     Заголовок окна
        /// </summary>
        public override string Title => "Подтверждение печати ДБО№2";

        #region Методы

        protected override void Commit()
        {
            RaiseRequestClose(new DialogResult(ButtonResult.OK));
        }

        #endregion
    }
}
