using System;

namespace GraphControlTool.GraphControl
{
	/// <summary>
	/// A value at an elapsed time from the start of the graph. The constructor that takes values
	/// rejects negative times.
	/// </summary>
	public class GraphPoint
	{
		/// <summary>
		/// An empty GraphPoint.
		/// </summary>
		public static readonly GraphPoint Empty = new GraphPoint();

		private TimeSpan time;
		private double itemValue;

		/// <summary>
		/// Initializes a new GraphPoint instance.
		/// </summary>
		public GraphPoint()
		{
			this.time = new TimeSpan();
			this.itemValue = 0d;
		}

		/// <summary>
		/// Initialzes a new GraphPoint instance.
		/// </summary>
		/// <param name="time">The elapsed time this GraphPoint begins after the graph started.</param>
		/// <param name="value">The value of the data graph point at this (x) time coordinate.</param>
		public GraphPoint(TimeSpan time, double value)
		{
			if (time.TotalMilliseconds < 0d)
			{
				throw new ArgumentOutOfRangeException("A chart tick cannot be before the start time of the graph.");
			}
			this.time = time;
			this.itemValue = value;
		}

		/// <summary>
		/// Creates a copy of this GraphPoint.
		/// </summary>
		/// <returns>A reference to the clone.</returns>
		public GraphPoint Clone()
		{
			// Clone goes through the setters, which skips the negative-time check. This is
			// harmless here because the source already passed it.
			return new GraphPoint() { Time = this.Time, Value = this.Value };
		}
		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}
			// The exact type is compared, so a subclass instance never equals a GraphPoint.
			if (obj.GetType() != typeof(GraphPoint))
			{
				return false;
			}

			var pair = (GraphPoint)obj;
			// Value is compared exactly, so two NaN values are never equal.
			return (((pair.Time == this.Time) && (pair.Value == this.Value)));
		}

		public static bool operator ==(GraphPoint left, GraphPoint right)
		{
			// The object casts avoid calling this operator recursively. Two nulls compare equal.
			if ((object)left == null)
			{
				return (object)right == null;
			}
			return left.Equals(right);
		}

		public static bool operator !=(GraphPoint left, GraphPoint right)
		{
			if ((object)left == null)
			{
				return (object)right != null;
			}
			return !left.Equals(right);
		}

		public override int GetHashCode()
		{
			return this.Value.GetHashCode() | this.Time.GetHashCode();
		}

		public override string ToString()
		{
			return string.Format("{0},{1}", this.Time, this.Value);
		}

		#region プロパティ

		/// <summary>
		/// Gets or sets the position on the chart where this value lies.
		/// </summary>
		public TimeSpan Time
		{
			get
			{
				return time;
			}
			set
			{
				time = value;
			}
		}

		/// <summary>
		/// Gets or sets the value on the y-axis of the chart (this).
		/// </summary>
		public double Value
		{
			get
			{
				return itemValue;
			}
			set
			{
				itemValue = value;
			}
		}

		#endregion
	}
}
