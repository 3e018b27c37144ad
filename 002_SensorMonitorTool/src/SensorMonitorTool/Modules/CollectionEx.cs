using System.Collections.Generic;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// ICollection Extended
    /// </summary>
    public static class CollectionEx
    {
        /// <summary>
        /// Extension of Add Range processing
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="collection"></param>
        /// <param name="source"></param>
        public static void AddRange<T>(this ICollection<T> collection, IEnumerable<T> source)
        {
            foreach (T item in source)
            {
                collection.Add(item);
            }
        }
    }
}
