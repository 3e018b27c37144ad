/*
 * Turns a double into a bool for one of five levels: parameter "0" gives true, and "1" to "4" give
 * true above 20, 40, 60 and 80; any other input is returned unchanged.
 */
using System;
using System.Windows.Data;

namespace SensorMonitorTool.Controls
{
	public class StabilityValueConverter : IValueConverter
	{

		public object Convert(object o, Type type, object parameter, System.Globalization.CultureInfo culture)
		{
			int index;
			if (o is double && parameter is string && int.TryParse((string)parameter, out index))
			{
				var dat = (double)o;
				switch (index)
				{
					case 0: return true;
					case 1: return dat > 20;
					case 2: return dat > 40;
					case 3: return dat > 60;
					case 4: return dat > 80;
				}
			}
			return o;
		}

		public object ConvertBack(object o, Type type, object parameter, System.Globalization.CultureInfo culture)
		{
			return o;
		}
	}
}
