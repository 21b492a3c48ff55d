/*
 * Builds a key from passwords entered for an exam date. Each password is typed into seven bound
 * text fields of 4, 3, 3, 3, 3, 3 and 7 characters, held in a linked list of PasswordItem so
 * keyboard handlers can move focus forward and back by raising MoveToControl with a field name.
 * After each key release the fields are joined and checked with CheckEAN, which sets
 * IsPasswordValid and so enables the add command. Added passwords are stored per selected date
 * through KeyPasswordService and listed in Passwords. Saving runs SavePasswordService validation,
 * which can call back into this model to ask the user whether to continue.
 */
namespace Scanner.UI.Dialogs.ViewModels
{
    using Kim.Crypto.Rsa;
    using Loyc.Collections.MutableListExtensionMethods;
    using Prism.Services.Dialogs;
    using Scanner.Engine.Dto;
    using Scanner.Engine.Interfaces;
    using Scanner.Engine.Services;
    using Scanner.UI.Core;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using System.Windows.Input;
    using global::WpfUtils.Base;
    using global::WpfUtils.Helpers;

    public class KeyByPasswordViewModel : DialogViewModel
    {
        private readonly PasswordsKeyService _passwordsKeyService;
        private readonly IExamService _examService;
        private readonly SavePasswordService _savePasswordService;
        private readonly KeyPasswordService _keyPasswordService;

        /// <summary>
        /// Raised with the name of the field to focus; the flag is true when moving to the next
        /// field and false when moving to the previous one.
        /// </summary>
        public event Action<string,bool> MoveToControl;

        public ICommand DateChangedCommand { get; set; }

        /// <summary>
        /// Field order and lengths drive navigation and pasting; each Name must match a FieldN
        /// property, since items are found by the binding's source property name.
        /// </summary>
        LinkedList<PasswordItem> passwordItems = new LinkedList<PasswordItem>();

        public KeyByPasswordViewModel
            (PasswordsKeyService passwordsKeyService,
            IExamService examService,
            SavePasswordService savePasswordService,
            KeyPasswordService keyPasswordService)
        {
            _passwordsKeyService = passwordsKeyService;
            _examService = examService;
            _savePasswordService = savePasswordService;
            _keyPasswordService = keyPasswordService;
            DateChangedCommand = new RelayCommand<DateTime>(SelectDate);

            // Subscribes the question handler, whose yes or no answer goes back to the service as
            // a bool.
            _savePasswordService.OnValidateQuestion += _savePasswordService_OnValidateQuestion;

            passwordItems.AddRange(new PasswordItem[]
            {
            new PasswordItem()
            {
                Name = nameof(Field1),
                Lenght = 4
            },
            new PasswordItem()
            {
                Name = nameof(Field2),
                Lenght = 3
            },
            new PasswordItem()
            {
                Name = nameof(Field3),
                Lenght = 3
            },
            new PasswordItem()
            {
                Name = nameof(Field4),
                Lenght = 3
            },
            new PasswordItem()
            {
                Name = nameof(Field5),
                Lenght = 3
            },
            new PasswordItem()
            {
                Name = nameof(Field6),
                Lenght = 3
            },
            new PasswordItem()
            {
                Name = nameof(Field7),
                Lenght = 7
            },
            });
        }

        /// <summary>
        /// Lists the subjects whose codes are in badSubjs, sorted by code with a two-digit code, so
        /// code 7 gives "07 - " and then the name; returns true only when the user chooses Yes.
        /// </summary>
        private async Task<bool> _savePasswordService_OnValidateQuestion(IEnumerable<long> badSubjs)
        {
            var subjs = (await _examService.GetSubjectsAsync())
                .Where(x => badSubjs.Contains(x.Code))
                .OrderBy(x => x.Code)
                .Select(x => string.Format("{0:00} - {1}", x.Code, x.Name));

            var msg = "Для некоторых предметов введены не все пароли. Печать ЭМ по указанным ниже предметам будет недоступна без ввода недостающих паролей. \r\nПродолжить сохранение файла? \r\n\r\nПеречень предметов без введенного пароля:\r\n" + string.Join(Environment.NewLine, subjs);
            return MessageBox.Show(Application.Current.MainWindow, msg, "Сохранение ключа по паролю", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes;
        }

        /// <summary>
        /// Stores the date picked in the view and reloads the password list for it.
        /// </summary>
        private async void SelectDate(DateTime selectedDate)
        {
            SelectedExamDate = selectedDate;
            Passwords = await _keyPasswordService.GetPasswords(SelectedExamDate.Value);
        }
        

        
        /// <summary>
        /// True when the entered password is already stored for the date; any key other than
        /// Backspace, Left or Right resets it.
        /// </summary>
        public bool IsDouble
        {
            get => GetValue(() => IsDouble);

            set => SetValue(() => IsDouble, value);
        }

        /// <summary>
        /// Null while all fields are empty, otherwise the CheckEAN result for the joined password;
        /// AddPasswordCommand needs true.
        /// </summary>
        public bool? IsPasswordValid
        {
            get => GetValue(() => IsPasswordValid);

            set => SetValue(() => IsPasswordValid, value);
        }

        public KeyPasswordDto[] Passwords
        {
            get => GetValue(() => Passwords);

            set => SetValue(() => Passwords, value);
        }

        public DateTime? SelectedExamDate
        {
            get => GetValue(() => SelectedExamDate);

            set => SetValue(() => SelectedExamDate, value);
        }

        public DateTime[] ExamDates
        {
            get => GetValue(() => ExamDates);

            set => SetValue(() => ExamDates, value);
        }

        /// <summary>
        /// Navigation and pasting run first, so the fields are already updated when the joined
        /// password is checked.
        /// </summary>
        public void TextBox_KeyUp(object sender, KeyEventArgs e)
        {
            CheckStuffKey(sender, e);

            var password = GetPassword();

            if (string.IsNullOrEmpty(password))
            {
                IsPasswordValid = null;
                return;
            }
            IsPasswordValid = _passwordsKeyService.CheckEAN(password);
        }

        private void CheckStuffKey(object sender, KeyEventArgs e)
        {
            // V is not Back, Left or Right, so after the paste Ctrl+V also reaches the final
            // branch, which resets IsDouble and runs the auto-advance check.
            if (e.KeyboardDevice.Modifiers == ModifierKeys.Control && e.Key == Key.V)
            {
                PastFromBuffer(sender);
                e.Handled = true;
            }
            if (sender is TextBox tb && e.Key == Key.Back)
            {
                var node = GetCurrentNode(tb);

                // Backspace in an already empty field moves to the previous field; the key itself
                // is not marked handled.
                if ((node.Value.Value?.Length ?? 0) == 0)
                {
                    node = node.Previous;
                    if (node != null)
                    {
                        MoveToControl?.Invoke(node.Value.Name, false);
                    }
                }

            }
            else if (sender is TextBox tb2 && e.Key == Key.Left)
            {
                var node = GetCurrentNode(tb2);

                // Left moves back only with the caret at the start; inside the text it keeps its
                // normal caret movement.
                if (tb2.CaretIndex != 0)
                {
                    return;
                }

                node = node.Previous;
                if (node != null)
                {
                    MoveToControl?.Invoke(node.Value.Name, false);
                }
                e.Handled = true;

            }
            else if (sender is TextBox tb3 && e.Key == Key.Right)
            {
                var node = GetCurrentNode(tb3);

                // Right moves forward only with the caret at the end of the text.
                if (tb3.CaretIndex != tb3.Text.Length)
                {
                    return;
                }

                node = node.Next;
                if (node != null)
                {
                    MoveToControl?.Invoke(node.Value.Name, true);
                }
            }
            else
            {
                IsDouble = false;
                if (sender is TextBox tb5)
                {

                    var node = GetCurrentNode(tb5);

                    // A field filled to its length, such as 4 characters in Field1, passes focus
                    // to the next field; the last field has no next node, so focus stays.
                    if (tb5.Text.Length == node.Value.Lenght)
                    {
                        node = node.Next;
                        if (node != null)
                        {
                            MoveToControl?.Invoke(node.Value.Name, true);
                        }
                    }
                }
            }
        }

        private LinkedListNode<PasswordItem> GetCurrentNode(TextBox tb)
        {
            // Maps the text box to its list node through the name of the property its Text is
            // bound to.
            BindingExpression bindExpr = tb.GetBindingExpression(TextBox.TextProperty);
            string propName = bindExpr.ResolvedSourcePropertyName;

            var node = passwordItems.Find(passwordItems.Where(x => x.Name == propName).FirstOrDefault());
            return node;
        }

        /// <summary>
        /// Spreads clipboard text over the fields from the focused one onward, each taking up to
        /// its length.
        /// </summary>
        private void PastFromBuffer(object sender)
        {
            if (Clipboard.ContainsText(TextDataFormat.Text))
            {
                string text = Clipboard.GetText();
                if (sender is TextBox tb)
                {

                    BindingExpression bindExpr = tb.GetBindingExpression(TextBox.TextProperty);
                    string propName = bindExpr.ResolvedSourcePropertyName;

                    var node = passwordItems.Find(passwordItems.Where(x => x.Name == propName).FirstOrDefault());

                    if (node != null)
                    {
                        var isSucces = false;
                        int start = 0;
                        // With Field1 focused and 10 characters copied, Field1 gets characters 0
                        // to 3, Field2 gets 4 to 6 and Field3 gets 7 to 9; start then reaches 10
                        // and the loop ends. Text beyond Field7 is dropped when node.Next is null.
                        while (!isSucces)
                        {
                            SetValue(node.Value.Name, text.Substring(start, Math.Min(text.Length - start, node.Value.Lenght)));
                            start += node.Value.Lenght;
                            if (start >= text.Length)
                            {
                                isSucces = true;
                            }
                            else
                            {
                                node = node.Next;
                                if (node?.Value == null)
                                {
                                    return;
                                }
                            }
                        }
                    }

                }
            }
        }

        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            ExamDates = await _examService.GetExamDatesAsync();
            var nearestDate = ExamDates.Where(x => x >= DateTime.Now.Date).FirstOrDefault();
            // Takes the first date in array order that is today or later, else the last date; with
            // no dates at all it becomes default(DateTime), not null.
            SelectedExamDate = nearestDate == default(DateTime) ? ExamDates.LastOrDefault(default(DateTime)) : nearestDate;
        }
        /// <summary>
        ///     Заголовок окна
        /// </summary>
        public override string Title => "Формирование ключа по паролю";

        #region Методы

        /// <summary>
        /// Goes straight to Cancel; passwords are already stored as they are added.
        /// </summary>
        protected override void Commit()
        {
            Cancel();
        }

        #endregion

        
        public string Field1
        {
            get { return GetValue(nameof(Field1)); }
            set { SetValue(nameof(Field1), value); } 
        }
        public string Field2
        {
            get { return GetValue(nameof(Field2)); }
            set { SetValue(nameof(Field2), value); } 
        }
        public string Field3
        {
            get { return GetValue(nameof(Field3)); }
            set { SetValue(nameof(Field3), value); } 
        }
        public string Field4
        {
            get { return GetValue(nameof(Field4)); }
            set { SetValue(nameof(Field4), value); } 
        }
        public string Field5
        {
            get { return GetValue(nameof(Field5)); }
            set { SetValue(nameof(Field5), value); } 
        }
        public string Field6
        {
            get { return GetValue(nameof(Field6)); }
            set { SetValue(nameof(Field6), value); } 
        }
        public string Field7
        {
            get { return GetValue(nameof(Field7)); }
            set { SetValue(nameof(Field7), value); } 
        }

        /// <summary>
        /// Looks items up by name; these string overloads sit beside the base class's
        /// expression-based GetValue and SetValue.
        /// </summary>
        private string GetValue(string field) => passwordItems.Where(x => x.Name == field).FirstOrDefault().Value;
        private void SetValue(string field, string value)
        {
            passwordItems.Where(x => x.Name == field).FirstOrDefault().Value = value;
            // Raising the change with the field name refreshes the bound text box, which pasting
            // and clearing rely on.
            NotifyPropertyChanged(field);
        }

        private string GetPassword()
        {
            // Null fields add nothing to the concatenation, so an untouched form yields an empty
            // string.
            return Field1 + Field2 + Field3 + Field4 + Field5 + Field6 + Field7;
        }
        /// <summary>
        /// Each read creates a new command. A password already stored for the date only sets
        /// IsDouble; otherwise it is saved, the list is reloaded, all fields are cleared and focus
        /// returns to Field1.
        /// </summary>
        public ICommand AddPasswordCommand => new RelayCommand(async () =>
        {
            if (await _keyPasswordService.HasPassword(SelectedExamDate.Value, GetPassword()))
            {
                IsDouble = true;
                return;
            }
            await _keyPasswordService.SetPassword(SelectedExamDate.Value, GetPassword());
            Passwords = await _keyPasswordService.GetPasswords(SelectedExamDate.Value);
            foreach (var item in passwordItems)
            {
                SetValue(item.Name, "");
            }
            IsPasswordValid = null;
            MoveToControl?.Invoke(passwordItems.First.Value.Name, true);
        }, () => IsPasswordValid == true && SelectedExamDate != null);


        /// <summary>
        /// Asks for confirmation, deletes the password by its id and reloads the list for the
        /// selected date.
        /// </summary>
        public ICommand DeletePasswordCommand => new RelayCommand<KeyPasswordDto>(async o =>
        {
            if (MessageBox.Show("Удалить выбранный пароль?", "Внимание", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                await _keyPasswordService.Delete(o.Id);
                Passwords = await _keyPasswordService.GetPasswords(SelectedExamDate.Value);
            }
        });

        /// <summary>
        /// Saves only when Validate returns true; enabled when at least one password exists and a
        /// date is selected.
        /// </summary>
        public ICommand SavePasswordCommand => new RelayCommand(async () =>
        {
            if (await _savePasswordService.Validate(SelectedExamDate.Value))
                await _savePasswordService.Save(SelectedExamDate.Value);
        }, () => Passwords?.Any() == true && SelectedExamDate != null);

    }

    /// <summary>
    /// One password field: Name is its bound property, Lenght is how many characters it holds
    /// before focus moves on, and Value is its current text.
    /// </summary>
    public class PasswordItem
    {
        public string Name { get; set; }
        public int Lenght { get; set; }
        public string Value { get; set; }
    }
}
