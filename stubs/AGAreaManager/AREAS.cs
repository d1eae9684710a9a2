// Stands in for AGAreaManager.AREAS, the client of the server holding the areas an account may export: the
// server is not to be had, so every request is refused and no area is ever registered.
using System;
using System.Collections.Generic;

namespace AGAreaManager
{
    public class AREAS
    {
        readonly string _key, _unit;

        public AREAS(string key, string unit) { _key = key; _unit = unit; }

        /// <summary>Would load the account's registered areas; the server is not available.</summary>
        public void GetAreasFromServer()
        {
            throw new InvalidOperationException("The area server is not available: no areas are registered.");
        }

        /// <summary>Would register the areas given ("client#farm#field" → size in the unit); the server is not available.</summary>
        public void RegisterAreas(Dictionary<string, double> areas)
        {
            throw new InvalidOperationException("The area server is not available: " + areas.Count + " area(s) not registered.");
        }
    }
}
