/*
 * Wraps an autocomplete input with a scan button, so a user can pick an item by typing an ID or by
 * scanning a code. Typed text and scan results both go through getSelectedItemFromInputText. It
 * parses the text with Globals.extractBarCodeData according to ScanType, then matches it against
 * each item's getValue() in the input's data source. In both paths a parse error or an unmatched
 * value raises an alert. A match is assigned to the input unless a SelectedIndexChange handler is
 * attached, in which case that handler receives the QRCodeData. Scanning pushes a new
 * ZXingScannerPage, and the ResultFound flag lets only the first decode of each session through.
 */
using HazMat.DataObjects.HelperObjects;
using Plugin.Permissions;
using Plugin.Media;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;
using ZXing.Mobile;
using System.Collections;
using HazMat.Utils.Helpers;
using HazMat.Clients.Portable;
using static HazMat.Utils.Helpers.Globals;
namespace HazMat.Clients.UI
{
	public partial class BindablePickerWithScan
    {
		/// <summary>
		/// A new page is created for every scan session and kept here, so the result handler and
		/// the Cancel command stop scanning on the same instance.
		/// </summary>
		private ZXingScannerPage scanPage;
		/// <summary>
		/// Reset to false before each scanner page is pushed and set by the first result, so later
		/// decodes in the same session are ignored.
		/// </summary>
		bool ResultFound;

		#region Properties
		
		public event EventHandler<QRCodeData> Completed;
		/// <summary>
		/// Raised with the QRCodeData built from typed, selected or scanned input; while any
		/// handler is attached, the control no longer assigns matches to the input itself.
		/// </summary>
		public event EventHandler<QRCodeData> SelectedIndexChange;
        /// <summary>
        /// When set, a scan result is handed straight to this callback, with no lookup, no alert
        /// and no pop of the scanner page.
        /// </summary>
        public event ZXingScannerPage.ScanResultDelegate ScanCallback;

        public static readonly BindableProperty IconProperty = BindableProperty.Create("Icon", typeof(string), typeof(string), "", BindingMode.TwoWay);
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create("SelectedItem", typeof(object), typeof(object), null, BindingMode.TwoWay);
		public static readonly BindableProperty SelectedIndexProperty = BindableProperty.Create("SelectedIndex", typeof(int), typeof(int), -1, BindingMode.TwoWay);
		/// <summary>
		/// Used as a format string with the unmatched value as its argument, so the value appears
		/// wherever the text holds a {0} placeholder.
		/// </summary>
		public static readonly BindableProperty AlertTextProperty = BindableProperty.Create("AlertText", typeof(string), typeof(string), Localize.GetString("No_item_found_for_ID_X"), BindingMode.TwoWay);
		public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create("ItemsSource", typeof(IEnumerable), typeof(IEnumerable), null, BindingMode.TwoWay);
		public static readonly BindableProperty ScanTypeProperty = BindableProperty.Create("ScanType", typeof(eQRCodeMustContain), typeof(eQRCodeMustContain), eQRCodeMustContain.NotApplicable, BindingMode.TwoWay);
		public static readonly BindableProperty HideButtonProperty = BindableProperty.Create("HideButton", typeof(bool), typeof(bool), true, BindingMode.TwoWay);
		public static readonly BindableProperty DisplayStyleProperty = BindableProperty.Create("DisplayStyle", typeof(int), typeof(int), 0, BindingMode.TwoWay); //0 for DescriptionValue, 1 for ValueDescription, otherwise Description


		public int DisplayStyle
		{		
			get { return (int)GetValue(DisplayStyleProperty); }
			// The setter calls SetDisplayStyle, and values written directly with SetValue on
			// DisplayStyleProperty do not pass through it.
			set { SetValue(DisplayStyleProperty, value); SetDisplayStyle(value); }
		}

		/// <summary>
		/// Maps the style number to the member the autocomplete shows: 0 gives DescriptionValue, 1
		/// gives ValueDescription, and any other value, such as 2 or -1, gives Description.
		/// </summary>
		public void SetDisplayStyle(int Style)
		{
			if (Style == 0)
			{
				inputAutoComplete.DisplayMemberPath = "DescriptionValue";
			}
			else if (Style == 1)
			{
				inputAutoComplete.DisplayMemberPath = "ValueDescription";
			}
			else
			{
				inputAutoComplete.DisplayMemberPath = "Description";
			}		
		}

		public bool HideButton
		{
			get
			{
				// Reads true only when the device has a camera and the stored value is true; with
				// no camera it reads false whatever was set.
				return Globals.HasCamera && (bool)GetValue(HideButtonProperty);
			}
			set
			{
				SetValue(HideButtonProperty, value);
			}
		}

		public string AlertText
		{
			get { return (string)GetValue(AlertTextProperty); }
			set { SetValue(AlertTextProperty, value); }
		}

		public string Icon
		{
			get { return (string)GetValue(IconProperty); }
			set { SetValue(IconProperty, value); }
		}

		public IEnumerable ItemsSource
		{
			get { return (IEnumerable)GetValue(ItemsSourceProperty); }
			set { SetValue(ItemsSourceProperty, value); }
		}

		public object SelectedItem
		{
			get { return GetValue(SelectedItemProperty); }
			set { SetValue(SelectedItemProperty, value); }
		}

		public int SelectedIndex
		{
			get { return (int)GetValue(SelectedIndexProperty); }
			set { SetValue(SelectedIndexProperty, value); }
		}

		public eQRCodeMustContain ScanType
		{
			get { return (eQRCodeMustContain)GetValue(ScanTypeProperty); }
			set { SetValue(ScanTypeProperty, value); }
		}

		public bool InputIsEnabled
		{
			get { return inputAutoComplete.IsEnabled; }
			set { inputAutoComplete.IsEnabled = value; }
		}
		public bool InputIsVisible
		{
			get { return inputAutoComplete.IsVisible; }
			set { inputAutoComplete.IsVisible = value; }
		}



		#endregion

		public BindablePickerWithScan()
        {
            InitializeComponent();
			btn.BindingContext = this;
			SetDisplayStyle(DisplayStyle);
			inputAutoComplete.BindingContext = this;
			inputAutoComplete.IsVisible = true;
			inputAutoComplete.Completed += triggerCompleted;
			inputAutoComplete.SelectionChanged += triggerSelectionChanged;
		}

		public void Focus()
		{
			inputAutoComplete.Focus();
		}

		/// <summary>
		/// Resolves the current text to an item, alerts on a parse error or an unmatched value, and
		/// then raises SelectedIndexChange even when the lookup returned null.
		/// </summary>
		private async void triggerCompleted(object s, EventArgs e)
		{
			try
			{
				QRCodeData data = this.getSelectedItemFromInputText(inputAutoComplete.Text); //trigger on event
				if (data != null)
				{
					if (!string.IsNullOrWhiteSpace(data.ErrorMessage)) //exit event with message
					{
						await Application.Current.MainPage.DisplayAlert("", data.ErrorMessage, Localize.GetString("OK"));
					}
					else if (data.SelectedItem != null) // its been found, so assign normally
					{
						if (SelectedIndexChange == null)
						{
							// With no subscriber the control selects the match itself; with one,
							// the match reaches the subscriber only through data.SelectedItem.
							inputAutoComplete.SelectedItem = data.SelectedItem; //this is SFPicker item
						}
					}
					else //if an item was not found, display message
					{
						// For a valid code whose item is missing, the input and the alert show the
						// extracted primary value instead of the raw text.
						string t = data.OriginalInputValue;
						if (data.IsQRCode && data.QRCodeIsValid && !string.IsNullOrWhiteSpace(data.PrimaryValueExtracted))
						{ //if an item was not found but its a Haz QR code, show the "item not found" message with the primary value extracted
							t = data.PrimaryValueExtracted;
						}
						inputAutoComplete.Text = t;
						if (!string.IsNullOrWhiteSpace(t))
						{
							await Application.Current.MainPage.DisplayAlert("", string.Format(AlertText, t), Localize.GetString("OK"));
						}
					}
				}
				if (SelectedIndexChange != null)
				{
					SelectedIndexChange(s, data);
				}
			}
			catch (Exception ex)
			{
				// Exceptions are shown as an alert rather than leaving the async void handler,
				// where no caller could catch them.
				await Application.Current.MainPage.DisplayAlert("", "Exception within [BindablePickerWithScan - triggerCompleted(1)]. Ex = " + ex.Message, Localize.GetString("OK"));
			}

		}

		/// <summary>
		/// A list selection already sets SelectedItem, so no lookup is done; the event carries a
		/// fresh QRCodeData whose SelectedItem stays null when nothing is selected or the index is
		/// -1.
		/// </summary>
		private async void triggerSelectionChanged(object s, EventArgs e)
		{
			try
			{
				if (SelectedIndexChange != null)
				{
					QRCodeData data = new HazMat.DataObjects.HelperObjects.QRCodeData();
					if ((inputAutoComplete.SelectedItem != null) && inputAutoComplete.SelectedIndex != -1)
					{ //since this wasnt triggered by unfocused or "enter key complete", then selected item should already be set
						data.SelectedItem = inputAutoComplete.SelectedItem;
					}
					SelectedIndexChange(s, data);
				}
			}
			catch (Exception ex)
			{
				await Application.Current.MainPage.DisplayAlert("", "Exception within [BindablePickerWithScan - triggerSelectionChanged(1)]. Ex = " + ex.Message, Localize.GetString("OK"));
			}

		}

		void scanSource(object s, EventArgs e)
		{
			PerformScanAsync();
		}		

		async void PerformScanAsync()
		{
			await CrossMedia.Current.Initialize();
			// Without a usable camera, an ERROR message is sent through MessagingCenter and no
			// scan starts.
			if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
			{
				MessagingCenter.Send(Globals.App, "ERROR", "No camera available.");
				return;
			}
			// The input is disabled while a scan is being set up, so a second tap during that time
			// is ignored here.
			if (!inputAutoComplete.IsEnabled)
			{
				return;
			}

			InputIsEnabled = false;

			var QRCodeStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Plugin.Permissions.Abstractions.Permission.Camera);
			// Asks for camera permission only when it is not already granted.
			if (QRCodeStatus != Plugin.Permissions.Abstractions.PermissionStatus.Granted)
			{
				await CrossPermissions.Current.RequestPermissionsAsync(Plugin.Permissions.Abstractions.Permission.Camera);
			}

			scanPage = new ZXingScannerPage(new MobileBarcodeScanningOptions { AutoRotate = false })
			{
				DefaultOverlayTopText = Localize.GetString("Align_the_barcode_within_the_frame"),
				DefaultOverlayBottomText = string.Empty
			};
			scanPage.OnScanResult += ScanPage_OnScanResult;
			scanPage.Title = Localize.GetString("Scan_Code");

			var close = new ToolbarItem
			{
				Text = Localize.GetString("Cancel"),
                Icon = "toolbar_close.png",
				Command = new Command(async () =>
				{
					// Scanning stops before the pop, so no result arrives for a page that is
					// leaving.
					scanPage.IsScanning = false;
					await Navigation.PopAsync();
				})
			};


			scanPage.ToolbarItems.Add(close);

			// Cleared just before the push, so the new session accepts its first result.
			ResultFound = false;
			await Navigation.PushAsync(scanPage);

			InputIsEnabled = true;

		}
        
		/// <summary>
		/// Runs for each decode from the scanner; the first one per session stops scanning, then
		/// either goes to ScanCallback or is looked up and applied as in triggerCompleted.
		/// </summary>
		void ScanPage_OnScanResult(ZXing.Result result)
		{
			if (ResultFound)
            {
                return;
            }         

            ResultFound = true;
            scanPage.IsScanning = false;
            if (ScanCallback != null)
            {
                ScanCallback(result);
                return;
            }

            // The lookup runs before the switch to the main thread; the navigation and UI updates
            // that follow are marshalled there.
            QRCodeData data = this.getSelectedItemFromInputText(result.Text);
            
			Device.BeginInvokeOnMainThread(async () =>
			{
				// The scanner page is popped first, so any alert appears after the scanner has
				// closed.
				await Navigation.PopAsync();
                                                               
                if (data != null)
				{
					if (!string.IsNullOrWhiteSpace(data.ErrorMessage)) //exit event with message
					{
						await Application.Current.MainPage.DisplayAlert("", data.ErrorMessage, Localize.GetString("OK"));
					}
					else if (data.SelectedItem != null) // its been found, so assign normally
					{
						if (SelectedIndexChange == null)
						{
							inputAutoComplete.SelectedItem = data.SelectedItem; //this is SFPicker item
						}
					}
					else //if an item was not found, display message
					{
						string t = data.OriginalInputValue;
						if (data.IsQRCode && data.QRCodeIsValid && !string.IsNullOrWhiteSpace(data.PrimaryValueExtracted))
						{ //if an item was not found but its a Haz QR code, show the "item not found" message with the primary value extracted
							t = data.PrimaryValueExtracted;
						}
						inputAutoComplete.Text = t;
						if (!string.IsNullOrWhiteSpace(t))
						{
							await Application.Current.MainPage.DisplayAlert("", string.Format(AlertText, t), Localize.GetString("OK"));
						}
					}
				}
				if (SelectedIndexChange != null)
				{
					// Unlike the typed path, the sender passed here is the autocomplete input.
					SelectedIndexChange(inputAutoComplete, data);
				}          
			});
        }

		/// <summary>
		/// Losing focus runs the same lookup as completing the entry, so leaving the field with
		/// typed text also selects or alerts.
		/// </summary>
		private void input_Unfocused(object sender, EventArgs e)
		{
			this.triggerCompleted(sender, e);
		}

		/// <summary>
		/// Returns the parsed QRCodeData, with SelectedItem set to the first data source item whose
		/// getValue() equals the search value, ignoring case and surrounding spaces.
		/// </summary>
		private QRCodeData getSelectedItemFromInputText(string inputText)
		{
			QRCodeData data = Globals.extractBarCodeData(inputText, this.ScanType, false, "");

			string searchVal = data.OriginalInputValue;
			// An invalid code is returned without searching the items.
			if (data.IsQRCode && !data.QRCodeIsValid)
			{ //if an Invalid QRCode, return
				return data;
			}
			else if (data.IsQRCode && data.QRCodeIsValid && !string.IsNullOrWhiteSpace(data.PrimaryValueExtracted))
			{
				// Valid codes are matched on their extracted primary value; plain text and codes
				// with no primary value use the original input.
				searchVal = data.PrimaryValueExtracted;
			}

			foreach (object o in inputAutoComplete.DataSource)
			{
				string obVal = "";
				try
				{
					// Items are read through dynamic, so any type with a getValue() method can
					// match; an item whose call throws keeps an empty value.
					obVal = ((dynamic)o).getValue();
				}
				catch
				{

				}

				// Example: typed " ab12 " and an item value "AB12" both become "AB12" and match,
				// and the loop stops at that first match.
				if (obVal.ToUpper().Trim() == searchVal.ToUpper().Trim())
				{
					data.SelectedItem = o;
					break;
				}
			}
			return (data);

		}

	}



}
