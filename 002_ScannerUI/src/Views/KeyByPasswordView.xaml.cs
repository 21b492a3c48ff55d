using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Scanner.UI.Dialogs.ViewModels;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Enters key passwords in seven fields, moving the focus between them as the view model asks.
    /// </summary>
    public partial class KeyByPasswordView : UserControl
    {
        public KeyByPasswordView()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
            Loaded += (s, e) => Field1Box.Focus();
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.OldValue is KeyByPasswordViewModel oldViewModel)
                oldViewModel.MoveToControl -= OnMoveToControl;
            if (e.NewValue is KeyByPasswordViewModel newViewModel)
                newViewModel.MoveToControl += OnMoveToControl;
        }

        private void Field_KeyUp(object sender, KeyEventArgs e)
        {
            ((KeyByPasswordViewModel) DataContext).TextBox_KeyUp(sender, e);
        }

        /// <summary>
        /// Focuses the field bound to fieldName: caret at the start going forward, at the end going back.
        /// </summary>
        private void OnMoveToControl(string fieldName, bool forward)
        {
            var box = new[] { Field1Box, Field2Box, Field3Box, Field4Box, Field5Box, Field6Box, Field7Box }
                .FirstOrDefault(b => b.GetBindingExpression(TextBox.TextProperty)?.ParentBinding.Path.Path == fieldName);
            if (box == null) return;
            box.Focus();
            box.CaretIndex = forward ? 0 : box.Text.Length;
        }
    }
}
