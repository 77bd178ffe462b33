// Plain stand-in for the Xamarin.Forms.Maps package (not served by any registry), written for this
// project: a Map view that keeps its pins, its map type and the region it was last moved to. No map
// is drawn here: the text screen prints what it shows (its type, pins and region).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Xamarin.Forms.Maps
{
    public class Map : View
    {
        public static readonly BindableProperty MapTypeProperty = BindableProperty.Create(nameof(MapType), typeof(MapType), typeof(Map), MapType.Street);
        public static readonly BindableProperty IsShowingUserProperty = BindableProperty.Create(nameof(IsShowingUser), typeof(bool), typeof(Map), false);

        public IList<Pin> Pins { get; } = new List<Pin>();

        public MapType MapType
        {
            get { return (MapType)GetValue(MapTypeProperty); }
            set { SetValue(MapTypeProperty, value); }
        }

        public bool IsShowingUser
        {
            get { return (bool)GetValue(IsShowingUserProperty); }
            set { SetValue(IsShowingUserProperty, value); }
        }

        /// <summary>The region last given to MoveToRegion; null before the first move.</summary>
        public MapSpan VisibleRegion { get; private set; }

        public void MoveToRegion(MapSpan region)
        {
            VisibleRegion = region;
        }

        /// <summary>What the map shows, for the text screen: its type, pins and region.</summary>
        public override string ToString()
        {
            var text = new StringBuilder("Map (" + MapType + ")");
            foreach (Pin pin in Pins)
                text.Append(": pin " + pin.Label + " at " + pin.Position.Latitude.ToString(CultureInfo.InvariantCulture) + ", " + pin.Position.Longitude.ToString(CultureInfo.InvariantCulture));
            if (VisibleRegion != null)
                text.Append("; centred on " + VisibleRegion.Center.Latitude.ToString(CultureInfo.InvariantCulture) + ", " + VisibleRegion.Center.Longitude.ToString(CultureInfo.InvariantCulture) + ", radius " + Math.Round(VisibleRegion.Radius.Meters) + " m");
            return text.ToString();
        }
    }

    public class Pin
    {
        public PinType Type { get; set; }

        public Position Position { get; set; }

        public string Label { get; set; }
    }

    public enum PinType
    {
        Generic
    }

    public enum MapType
    {
        Street,
        Satellite,
        Hybrid
    }

    public struct Position
    {
        public Position(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; }

        public double Longitude { get; }
    }

    public struct Distance
    {
        const double MetersPerMile = 1609.344;

        Distance(double meters)
        {
            Meters = meters;
        }

        public double Meters { get; }

        public static Distance FromMiles(double miles)
        {
            return new Distance(miles * MetersPerMile);
        }
    }

    /// <summary>A circular region: its centre and radius.</summary>
    public class MapSpan
    {
        MapSpan(Position center, Distance radius)
        {
            Center = center;
            Radius = radius;
        }

        public Position Center { get; }

        public Distance Radius { get; }

        public static MapSpan FromCenterAndRadius(Position center, Distance radius)
        {
            return new MapSpan(center, radius);
        }
    }
}
