/*
 * A text entry with an optional barcode scanner that passes typed or scanned text through
 * Globals.extractBarCodeData and reports the parsed QRCodeData through events. The Completed and
 * Unfocused handlers run the same parsing: an error message restores the raw text and shows an
 * alert, while a valid QR code replaces the text with its primary value. ProcessScan pushes a
 * ZXing scanner page, and ScanPage_OnScanResult accepts only the first result from it. That result
 * either goes to ScanCallback or is parsed into the field and raised through Completed.
 */
using System;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using Plugin.Media;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;
using System.CodeDom.Compiler;
using HazMat.Clients.Portable;

namespace HazMat.Clients.UI
{
	public partial class EntryWithScan : ContentView
	{

		/// <summary>
		///     Bindable properties.
		/// </summary>
		public static readonly BindableProperty PlaceHolderProperty = BindableProperty.Create( "PlaceHolder", typeof( string ), typeof( string ), "" );
		public static readonly BindableProperty IconProperty = BindableProperty.Create( "Icon", typeof( string ), typeof( string ), "" );
		public static readonly BindableProperty TextProperty = BindableProperty.Create( "Text", typeof( string ), typeof( string ), "" );
		/// <summary>
		/// Defaults to NotApplicable and is passed to every extractBarCodeData call in this
		/// control.
		/// </summary>
		public static readonly BindableProperty ScanTypeProperty = BindableProperty.Create( "ScanType", typeof( eQRCodeMustContain ), typeof( eQRCodeMustContain ), eQRCodeMustContain.NotApplicable );
		public static readonly BindableProperty HideButtonProperty = BindableProperty.Create("HideButton", typeof(bool), typeof(bool), true);

		private ZXingScannerPage scanPage;
		public event EventHandler<QRCodeData> Completed;
		public event EventHandler<QRCodeData> Unfocused;
		public event EventHandler TextChanged;
		public event ZXingScannerPage.ScanResultDelegate ScanCallback;
		/// <summary>
		/// Set by the first scan result so later results from the same scanner page are ignored,
		/// and reset before each new page is pushed.
		/// </summary>
		private bool ResultFound;

		public EntryWithScan()
		{
			InitializeComponent();

			// Points the bindings of input and btn at this control, so they read its bindable
			// properties.
			input.BindingContext = this;
			btn.BindingContext = this;
		}

		#region Properties

		public void Focus()
		{
			input.Focus();
		}

		public string PlaceHolder
		{
			get { return ( string ) GetValue( PlaceHolderProperty ); }
			set { SetValue( PlaceHolderProperty, value ); }
		}

		public string Icon
		{
			get { return ( string ) GetValue( IconProperty ); }
			set { SetValue( IconProperty, value ); }
		}

		public bool HideButton
		{
			// Without a camera this returns false whatever was set. With a camera it returns the
			// stored value, which defaults to true.
			get { return Globals.HasCamera ? (bool) GetValue(HideButtonProperty) : Globals.HasCamera; }
			set { SetValue(HideButtonProperty, value); }
		}

		public string Text
		{
			get { return ( string ) GetValue( TextProperty ); }
			set { SetValue( TextProperty, value ); }
		}

		public eQRCodeMustContain ScanType
		{
			get { return (eQRCodeMustContain) GetValue(ScanTypeProperty); }
			set { SetValue(ScanTypeProperty, value); }
		}
		#endregion

		#region Methods

		private async void triggerComplete( object s, EventArgs e )
		{
			// Parsing runs before the try, so its result is available to the finally block.
			QRCodeData data = Globals.extractBarCodeData( input.Text, ScanType, false, "" );

			try
			{
				// Unfocused is detached while this handler updates the text or shows an alert, and
				// the finally block reattaches it.
				input.Unfocused -= triggerUnfocused;

				if (data != null)
				{
					if ( !string.IsNullOrWhiteSpace( data.ErrorMessage ) )
					{
						input.Text = data.OriginalInputValue;
						await Application.Current.MainPage.DisplayAlert( "", data.ErrorMessage, Localize.GetString( "OK" ) );
						return;
					}

					var newVal = data.OriginalInputValue;
					// For example, a valid QR code yields PrimaryValueExtracted, while any other
					// input keeps OriginalInputValue.
					if (data.IsQRCode && data.QRCodeIsValid)
					{
						newVal = data.PrimaryValueExtracted;
					}
					input.Text = newVal;
				}

			}
			catch { return; }
			finally
			{
				// This runs after a normal finish, after the early return on an error, and after a
				// caught exception. Completed is raised even when data is null or carries an
				// error.
				input.Unfocused += triggerUnfocused;
				if( Completed != null )
					Completed( s, data );
			}
		}

		private async void triggerUnfocused( object s, EventArgs e )
		{
			QRCodeData data = Globals.extractBarCodeData( input.Text, ScanType, false, "" );

			try
			{
				// Mirrors triggerComplete, detaching Completed until the finally block reattaches
				// it.
				input.Completed -= triggerComplete;

				if ( data != null )
				{
					if ( !string.IsNullOrWhiteSpace( data.ErrorMessage ) )
					{
						input.Text = data.OriginalInputValue;
						await Application.Current.MainPage.DisplayAlert( "", data.ErrorMessage, Localize.GetString("OK") );
						return;
					}

					var newVal = data.OriginalInputValue;
					if (data.IsQRCode && data.QRCodeIsValid)
					{
						newVal = data.PrimaryValueExtracted;
					}
					input.Text = newVal;
				}

			}
			catch { return; }
			finally
			{
				input.Completed += triggerComplete;
				if( Unfocused != null )
					Unfocused( s, data );
			}
		}

		private void triggerTextChanged( object s, EventArgs e )
		{
			if( TextChanged != null )
				TextChanged( s, e );
		}

		private void scanSource( object s, EventArgs e )
		{
			ProcessScan();
		}

		private async void ProcessScan()
		{
			// The media plugin is initialised before its camera flags are read.
			await CrossMedia.Current.Initialize();
			if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported )
			{
				MessagingCenter.Send( Globals.App, "ERROR", "No camera available." );

				return;
			}
			

			// IsEnabled also serves as a busy flag: while it is false, a repeated call returns
			// here without opening a second scanner.
			if ( !input.IsEnabled )
				return;

			input.IsEnabled = false;

			if ( ( await CrossPermissions.Current.CheckPermissionStatusAsync( Permission.Camera ) ) != PermissionStatus.Granted )
			{
				await CrossPermissions.Current.RequestPermissionsAsync(new[] { Permission.Camera });
			}

			scanPage = new ZXingScannerPage( new ZXing.Mobile.MobileBarcodeScanningOptions { AutoRotate = false }, null )
			{
				DefaultOverlayTopText = Localize.GetString( "Align_the_barcode_within_the_frame" ),
				DefaultOverlayBottomText = string.Empty
			};
			scanPage.OnScanResult += ScanPage_OnScanResult;
			scanPage.Title = Localize.GetString( "Scan_Code" );

			// Add a cancel button to close the scanning page
			var cancel = new ToolbarItem
			{
				Text = Localize.GetString( "Cancel" ),
				Command = new Command( async () =>
				{
					scanPage.IsScanning = false;
					await Navigation.PopAsync();
				} )
			};
			cancel.Icon = ( FileImageSource ) "toolbar_close.png";
			scanPage.ToolbarItems.Add( cancel );

			// Cleared before the push so that the new page accepts its first result.
			ResultFound = false;
			await Navigation.PushAsync( scanPage );
			input.IsEnabled = true;
		}

		private void ScanPage_OnScanResult( ZXing.Result result )
		{
			// Only the first result counts, and scanning is stopped straight away.
			if( ResultFound ) return;
			ResultFound = true;

			scanPage.IsScanning = false;

			// When a callback is registered, the page is not popped and the field is left
			// unchanged; the callback receives the raw result.
			if (ScanCallback != null)
				ScanCallback(result);
			else
			{
				// Popping the page, showing the alert and updating the text all run on the main
				// thread.
				Device.BeginInvokeOnMainThread( async () =>
				{
					await Navigation.PopAsync();
					QRCodeData data = Globals.extractBarCodeData( result.Text, ScanType, false, "" );
				
				if (data != null)
					{
						if ( !string.IsNullOrWhiteSpace( data.ErrorMessage ) )
						{
							input.Text = data.OriginalInputValue;
							await Application.Current.MainPage.DisplayAlert( "", data.ErrorMessage, Localize.GetString( "OK" ) );
						}
						else 
						{ 
							var newVal = data.OriginalInputValue;
							if (data.IsQRCode && data.QRCodeIsValid)
							{
								newVal = data.PrimaryValueExtracted;
							}
							input.Text = newVal;
						}
					}

					// Completed is raised with input as the sender, even when data is null or
					// holds an error.
					if ( Completed != null ) Completed( input, data );

				} );
			}
		}
#endregion
	}
}
