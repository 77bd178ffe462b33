/*
 * Shows one pinned location on a map and lets the user switch the map type with a button group.
 * The "lat,lon" position string is parsed in the constructor to place the pin and again in
 * OnAppearing to centre a 10-mile region. Button indices follow the order of the option list: 0
 * Hybrid, 1 Satellite, 2 Street.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using Xamarin.Forms.Maps;

using HazMat.Clients.Portable;

namespace HazMat.Clients.UI.Pages.Maps
{
    public partial class MapView : ContentPage
    {
        private List<string> BtnOptions;
        private string Position { get; set; }

        public MapView()
        {
            // This order must match the index checks in btnGroup_SelectedItemChange.
            List<string> item = new List<string>();
            item.Add(Localize.GetString("Hybrid"));
            item.Add(Localize.GetString("Satellite"));
            item.Add(Localize.GetString("Street"));
            BtnOptions = item;
            InitializeComponent();
        }

        public MapView(string Position, string Description) : this()
        {
            btnGroup.Items = BtnOptions;
            // For example, "51.5,-0.12" gives latitude 51.5 and longitude -0.12. Invariant culture
            // keeps '.' as the decimal point whatever the device locale.
            var PositionArr = Position.Split(',');
            // Stored so that OnAppearing can re-centre on the same point.
            this.Position = Position;
            var _Position = new Position(double.Parse(PositionArr[0], CultureInfo.InvariantCulture), double.Parse(PositionArr[1], CultureInfo.InvariantCulture));

            Pin pin = new Pin
            {
                Type = PinType.Generic,
                Position = _Position,
                Label = Description
            };
            ItemMap.Pins.Add(pin);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            var PositionArr = Position.Split(',');
            var _Position = new Position(double.Parse(PositionArr[0], CultureInfo.InvariantCulture), double.Parse(PositionArr[1], CultureInfo.InvariantCulture));
            // Re-centred each time the page appears, undoing any panning done earlier.
            ItemMap.MoveToRegion(MapSpan.FromCenterAndRadius(_Position, Distance.FromMiles(10)));
            // The user's own location is shown on every platform except UWP.
            if (Device.RuntimePlatform != Device.UWP)
            {
                ItemMap.IsShowingUser = true;
            }
        }

        private void btnGroup_SelectedItemChange(object sender, EventArgs e)
        {
            // Any other index, such as -1 for no selection, leaves the map type unchanged.
            if (btnGroup.SelectedIndex == 0)
            {
                ItemMap.MapType = MapType.Hybrid;
            }
            else if (btnGroup.SelectedIndex == 1)
            {
                ItemMap.MapType = MapType.Satellite;
            }
            else if (btnGroup.SelectedIndex == 2)
            {
                ItemMap.MapType = MapType.Street;
            }
        }
    }
}
