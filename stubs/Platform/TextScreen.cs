// The plain text screen that stands in for the phone's renderer, written for this project: it
// shows the application's current page as lines of text, numbers what can be tapped or typed
// into, reads one action a line, and shows and answers the app's alerts from the same input.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Stubs.Platform
{
    /// <summary>
    /// Runs an application on a text screen. Commands, one a line: <c>N</c> taps item N;
    /// <c>N text</c> types text into entry N (<c>N ""</c> clears it); <c>N</c> on a picker lists
    /// its items and <c>N k</c> picks item k; <c>N =text</c> picks the one item of combo box N's
    /// drop-down that text names; <c>t K</c> shows tab K; <c>f</c> opens or closes
    /// the flyout; <c>b</c> is the back button; <c>r</c> shows the screen again; <c>q</c> quits.
    /// </summary>
    public static class TextScreen
    {
        /// <summary>How long the screen must stay unchanged before the app counts as settled.</summary>
        public static TimeSpan QuietTime { get; set; } = TimeSpan.FromMilliseconds(500);

        /// <summary>The longest wait for the app to settle; the screen is shown anyway after it.</summary>
        public static TimeSpan SettleTimeout { get; set; } = TimeSpan.FromSeconds(30);

        /// <summary>
        /// Starts the application and runs it on the text screen until the input ends or the user
        /// types q. Call ConsolePlatform.Init() first.
        /// </summary>
        public static void Run(Application app, TextReader input, TextWriter output)
        {
            new Screen(app, input, output).Run();
        }

        /// <summary>The text of the application's current screen, without sending it any event.</summary>
        public static string Render(Application app)
        {
            return new Screen(app, TextReader.Null, TextWriter.Null).Render();
        }

        // One thing on the screen that has a number.
        class Target
        {
            public Element Element;
            public bool Tap;
            public ListView List;
            public Cell Cell;
            public int Group;
            public int Index;
            public ItemsView Items;
            public object Data;
            public View RowView;
            public bool Refresh;
        }

        class RowCache
        {
            public DataTemplate Template;
            public View View;
        }

        class Screen
        {
            readonly Application app;
            readonly TextReader input;
            readonly TextWriter output;
            readonly bool echo;
            readonly object gate = new object();
            readonly Queue<object> alerts = new Queue<object>();
            readonly ConditionalWeakTable<object, RowCache> rows = new ConditionalWeakTable<object, RowCache>();
            int busyCount;
            bool ended;
            Task<string> reading;
            List<Page> shown = new List<Page>();
            List<Target> targets = new List<Target>();

            // The render in progress.
            StringBuilder text;
            List<Target> building;
            bool busy;

            public Screen(Application app, TextReader input, TextWriter output)
            {
                this.app = app;
                this.input = input;
                this.output = output;
                // A person at the console sees what they type; a script's lines are written out.
                echo = input != Console.In || Console.IsInputRedirected;
            }

            public void Run()
            {
                // Forms asks for a scheduler of the current context here and there (the back
                // button of a modal page): give this thread a plain one, which posts to the pool.
                SynchronizationContext before = SynchronizationContext.Current;
                if (before == null)
                    SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
                Application.Current = app;
                // A phone platform shows each alert, action sheet and prompt as a dialog as soon
                // as the page sends it; here they are queued, then shown by Settle, or while a
                // line is being read, and answered from the same input.
                MessagingCenter.Subscribe<Page, AlertArguments>(this, Page.AlertSignalName, (page, args) => Enqueue(args));
                MessagingCenter.Subscribe<Page, ActionSheetArguments>(this, Page.ActionSheetSignalName, (page, args) => Enqueue(args));
                MessagingCenter.Subscribe<Page, PromptArguments>(this, Page.PromptSignalName, (page, args) => Enqueue(args));
                // Each busy signal moves a count one up for on and one down for off. A positive
                // count shows (busy) and keeps Settle waiting, where a phone shows an activity
                // indicator.
                MessagingCenter.Subscribe<Page, bool>(this, Page.BusySetSignalName, (page, on) => Interlocked.Add(ref busyCount, on ? 1 : -1));
                try
                {
                    Guard("start", () => app.SendStart());
                    Settle();
                    while (!ended)
                    {
                        string line = ReadLine(true);
                        if (line == null)
                            break;
                        line = line.Trim();
                        // Ending with q, or at the end of input, sends the app no sleep event,
                        // where a phone sends one as the app leaves the screen.
                        if (line == "q")
                            break;
                        bool showAgain = true;
                        Guard(line, () => showAgain = Act(line));
                        if (showAgain)
                            Settle();
                        else
                            Prompt("> ");
                    }
                }
                finally
                {
                    MessagingCenter.Unsubscribe<Page, AlertArguments>(this, Page.AlertSignalName);
                    MessagingCenter.Unsubscribe<Page, ActionSheetArguments>(this, Page.ActionSheetSignalName);
                    MessagingCenter.Unsubscribe<Page, PromptArguments>(this, Page.PromptSignalName);
                    MessagingCenter.Unsubscribe<Page, bool>(this, Page.BusySetSignalName);
                    SynchronizationContext.SetSynchronizationContext(before);
                }
            }

            void Enqueue(object alert)
            {
                lock (gate)
                {
                    alerts.Enqueue(alert);
                }
            }

            bool HasAlert()
            {
                lock (gate)
                {
                    return alerts.Count > 0;
                }
            }

            object NextAlert()
            {
                lock (gate)
                {
                    return alerts.Count > 0 ? alerts.Dequeue() : null;
                }
            }

            // The next input line, read on another thread so that an alert that comes while the
            // user thinks is shown at once (its answer is then the line being typed).
            string ReadLine(bool showAlerts)
            {
                while (true)
                {
                    if (reading == null)
                    {
                        if (ended)
                            return null;
                        reading = Task.Run(() => input.ReadLine());
                    }
                    if (reading.Wait(100))
                        break;
                    if (showAlerts && HasAlert())
                    {
                        output.WriteLine();
                        Settle();
                    }
                }
                string line = reading.Result;
                reading = null;
                if (line == null)
                    ended = true;
                else if (echo)
                    output.WriteLine(line);
                return line;
            }

            void Prompt(string prompt)
            {
                output.Write(prompt);
                output.Flush();
            }

            void Error(string message)
            {
                output.WriteLine("error: " + message);
            }

            // Runs the app's code; what it throws is shown as an error line, not a crash.
            void Guard(string what, Action action)
            {
                try
                {
                    action();
                }
                catch (Exception e)
                {
                    while ((e is TargetInvocationException || e is AggregateException) && e.InnerException != null)
                        e = e.InnerException;
                    string message = (e.Message ?? "").Split('\n')[0].Trim();
                    Error(what + ": " + e.GetType().Name + ": " + message);
                }
            }

            // Waits until the app is quiet: no alert pending, not busy, and the screen unchanged
            // for QuietTime (at most SettleTimeout); shows alerts as they come, then the screen.
            void Settle()
            {
                var clock = System.Diagnostics.Stopwatch.StartNew();
                string last = null;
                List<Target> lastTargets = null;
                string failure = null;
                TimeSpan changed = TimeSpan.Zero;
                bool timedOut = false;
                while (true)
                {
                    object alert = NextAlert();
                    if (alert != null)
                    {
                        ShowAlert(alert);
                        if (ended)
                            return;
                        last = null;
                        changed = clock.Elapsed;
                        continue;
                    }
                    UpdatePages();
                    string now;
                    try
                    {
                        now = Render();
                    }
                    catch (Exception e)
                    {
                        // The app changed the page while it was read: read it again.
                        now = null;
                        failure = e.GetType().Name + ": " + e.Message;
                    }
                    if (now == null || now != last)
                    {
                        last = now;
                        lastTargets = building;
                        changed = clock.Elapsed;
                    }
                    else if (!busy && clock.Elapsed - changed >= QuietTime)
                    {
                        break;
                    }
                    if (clock.Elapsed >= SettleTimeout)
                    {
                        timedOut = true;
                        break;
                    }
                    Thread.Sleep(100);
                }
                targets = last != null ? lastTargets : new List<Target>();
                output.Write(last ?? "(the screen could not be read: " + failure + ")" + Environment.NewLine);
                if (timedOut)
                    output.WriteLine("(not settled after " + SettleTimeout.TotalSeconds + " s)");
                Prompt("> ");
            }

            // The page on top: the last modal page, else the main page.
            Page TopPage()
            {
                Page main = app.MainPage;
                if (main == null)
                    return null;
                IReadOnlyList<Page> modals = main.Navigation.ModalStack;
                return modals.Count > 0 ? modals[modals.Count - 1] : main;
            }

            // Every page on the screen, outer pages first: a flyout page shows its detail and its flyout.
            List<Page> ShownPages()
            {
                var pages = new List<Page>();
                var next = new List<Page> { TopPage() };
                while (next.Count > 0)
                {
                    Page page = next[0];
                    next.RemoveAt(0);
                    if (page == null || pages.Contains(page))
                        continue;
                    pages.Add(page);
                    if (page is FlyoutPage flyout)
                    {
                        next.Add(flyout.Flyout);
                        next.Add(flyout.Detail);
                    }
                    else
                    {
                        next.Add(InnerPage(page));
                    }
                }
                return pages;
            }

            // The pages that are drawn, outer pages first: the open flyout, or the detail.
            List<Page> DrawnPages()
            {
                var pages = new List<Page>();
                Page page = TopPage();
                while (page != null && !pages.Contains(page))
                {
                    pages.Add(page);
                    if (page is FlyoutPage flyout)
                        page = flyout.IsPresented ? flyout.Flyout : flyout.Detail;
                    else
                        page = InnerPage(page);
                }
                return pages;
            }

            static Page InnerPage(Page page)
            {
                if (page is NavigationPage navigation)
                    return navigation.CurrentPage;
                if (page is TabbedPage tabbed)
                    return tabbed.CurrentPage;
                return null;
            }

            // As a renderer does: pages that leave the screen disappear, pages that come on it
            // get their platform and appear.
            void UpdatePages()
            {
                List<Page> now;
                try
                {
                    now = ShownPages();
                }
                catch (InvalidOperationException)
                {
                    return;
                }
                // Pages are compared only at each poll, so a page that comes and goes between two
                // polls gets neither Appearing nor Disappearing, where a renderer sends both.
                for (int i = shown.Count - 1; i >= 0; i--)
                {
                    Page page = shown[i];
                    if (!now.Contains(page))
                        Guard("Disappearing of " + Name(page), () => page.SendDisappearing());
                }
                foreach (Page page in now)
                {
                    if (!page.IsPlatformEnabled)
                        Guard("platform of " + Name(page), () => page.IsPlatformEnabled = true);
                }
                foreach (Page page in now)
                {
                    if (!shown.Contains(page))
                        Guard("Appearing of " + Name(page), () => page.SendAppearing());
                }
                shown = now;
            }

            static string Name(Page page)
            {
                return string.IsNullOrEmpty(page.Title) ? page.GetType().Name : page.Title;
            }

            // ---- Drawing ----

            public string Render()
            {
                text = new StringBuilder();
                building = new List<Target>();
                busy = Volatile.Read(ref busyCount) > 0;
                List<Page> pages = DrawnPages();
                if (pages.Count == 0)
                {
                    Line("(no page yet)");
                    busy = true;
                    return text.ToString();
                }
                bool first = true;
                foreach (Page page in pages)
                {
                    if (page is NavigationPage)
                        continue;
                    string title = page.Title ?? "";
                    if (first)
                    {
                        bool modal = pages[0] != app.MainPage;
                        Line("== " + (modal ? "[modal] " : "") + title + " ==");
                        first = false;
                    }
                    else if (title.Length > 0)
                    {
                        Line("-- " + title + " --");
                    }
                    if (page is TabbedPage tabbed)
                        Tabs(tabbed.Children, tabbed.CurrentPage);
                    else if (page is FlyoutPage flyout)
                        Line(flyout.IsPresented ? "(flyout open: f closes it)" : "(flyout: f opens it)");
                }
                Toolbar(pages);
                if (pages.Any(p => p.IsBusy || OwnIsBusy(p)))
                    busy = true;
                if (busy)
                    Line("(busy)");
                // Only a ContentPage's content is drawn: an innermost page of another kind, such
                // as a Shell or a CarouselPage, shows just its title line and toolbar.
                if (pages[pages.Count - 1] is ContentPage content)
                    Walk(content.Content, false);
                return text.ToString();
            }

            void Line(string line)
            {
                text.Append(line).Append(Environment.NewLine);
            }

            int Number(Target target)
            {
                building.Add(target);
                return building.Count;
            }

            int Number(Element element)
            {
                return Number(new Target { Element = element });
            }

            void Tabs(IList<Page> children, Page current)
            {
                var tabs = new List<string>();
                for (int i = 0; i < children.Count; i++)
                    tabs.Add((i + 1) + " " + children[i].Title + (children[i] == current ? " (current)" : ""));
                Line("tabs: " + string.Join(" | ", tabs));
            }

            void Toolbar(List<Page> pages)
            {
                var items = new List<ToolbarItem>();
                foreach (Page page in pages)
                {
                    foreach (ToolbarItem item in page.ToolbarItems.ToList())
                    {
                        if (!items.Contains(item))
                            items.Add(item);
                    }
                }
                if (items.Count == 0)
                    return;
                var parts = new List<string>();
                foreach (ToolbarItem item in items)
                    parts.Add("[" + Number(item) + "] " + item.Text + (item.IsEnabled ? "" : " (disabled)"));
                Line("toolbar: " + string.Join("  ", parts));
            }

            // Draws a view and what it holds, in order; labelsShown: the labels' text is already out.
            void Walk(Element element, bool labelsShown)
            {
                if (element == null)
                    return;
                if (element is VisualElement visual && !visual.IsVisible)
                    return;
                View view = element as View;
                if (view != null && !(view is Button) && !(view is ImageButton) && HasTap(view))
                {
                    int n = Number(new Target { Element = view, Tap = true });
                    if (view is Label tapLabel)
                    {
                        Line("[" + n + "] " + LabelText(tapLabel) + Enabled(view));
                        return;
                    }
                    if (view is Image tapImage)
                    {
                        Line("[" + n + "] Image: " + Source(tapImage.Source) + Enabled(view));
                        return;
                    }
                    string texts = string.Join(" | ", Texts(view));
                    Line("[" + n + "] " + (texts.Length > 0 ? texts : "(" + view.GetType().Name + ")") + Enabled(view));
                    labelsShown = true;
                }
                switch (element)
                {
                    case Label label:
                        string labelText = LabelText(label);
                        if (!labelsShown && !string.IsNullOrEmpty(labelText))
                            Line(labelText);
                        return;
                    case Button button:
                        Item(button, "Button: " + button.Text + (button.FontAttributes.HasFlag(FontAttributes.Bold) ? " (bold)" : ""));
                        return;
                    case ImageButton imageButton:
                        Item(imageButton, "ImageButton: " + Source(imageButton.Source));
                        return;
                    case Entry entry:
                        Item(entry, "Entry" + Placeholder(entry.Placeholder) + ": " + Shown(entry.Text, entry.IsPassword) + (entry.IsReadOnly ? " (read-only)" : ""));
                        return;
                    case Editor editor:
                        Item(editor, "Editor" + Placeholder(editor.Placeholder) + ": " + editor.Text + (editor.IsReadOnly ? " (read-only)" : ""));
                        return;
                    case Picker picker:
                        string selected = picker.SelectedIndex >= 0 && picker.SelectedIndex < picker.Items.Count ? picker.Items[picker.SelectedIndex] : "-";
                        Item(picker, "Picker" + Placeholder(picker.Title) + ": " + selected);
                        return;
                    case DatePicker datePicker:
                        Item(datePicker, "DatePicker: " + datePicker.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
                        return;
                    case Switch toggle:
                        Item(toggle, "Switch: " + OnOff(toggle.IsToggled));
                        return;
                    case CheckBox checkBox:
                        Item(checkBox, "CheckBox: " + OnOff(checkBox.IsChecked));
                        return;
                    case Stepper stepper:
                        Item(stepper, "Stepper: " + Format(stepper.Value));
                        return;
                    case ActivityIndicator indicator:
                        if (indicator.IsRunning)
                        {
                            Line("(busy)");
                            busy = true;
                        }
                        return;
                    case ListView list:
                        DrawList(list);
                        return;
                    case ItemsView items:
                        DrawItems(items);
                        return;
                    case TableView _:
                        Line("(table view: not shown on this screen)");
                        return;
                    // Every visible child is drawn, whatever its size or scroll position, where a
                    // phone shows only what fits and scrolls to the rest; list rows are likewise
                    // all drawn, not just those on screen.
                    case Layout layout:
                        foreach (Element child in Children(layout))
                            Walk(child, labelsShown);
                        return;
                    case View drawn when drawn.GetType().GetMethod(nameof(ToString), System.Type.EmptyTypes).DeclaringType != typeof(object):
                        // A stand-in view that draws nothing (the map) says what it shows.
                        Line(drawn.ToString());
                        return;
                }
            }

            // A page may keep an IsBusy of its own (hiding Page.IsBusy) for what it shows while
            // it works; that counts as busy too.
            static bool OwnIsBusy(Page page)
            {
                PropertyInfo property = page.GetType().GetProperty("IsBusy", BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
                return property != null && property.PropertyType == typeof(bool) && (bool)property.GetValue(page);
            }

            void Item(View view, string line)
            {
                Line("[" + Number(view) + "] " + line + Enabled(view));
            }

            static string Enabled(VisualElement view)
            {
                return view.IsEnabled ? "" : " (disabled)";
            }

            static string Placeholder(string placeholder)
            {
                return string.IsNullOrEmpty(placeholder) ? "" : " (" + placeholder + ")";
            }

            static string Shown(string value, bool password)
            {
                if (value == null)
                    return "";
                return password ? new string('*', value.Length) : value;
            }

            static string OnOff(bool on)
            {
                return on ? "on" : "off";
            }

            static string Format(double value)
            {
                return value.ToString(CultureInfo.InvariantCulture);
            }

            static string Source(ImageSource source)
            {
                switch (source)
                {
                    case null:
                        return "(no image)";
                    case FileImageSource file:
                        return file.File;
                    case UriImageSource uri:
                        return uri.Uri?.ToString();
                    default:
                        return "(image)";
                }
            }

            static string LabelText(Label label)
            {
                if (label.FormattedText != null)
                    return string.Concat(label.FormattedText.Spans.Select(s => s.Text));
                return label.Text;
            }

            static bool HasTap(View view)
            {
                // Only tap recognizers count: swipe, pan and pinch recognizers are never offered,
                // so a view that relies on them cannot be worked here.
                return view.GestureRecognizers.OfType<TapGestureRecognizer>().Any();
            }

            // A layout's children in reading order: a grid's by row, then column.
            static IEnumerable<Element> Children(Layout layout)
            {
                IEnumerable<Element> children = ((ILayoutController)layout).Children.ToList();
                if (layout is Grid)
                    children = children.OrderBy(c => Grid.GetRow(c)).ThenBy(c => Grid.GetColumn(c)).ToList();
                return children;
            }

            // The text a view shows: its visible labels' and entries' text.
            static List<string> Texts(Element element)
            {
                var texts = new List<string>();
                AddTexts(element, texts);
                return texts;
            }

            static void AddTexts(Element element, List<string> texts)
            {
                if (element is VisualElement visual && !visual.IsVisible)
                    return;
                string value = null;
                if (element is Label label)
                    value = LabelText(label);
                else if (element is Entry entry)
                    value = Shown(entry.Text, entry.IsPassword);
                else if (element is Editor editor)
                    value = editor.Text;
                else if (element is Layout layout)
                {
                    foreach (Element child in Children(layout))
                        AddTexts(child, texts);
                }
                if (!string.IsNullOrEmpty(value))
                    texts.Add(value);
            }

            void DrawList(ListView list)
            {
                DrawHeader(list.HeaderElement, list.Header);
                if (list.IsPullToRefreshEnabled && list.IsEnabled)
                    Line("[" + Number(new Target { Element = list, List = list, Refresh = true }) + "] (pull to refresh)");
                if (list.IsRefreshing)
                {
                    Line("(refreshing)");
                    busy = true;
                }
                ITemplatedItemsList<Cell> cells = ((ITemplatedItemsView<Cell>)list).TemplatedItems;
                int count = 0;
                if (list.IsGroupingEnabled)
                {
                    for (int g = 0; g < cells.Count; g++)
                    {
                        ITemplatedItemsList<Cell> group = cells.GetGroup(g);
                        string header = CellText(group.HeaderContent);
                        if (!string.IsNullOrEmpty(header))
                            Line(header);
                        for (int i = 0; i < group.Count; i++, count++)
                            DrawRow(list, g, i, group[i]);
                    }
                }
                else
                {
                    for (int i = 0; i < cells.Count; i++, count++)
                        DrawRow(list, 0, i, cells[i]);
                }
                if (count == 0)
                    Line("(empty list)");
                DrawHeader(list.FooterElement, list.Footer);
            }

            void DrawRow(ListView list, int group, int index, Cell cell)
            {
                // Only the row itself is numbered: a SwitchCell's switch and an EntryCell's text
                // cannot be changed here, and context actions are not offered, where a phone lets
                // a user work them in the row.
                int n = Number(new Target { Element = list, List = list, Cell = cell, Group = group, Index = index });
                bool selected = cell.BindingContext != null && Equals(cell.BindingContext, list.SelectedItem);
                Line("  [" + n + "] " + CellText(cell) + (selected ? " (selected)" : "") + (cell.IsEnabled ? "" : " (disabled)"));
                // What a row holds that a user works (buttons, entries, pickers) is numbered under
                // the row, as a phone lets it be used in place.
                if (cell is ViewCell viewCell)
                    Walk(viewCell.View, true);
            }

            void DrawHeader(object element, object header)
            {
                if (element is View view)
                    Walk(view, false);
                else if (header != null && !(header is View))
                    Line(header.ToString());
            }

            static string CellText(Cell cell)
            {
                string value = null;
                switch (cell)
                {
                    case null:
                        return "";
                    case TextCell textCell:
                        value = string.IsNullOrEmpty(textCell.Detail) ? textCell.Text : textCell.Text + " - " + textCell.Detail;
                        break;
                    case SwitchCell switchCell:
                        value = switchCell.Text + ": " + OnOff(switchCell.On);
                        break;
                    case EntryCell entryCell:
                        value = entryCell.Label + ": " + entryCell.Text;
                        break;
                    case ViewCell viewCell:
                        value = string.Join(" | ", Texts(viewCell.View));
                        break;
                }
                if (string.IsNullOrEmpty(value))
                    value = cell.BindingContext?.ToString() ?? "";
                return value;
            }

            void DrawItems(ItemsView items)
            {
                if (items is StructuredItemsView structured)
                    DrawHeader(structured.Header as View, structured.Header);
                int count = 0;
                if (items.ItemsSource != null)
                {
                    foreach (object item in items.ItemsSource.Cast<object>().ToList())
                    {
                        DrawItem(items, item);
                        count++;
                    }
                }
                if (count == 0)
                {
                    if (items.EmptyView is View emptyView)
                        Walk(emptyView, false);
                    else
                        Line(items.EmptyView?.ToString() ?? "(empty list)");
                }
                if (items is StructuredItemsView withFooter)
                    DrawHeader(withFooter.Footer as View, withFooter.Footer);
            }

            void DrawItem(ItemsView items, object item)
            {
                View view = RowView(items, item);
                string value = view != null ? string.Join(" | ", Texts(view)) : "";
                if (value.Length == 0)
                    value = item?.ToString() ?? "";
                bool selected = false;
                if (items is SelectableItemsView selectable)
                {
                    if (selectable.SelectionMode == SelectionMode.Single)
                        selected = item != null && Equals(item, selectable.SelectedItem);
                    else if (selectable.SelectionMode == SelectionMode.Multiple)
                        selected = selectable.SelectedItems != null && selectable.SelectedItems.Contains(item);
                }
                int n = Number(new Target { Element = items, Items = items, Data = item, RowView = view });
                Line("  [" + n + "] " + value + (selected ? " (selected)" : ""));
            }

            // The view that a template makes for an item, kept while the item lives.
            View RowView(ItemsView items, object item)
            {
                DataTemplate template = items.ItemTemplate;
                if (template is DataTemplateSelector selector)
                    template = selector.SelectTemplate(item, items);
                if (template == null)
                    return null;
                bool keep = item != null && !item.GetType().IsValueType;
                if (keep && rows.TryGetValue(item, out RowCache cache) && cache.Template == template)
                    return cache.View;
                object content = template.CreateContent();
                View view = content as View ?? (content as ViewCell)?.View;
                if (view == null)
                    return null;
                view.BindingContext = item;
                view.Parent = items;
                if (keep)
                {
                    rows.Remove(item);
                    rows.Add(item, new RowCache { Template = template, View = view });
                }
                return view;
            }

            // ---- Actions ----

            // Does what a line asks; false when the screen needs no new drawing.
            bool Act(string line)
            {
                string head = line;
                string rest = null;
                int space = line.IndexOf(' ');
                if (space > 0)
                {
                    head = line.Substring(0, space);
                    rest = line.Substring(space + 1).Trim();
                }
                if (head == "" || head == "r")
                    return true;
                if (head == "b" && rest == null)
                {
                    Back();
                    return true;
                }
                if (head == "f" && rest == null)
                {
                    FlyoutPage flyout = DrawnPages().OfType<FlyoutPage>().LastOrDefault();
                    if (flyout == null)
                        Error("no flyout on this page");
                    else
                        flyout.IsPresented = !flyout.IsPresented;
                    return true;
                }
                if (head == "t")
                {
                    Tab(rest);
                    return true;
                }
                if (int.TryParse(head, NumberStyles.None, CultureInfo.InvariantCulture, out int n))
                {
                    if (n < 1 || n > targets.Count)
                    {
                        Error("no item " + n + " on this screen");
                        return true;
                    }
                    if (rest == "\"\"")
                        rest = "";
                    return Use(n, targets[n - 1], rest);
                }
                Error("unknown command '" + line + "' (N, N text, t K, f, b, r, q)");
                return true;
            }

            void Back()
            {
                Page main = app.MainPage;
                if (main == null)
                {
                    Error("no page");
                    return;
                }
                // As on a phone, back first closes an open flyout.
                FlyoutPage flyout = DrawnPages().OfType<FlyoutPage>().LastOrDefault(f => f.IsPresented);
                if (flyout != null)
                {
                    flyout.IsPresented = false;
                    return;
                }
                IReadOnlyList<Page> modals = main.Navigation.ModalStack;
                if (modals.Count > 0)
                {
                    if (!modals[modals.Count - 1].SendBackButtonPressed())
                        main.Navigation.PopModalAsync();
                    return;
                }
                if (!main.SendBackButtonPressed())
                    output.WriteLine("(back not taken: on a phone the app would close)");
            }

            void Tab(string rest)
            {
                TabbedPage tabs = DrawnPages().OfType<TabbedPage>().LastOrDefault();
                if (tabs == null)
                {
                    Error("no tabs on this page");
                    return;
                }
                if (!int.TryParse(rest, NumberStyles.None, CultureInfo.InvariantCulture, out int k) || k < 1 || k > tabs.Children.Count)
                {
                    Error("type t K, K from 1 to " + tabs.Children.Count);
                    return;
                }
                tabs.CurrentPage = tabs.Children[k - 1];
            }

            bool Use(int n, Target target, string rest)
            {
                Element element = target.Element;
                if (element is ToolbarItem toolbarItem)
                {
                    if (NoText(n, rest, "toolbar item") && Usable(n, toolbarItem.IsEnabled))
                        ((IMenuItemController)toolbarItem).Activate();
                    return true;
                }
                var view = (VisualElement)element;
                if (!Usable(n, view.IsEnabled))
                    return true;
                if (target.Refresh)
                {
                    if (NoText(n, rest, "pull to refresh"))
                        target.List.SendRefreshing();
                    return true;
                }
                if (target.Cell != null)
                {
                    // A list reloaded since it was shown has let go of the shown cell: the row's
                    // current cell is tapped instead.
                    if (NoText(n, rest, "list row") && Usable(n, target.Cell.IsEnabled))
                        ((IListViewController)target.List).NotifyRowTapped(target.Group, target.Index, target.Cell.BindingContext != null ? target.Cell : null);
                    return true;
                }
                if (target.Items != null)
                {
                    if (NoText(n, rest, "list row"))
                        TapItem(target);
                    return true;
                }
                if (target.Tap)
                {
                    if (NoText(n, rest, "tap"))
                        TapView((View)view);
                    return true;
                }
                switch (view)
                {
                    case Button button:
                        if (NoText(n, rest, "button"))
                        {
                            button.SendPressed();
                            button.SendReleased();
                            button.SendClicked();
                        }
                        return true;
                    case ImageButton imageButton:
                        if (NoText(n, rest, "image button"))
                        {
                            imageButton.SendPressed();
                            imageButton.SendReleased();
                            imageButton.SendClicked();
                        }
                        return true;
                    case Entry entry:
                        if (rest != null && rest.StartsWith("=") && entry.Parent is Stubs.Controls.ChoiceBox box)
                            PickSuggestion(n, box, rest.Substring(1));
                        else if (Writable(n, entry.IsReadOnly))
                            Type(entry, Entry.TextProperty, rest, entry.MaxLength, () => entry.SendCompleted());
                        return true;
                    case Editor editor:
                        if (Writable(n, editor.IsReadOnly))
                            Type(editor, Editor.TextProperty, rest, editor.MaxLength, () => editor.SendCompleted());
                        return true;
                    case Picker picker:
                        return Pick(n, picker, rest);
                    case DatePicker datePicker:
                        string[] formats = { "yyyy-MM-dd", "yyyy-M-d" };
                        if (rest != null && DateTime.TryParseExact(rest, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime date))
                            Choose(datePicker, DatePicker.DateProperty, date);
                        else
                            Error("type " + n + " yyyy-mm-dd");
                        return true;
                    case Switch toggle:
                        Toggle(n, toggle, Switch.IsToggledProperty, toggle.IsToggled, rest);
                        return true;
                    case CheckBox checkBox:
                        Toggle(n, checkBox, CheckBox.IsCheckedProperty, checkBox.IsChecked, rest);
                        return true;
                    case Stepper stepper:
                        if (rest == "+")
                            view.SetValueFromRenderer(Stepper.ValueProperty, stepper.Value + stepper.Increment);
                        else if (rest == "-")
                            view.SetValueFromRenderer(Stepper.ValueProperty, stepper.Value - stepper.Increment);
                        else if (rest != null && double.TryParse(rest, NumberStyles.Float, CultureInfo.InvariantCulture, out double value))
                            view.SetValueFromRenderer(Stepper.ValueProperty, value);
                        else
                            Error("type " + n + " +, " + n + " - or " + n + " number");
                        return true;
                }
                Error("item " + n + " does nothing");
                return true;
            }

            bool NoText(int n, string rest, string what)
            {
                if (rest == null)
                    return true;
                Error("item " + n + " is a " + what + ": type just " + n);
                return false;
            }

            bool Usable(int n, bool enabled)
            {
                if (!enabled)
                    Error("item " + n + " is disabled");
                return enabled;
            }

            bool Writable(int n, bool readOnly)
            {
                if (readOnly)
                    Error("item " + n + " is read-only");
                return !readOnly;
            }

            static void Focus(VisualElement view, bool focused)
            {
                if (view.IsFocused != focused)
                    view.SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, focused);
            }

            // Types into a field as a keyboard does: focus, the text, the return key, focus leaves.
            // No text: just the return key.
            static void Type(InputView view, BindableProperty property, string value, int maxLength, Action complete)
            {
                Focus(view, true);
                if (value != null)
                {
                    // MaxLength is kept as a phone's field keeps it, but the view's Keyboard is
                    // not applied, so any characters are accepted, where a phone keyboard such as
                    // a numeric one limits what can be typed.
                    if (maxLength >= 0 && value.Length > maxLength)
                        value = value.Substring(0, maxLength);
                    // The whole text is set at once, so the view raises one text change, where a
                    // phone keyboard raises one for each keystroke.
                    view.SetValueFromRenderer(property, value);
                }
                complete();
                Focus(view, false);
            }

            static void Choose(VisualElement view, BindableProperty property, object value)
            {
                Focus(view, true);
                view.SetValueFromRenderer(property, value);
                Focus(view, false);
            }

            // A combo box's drop-down: the text filters its items and the one item left is
            // tapped, as a user picks from the list (no return key).
            void PickSuggestion(int n, Stubs.Controls.ChoiceBox box, string text)
            {
                box.Text = text;
                IList<object> suggestions = box.Suggestions;
                if (suggestions.Count == 1)
                    box.Choose(suggestions[0]);
                else
                    Error(suggestions.Count + " items match '" + text + "': " + string.Join(", ", suggestions.Select(box.GetDisplayText)) + " (type " + n + " =text naming one)");
            }

            bool Pick(int n, Picker picker, string rest)
            {
                IList<string> items = picker.Items;
                if (rest == null)
                {
                    output.WriteLine("Picker" + Placeholder(picker.Title) + ":");
                    for (int i = 0; i < items.Count; i++)
                        output.WriteLine("  " + (i + 1) + " " + items[i] + (i == picker.SelectedIndex ? " (selected)" : ""));
                    output.WriteLine("(type " + n + " k to pick item k)");
                    return false;
                }
                if (!int.TryParse(rest, NumberStyles.None, CultureInfo.InvariantCulture, out int k) || k < 1 || k > items.Count)
                {
                    Error("type " + n + " k, k from 1 to " + items.Count);
                    return true;
                }
                Choose(picker, Picker.SelectedIndexProperty, k - 1);
                return true;
            }

            void Toggle(int n, VisualElement view, BindableProperty property, bool current, string rest)
            {
                bool value;
                if (rest == null)
                    value = !current;
                else if (rest == "on")
                    value = true;
                else if (rest == "off")
                    value = false;
                else
                {
                    Error("type " + n + ", " + n + " on or " + n + " off");
                    return;
                }
                view.SetValueFromRenderer(property, value);
            }

            static void TapView(View view)
            {
                // Every tap recognizer on the view fires once, whatever its NumberOfTapsRequired,
                // where a phone fires one only after that many taps.
                foreach (TapGestureRecognizer tap in view.GestureRecognizers.OfType<TapGestureRecognizer>().ToList())
                    tap.SendTapped(view);
            }

            // A row of a CollectionView: its own taps if it has some, else it is selected.
            void TapItem(Target target)
            {
                View tappable = target.RowView == null ? null : FindTap(target.RowView);
                if (tappable != null)
                {
                    TapView(tappable);
                    return;
                }
                var selectable = target.Items as SelectableItemsView;
                if (selectable == null || selectable.SelectionMode == SelectionMode.None)
                {
                    Error("this list's rows cannot be selected");
                    return;
                }
                if (selectable.SelectionMode == SelectionMode.Single)
                {
                    selectable.SetValueFromRenderer(SelectableItemsView.SelectedItemProperty, target.Data);
                    return;
                }
                if (selectable.SelectedItems.Contains(target.Data))
                    selectable.SelectedItems.Remove(target.Data);
                else
                    selectable.SelectedItems.Add(target.Data);
            }

            static View FindTap(Element element)
            {
                if (element is View view && HasTap(view))
                    return view;
                if (element is Layout layout)
                {
                    foreach (Element child in Children(layout))
                    {
                        View found = FindTap(child);
                        if (found != null)
                            return found;
                    }
                }
                return null;
            }

            // ---- Alerts ----

            void ShowAlert(object alert)
            {
                switch (alert)
                {
                    case AlertArguments args:
                        Heading("[alert] ", args.Title, args.Message);
                        var buttons = new List<string>();
                        if (args.Accept != null)
                            buttons.Add(args.Accept);
                        buttons.Add(args.Cancel);
                        int answer = Answer(buttons);
                        if (answer > 0)
                            args.SetResult(args.Accept != null && answer == 1);
                        break;
                    case ActionSheetArguments sheet:
                        Heading("[action sheet] ", sheet.Title, null);
                        var choices = new List<string>();
                        if (sheet.Buttons != null)
                            choices.AddRange(sheet.Buttons.Where(b => b != null));
                        if (sheet.Destruction != null)
                            choices.Add(sheet.Destruction);
                        if (sheet.Cancel != null)
                            choices.Add(sheet.Cancel);
                        int choice = Answer(choices);
                        if (choice > 0)
                            sheet.SetResult(choices[choice - 1]);
                        break;
                    case PromptArguments prompt:
                        Heading("[prompt] ", prompt.Title, prompt.Message);
                        if (!string.IsNullOrEmpty(prompt.Placeholder))
                            output.WriteLine("(" + prompt.Placeholder + ")");
                        if (!string.IsNullOrEmpty(prompt.InitialValue))
                            output.WriteLine("text: " + prompt.InitialValue);
                        output.WriteLine("  1 " + prompt.Accept + " (type 1 text)");
                        output.WriteLine("  2 " + prompt.Cancel);
                        AnswerPrompt(prompt);
                        break;
                }
            }

            void Heading(string kind, string title, string message)
            {
                output.WriteLine(kind + title);
                if (!string.IsNullOrEmpty(message))
                    output.WriteLine(message);
            }

            // Reads the number (or the text) of a button; 0 when the input ends.
            int Answer(List<string> buttons)
            {
                for (int i = 0; i < buttons.Count; i++)
                    output.WriteLine("  " + (i + 1) + " " + buttons[i]);
                while (true)
                {
                    Prompt("? ");
                    string line = ReadLine(false);
                    if (line == null)
                        return 0;
                    line = line.Trim();
                    if (int.TryParse(line, NumberStyles.None, CultureInfo.InvariantCulture, out int k) && k >= 1 && k <= buttons.Count)
                        return k;
                    int named = buttons.FindIndex(b => string.Equals(b, line, StringComparison.OrdinalIgnoreCase));
                    if (named >= 0)
                        return named + 1;
                    if (line == "q")
                    {
                        ended = true;
                        return 0;
                    }
                    Error("answer with a button's number, 1 to " + buttons.Count);
                }
            }

            void AnswerPrompt(PromptArguments prompt)
            {
                while (true)
                {
                    Prompt("? ");
                    string line = ReadLine(false);
                    if (line == null)
                        return;
                    string trimmed = line.Trim();
                    if (trimmed == "q")
                    {
                        ended = true;
                        return;
                    }
                    if (trimmed == "2")
                    {
                        prompt.SetResult(null);
                        return;
                    }
                    if (trimmed == "1" || trimmed.StartsWith("1 ", StringComparison.Ordinal))
                    {
                        string value = trimmed == "1" ? prompt.InitialValue ?? "" : trimmed.Substring(2).Trim();
                        // The prompt's Keyboard is not applied here: any text is taken, and only
                        // MaxLength trims it.
                        if (prompt.MaxLength >= 0 && value.Length > prompt.MaxLength)
                            value = value.Substring(0, prompt.MaxLength);
                        prompt.SetResult(value);
                        return;
                    }
                    Error("answer 1 text, 1, or 2");
                }
            }
        }
    }
}
