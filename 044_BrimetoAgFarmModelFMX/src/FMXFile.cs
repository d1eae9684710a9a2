/*
 * Base for each readable unit: a Name, a selection flag that starts true so new files are read by
 * default, a Properties bag, and an abstract Read that fills a Summary.
 */
using System.Collections.Generic;
// ReSharper disable MemberCanBePrivate.Global
// ReSharper disable UnusedAutoPropertyAccessor.Global

namespace Brimeto.Ag.FarmModel.FMX
{
    public abstract class FMXFile : IFile
    {
        public FMXFile()
        {
            Properties = new Dictionary<string, object>();
            IsSelected = true;
        }

        public abstract void Read(Summary summary);

        public string Name { get; set; }

        public bool IsSelected { set; get; }

        public IDictionary<string, object> Properties { get; set; }
    }
}
