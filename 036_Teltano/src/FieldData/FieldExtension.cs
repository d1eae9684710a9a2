/*
 * Extension methods that reshape lists of Field records. MergeRepeatedFields collapses entries
 * that share client, farm and field names into one field holding every entry's collection items,
 * then sorts by those names. SplitGroupsIntoUniqueFields does the reverse: it turns one field with
 * several adaptive-curve groups into one field per group, each with a suffixed name.
 */
using System.Collections.Generic;
using System.Linq;
using Teltano.Utils;

namespace Teltano.FieldData
{
    public static class FieldExtension
    {
        /// <summary>
        /// Builds a new Field by assigning nine properties straight from the source. No collection
        /// is rebuilt or filled here.
        /// </summary>
        public static Field CopyField(this Field fieldRef)
        {
            var objReturn = new Field
            {
                ClientName = fieldRef.ClientName,
                FarmName = fieldRef.FarmName,
                FieldName = fieldRef.FieldName,
                Boundaries = fieldRef.Boundaries,
                Headlands = fieldRef.Headlands,
                ABCurves = fieldRef.ABCurves,
                ABLines = fieldRef.ABLines,
                Adaptives = fieldRef.Adaptives,
                Flags = fieldRef.Flags
            };

            return objReturn;
        }

        /// <summary>
        /// Returns a list sorted by client, farm and field name in which each name key appears
        /// once. An entry with no duplicate is added as the same object. Duplicates are replaced by
        /// a new Field built from all of them, and an empty input gives an empty list.
        /// </summary>
        public static List<Field> MergeRepeatedFields(this List<Field> LFields)
        {
            var objFields = new List<Field>();

            // The key comparer decides which name triples count as equal, so entries share a group
            // only when it matches all three names together.
            var lstGroups = LFields.
                GroupBy(r => new EqualityComparerString.GroupKey(r.ClientName, r.FarmName, r.FieldName),
                new EqualityComparerString.KeyComparer()).ToList();

            foreach (var group in lstGroups)
            {
                var numGroups = group.Count();

                if (numGroups > 1)
                {
                    var objNewField = new Field();

                    objNewField.ClientName = group.FirstOrDefault().ClientName;
                    objNewField.FarmName = group.FirstOrDefault().FarmName;
                    objNewField.FieldName = group.FirstOrDefault().FieldName;
                    
                    // AddRange appends, so items are concatenated in group order and duplicates
                    // are kept. For example, three entries holding 2, 0 and 1 flags give a merged
                    // field with 3 flags. The names come from the group's first entry.
                    for (int i = 0; i < numGroups; i++)
                    {
                        Field objField = group.ElementAt(i);

                        // Lists are cleared only on the first pass, so after the loop each list
                        // holds a union of all entries' items.
                        if (i == 0 && objNewField.ABCurves.Count > 0)
                        {
                            objNewField.ABCurves.Clear();
                        }
                        objNewField.ABCurves.AddRange(objField.ABCurves);

                        if (i == 0 && objNewField.ABLines.Count > 0)
                        {
                            objNewField.ABLines.Clear();
                        }
                        objNewField.ABLines.AddRange(objField.ABLines);

                        if (i == 0 && objNewField.Adaptives.Count > 0)
                        {
                            objNewField.Adaptives.Clear();
                        }
                        objNewField.Adaptives.AddRange(objField.Adaptives);

                        if (i == 0 && objNewField.Flags.Count > 0)
                        {
                            objNewField.Flags.Clear();
                        }
                        objNewField.Flags.AddRange(objField.Flags);

                        if (i == 0 && objNewField.Boundaries.Count > 0)
                        {
                            objNewField.Boundaries.Clear();
                        }
                        objNewField.Boundaries.AddRange(objField.Boundaries);

                        if (i == 0 && objNewField.Headlands.Count > 0)
                        {
                            objNewField.Headlands.Clear();
                        }
                        objNewField.Headlands.AddRange(objField.Headlands);
                    }

                    objFields.Add(objNewField);
                }
                else
                {
                    objFields.Add(group.FirstOrDefault());
                }
            }

            // This happens only when LFields is empty, because every group adds exactly one field
            // above.
            if (objFields.Count == 0)
            {
                objFields = LFields;
            }

            objFields = objFields.OrderBy(x => x.ClientName).
                ThenBy(x => x.FarmName).
                ThenBy(x => x.FieldName).
                ToList();

            return objFields;
        }

        /// <summary>
        /// Gives one output field per adaptive-curve group of each input field, and passes a field
        /// without adaptives through as the same object. Each new field gets only that group's
        /// adaptives, plus the source's other collections as assigned properties.
        /// </summary>
        public static List<Field> SplitGroupsIntoUniqueFields(this List<Field> LFields)
        {
            var objReturn = new List<Field>();

            foreach (var objField in LFields)
            {
                // This list is reset for each source field, so name clashes are only tracked
                // within one field.
                List<string> objAdaptiveNamesAdded = new List<string>();

                if (objField.Adaptives.Count == 0)
                {
                    objReturn.Add(objField);
                }
                else
                {
                    var lsAdaptiveCurveGroups = objField.Adaptives.
                        GroupBy(x => x.Group).
                        OrderBy(x => x.Key).
                        ToList();

                    for (var i = 0; i < lsAdaptiveCurveGroups.Count; i++)
                    {
                        var objAdaptiveCurveGroup = lsAdaptiveCurveGroups[i];

                        var groupName = objAdaptiveCurveGroup.Key;
                        var adaptiveCurves = objAdaptiveCurveGroup.ToList();
                        var commonAdaptiveCurveName = adaptiveCurves.FindMostCommonName();

                        // A null or empty most-common name falls back to the label Multi.
                        if (string.IsNullOrEmpty(commonAdaptiveCurveName))
                        {
                            commonAdaptiveCurveName = "Multi";
                        }

                        // Despite its name, alreadyAdded becomes true the first time a name is
                        // seen in this field. It stays false when the name was seen before.
                        bool alreadyAdded = false;
                        if (!objAdaptiveNamesAdded.Contains(commonAdaptiveCurveName))
                        {
                            alreadyAdded = true;
                            objAdaptiveNamesAdded.Add(commonAdaptiveCurveName);
                        }

                        // A suffix is added only when the field has several groups, the name
                        // repeats an earlier group's name, and the key is not 00. For example,
                        // groups 00 and 01 both named Curve give F_Curve and F_Curve 01.
                        if (lsAdaptiveCurveGroups.Count > 1)
                        {
                            if (groupName != "00" && !alreadyAdded)
                            {
                                commonAdaptiveCurveName = $"{commonAdaptiveCurveName} {groupName}";
                            }
                        }

                        var newField = new Field
                        {
                            Adaptives = adaptiveCurves,
                            ClientName = objField.ClientName,
                            FarmName = objField.FarmName,
                            FieldName = $"{objField.FieldName}_{commonAdaptiveCurveName}",
                            ABCurves = objField.ABCurves,
                            ABLines = objField.ABLines,
                            Boundaries = objField.Boundaries,
                            Flags = objField.Flags,
                            Headlands = objField.Headlands
                        };

                        objReturn.Add(newField);
                    }
                }
            }

            return objReturn;
        }
    }
}
