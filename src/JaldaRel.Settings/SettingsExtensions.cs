using SafePSTMonitor.Common.SpbClient.Data;
using System.Collections.Generic;
using System.Linq;

namespace JaldaRel.Settings
{
    /// <summary>
    /// Extension helpers shared by the settings code.
    /// </summary>
    public static class SettingsExtensions
    {
        // Adds item of type T to the colllection of T.
        public static void TryAdd<T>(this ICollection<T> collection, T item)
        {    
            // The item is added only when its runtime type matches the collection's single generic
            // argument exactly. A derived type is silently skipped.
            if(collection.GetType().GetGenericArguments().Single().IsEquivalentTo(item.GetType()))
                collection.Add(item);
        }
    }
}
