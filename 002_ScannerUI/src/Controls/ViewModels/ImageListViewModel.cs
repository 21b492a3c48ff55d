/*
 * Backs the scanned-image list: it holds the page items and the single and multiple selection, and
 * raises events that other code and the view subscribe to. As a drop target it turns a drag to a
 * new insert slot into an in-place move of the collection. It then raises an OnBlankMoved event
 * naming the moved page and the neighbour it now sits before or after. A lazily resolved static
 * instance gives items a way to reach the list. SelectAll only raises OnSelectAll, and the view
 * carries out the actual selection.
 */
using CommonServiceLocator;
using Scanner.UI.Core;
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using UI.Helpers;
using WpfUtils.Behaviors;
using WpfUtils.Helpers;

namespace Scanner.UI.Controls.ViewModels
{
    public class ImageListViewModel : PropertyChangedNotification, IDropable
    {
        /// <summary>
        /// Filled on the first call to Instance and returned from then on, whatever the container
        /// would hand out later.
        /// </summary>
        private static ImageListViewModel _self;
        public event Action<ImageItemViewModel> OnSelectedItemChanged;
        public event EventHandler<BlankMovedEventArgs> OnBlankMoved;
        public event EventHandler OnSelectAll;

        public ICommand SelectedItemChangedCommand { get; set; }
        public ICommand SelectedItemsChangedCommand { get; set; }
        public ICommand MouseDoubleClickCommand { get; set; }

        public ImageListViewModel()
        {
            SelectedItemsChangedCommand = new RelayCommand<IList>(SelectedItemsChanged);
        }

        public static ImageListViewModel Instance()
        {
            return _self ?? (_self =
                ServiceLocator.Current.GetInstance<ImageListViewModel>());
        }

        public ObservableCollection<ImageItemViewModel> Images
        {
            get => GetValue(() => Images);
            set => SetValue(() => Images, value);
        }

        public Orientation Orientation
        {
            get => GetValue(() => Orientation);
            set => SetValue(() => Orientation, value);
        }

        public ImageItemViewModel SelectedItem
        {
            get => GetValue(() => SelectedItem);
            set
            {
                SetValue(() => SelectedItem, value);
                // Raised with the stored value after each assignment, so handlers read the new
                // selection.
                OnSelectedItemChanged?.Invoke(SelectedItem);
            }
        }

        //==============================================================================================================
        // MultiSelect
        //==============================================================================================================
        public IList SelectedItems
        {
            get => GetValue(() => SelectedItems);
            set => SetValue(() => SelectedItems, value);
        }
        
        public Type DataType => typeof(ImageItemViewModel);

        private void SelectedItemsChanged(IList obj)
        {
            // Receives the control's selected-items list through the command bound in the view.
            SelectedItems = obj;
        }

        /// <summary>
        /// index is an insertion slot between items, from 0 to Count, not the final position; -1
        /// means no slot was found and the drop is ignored.
        /// </summary>
        public void Drop(object data, int index = -1)
        {
            if (index == -1) return;

            Guid? moveBefore = null, moveAfter = null;

            if (data is ImageItemViewModel item)
            {
                var imgItem = Images.FirstOrDefault(i => i.ScanKey == item.ScanKey);

                if (imgItem == null)
                {
                    return;
                }

                var currentIndex = Images.IndexOf(imgItem);

                // A drop onto its own slot, or onto the slot just after it, changes nothing and
                // raises no event.
                if (index == currentIndex || index == currentIndex + 1) return;

                // Moving down: the item leaves its old slot first, so its final position is one
                // less than the slot. With four items, dropping item 0 at slot 3 sets moveBefore
                // to item 3's key and moves it to index 2. Dropping it at slot 4 sets moveAfter to
                // the last key and moves it to index 3.
                if (currentIndex < index)
                {
                    if (index == Images.Count)
                    {
                        moveAfter = Images.Last().ScanKey;
                    }
                    else
                    {
                        moveBefore = Images.ElementAt(index).ScanKey;
                    }

                    index--;
                }
                else
                {
                    // Moving up: the slot is already the final position, and the item now there
                    // becomes the one the moved page precedes; both branches pick the element at
                    // that slot.
                    if (index == 0)
                    {
                        moveBefore = Images.First().ScanKey;
                    }
                    else
                    {
                        moveBefore = Images.ElementAt(index).ScanKey;
                    }
                }

                Images.Move(currentIndex, index);

                // Exactly one of MoveBefore and MoveAfter is set, and MoveAfter only when the page
                // went to the very end of the list.
                OnBlankMoved?.Invoke(this, new BlankMovedEventArgs()
                {
                    Moved = item.ScanKey,
                    MoveAfter = moveAfter,
                    MoveBefore = moveBefore
                });
            }
        }

        public void Remove(ImageItemViewModel item)
        {
        }

        public void SelectAll()
        {
            OnSelectAll?.Invoke(this, EventArgs.Empty);
        }
    }
}
