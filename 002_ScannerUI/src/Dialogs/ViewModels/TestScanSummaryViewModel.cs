/*
 * Dialog view model that shows test scan results as the tree nodes passed under "items". OK is
 * allowed only when none of those nodes has state Error, and it then just closes the dialog.
 */
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto.TestScans;
using System.Collections.Generic;
using System.Linq;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class TestScanSummaryViewModel : DialogViewModel
    {
        public override string Title => "Результаты тестового сканирования";

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            Items = parameters.GetValue<List<TreeViewNode>>("items");
        }

        public List<TreeViewNode> Items
        {
            get => GetValue<List<TreeViewNode>>(() => Items);
            set {
                SetValue(() => Items, value);
                // Only the listed nodes are checked, and only when Items is set. An empty list
                // gives true, null gives false, and three nodes with one Error give false.
                CanComplete = Items?.All(i => i.State != Kim.ValidationMessage.Enums.CheckRuleResult.Error) ?? false;
                
            }
        }

        public bool CanComplete
        {
            get => GetValue<bool>(() => CanComplete);
            set => SetValue(() => CanComplete, value);
        }

        protected override bool CanCommit()
        {
            return CanComplete;
        }

        protected override void Commit()
        {
           RaiseRequestClose(new DialogResult(ButtonResult.OK));
        }
    }
}
