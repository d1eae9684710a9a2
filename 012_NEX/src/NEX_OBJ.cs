/*
 * Parses one text line into a record of five '#'-separated key fields, with an optional name part
 * after "$$$". Fields not reached on a malformed line stay null.
 */
using System;

namespace NEX
{
    public class NEX_OBJ
    {
        public string AGKEXP_CLIENT { get; set; }
        public string AGKEXP_FARM { get; set; }
        public string AGKEXP_FIELD { get; set; }
        public string AGKEXP_GROUP { get; set; }
        public string AGKEXP_TYPE { get; set; }
        public string DATA_NAME { get; set; }
        public string DATA_BEGIN { get; set; }

        public static NEX_OBJ ToNEX(string rawContent)
        {
            NEX_OBJ nex = new NEX_OBJ();

            try
            {
                // Empty pieces are dropped, so a blank line makes splitOne empty and the indexing
                // below throws, which the catch absorbs.
                var splitOne = rawContent.Split(new[] { "$$$" }, StringSplitOptions.RemoveEmptyEntries);
                var firstPart = splitOne[0].Split('#');

                // Without a "$$$" part, DATA_NAME and DATA_BEGIN both end up empty. A line with
                // more than one "$$$" ignores everything after the first part.
                string[] secondPart = new string[] {""};

                if (splitOne.Length == 2)
                {
                    secondPart = splitOne[1].Split('#');
                }

                nex.AGKEXP_CLIENT = firstPart[0];
                nex.AGKEXP_FARM = firstPart[1];
                nex.AGKEXP_FIELD = firstPart[2];
                nex.AGKEXP_GROUP = firstPart[3];
                nex.AGKEXP_TYPE = firstPart[4];
                // The last '#' field is the name, and the ones before it, each followed by '#',
                // form DATA_BEGIN. For example, "$$$x#y#L1" gives DATA_NAME "L1" and DATA_BEGIN
                // "x#y#".
                nex.DATA_NAME = secondPart[secondPart.Length - 1];

                string ajust = string.Empty;
                for (int i = 0; i < secondPart.Length - 1; i++)
                {
                    var rb = secondPart[i];
                    ajust += rb + "#";
                }

                nex.DATA_BEGIN = ajust;

                return nex;
            }
            catch
            {

            }

            return nex;
        }
    }
}
