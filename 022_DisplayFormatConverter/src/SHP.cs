/*
 * Loads a feature set through DotSpatial and accepts it only if it holds line features with at
 * least one shape. When Open fails it returns false and leaves the file name and a reason in
 * status.
 */
namespace Display_Format_Converter {
    using DotSpatial.Data;
    using System;
    using System.IO;

    internal class SHP {
        internal string status = string.Empty;
        internal IFeatureSet featureSet;
        internal bool Open(string file) {
            Boolean result = true;
            FileInfo fi = new FileInfo(file);
            try {
                IFeatureSet old=null;
                // A set loaded earlier is kept in old so that its features can be passed to
                // CopyFeatures on the newly opened set.
                if (featureSet != null) {
                    old=featureSet;
                }
                featureSet = FeatureSet.Open(file);
                if(old!=null) {
                    featureSet.CopyFeatures(old, false);
                }
                // featureSet has already been replaced by this point, so it still holds the
                // rejected file when Open returns false.
                if (featureSet.FeatureType == DotSpatial.Topology.FeatureType.Line) {
                    if (featureSet.ShapeIndices.Count > 0) {
                        result = true;
                    } else {
                        status = fi.Name + ": vazio";
                        result = false;
                    }
                } else {
                    status = fi.Name + ": tipo inválido";
                    result = false;
                }
            } catch (Exception e) {
                status = fi.Name + ": Erro desconhecido!\n"+e.Message;
                result = false;
            }
            return result;
        }
    }
}
