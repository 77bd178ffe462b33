// Shared part of the plain stand-ins for Syncfusion's SfAutoComplete and SfComboBox (not served by
// any registry), written for this project: a text box (an Entry) whose typed text filters a list
// of items, the chosen item kept as SelectedItem. No drop-down is drawn: a text screen reads
// Suggestions and calls Choose (an item picked) or Complete (the Enter key).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using Xamarin.Forms;

namespace Stubs.Controls
{
    public abstract class ChoiceBox : ContentView
    {
        public static readonly BindableProperty DataSourceProperty = BindableProperty.Create(nameof(DataSource), typeof(IEnumerable), typeof(ChoiceBox), null, propertyChanged: OnDataSourceChanged);
        public static readonly BindableProperty DisplayMemberPathProperty = BindableProperty.Create(nameof(DisplayMemberPath), typeof(string), typeof(ChoiceBox), null, propertyChanged: OnDisplayMemberPathChanged);
        public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(ChoiceBox), "", BindingMode.TwoWay, propertyChanged: OnTextChanged);
        public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(ChoiceBox), null, BindingMode.TwoWay, propertyChanged: OnSelectedItemChanged);
        public static readonly BindableProperty SelectedIndexProperty = BindableProperty.Create(nameof(SelectedIndex), typeof(int), typeof(ChoiceBox), -1, BindingMode.TwoWay, propertyChanged: OnSelectedIndexChanged);
        public static readonly BindableProperty IsDropDownOpenProperty = BindableProperty.Create(nameof(IsDropDownOpen), typeof(bool), typeof(ChoiceBox), false, BindingMode.TwoWay);

        /// <summary>
        /// Forms keeps the constructors of its SelectionChangedEventArgs internal. The app's
        /// handlers take that type (the name resolves to it in the app's files), so the arguments
        /// are built through its (previous, current) constructor.
        /// </summary>
        static readonly ConstructorInfo selectionArgsConstructor = typeof(SelectionChangedEventArgs).GetConstructor(
            BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, new[] { typeof(object), typeof(object) }, null);

        readonly Entry entry;

        /// <summary>
        /// Set while the box itself writes Text or SelectedIndex for a new selection, so that
        /// those writes do not clear or replace the selection.
        /// </summary>
        bool selecting;

        protected ChoiceBox()
        {
            entry = new Entry();
            entry.SetBinding(Entry.TextProperty, new Binding(nameof(Text), BindingMode.TwoWay, source: this));
            entry.Completed += (s, e) => Complete();
            Content = entry;
        }

        /// <summary>Raised when the Enter key is pressed in the box (see Complete).</summary>
        public event EventHandler Completed;

        /// <summary>Raised after SelectedItem changes, with the box as sender.</summary>
        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;

        public IEnumerable DataSource
        {
            get { return (IEnumerable)GetValue(DataSourceProperty); }
            set { SetValue(DataSourceProperty, value); }
        }

        /// <summary>
        /// The property of each item shown and filtered on (dotted paths allowed); empty shows
        /// the item's ToString().
        /// </summary>
        public string DisplayMemberPath
        {
            get { return (string)GetValue(DisplayMemberPathProperty); }
            set { SetValue(DisplayMemberPathProperty, value); }
        }

        /// <summary>
        /// The typed text. Typing text that differs from the selected item's display text clears
        /// the selection.
        /// </summary>
        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        /// <summary>
        /// The chosen item. Setting an item shows its display text in the box and raises
        /// SelectionChanged.
        /// </summary>
        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        /// <summary>The selected item's index in DataSource; -1 when none.</summary>
        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set { SetValue(SelectedIndexProperty, value); }
        }

        /// <summary>True while typed text has suggestions to offer; false once one is chosen.</summary>
        public bool IsDropDownOpen
        {
            get { return (bool)GetValue(IsDropDownOpenProperty); }
            set { SetValue(IsDropDownOpenProperty, value); }
        }

        /// <summary>
        /// The items of DataSource whose display text contains the typed text, ignoring case;
        /// every item when no text is typed. Worked out on each read, so items added to the
        /// source later are seen.
        /// </summary>
        public IList<object> Suggestions
        {
            get
            {
                var list = new List<object>();
                if (DataSource == null)
                    return list;
                string text = Text ?? "";
                foreach (object item in DataSource)
                {
                    if (text.Length == 0 || GetDisplayText(item).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)
                        list.Add(item);
                }
                return list;
            }
        }

        /// <summary>The text shown for an item: its DisplayMemberPath value.</summary>
        public string GetDisplayText(object item)
        {
            object value = item;
            if (!string.IsNullOrEmpty(DisplayMemberPath))
            {
                foreach (string name in DisplayMemberPath.Split('.'))
                {
                    if (value == null)
                        break;
                    PropertyInfo property = value.GetType().GetProperty(name);
                    value = property?.GetValue(value);
                }
            }
            return value?.ToString() ?? "";
        }

        /// <summary>
        /// The user picks an item (a text screen calls this): it becomes SelectedItem, its text is
        /// shown and the suggestions close.
        /// </summary>
        public void Choose(object item)
        {
            SelectedItem = item;
            IsDropDownOpen = false;
        }

        /// <summary>
        /// The user presses Enter in the box (a text screen calls this): the suggestions close and
        /// Completed is raised, with the box as sender.
        /// </summary>
        public void Complete()
        {
            IsDropDownOpen = false;
            Completed?.Invoke(this, EventArgs.Empty);
        }

        int IndexOf(object item)
        {
            if (item == null || DataSource == null)
                return -1;
            int index = 0;
            foreach (object o in DataSource)
            {
                if (Equals(o, item))
                    return index;
                index++;
            }
            return -1;
        }

        object ItemAt(int index)
        {
            if (index < 0 || DataSource == null)
                return null;
            foreach (object o in DataSource)
            {
                if (index == 0)
                    return o;
                index--;
            }
            return null;
        }

        bool typing;

        static void OnDataSourceChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var box = (ChoiceBox)bindable;
            box.selecting = true;
            box.SelectedIndex = box.IndexOf(box.SelectedItem);
            box.selecting = false;
        }

        static void OnDisplayMemberPathChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var box = (ChoiceBox)bindable;
            if (box.SelectedItem != null)
            {
                box.selecting = true;
                box.Text = box.GetDisplayText(box.SelectedItem);
                box.selecting = false;
            }
        }

        static void OnTextChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var box = (ChoiceBox)bindable;
            if (box.selecting)
                return;
            string text = (string)newValue ?? "";
            if (box.SelectedItem != null && text != box.GetDisplayText(box.SelectedItem))
            {
                box.typing = true;
                box.SelectedItem = null;
                box.typing = false;
            }
            box.IsDropDownOpen = text.Length > 0 && box.Suggestions.Count > 0;
        }

        static void OnSelectedItemChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var box = (ChoiceBox)bindable;
            box.selecting = true;
            box.SelectedIndex = box.IndexOf(newValue);
            // The code clearing the choice clears the text; the user's typing keeps it.
            if (newValue != null)
                box.Text = box.GetDisplayText(newValue);
            else if (oldValue != null && !box.typing)
                box.Text = "";
            box.selecting = false;

            var args = (SelectionChangedEventArgs)selectionArgsConstructor.Invoke(new[] { oldValue, newValue });
            box.SelectionChanged?.Invoke(box, args);
        }

        static void OnSelectedIndexChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var box = (ChoiceBox)bindable;
            if (!box.selecting)
                box.SelectedItem = box.ItemAt((int)newValue);
        }
    }
}
