/*
 * Shows a screen where a container ID is typed or scanned, looked up through PendingUnitViewModel,
 * and then accepted into a target zone or rejected. Flags on vm.oPendingUnit decide which fields
 * are shown or editable and whether the disposal-route headers or the user's own zone are loaded.
 * PendingUnitsNavigationPage is a tabbed host that builds one view model and passes it to a
 * PendingUnitsBasicPage child, so both pages share one instance. MessagingCenter messages keyed on
 * Globals.App move focus back to the ID entry and pass back the number of a newly created batch.
 * On back, the host offers to upload accepted containers that have not been sent before it pops.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Xamarin.Forms;
using Microsoft.AppCenter.Crashes;
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
  public partial class PendingUnitsBasicPage : ContentPage
  {

    private PendingUnitViewModel vm;
    private PendingUnitViewModel ViewModel
    {
      // Returns the stored view model if there is one, otherwise casts BindingContext and caches
      // it; the result is null when the context is not a PendingUnitViewModel.
      get { return vm ?? (vm = BindingContext as PendingUnitViewModel); }
    }


    /// <summary>
    /// Holds the text of the latest alert and is reused by every handler.
    /// </summary>
    String msg = "";



    public PendingUnitsBasicPage()
    {

      InitializeComponent();

      // Device.OnPlatform takes iOS, Android and WinPhone values in that order, so only iOS gets
      // the home icon.
      Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
      // Sets 10 on the left and right for iOS and Android and 0 on the third platform, with 20 on
      // top and 5 at the bottom; the standalone constructor later sets the sides to 10 everywhere.
      Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
      // The subscriber is Globals.App rather than this page, so unsubscribing first removes a
      // handler left by an earlier instance and only the newest page reacts.
      MessagingCenter.Unsubscribe<Application, Int32>(Globals.App, "PendingUnit_SetFocus_UnitID");
      MessagingCenter.Subscribe<Application, Int32>(Globals.App, "PendingUnit_SetFocus_UnitID", PendingUnit_SetFocus_UnitID);


    }


    /// <summary>
    /// The index sent with the message is ignored; the message only moves focus to the unit ID
    /// entry.
    /// </summary>
    private void PendingUnit_SetFocus_UnitID(Application App, Int32 index)
    {
      uiPendingUnitID.Focus();
    }




    /// <summary>
    /// The parameterless constructor runs first to build the controls and subscribe, and vm must be
    /// set before ValidateTheParameters reads vm.oPendingUnit.
    /// </summary>
    public PendingUnitsBasicPage(String displayName, List<HZP_MobileMenusAppletDetails> appParams)
       : this()
    {

      vm = new PendingUnitViewModel(this.Navigation, appParams);
      BindingContext = vm;

      Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);

      this.Title = displayName;



      ValidateTheParameters();


      if (vm.oPendingUnit.PARAM_display_UploadButton)
      {
        ToolbarItem tbi = new ToolbarItem
        {
          Text = Localize.GetString("Upload"),
          Command = new Command(() =>
          {
            vm.sendToSalesForce();
          })

        };
        tbi.Icon = (FileImageSource)Device.OnPlatform("", "", "move.png");
        this.ToolbarItems.Add(tbi);
      }


      // With disposal routes shown, the route headers are loaded; otherwise the target zone is
      // taken from the signed-in user's HZ_Zone string.
      if (vm.oPendingUnit.PARAM_display_DisposalRoute)
      {
        vm.PopulateDisposalRouteHeaders();
      } else
      {
        vm.setTargetZoneByString(Globals.user.HZ_Zone);
      }



      vm.PopulateBatches();


    }


    
    /// <summary>
    /// Takes the host's view model by ref so that the child and the host use the same instance.
    /// </summary>
    public PendingUnitsBasicPage(ref PendingUnitViewModel vm) 
       : this()
    {

      this.vm = vm;
      BindingContext = vm;


      ValidateTheParameters();



      if (vm.oPendingUnit.PARAM_display_DisposalRoute)
      {
        vm.PopulateDisposalRouteHeaders();
      } else
      {
        vm.setTargetZoneByString(Globals.user.HZ_Zone);
      }



      vm.PopulateBatches();


    }




    /// <summary>
    /// Has no await, so it runs to the end before the constructor goes on; each section's
    /// visibility and editability come from the oPendingUnit flags.
    /// </summary>
    private async void ValidateTheParameters()
    {


      stack_DrumNo.IsVisible = vm.oPendingUnit.PARAM_display_DrumNo;
      uiDrumNo.IsEnabled     = vm.oPendingUnit.PARAM_allowEdit_DrumNo;


      stack_ConsignmentNo.IsVisible = vm.oPendingUnit.PARAM_display_ConsignmentNo;
      uiConsignmentNo.IsEnabled     = vm.oPendingUnit.PARAM_allowEdit_ConsignmentNo;


      stack_DisposalRoute.IsVisible = vm.oPendingUnit.PARAM_display_DisposalRoute;
      pDisposalRoute.IsEnabled      = vm.oPendingUnit.PARAM_allowEdit_DisposalRoute;


      stack_Batch.IsVisible = vm.oPendingUnit.PARAM_display_BatchPicker;
      // The create-batch button needs both flags; with the batch picker hidden, it stays hidden
      // even if creation is allowed.
      btnCreateBatch.IsVisible = (vm.oPendingUnit.PARAM_display_BatchPicker && vm.oPendingUnit.PARAM_allowCreate_Batch);


    }




    protected async override void OnAppearing()
    {

      base.OnAppearing();

      // Waits 3000 ms after the page appears before putting focus in the unit ID entry.
      await Task.Delay(3000);

      uiPendingUnitID.Focus();


    }


    private void UpdatePage()
    {

    }


    public void OnResume()
    {
      UpdatePage();
    }



    /// <summary>
    /// Set while a unit ID is being checked so that a second Unfocused event is ignored until the
    /// check ends.
    /// </summary>
    private Boolean validating = false;
    private Boolean forceRefresh = false;



    /// <summary>
    /// Runs when the unit ID entry loses focus and takes a parsed QRCodeData; any early return
    /// still goes through finally, which clears the flag and reattaches the handler.
    /// </summary>
    private async void Changed_PendingUnitID(object s, QRCodeData qrCode)
    {

      if ((validating) || (vm.TransactionInProgress))
      {
        return;
      }



      try
      {

        validating = true;

        // Detached so that the alerts and the Focus call below cannot fire this handler again
        // while it runs.
        uiPendingUnitID.Unfocused -= Changed_PendingUnitID;

        if ((!(String.IsNullOrWhiteSpace(qrCode.ErrorMessage))) || (String.IsNullOrWhiteSpace(qrCode.OriginalInputValue)))
        {
          return;
        }

        String unitID = qrCode.OriginalInputValue;

        // A parsed UnitID is preferred over the raw input when one is present.
        if (!(String.IsNullOrWhiteSpace(qrCode.UnitID)))
        {
          unitID = qrCode.UnitID;
        }



        // Normalises the ID, so " ab12 " becomes "AB12", and the entry then shows that value.
        unitID = unitID.Trim().ToUpper();

        uiPendingUnitID.Text = unitID;


        // When the lookup fails, the ID is checked against accepted and then rejected units to
        // choose the message, and then all selection state is cleared.
        if (!(await vm.setPendingUnitByUnitID(unitID)))
        {

          if (await vm.unitHasBeenAccepted(unitID))
          {
            msg = Localize.GetString("Container_has_already_been_received_into_HazMat.");
            await DisplayAlert("", msg, Localize.GetString("Ok"));
          }
          else if (await vm.unitHasBeenRejected(unitID))
          {
            msg = Localize.GetString("Container_has_already_been_rejected.");
            await DisplayAlert("", msg, Localize.GetString("Ok"));
          }
          else
          {
            msg = Localize.GetString("Container_not_known_to_HazMat");
            await DisplayAlert("", msg, Localize.GetString("Ok"));
          }

          uiPendingUnitID.Text = "";
          vm.pendingUnitObject = null;
          vm.listPendingUnitObjects.Clear();
          uiPendingUnitID.Focus();
          return;

        }

        // On success the list holds just the one unit the lookup stored in vm.pendingUnitObject.
        vm.listPendingUnitObjects.Clear();
        vm.listPendingUnitObjects.Add(vm.pendingUnitObject);



      }
      catch (Exception ex)
      {
        // Errors are reported to App Center and not shown to the user.
        Crashes.TrackError(ex);
      }
      finally
      {
        validating = false;
        uiPendingUnitID.Unfocused += Changed_PendingUnitID;
      }


    }



    private void indexChanged_DisposalRoute(object s, QRCodeData qrCode)
    {

      // A null scan or a null selected item clears the picker, and any other selected item is cast
      // to the picker's item type.
      if ((qrCode == null) || (qrCode.SelectedItem == null))
      {
        pDisposalRoute.SelectedItem = null;
        return;
      }

      pDisposalRoute.SelectedItem = (HZP_Disposal_Route_Header)qrCode.SelectedItem;

    }



    private void indexChanged_TargetZone(object s, QRCodeData qrCode)
    {

      if ((qrCode == null) || (qrCode.SelectedItem == null))
      {
        pTargetZone.SelectedItem = null;
        return;
      }

      pTargetZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;

    }



    private void TextChanged_UserComment(object s, EventArgs e)
    {

      // Clears the editor after accept or reject sets UserComment to null.
      if (vm.UserComment == null)
      {
        editorUserComment.Text = "";
      }

    }




    private async void ButtonClicked_NewBatch(object s, EventArgs e)
    {
      
      try
      {

        // Detached while the batch page is pushed so that a double tap cannot push it twice;
        // PushAsync finishes once the page is shown, not once it closes.
        btnCreateBatch.Clicked -= ButtonClicked_NewBatch;

        // Same pattern as the focus message: unsubscribing on Globals.App leaves one handler for
        // the new batch number.
        MessagingCenter.Unsubscribe<Application, String>(Globals.App, "CreateBatch_NewBatchValue");
        MessagingCenter.Subscribe<Application, String>(Globals.App, "CreateBatch_NewBatchValue", CreateBatch_NewBatchValue);


        await this.Navigation.PushAsync(new CreateBatchNavigationPage());


      } catch (Exception ex)
      {
        Crashes.TrackError(ex);
      } finally
      {
        btnCreateBatch.Clicked += ButtonClicked_NewBatch;
      }


    }



    private async void CreateBatch_NewBatchValue(Application app, String newBatchValue)
    {

      // The batch list is refreshed first, so the new batch is in it before it is selected by
      // number.
      await vm.PopulateBatches(refresh: true);
      await vm.setBatchInfoByBatchNo(newBatchValue);
      
    }




    /// <summary>
    /// Needs a looked-up container and a target zone before accepting.
    /// </summary>
    private async void ButtonClicked_AcceptUnit(object s, EventArgs e)
    {

      if (vm.TransactionInProgress)
      {
        return;
      }


      try
      {

        btnAcceptUnit.Clicked -= ButtonClicked_AcceptUnit;


        if (vm.listPendingUnitObjects.Count() == 0)
        {
          msg = Localize.GetString("No_container_has_been_specified");
          await DisplayAlert("", msg, Localize.GetString("Ok"));
          return;
        }

        if (vm.targetZoneObject == null)
        {
          msg = Localize.GetString("A_Zone_must_be_specified.");
          await DisplayAlert("", msg, Localize.GetString("Ok"));
          return;
        }

        // An empty or whitespace result means success; any other value is the ID of the container
        // that failed.
        String unitID = await vm.acceptSpecifiedPendingUnits();
        
        if (String.IsNullOrWhiteSpace(unitID))
        {
          msg = String.Format($"Container has been ACCEPTED.");
        }
        else
        {
          msg = String.Format($"There was an error processing the containers.{Environment.NewLine}{Environment.NewLine}" +
                              $"The error occurred processing the Container ID ({unitID}).");
        }

        await DisplayAlert("", msg, Localize.GetString("Ok"));

        // After the alert, updates are synced and the ID, unit, list and comment are reset for the
        // next scan.
        vm.SyncUpdates();


        vm.listPendingUnitObjects.Clear();

        uiPendingUnitID.Text = "";
        vm.pendingUnitObject = null;


        vm.UserComment = null;


        uiPendingUnitID.Focus();


      }
      catch (Exception ex)
      {
        Crashes.TrackError(ex);
      }
      finally
      {

        btnAcceptUnit.Clicked += ButtonClicked_AcceptUnit;

      }


    }




    /// <summary>
    /// Works like accept but needs no target zone.
    /// </summary>
    private async void ButtonClicked_RejectUnit(object s, EventArgs e)
    {

      if (vm.TransactionInProgress)
      {
        return;
      }


      try
      {

        btnRejectUnit.Clicked -= ButtonClicked_RejectUnit;


        if (vm.listPendingUnitObjects.Count() == 0)
        {
          msg = Localize.GetString("No_container_has_been_specified");
          await DisplayAlert("", msg, Localize.GetString("Ok"));
          return;
        }
        

        String unitID = await vm.rejectSpecifiedPendingUnits();
        
        if (String.IsNullOrWhiteSpace(unitID))
        {
          msg = String.Format($"Container has been REJECTED.");
        }
        else
        {
          msg = String.Format($"There was an error processing the containers.{Environment.NewLine}{Environment.NewLine}" +
                              $"The error occurred processing the Container ID ({unitID}).");
        }

        await DisplayAlert("", msg, Localize.GetString("Ok"));

        vm.SyncUpdates();


        vm.listPendingUnitObjects.Clear();

        uiPendingUnitID.Text = "";
        vm.pendingUnitObject = null;


        vm.UserComment = null;


        uiPendingUnitID.Focus();


      }
      catch (Exception ex)
      {
        Crashes.TrackError(ex);
      }
      finally
      {

        btnRejectUnit.Clicked += ButtonClicked_RejectUnit;

      }


    }



  }



  /// <summary>
  /// Tabbed host that creates the shared view model and handles upload and back navigation.
  /// </summary>
  class PendingUnitsNavigationPage : TabbedPage
  {

    private PendingUnitViewModel vm;
    private PendingUnitViewModel ViewModel
    {
      get { return vm ?? (vm = BindingContext as PendingUnitViewModel); }
    }


    String msg = "";



    public PendingUnitsNavigationPage()
    {


      try
      {


        // Globals.App is set here, before the child page's constructor uses it as the
        // MessagingCenter subscriber.
        Globals.App = (Application)App.current;


        ToolbarItem tbi = new ToolbarItem
        {
          Text = Localize.GetString("Upload"),
          Command = new Command(() =>
          {
            sendToSalesForce();
            
          })
        };

        tbi.Icon = (FileImageSource)Device.OnPlatform("", "", "move.png");



        this.ToolbarItems.Add(tbi);


      }
      catch (Exception ex)
      {
        Crashes.TrackError(ex);
      }


    }




    public PendingUnitsNavigationPage(String displayName, List<HZP_MobileMenusAppletDetails> appParams)
       : this()
    {

      this.Title = displayName;



      // The same instance is stored in the field and in BindingContext and then passed to the
      // child page.
      BindingContext = vm = new PendingUnitViewModel(this.Navigation, appParams);
      UpdatePage();


      this.Children.Add(new PendingUnitsBasicPage(ref vm));



    }



    protected override void OnAppearing()
    {

      base.OnAppearing();

      // While this page is shown, the Android keyboard resizes the layout; OnDisappearing restores
      // panning.
      if (Device.RuntimePlatform == "Android")
      {
        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
      }

      UpdatePage();

    }


    protected override void OnDisappearing()
    {

      base.OnDisappearing();

      if (Device.RuntimePlatform == "Android")
      {
        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
      }

    }



    private void UpdatePage()
    {

    }



    /// <summary>
    /// Returns true so the back press is consumed, and the page is popped from the lambda on every
    /// path once the check for units not yet uploaded is done.
    /// </summary>
    protected override bool OnBackButtonPressed()
    {

      base.OnBackButtonPressed();


      Device.BeginInvokeOnMainThread(async () =>
      {

        Boolean includeVerifyTaskDetails = false;

        IEnumerable<HZP_Storage_Units> listUnits = await vm.getStorageUnitsNotUploaded(includeVerifyTaskDetails);



        if (listUnits == null || listUnits.Count() == 0)
        {
          this.Navigation.PopAsync();
        }
        else
        {

          String message = String.Format($"There are Containers that have been accepted but have not been uploaded.{Environment.NewLine}{Environment.NewLine}" +
                                          $"Do you want to upload these now prior to exiting?");

          if (await this.DisplayAlert("", message, Localize.GetString("Yes"), 
                                                   Localize.GetString("No")))
          {
            // sendToSalesForce is async void, so the pop goes ahead without waiting for the upload
            // to end.
            sendToSalesForce();
          }

          this.Navigation.PopAsync();

        }



      });



      return true;


    }




    private async void sendToSalesForce()
    {

      // Skips the call while the view model is busy, and clears IsBusy once the awaited call
      // returns.
      if (vm.IsBusy == true)
      {
        return;
      }



      await vm.sendToSalesForce();
      vm.IsBusy = false;


    }



    /// <summary>
    /// Does the same check and prompt as the back-button lambda.
    /// </summary>
    private async void dunno()
    {
      
      Boolean includeVerifyTaskDetails = false;

      IEnumerable<HZP_Storage_Units> listUnits = await vm.getStorageUnitsNotUploaded(includeVerifyTaskDetails);

      if (listUnits == null || listUnits.Count() == 0)
      {
        this.Navigation.PopAsync();
      }
      else
      {

        String message = String.Format($"There are Containers that have been accepted but have not been uploaded.{Environment.NewLine}{Environment.NewLine}" +
                                        $"Do you want to upload these now prior to exiting?");


        if (await this.DisplayAlert("", message, Localize.GetString("Yes"), Localize.GetString("No")))
        {
          sendToSalesForce();
        }


        this.Navigation.PopAsync();

      }
      

    }



  }




}
