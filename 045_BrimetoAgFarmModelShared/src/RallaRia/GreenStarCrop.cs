/*
 * Holds the fixed attributes of one crop, all set once in the constructor. It also derives a
 * lookup key from the name by dropping any parenthesised suffix.
 */
using System;

using Brimeto.Ag.FarmModel;

namespace Brimeto.Ag.FarmModel.Shared.RallaRia
{
    public class GreenStarCrop
    {
        public const string Kilograms_bu = "kg1bu-1";
        public const string Kilograms_bale = "kg1bale-1";

        /// <summary>
        /// When omitted, the master crop defaults to 0 and the units to the per-bushel string.
        /// </summary>
        public GreenStarCrop(string name, int tag, int gs2ID, double moisture, double density,  MasterCrop brimetoCrop = 0, string units = Kilograms_bu)
        {
            this.Name = name;
            this.Tag = tag;
            this.GS2ID = gs2ID;
            // A null name throws here, because NameToKey calls IndexOf on it.
            this.Key = NameToKey(name);
            this.Moisture = moisture;
            this.Density = density;
            this.BrimetoCrop = brimetoCrop;
            this.Units = units;
        }

        public string Key { get; private set; }
        public string Name { get; private set; }
        public int Tag { get; private set; }
        public int GS2ID { get; private set; }
        public double Moisture { get; private set; }
        public double Density { get; private set; }
        public MasterCrop BrimetoCrop { get; private set; }

        public string Units { get; private set; }

        private string NameToKey(string name)
        {
            string key = name;
            int p = key.IndexOf('(');
            // "Corn (Yellow)" cuts at index 5 and trims to "Corn"; a name with no '(' is returned
            // untrimmed.
            if (p >= 0)
            {
                key = key.Substring(0, p);
                key = key.Trim();
            }
            return key;
        }

    }
}
