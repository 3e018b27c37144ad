/*
 * Read-only source of graph points, offering enumeration, an indexer, a count and a full list of
 * points.
 */
using System.Collections.Generic;
using System.Collections;
using System.Runtime.Serialization.Formatters.Binary;

namespace GraphControlTool.GraphControl
{
    public interface IGraphDataSource : IEnumerable
    {
        GraphPoint this[int index] { get; }
        int Count { get; }
        IList<GraphPoint> ToArray();
    }
}
