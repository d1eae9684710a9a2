/*
 * Helpers for tabular attribute data. They turn raw column headers into short unique identifiers,
 * collect the attribute keys used across spatial records, pad every record to that shared key set,
 * and build the '#'-joined identifier of a field object. Both column routines run the same loop
 * and differ only in the 11-character cut. AddMissingFields takes its key order from
 * SearchUnique2, which is first-seen order across records.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Teltano.FieldData;

namespace Teltano.Utils
{
    public static class Database
    {
        /// <summary>
        /// Returns the cleaned headers in input order through newColumns; the bool is true when any
        /// kept name differs from its input. Headers that cleaning leaves empty are dropped, so
        /// newColumns can be shorter than columns and indexes may no longer line up.
        /// </summary>
        public static bool TreatColumns(string[] columns, out List<string> newColumns)
        {
            bool changed = false;
            List<string> list = new List<string>();
            StringComparison comparison = StringComparison.CurrentCultureIgnoreCase;
            for (int i = 0; i < columns.Length; i++)
            {
                // Keeps only ASCII letters, digits, underscore and hyphen, so spaces are removed
                // as well.
                string str = Regex.Replace(columns[i], @"[^A-Za-z0-9_-]", "");
                if (str.Replace(" ", "").Length > 0)
                {
                    bool prefixStripped = false;
                    // A "vr" or "dt" prefix, in any case, is removed when more text follows, so
                    // "vrRate" becomes "Rate" but "dt" alone stays.
                    if (str.Length > 2 && (str.StartsWith("vr", comparison) | str.StartsWith("dt", comparison)))
                    {
                        str = (str.Substring(2));
                        prefixStripped = true;
                    }
                    if ((str.Length > 11))
                        str = str.Substring(0, 11);
                    string[] matches;
                    // Clashes are counted against the raw input headers, not the cleaned ones, and
                    // the count includes the header itself. A one-letter name needs an exact
                    // match, while a stripped stem also matches headers that carry either prefix.
                    if (!prefixStripped)
                    {
                        if (str.Length == 1)
                            matches = Array.FindAll(columns, x => x.Equals(str, comparison));
                        else
                            matches = Array.FindAll(columns, x => x.StartsWith(str, comparison));
                    }
                    else
                        matches = Array.FindAll(columns, x => (x.Equals(str, comparison) | x.StartsWith("vr" + str, comparison) | x.StartsWith("dt" + str, comparison)));
                    // On a clash the last character becomes a sequence number: one plus the number
                    // of names already emitted that share the shortened stem. With headers "Yield"
                    // and "YieldDry", "Yield" matches both and becomes "Yiel1", while "YieldDry"
                    // matches only itself and is kept.
                    if (matches.Length > 1)
                    {
                        // With ten or more clashing headers, the last two characters are replaced
                        // by a two-digit number such as "01".
                        if (matches.Length < 10)
                        {
                            string[] sameStem = Array.FindAll(list.ToArray(), x => x.StartsWith(str.Substring(0, str.Length - 1), comparison));
                            str = str.Substring(0, (str.Length - 1)) + (sameStem.Length + 1);
                        }
                        else
                        {
                            string[] sameStem = Array.FindAll(list.ToArray(), x => x.StartsWith(str.Substring(0, str.Length - 2), comparison));
                            str = str.Substring(0, str.Length - 2) + (sameStem.Length + 1).ToString("00");
                        }
                    }
                    list.Add(str);
                    // A dropped header does not set changed by itself.
                    if (!(str == columns[i]))
                        changed = true;
                }
            }
            newColumns = list;
            return changed;
        }

        /// <summary>
        /// Same cleaning and renaming as TreatColumns, but without cutting names to 11 characters.
        /// </summary>
        public static bool TreatColumnsNoCharLimit(string[] columns, out List<string> newColumns)
        {
            bool changed = false;
            List<string> list = new List<string>();
            StringComparison comparison = StringComparison.CurrentCultureIgnoreCase;
            for (int i = 0; i < columns.Length; i++)
            {
                string str = Regex.Replace(columns[i], @"[^A-Za-z0-9_-]", "");
                if (str.Replace(" ", "").Length > 0)
                {
                    bool prefixStripped = false;
                    if (str.Length > 2 && (str.StartsWith("vr", comparison) | str.StartsWith("dt", comparison)))
                    {
                        str = (str.Substring(2));
                        prefixStripped = true;
                    }
                    string[] matches;
                    if (!prefixStripped)
                    {
                        if (str.Length == 1)
                            matches = Array.FindAll(columns, x => x.Equals(str, comparison));
                        else
                            matches = Array.FindAll(columns, x => x.StartsWith(str, comparison));
                    }
                    else
                        matches = Array.FindAll(columns, x => (x.Equals(str, comparison) | x.StartsWith("vr" + str, comparison) | x.StartsWith("dt" + str, comparison)));
                    if (matches.Length > 1)
                    {
                        if (matches.Length < 10)
                        {
                            string[] sameStem = Array.FindAll(list.ToArray(), x => x.StartsWith(str.Substring(0, str.Length - 1), comparison));
                            str = str.Substring(0, (str.Length - 1)) + (sameStem.Length + 1);
                        }
                        else
                        {
                            string[] sameStem = Array.FindAll(list.ToArray(), x => x.StartsWith(str.Substring(0, str.Length - 2), comparison));
                            str = str.Substring(0, str.Length - 2) + (sameStem.Length + 1).ToString("00");
                        }
                    }
                    list.Add(str);
                    if (!(str == columns[i]))
                        changed = true;
                }
            }
            newColumns = list;
            return changed;
        }


        /// <summary>
        /// Distinct attribute keys over all records in first-seen order, compared with ordinal
        /// string equality; an empty list gives an empty result.
        /// </summary>
        public static List<string> SearchUnique(List<SpatialValue> LFINAL)
        {
            List<string> newList = new List<string>();
            foreach (SpatialValue sval in LFINAL)
            {
                foreach (MeterValue mval in sval.atts)
                {
                    if (!newList.Contains(mval.key))
                        newList.Add(mval.key);
                }
            }
            return newList;
        }

        /// <summary>
        /// Like SearchUnique, but returns one template per key carrying the unit of its first
        /// occurrence and the value "0".
        /// </summary>
        static List<MeterValue> SearchUnique2(List<SpatialValue> LFINAL)
        {
            List<MeterValue> newList = new List<MeterValue>();
            foreach (SpatialValue sval in LFINAL)
            {
                foreach (MeterValue att in sval.atts)
                {
                    if (newList.Find(x => x.key == att.key) == null)
                        newList.Add(new MeterValue()
                        {
                            key = att.key,
                            unit = att.unit,
                            value="0"
                        });
                }
            }
            return newList;
        }


        /// <summary>
        /// Rewrites each record's atts in place to the full key list in SearchUnique2's order and
        /// returns the same list. A record missing a key receives the template instance itself, so
        /// all records lacking that key share one object with value "0". If a record repeats a key,
        /// only its first entry is kept.
        /// </summary>
        public static List<SpatialValue> AddMissingFields(List<SpatialValue> spatialValues)
        {
            MeterValue[] unique = SearchUnique2(spatialValues).ToArray();
            for (int z = 0; z < spatialValues.Count; z++)
            {
                SpatialValue sv = spatialValues[z];
                MeterValue[] missingAtts = new MeterValue[unique.Length];
                for (int y = 0; y < unique.Length; y++)
                {
                    MeterValue att = unique[y];
                    int index = sv.atts.FindIndex(x => x.key == att.key);
                    if (index == -1)
                        missingAtts[y] = att;
                    else
                        missingAtts[y] = sv.atts[index];
                }
                // The new array is filled from the old list first, so clearing has to come after
                // it.
                spatialValues[z].atts.Clear();
                spatialValues[z].atts.AddRange(missingAtts);
            }
            return spatialValues;
        }

   
        /// <summary>
        /// Builds CLIENT#FARM#FIELD#GROUP#TYPE#GROUP_NAME, plus #InteriorType for BIN. TYPE is
        /// upper-cased and must be one of the eight codes; otherwise an empty string is returned.
        /// Empty names become "NoName", a missing or over-2-character group becomes "00", and a BIN
        /// interior type other than P or NP becomes NP. Example: ("C", "F", "Fl", "3", "bin",
        /// "Edge") gives "C#F#Fl#3#BIN#Edge#NP", with the group left unpadded.
        /// </summary>
        public static string CreateAGKID(string CLIENT, string FARM, string FIELD, string GROUP, string TYPE, string GROUP_NAME, string InteriorType = null)
        {
            TYPE = TYPE?.ToUpperInvariant();

            string fileName = string.Empty;

            if (string.IsNullOrEmpty(TYPE) || !
                (TYPE == "BEX" || TYPE == "BIN" || TYPE == "HBE" || TYPE == "HBI" || TYPE == "ADA" || TYPE == "CAB" || TYPE == "LAB" || TYPE == "FLG"))
                return fileName;

            if (string.IsNullOrEmpty(CLIENT))
                CLIENT = "NoName";

            if (string.IsNullOrEmpty(FARM))
                FARM = "NoName";

            if (string.IsNullOrEmpty(FIELD))
                FIELD = "NoName";

            if (string.IsNullOrEmpty(FIELD))
                FIELD = "NoName";

            if (string.IsNullOrEmpty(GROUP) || GROUP?.Length > 2)
                GROUP = "00";

            if (TYPE == "BIN")
            {
                if (string.IsNullOrEmpty(InteriorType) || !(InteriorType == "P" || InteriorType == "NP"))
                    InteriorType = "NP";
            }

            fileName = CLIENT + "#" + FARM + "#" + FIELD + "#" + GROUP + "#" + TYPE + "#" + GROUP_NAME;
            if (TYPE == "BIN")
                fileName += "#" + InteriorType;

            return fileName;
        }
    }
}
