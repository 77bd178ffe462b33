/*
 * A Picker whose entries come from a bindable IList and whose selection is exposed as a two-way
 * bindable SelectedItem. Each entry's text is the item's getDescription(DisplayStyle), read
 * through GetItemDescription. Setting ItemsSource rebuilds Items, and if the list raises
 * CollectionChanged, Items is kept in step with it. Setting SelectedItem moves SelectedIndex to
 * that item's position, and a user choice writes ItemsSource[SelectedIndex] back to SelectedItem.
 * On iOS that write-back happens when the picker loses focus, elsewhere on every index change.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

using Xamarin.Forms;

namespace HazMat.Clients.UI
{
    class BindablePicker : Picker
    {
        public BindablePicker()
        {
            // On iOS the selection is copied to SelectedItem only when the picker loses focus, not
            // on each index change.
            if (Device.RuntimePlatform == "iOS")
            {
                Unfocused += OnUnfocused;
            }
            else
            {
                SelectedIndexChanged += OnSelectedIndexChanged;
            }

            // The static constructor runs before any instance constructor, so EntryDisableable is
            // already built here.
            if (Device.RuntimePlatform == "iOS")
                this.Style = EntryDisableable;
        }

        public static readonly BindableProperty ItemsSourceProperty =
            BindableProperty.Create(nameof(ItemsSource), typeof(IList), typeof(IList), default(IList), BindingMode.TwoWay,
                propertyChanged: OnItemsSourcePropertyChanged);

        public static readonly BindableProperty DisplayStyleProperty =
            BindableProperty.Create(nameof(DisplayStyle), typeof(int), typeof(int), 0, BindingMode.OneWay);

        public static readonly BindableProperty SelectedItemProperty =
            BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(object), default(object), BindingMode.TwoWay, 
                propertyChanged: OnSelectedItemPropertyChanged);

        public static Style EntryDisableable;

        /// <summary>
        /// Builds the shared style once: a white background, grey #BDBDBD while disabled, and white
        /// again when re-enabled.
        /// </summary>
        static BindablePicker()
        {
            var style = new Style(typeof(Picker));
            style.Setters.Add(new Setter { Property = VisualElement.BackgroundColorProperty, Value = Color.White });

            var disabledTrigger = new Trigger(typeof(Picker)) { Property = VisualElement.IsEnabledProperty, Value = false };
            disabledTrigger.Setters.Add(new Setter { Property = VisualElement.BackgroundColorProperty, Value = Color.FromHex("#BDBDBD") });
            style.Triggers.Add(disabledTrigger);

            var enabledTrigger = new Trigger(typeof(Picker)) { Property = VisualElement.IsEnabledProperty, Value = true };
            enabledTrigger.Setters.Add(new Setter { Property = VisualElement.BackgroundColorProperty, Value = Color.White });
            style.Triggers.Add(enabledTrigger);

            EntryDisableable = style;
        }

        public int DisplayStyle
        {
            get { return (int)GetValue(DisplayStyleProperty); }
            set { SetValue(DisplayStyleProperty, value); }
        }

        public IList ItemsSource
        {
            get { return (IList)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public object SelectedItem
        {
            get { return (object)GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        private void OnUnfocused(object sender, FocusEventArgs e)
        {
            OnSelectedIndexChanged(sender, e);
        }

        /// <summary>
        /// Maps the index to an item. With no list, or an index outside 0..Count-1, SelectedItem is
        /// cleared, but only when it is not already null. For example, with 3 items and index 3, 3
        /// &gt; 2 clears it.
        /// </summary>
        private void OnSelectedIndexChanged(object sender, EventArgs eventArgs)
        {
            if (ItemsSource == null || SelectedIndex < 0 || SelectedIndex > ((ICollection)ItemsSource).Count - 1)
            {
                if (this.SelectedItem != null)
                    this.SelectedItem = null;
            }
            else
            {
                // Setting SelectedItem runs OnSelectedItemPropertyChanged, which sets
                // SelectedIndex to IndexOf of that item. If the list holds the same item twice,
                // choosing the second copy moves the index back to the first.
                this.SelectedItem = this.ItemsSource[SelectedIndex];
            }
        }

        /// <summary>
        /// Subscribes a handler to the new list's CollectionChanged that captures this picker and
        /// the list, then rebuilds Items in full.
        /// </summary>
        private static void OnItemsSourcePropertyChanged(BindableObject bindable, dynamic value, dynamic newValue)
        {
            var picker = (BindablePicker)bindable;

            var observable = newValue as INotifyCollectionChanged;
            if (observable != null)
            {
                observable.CollectionChanged += (sender, args) =>
                {
                    // A change with neither new nor old items, such as a reset, rebuilds every
                    // entry from the list.
                    if (args.NewItems == null && args.OldItems == null)
                    {
                        picker.Items.Clear();

                        foreach (var item in newValue)
                            picker.Items.Add(GetItemDescription(item, picker.DisplayStyle));
                    }
                    
                    // Removed items are taken out at their old index and added items are put in at
                    // their new index. Both use getDescription, and a null item becomes an empty string.
                    if (args.OldItems != null)
                        for (int i = 0; i < args.OldItems.Count; i++)
                            if (args.OldStartingIndex >= 0 && args.OldStartingIndex < picker.Items.Count)
                                picker.Items.RemoveAt(args.OldStartingIndex);
                            else
                                picker.Items.Remove(GetItemDescription(args.OldItems[i], picker.DisplayStyle));

                    // Added entries go in from NewStartingIndex, one index further per item. For
                    // example, two items at index 2 into 5 entries land at 2 and 3. An index of -1
                    // or one past the end appends them instead.
                    if (args.NewItems != null)
                    {
                        int index = args.NewStartingIndex;
                        foreach (var item in args.NewItems)
                        {
                            string description = GetItemDescription(item, picker.DisplayStyle);
                            if (index >= 0 && index <= picker.Items.Count)
                                picker.Items.Insert(index++, description);
                            else
                                picker.Items.Add(description);
                        }
                    }
                };
            }

            // A null list returns before the clear, so the previous entries stay shown.
            if (newValue == null)
                return;

            picker.Items.Clear();

            foreach (var item in newValue)
                picker.Items.Add(GetItemDescription(item, picker.DisplayStyle));
        }

        /// <summary>
        /// Calls getDescription dynamically and returns "" when the call throws for any reason.
        /// </summary>
        private static string GetItemDescription(dynamic item, int displayStyle)
        {
            string description = "";
            try
            {
                description = item.getDescription(displayStyle);
            }
            catch { }
            return description;
        }

        /// <summary>
        /// By the time this runs, picker.SelectedItem already holds the new value. An item not in
        /// the list, or null, gives index -1, and without a list the index is left alone. Off iOS,
        /// -1 runs OnSelectedIndexChanged, which clears SelectedItem, so setting an item that is
        /// not in the list ends with null.
        /// </summary>
        private static void OnSelectedItemPropertyChanged(BindableObject bindable, dynamic value, dynamic newValue)
        {
            var picker = bindable as BindablePicker;

            if (picker != null && picker.ItemsSource != null)
            {
                if (picker.SelectedItem != null)
                {
                    if (picker.ItemsSource.Contains(picker.SelectedItem))
                        picker.SelectedIndex = picker.ItemsSource.IndexOf(picker.SelectedItem);
                    else
                        picker.SelectedIndex = -1;
                }
                else
                {
                    picker.SelectedIndex = -1;
                }
            }
        }

    }
}
