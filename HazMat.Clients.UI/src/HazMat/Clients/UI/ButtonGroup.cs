using System;
using System.Collections.Generic;

using Xamarin.Forms;

namespace HazMat.Clients.UI
{
	/// <summary>
	/// A row of buttons, one per item, of which one is selected (shown bold). Tapping a button
	/// selects it; SelectedItemChange is raised whenever SelectedIndex changes, by a tap or in code.
	/// </summary>
	public class ButtonGroup : ContentView
	{
		public static readonly BindableProperty SelectedIndexProperty = BindableProperty.Create(nameof(SelectedIndex), typeof(int), typeof(ButtonGroup), 0, BindingMode.TwoWay,
			propertyChanged: (bindable, oldValue, newValue) => ((ButtonGroup)bindable).OnSelectedIndexChanged());

		public event EventHandler SelectedItemChange;

		private readonly StackLayout row = new StackLayout { Orientation = StackOrientation.Horizontal };
		private List<string> items = new List<string>();

		public ButtonGroup()
		{
			Content = row;
		}

		public List<string> Items
		{
			get { return items; }
			set
			{
				items = value ?? new List<string>();
				row.Children.Clear();
				for (int i = 0; i < items.Count; i++)
				{
					int index = i;
					Button button = new Button { Text = items[i] };
					button.Clicked += (s, e) => SelectedIndex = index;
					row.Children.Add(button);
				}
				ShowSelected();
			}
		}

		public int SelectedIndex
		{
			get { return (int)GetValue(SelectedIndexProperty); }
			set { SetValue(SelectedIndexProperty, value); }
		}

		private void OnSelectedIndexChanged()
		{
			ShowSelected();
			SelectedItemChange?.Invoke(this, EventArgs.Empty);
		}

		private void ShowSelected()
		{
			for (int i = 0; i < row.Children.Count; i++)
				((Button)row.Children[i]).FontAttributes = i == SelectedIndex ? FontAttributes.Bold : FontAttributes.None;
		}
	}
}
