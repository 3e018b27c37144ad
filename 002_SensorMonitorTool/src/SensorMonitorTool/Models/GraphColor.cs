/*
 * Stores a color as three bytes R, G and B that XmlSerializer can write; the Color property
 * rebuilds a fully opaque media color and is skipped by serialization.
 */
using System;
using System.Windows.Media;
using System.Xml.Serialization;

namespace SensorMonitorTool.Models
{
	public class GraphColor
	{
		public GraphColor()
		{
		}
		public GraphColor(Byte r, Byte g, Byte b)
		{
			R = r; G = g; B = b;
		}
		public GraphColor(System.Windows.Media.Color color)
			: this(color.R, color.G, color.B)
		{
		}
		[XmlIgnore]
		public System.Windows.Media.Color Color
		{
			get { return System.Windows.Media.Color.FromArgb(255, R, G, B); }
		}
		public byte R { get; set; }
		public byte G { get; set; }
		public byte B { get; set; }
	}
}
