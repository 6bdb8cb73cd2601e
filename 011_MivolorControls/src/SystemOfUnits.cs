/*
 * Formats lengths, areas and angles as display strings in metric or imperial units, taking metres
 * and square metres as input in both cases. The two implementations are private nested classes,
 * each created once and handed out through MetricSystem and ImperialSystem.
 */
using System;

namespace Mivolor.Controls
{
    public abstract class SystemOfUnits
    {
        public abstract string GetLengthAsString(double length);
        public abstract string GetAreaAsString(double area);
        public abstract string GetAngleAsString(double angle);

        class MetricSystemClass : SystemOfUnits
        {
            public override string GetLengthAsString(double length)
            {
                // One decimal place, using the current culture's decimal separator.
                return length.ToString("0.0") + " m";
            }

            public override string GetAreaAsString(double area)
            {
                return area.ToString("0.0") + " m²";
            }

            public override string GetAngleAsString(double angle)
            {
                // Convert.ToInt32 rounds to the nearest integer with ties going to even, so 2.5
                // gives "2º" and 3.5 gives "4º".
                return Convert.ToInt32(angle).ToString() + "º";
            }

        }

        class ImperialSystemClass : SystemOfUnits
        {
            private double FromMetersToFeet(double length)
            {
                // Divides by 0.3048 metres per foot, so 1 m becomes 3.2808... and is shown as "3.3
                // ft".
                return length / 0.3048;
            }

            private double FromMetersSqrToFeetSqr(double area)
            {
                // The factor is the square of 1/0.3048, so 10 m² is shown as "107.6 ft²".
                return area * 10.7639104167;
            }

            public override string GetLengthAsString(double length)
            {
                return FromMetersToFeet(length).ToString("0.0") + " ft";
            }

            public override string GetAreaAsString(double area)
            {
                return FromMetersSqrToFeetSqr(area).ToString("0.0") + " ft²";
            }

            public override string GetAngleAsString(double angle)
            {
                return Convert.ToInt32(angle).ToString() + "º";
            }

        }

        private static SystemOfUnits _metricSystemInstance = new MetricSystemClass();
        private static SystemOfUnits _imperialSystemInstance = new ImperialSystemClass();

        public static SystemOfUnits MetricSystem
        {
            get { return _metricSystemInstance; }
        }

        public static SystemOfUnits ImperialSystem
        {
            get { return _imperialSystemInstance; }
        }
    }

   
}
