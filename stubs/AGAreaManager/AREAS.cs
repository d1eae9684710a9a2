// Stands in for AGAreaManager.AREAS, the client of the server holding the areas an account may export: the
// server is not to be had, so every request is refused and no area is ever registered.
using System;

namespace AGAreaManager
{
    public class AREAS
    {
        readonly string _key, _unit;

        public AREAS(string key, string unit) { _key = key; _unit = unit; }

        public void GetAreasFromServer()
        {
            throw new InvalidOperationException("The area server is not available: no areas are registered.");
        }
    }
}
