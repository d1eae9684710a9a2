/*
 * Writes agricultural field data into a setup card through the CNHVoyager2 library: clients, farms
 * and fields, their boundaries, headlands and obstacles, optional rate prescriptions, and
 * adaptive, AB-curve and AB-line guidance. The three ExportCN1 overloads all lead to the
 * six-argument one. That overload checks the license, merges repeated fields and opens a setup
 * card in the target directory. When the path ends in ".cn1", it first fills the new card from the
 * existing one through CopyCardContents. It then writes every field, calls WriteCard, and in
 * update mode moves the built card over the original with CopyExistingTaskFiles and a directory
 * copy. The static datum settings and the static LCurvesNames list are shared by every section of
 * every call.
 */
using AGK_Translation_Loader;
using CNHVoyager2;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Teltano.FieldData;
using Teltano.Licensing;
using Teltano.Utils;

namespace Teltano.CNH{
/// <summary>
/// Holds only static members, so all callers share the license flag, the datum settings and the
/// guidance-name list for the whole process.
/// </summary>
public class CNH_EXPORT {

    /// <summary>
    /// Chooses the form, usage and display name of the product created for a prescription. SPRAY
    /// and SPREAD have the same values as LIQUID and DRY, so they reach the same switch cases, and
    /// NOTDEFINED is handled as SEED.
    /// </summary>
    public enum ProductType
    {
        NOTDEFINED = 0,
        LIQUID = 1,
        DRY = 2,
        SEED = 3,
        SPRAY = LIQUID,
        SPREAD = DRY,
    }

    /// <summary>
    /// Separator LeCodigo splits on, so a code such as "A#B#C" yields three parts.
    /// </summary>
    private static char _separador = '#';    
    /// <summary>
    /// EPSG code written into every datum the export creates while datumApply is true.
    /// </summary>
    private static double datumNumber = 4326;
    /// <summary>
    /// Internal switch: when false, no CreateDatum call is made for boundaries, headlands,
    /// obstacles or guidance.
    /// </summary>
    internal static bool datumApply = true;
    /// <summary>
    /// Names already given to guidance in the current field. It is replaced with a new list before
    /// the adaptive, AB-curve and AB-line sections, so the duplicate suffixes only count names of
    /// one kind within one field.
    /// </summary>
    private static List<String> LCurvesNames = new List<string>();

    public static Exception _exception;
    /// <summary>
    /// Set by every call of the six-argument overload before anything else is exported, and kept
    /// until the next call.
    /// </summary>
    public static bool authorized { get; private set; }

    /// <summary>
    /// Reads the whole file and deserializes it with Newtonsoft.Json into a field list. A missing
    /// file or malformed JSON throws here, outside the try of the main overload, so that exception
    /// reaches the caller instead of the alert. A JSON "null" gives a null list, which fails at the
    /// Count check inside the try and returns false after the alert.
    /// </summary>
    public static bool ExportCN1(string secret, string cardPath, bool ipts, double DMAX, string jsonFile) {
        List<Field> fields = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(jsonFile));
        return ExportCN1(secret, cardPath, ipts, DMAX, fields);
    }
    /// <summary>
    /// Passes NOTDEFINED, which the product switch turns into a seed product when a prescription is
    /// written.
    /// </summary>
    public static bool ExportCN1(string secret, string cardPath, bool ipts, double DMAX, List<Field> LFields)
    {
        return ExportCN1(secret, cardPath, ipts, DMAX, LFields, ProductType.NOTDEFINED);
    }
    /// <summary>
    /// Returns true once the card has been written. It returns false for an empty field list, or
    /// for any exception that reaches the outer catch, which shows an alert and removes the partly
    /// built card directory. A failure inside one geometry or guidance section of a field is only
    /// alerted, and the export goes on with the next section.
    /// </summary>
    public static bool ExportCN1(string secret, string cardPath, bool ipts, double DMAX, List<Field> LFields, ProductType productType) {
        // A thinning distance below 1 turns thinning off. For example, DMAX 0.5 sets ipts to
        // false, so curves keep every original point.
        if (DMAX < 1) {
            ipts = false;
        }
        bool updateCard = false;
        // The test ignores case, so both "Card.cn1" and "Card.CN1" turn on update mode. In that
        // mode the existing card is read, merged and overwritten.
        if (cardPath.EndsWith(".cn1", StringComparison.InvariantCultureIgnoreCase)) {
            updateCard = true;
        }

        
        ICNHV2SetupCard setupCard = null;
        DirectoryInfo cardDir = null;
        try
        {
            // The license is checked before any card work. A missing "CNH-EXP" feature throws the
            // provider's exception into the outer catch, so the call ends with an alert and false.
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("CNH-EXP");

            if (!authorized) {
                throw LicenseProvider.exception;
            }

            // An empty list returns false before any card object or directory is created.
            // authorized has already been set at this point.
            if (LFields.Count == 0) {
                return false;
            }

            //combinando campos repetidos (não devem ocorrer, mas podem!!)
            LFields = FieldExtension.MergeRepeatedFields(LFields);
            // The factory fills setupCard through ref, so a null left behind means no card object
            // could be built. That case is raised as a localized error.
            CNHV2ClassFactory.CreateInstanceLic(Utils_Export._lic_key, ref setupCard);
            if (setupCard == null)
            {
                throw new Exception(I18n.TXT("@CNH_Gravacao_ErroEstrutura"));
            }
            // cardPath is used as a directory even in update mode. It is created when missing, and
            // a failure is rethrown with the path added to the message.
            cardDir = new DirectoryInfo(cardPath);
            if (!cardDir.Exists) { 
                try
                {
                    cardDir.Create();
                }
                catch
                {
                    throw new Exception(I18n.TXT("@CNH_Gravacao_ErroDiretorio") + " \"" + cardDir + "\"");
                }
            }
            // The setup card is opened on the directory. The cleanup and update code expect
            // WriteCard to build the card in a subdirectory named after setupCard.CardName.
            setupCard.OpenCard(cardDir.FullName);
            ICNHV2Card existingCard = null;
            // The existing card is opened from the same path, and its contents are copied in
            // before the loop. Because of this order, the name lookups below find the growers,
            // farms and fields carried over and add to them instead of duplicating them.
            if (updateCard)
            {
                CNHV2ClassFactory.CreateInstanceLic(Utils_Export._lic_key, ref existingCard);
                existingCard.OpenCard(cardPath);

                CopyCardContents(setupCard, existingCard, LFields);
            }

            // One pass per merged field. Each pass finds or creates the grower, farm and field,
            // then writes the geometry, the prescription and the guidance for that field.
            for (int fi = 0; fi < LFields.Count; fi++) {
                Field f = LFields[fi];                
                string clientName = f.ClientName;
                string farmName = f.FarmName;
                string fieldName = f.FieldName;
                // Text used only to name the field in alert messages, for example "[North]-[Farm
                // 1]-[Plot 3]".
                string key = $"[{clientName}]-[{farmName}]-[{fieldName}]";

                // A field missing any of its three names is skipped without an alert and gets no
                // card entries.
                if (string.IsNullOrEmpty(clientName) | string.IsNullOrEmpty(farmName) | string.IsNullOrEmpty(fieldName)) { //erro no nome
                    continue;
                }
                ICNHV2SetupGrower cnhGrower = null;
                string cnhGrowerSUID = string.Empty;
                // The first grower whose name matches without regard to case is reused, so "North"
                // finds an existing "NORTH". Otherwise a grower with a new SUID is added.
                foreach (ICNHV2SetupGrower grower in setupCard.SetupGrowerCollection)
                {
                    if (grower.Name.Equals(clientName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        cnhGrower = grower;
                        cnhGrowerSUID = grower.SUID;
                        break;
                    }
                }
                if (cnhGrower == null)
                {
                    cnhGrowerSUID = V2_SUID.GenerateSUID();
                    setupCard.SetupGrowerCollection.NewSetupGrower(ref cnhGrower, cnhGrowerSUID);
                    cnhGrower.Name = clientName;
                }
                ICNHV2SetupFarm cnhFarm = null;
                string cnhFarmSUID = string.Empty;
                // A farm matches only by name and by the SUID of the grower just chosen. The same
                // farm name under two clients therefore gives two separate farms.
                foreach (ICNHV2SetupFarm farm in setupCard.SetupFarmCollection)
                {
                    if (farm.Name.Equals(farmName, StringComparison.InvariantCultureIgnoreCase) && farm.GrowerSUID == cnhGrowerSUID)
                    {
                        cnhFarm = farm;
                        cnhFarmSUID = farm.SUID;
                        break;
                    }
                }
                if (cnhFarm == null)
                {
                    cnhFarmSUID = V2_SUID.GenerateSUID();
                    setupCard.SetupFarmCollection.NewSetupFarm(ref cnhFarm, cnhFarmSUID);
                    cnhFarm.SetupGrower = cnhGrower;
                    cnhFarm.Name = farmName;
                }
                ICNHV2SetupField cnhField = null;
                string cnhFieldSUID = string.Empty;
                // Fields are searched only inside the chosen farm, so the same field name can
                // exist in different farms.
                foreach (ICNHV2SetupField field in cnhFarm.SetupFieldCollection)
                {
                    if (field.Name.Equals(fieldName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        cnhField = field;
                        cnhFieldSUID = field.SUID;
                        break;
                    }
                }
                if (cnhField == null)
                {
                    cnhFieldSUID = V2_SUID.GenerateSUID();
                    cnhFarm.SetupFieldCollection.NewSetupField(ref cnhField, cnhFieldSUID);
                    cnhField.Name = fieldName;
                }

                bool blAdaptive = false;
                bool exportBfield = false;
                bool exportHfield = false;
                bool exportBObstacle = false;
                bool exportHObstacle = false;

                bool exportPrescription = false;
                
                bool blABCurve = false;
                bool blABLine = false;

                // With a null list, the null-conditional gives null, and "null > 0" is false, so
                // null collections count as empty in all three checks.
                if (f.Adaptives?.Count > 0) {
                    blAdaptive = true;
                }
                
                if (f.ABLines?.Count > 0 )
                {
                    blABLine = true;
                }
                if (f.ABCurves?.Count > 0)
                {
                    blABCurve= true;
                }
                
                //exceto os obstaculos não passaveis, que serão exportados como obstaculos !
                List<Boundary> BField = new List<Boundary>();
                List<Boundary> ObsBField = new List<Boundary>();
                List<Headland> HField = new List<Headland>();
                List<Headland> ObsHField = new List<Headland>();

                // Headlands are read only when at least one Field-type boundary exists, so field
                // headlands without a field boundary are not exported. One boundary with a
                // positive rate is enough to turn on the prescription.
                BField = f.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Field)?.ToList() ?? new List<Boundary>();                
                if (BField.Count > 0) //exportando campo
                {
                    exportBfield = true;
                    HField = f.Headlands?.Where(x => x.Type == Boundary.BoundaryType.Field)?.ToList() ?? new List<Headland>();
                    if (HField.Count > 0) {
                        exportHfield = true;
                    }
                    if (BField.Count(x => x.Rate.HasValue && x.Rate.Value > 0) > 0) {
                        exportPrescription = true;
                    }
                }

                // Obstacles are exported whether or not a field boundary exists. Obstacle
                // headlands are read only when obstacle boundaries exist, and any obstacle with a
                // positive rate also turns on the prescription.
                ObsBField = f.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Obstacle)?.ToList() ?? new List<Boundary>();
                
                if (ObsBField.Count > 0 ) { //exportando bOcstaculo
                    exportBObstacle = true;
                    ObsHField = f.Headlands?.Where(x=>x.Type == Boundary.BoundaryType.Obstacle)?.ToList() ?? new List<Headland>();
                    if (ObsHField.Count > 0) {
                        exportHObstacle = true;
                    }
                    if (ObsBField.Count(x => x.Rate.HasValue && x.Rate.Value > 0) > 0)
                    {
                        exportPrescription = true;
                    }
                }
                // This stays null unless a prescription is exported. Every later use is guarded by
                // exportPrescription.
                ICNHV2SetupPrescription cnhPrescription = null;
                if(exportPrescription)
                {
                    ICNHV2SetupProduct cnhProduct = null;
                    // A new product with its own SUID is created for each field that has a
                    // prescription. Existing products are not looked up or reused.
                    string cnhProductSUID = V2_SUID.GenerateSUID();

                    setupCard.SetupProductCollection.NewSetupProduct(ref cnhProduct, cnhProductSUID);                                        
                    // NOTDEFINED and SEED give a solid variety product, LIQUID and SPRAY give
                    // liquid fertilizer, and DRY and SPREAD give a dry product with usage "other".
                    switch (productType)
                    {
                        case ProductType.NOTDEFINED:
                        case ProductType.SEED:
                            cnhProduct.Form = CNHV2ProductForm.PF_Solid;
                            cnhProduct.Usage = CNHV2ProductUsage.PU_Variety;
                            cnhProduct.Name = I18n.TXT("@ProductSEED"); //semente
                            break;
                        case ProductType.LIQUID:
                            cnhProduct.Form = CNHV2ProductForm.PF_Liquid;
                            cnhProduct.Usage = CNHV2ProductUsage.PU_LiquidFertilizer;
                            cnhProduct.Name = I18n.TXT("@ProductSPRAY"); //pulverizacao
                            break;
                        case ProductType.DRY:
                            cnhProduct.Form = CNHV2ProductForm.PF_Dry;
                            cnhProduct.Usage = CNHV2ProductUsage.PU_Other;
                            cnhProduct.Name = I18n.TXT("@ProductSPREAD"); //distribuicao de solidos
                            break;
                    }


                    // Each field gets one prescription, named after the field and tied to the
                    // product through its SUID and form. Every exported boundary and obstacle adds
                    // a rate polygon to it.
                    var newPrescrip = cnhField.SetupPrescriptionCollection.NewPrescription( V2_SUID.GenerateSUID());
                    newPrescrip.Name = cnhField.Name;
                    newPrescrip.ProductSUID = cnhProductSUID;
                    newPrescrip.ProductForm = cnhProduct.Form;
                    cnhPrescription = newPrescrip;

                }

                // All field boundaries become BOUNDARY polygons of the field's single
                // SetupBoundary.
                if (exportBfield)
                {
                    try
                    {
                        int blCount = 0;
                        ICNHV2SetupBoundary cnhBoundary = cnhField.SetupBoundary;
                        string bDefaultName = I18n.TXT("@CNH_Gravacao_LimiteExt_Nome"); //limite da área de trabalho
                        double areaField = 0;
                        // bDefaultName carries over between boundaries. With boundaries named "A"
                        // and then "", both polygons are named "A", and only the boundaries before
                        // the first named one get the localized default.
                        for (int j = 0, ll = BField.Count; j < ll; j++)
                        {
                            var B = BField[j];
                            blCount++;
                            var polyFieldBoundary = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_BOUNDARY);
                            
                            string bname = B.Name;
                            if (!String.IsNullOrEmpty(bname)) {
                                bDefaultName = bname;
                            }                            
                            polyFieldBoundary.Name = bDefaultName;
                            // A stored positive area is used as it is, and otherwise the area is
                            // computed from the points. The sum of all field boundaries becomes
                            // the field area below.
                            if (B.Area > 0) {
                                areaField += B.Area;
                            }
                            else {
                                areaField += B.Points.Area();
                            }
                            ICNHV2SpatialPointColl bCollectionPts = polyFieldBoundary.SpatialPolygon.SpatialPointCollection;

                            ICNHV2SpatialPolygon blPoly = null;
                            ICNHV2SpatialPointColl blGisPOnitColl = null;
                            // Every boundary also gets a rate polygon in the prescription. A
                            // boundary without a rate gets rate 0, so it is still covered.
                            if (exportPrescription)
                            {
                                if (B.Rate.HasValue)
                                {
                                    // For example, a rate of 150 per hectare becomes 0.015 per
                                    // square metre, since one hectare is 10,000 m².
                                    blPoly = cnhPrescription.NewPolygon(B.Rate.Value / 10000); //como é l/ha, dividir por 10.000
                                }
                                else
                                {
                                    blPoly = cnhPrescription.NewPolygon(0);
                                }                                
                                blGisPOnitColl = blPoly.SpatialPointCollection;
                            }

                            // The ring is closed by appending the first point to the input list
                            // itself, so the Field object is changed. For example,
                            // (0,0),(1,0),(1,1) gains a final (0,0). An empty point list throws
                            // here and ends in the section's catch.
                            if (B.Points[0].X != B.Points.LastOrDefault().X || B.Points[0].Y != B.Points.LastOrDefault().Y) { //nao ta fechado a poligonal final
                                B.Points.Add(B.Points[0]);
                            }
                            ICNHV2SpatialPoint GISPoint = null;
                            for (int i = 0; i < B.Points.Count; i++) {                                
                                // NewPoint takes Y before X, which is latitude before longitude.
                                // CopyCardContents uses the same order when it passes Latitude and
                                // then Longitude.
                                bCollectionPts.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                if (exportPrescription)
                                {
                                    // The same closed ring is written into the rate polygon, so
                                    // the prescription zone has exactly the outline of the
                                    // boundary.
                                    blGisPOnitColl.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                }                                
                            }
                        }

                        // One datum is created for the whole SetupBoundary after its polygons are
                        // added. It is not created per polygon.
                        if (CNH_EXPORT.datumApply)
                        {
                            ICNHV2SetupDatum cnhDatum = cnhBoundary.CreateDatum();
                            if (cnhDatum != null)
                            {
                                cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                            }
                        }                        
                        //always update area field
                        cnhField.Area = areaField; 
                    }
                    catch (Exception exc)
                    {
                        // Setting the flag to false matters later: the obstacle section then
                        // treats non-passable obstacles as passable.
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_LimiteExt_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        exportBfield = false;
                    }
                }

                // Field headlands go into the same SetupBoundary as the field boundaries, as
                // BOUNDARY polygons with boundary subtype.
                if (exportHfield)
                {
                    try
                    {
                        int blCount = 0;
                        ICNHV2SetupBoundary cnhBoundary = cnhField.SetupBoundary;
                        // As with boundaries, a headland without a name takes the name of the last
                        // named headland before it, or the localized default.
                        string bDefaultName = I18n.TXT("@CNH_Gravacao_CabeceiraExt_Nome"); //cabeceira interna
                        for (int j = 0, ll = HField.Count; j < ll; j++)
                        {
                            var B = HField[j];
                            blCount++;
                            ICNHV2SpatialPointColl cCollectionPts = null;
                            var polyBoundary = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_BOUNDARY);
                            polyBoundary.BoundaryType = CNHV2BoundaryObstacleType.CNHV2_BOUNDARY_BOUNDARY;

                            string bname = B.Name;
                            if (!String.IsNullOrEmpty(bname)) {
                                bDefaultName = bname;
                            }

                            polyBoundary.Name = bDefaultName;
                            cCollectionPts = polyBoundary.SpatialPolygon.SpatialPointCollection;
                            // The headland ring is closed in the input list here too, so an empty
                            // point list ends in this section's catch.
                            if (B.Points[0].X != B.Points.LastOrDefault().X || B.Points[0].Y != B.Points.LastOrDefault().Y) { //nao ta fechado a poligonal final
                                B.Points.Add(B.Points[0]);
                            }
                            ICNHV2SpatialPoint GISPoint = null;
                            for (int i = 0; i < B.Points.Count; i++)
                            {
                                cCollectionPts.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);                                
                            }
                        }

                        // This creates the datum of the same SetupBoundary again, after the
                        // headland polygons have been added.
                        if (CNH_EXPORT.datumApply)
                        {
                            ICNHV2SetupDatum cnhDatum = cnhBoundary.CreateDatum();
                            if (cnhDatum != null)
                            {
                                cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                            }
                        }                        
                    }
                    catch (Exception exc)
                    {
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_CabeceiraExt_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        exportHfield = false;
                    }
                }

                if (exportBObstacle)
                {
                    try
                    {
                        int blCount = 0;
                        // Passable obstacles go into the field's obstacle collection, which comes
                        // from an additional interface of the field. Non-passable ones go into the
                        // boundary.
                        ICNHV2SetupObstacleColl cCollection = cnhField.GetAdditionalInterface(CNHV2DAdditionalInterface.MACHDATA_ADDITIONAL_INTF_OBSTACLE);
                        ICNHV2SetupBoundary cnhBoundary = cnhField.SetupBoundary;
                        string bDefaultName = I18n.TXT("@CNH_Gravacao_LimiteInt_Nome"); //obstaculo - exclusao
                        for (int j = 0, ll = ObsBField.Count; j < ll; j++)
                        {
                            var B = ObsBField[j];
                            bool passable = B.Passable;
                            blCount++;
                            // A non-passable obstacle is handled as passable when no field
                            // boundary was exported, either because there was none or because that
                            // section failed.
                            if (!passable && !exportBfield) {
                                passable = true;
                            }
                            // Every polygon in this branch is typed CNHV2_OBSTACLE_PASSABLE and
                            // also gets a rate polygon when a prescription is exported.
                            if (passable) //passable = poligono nao pode ser colocado no cartao -- exceto se nao for exportado o campo
                            {
                                var polyObs = cCollection.NewSetupObstacle(CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE);

                                polyObs.ObstacleType = CNHV2ObstacleType.CNHV2_OBSTACLE_PASSABLE;

                                polyObs.ObstacleSubType = CNHV2BoundaryObstacleType.CNHV2_BOUNDARY_BOUNDARY;
                                
                                string bname = B.Name;
                                if (!String.IsNullOrEmpty(bname)) {
                                    bDefaultName = bname;
                                }
                                
                                // A user-given name is kept. Only the localized default gets a
                                // state suffix, and in this branch the suffix is "_P". Because
                                // names carry over, an unnamed obstacle after a named one reuses
                                // that name without a suffix.
                                polyObs.Name = bDefaultName == I18n.TXT("@CNH_Gravacao_LimiteInt_Nome") ? (passable? string.Concat(bDefaultName, "_P"): string.Concat(bDefaultName, "_NP")) : bDefaultName;
                                ICNHV2SpatialPointColl cCollectionPts = polyObs.SpatialPolygon.SpatialPointCollection;

                                ICNHV2SpatialPolygon blPoly = null;
                                ICNHV2SpatialPointColl blGisPOnitColl = null;
                                if (exportPrescription)
                                {
                                    if (B.Rate.HasValue)
                                    {
                                        blPoly = cnhPrescription.NewPolygon(B.Rate.Value / 10000); //como é l/ha, dividir por 10.000
                                    }
                                    else
                                    {
                                        blPoly = cnhPrescription.NewPolygon(0);
                                    }                                    
                                    blGisPOnitColl = blPoly.SpatialPointCollection;
                                }


                                if (B.Points[0].X != B.Points.LastOrDefault().X || B.Points[0].Y != B.Points.LastOrDefault().Y) { //nao ta fechado a poligonal final
                                    B.Points.Add(B.Points[0]);
                                }
                                ICNHV2SpatialPoint GISPoint = null;
                                for (int i = 0; i < B.Points.Count; i++)
                                {
                                    cCollectionPts.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                    if (exportPrescription)
                                    {
                                        blGisPOnitColl.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                    }                                    
                                    
                                }
                            }
                            else //exportar como boundary normal
                            {
                                // This branch is reached only for a non-passable obstacle while
                                // the field boundary was exported, which selects the OBSTACLE
                                // polygon type inside the field boundary.
                                ICNHV2SetupBoundaryPolygon polyBoundary = null;
                                if(passable)                                
                                    polyBoundary = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE);                                
                                else if(exportBfield)
                                    polyBoundary = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE);
                                else
                                    polyBoundary = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_BOUNDARY);

                                
                                polyBoundary.BoundaryType = CNHV2BoundaryObstacleType.CNHV2_BOUNDARY_BOUNDARY;
                                string bname = B.Name;
                                if (!String.IsNullOrEmpty(bname)) {
                                    bDefaultName = bname;
                                }

                                polyBoundary.Name = bDefaultName;                                
                                ICNHV2SpatialPointColl cCollectionPts = polyBoundary.SpatialPolygon.SpatialPointCollection;

                                ICNHV2SpatialPolygon blPoly = null;
                                ICNHV2SpatialPointColl blGisPOnitColl = null;
                                if (exportPrescription)
                                {
                                    if (B.Rate.HasValue)
                                    {
                                        blPoly = cnhPrescription.NewPolygon(B.Rate.Value / 10000); //como é l/ha, dividir por 10.000
                                    }
                                    else
                                    {
                                        blPoly = cnhPrescription.NewPolygon(0);
                                    }                                    
                                    blGisPOnitColl = blPoly.SpatialPointCollection;
                                }

                                // The ring is closed in the input list, as in the other sections,
                                // before it is copied into the obstacle polygon and the rate
                                // polygon.
                                if (B.Points[0].X != B.Points.LastOrDefault().X || B.Points[0].Y != B.Points.LastOrDefault().Y) { //nao ta fechado a poligonal final
                                    B.Points.Add(B.Points[0]);
                                }
                                ICNHV2SpatialPoint GISPoint = null;
                                for (int i = 0; i < B.Points.Count; i++)
                                {
                                    cCollectionPts.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                    if (exportPrescription)
                                    {
                                        blGisPOnitColl.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                                    }
                                    
                                }
                            }

                        }
                        // Here a failing datum creation is swallowed by its own try, so it raises
                        // no alert and does not clear exportBObstacle.
                        if (CNH_EXPORT.datumApply)
                        {
                            try
                            {
                                ICNHV2SetupDatum cnhDatum = cnhBoundary.CreateDatum();
                                if (cnhDatum != null)
                                {
                                    cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                                }
                            }
                            catch
                            {
                            }
                        }                        
                    }
                    catch (Exception exc)
                    {
                        // Obstacles written before the failure stay in the card. Only the flag is
                        // cleared.
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_LimiteInt_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        exportBObstacle = false;
                    }
                }

                // Obstacle headlands become OBSTACLE polygons of the field boundary.
                if (exportHObstacle)
                {
                    try
                    {
                        int blCount = 0;
                        ICNHV2SetupBoundary cnhBoundary = cnhField.SetupBoundary;
                        string bDefaultName = I18n.TXT("@CNH_Gravacao_CabeceiraInt_Nome"); //cabeceira int
                        for (int j = 0, ll = ObsHField.Count; j < ll; j++)
                        {
                            var B = ObsHField[j];
                            blCount++;
                            ICNHV2SpatialPointColl cCollectionPts = null;
                            var polyCObs = cnhBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE);
                            polyCObs.BoundaryType = CNHV2BoundaryObstacleType.CNHV2_BOUNDARY_BOUNDARY;
                            // These names ignore B.Name and are numbered by position: the default
                            // name followed by " 1", " 2", and so on.
                            polyCObs.Name = bDefaultName + " " + blCount.ToString();
                            cCollectionPts = polyCObs.SpatialPolygon.SpatialPointCollection;
                            
                            if (B.Points[0].X != B.Points.LastOrDefault().X || B.Points[0].Y != B.Points.LastOrDefault().Y) {//nao ta fechado a poligonal final
                                B.Points.Add(B.Points[0]);
                            }
                            ICNHV2SpatialPoint GISPoint = null;
                            for (int i = 0; i < B.Points.Count; i++)
                            {
                                cCollectionPts.NewPoint(B.Points[i].Y, B.Points[i].X, ref GISPoint);
                            }
                        }
                        if (CNH_EXPORT.datumApply)
                        {
                            ICNHV2SetupDatum cnhDatum = cnhBoundary.CreateDatum();
                            if (cnhDatum != null)
                            {
                                cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                            }
                        }                        
                    }
                    catch (Exception exc)
                    {
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_CabeceiraInt_Erro") + ":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        exportHObstacle = false;
                    }
                }

                // Adaptive curves are grouped by their Group key in key order. Each group becomes
                // one named swath set whose curves are numbered in sequence.
                if (blAdaptive)
                {
                    LCurvesNames = new List<string>();
                    List<IGrouping<string, AdaptiveCurve>> L_adp = f.Adaptives.GroupBy(x => x.Group).OrderBy(x => x.Key).ToList();

                    for (int g = 0; g < L_adp.Count; g++)
                    {
                        var adp_group = L_adp[g];

                        var group_key = adp_group.Key;
                        var resultB = adp_group.ToList();

                        // The group name comes from the curves of the group. An empty result,
                        // "curva" or "curve" in any case is replaced by "Multi1".
                        var CommonName = resultB.FindMostCommonName();

                        if (string.IsNullOrEmpty(CommonName) || CommonName?.ToUpperInvariant() == "CURVA" || CommonName?.ToUpperInvariant() == "CURVE")
                        {
                            CommonName = "Multi1";
                        }

                        bool newName = false;
                        if (!LCurvesNames.Contains(CommonName))
                        {
                            newName = true;
                            LCurvesNames.Add(CommonName);
                        }

                        // A name already used by an earlier group gets the group key appended when
                        // there are several groups, unless the key is "00". For example, two
                        // groups "01" and "02" whose curves are both named "Multi1" give "Multi1"
                        // and "Multi1 02".
                        if (L_adp.Count > 1 && group_key != "00" && !newName)
                        {
                            CommonName = CommonName + " " + group_key;
                        }

                        var curveName = CommonName;

                        var curveSeq = 0;
                        // Each group starts with a new SUID and the number 0. In update mode, an
                        // existing guidance with the same name replaces both, so new curves
                        // continue that swath group. The last match wins, so after SwathNumber 3
                        // the new curves get 4, 5, and so on.
                        var curveSUID = V2_SUID.GenerateSUID();

                        //FIX~tmtaskmap: bug do importador TM que não concatena curvas com mesmo nome caso inseridas em ordem descendente
                        if (updateCard)
                        {
                            ICNHV2SetupGuidance existing = null;
                            foreach (ICNHV2SetupGuidance g_existing in cnhField.SetupGuidanceCollection)
                            {
                                if (g_existing.Name.Equals(curveName, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    existing = g_existing;
                                }
                            }
                            if (existing != null)
                            {
                                curveSUID = existing.SwathGroup;
                                curveSeq = existing.SwathNumber;
                            }
                        }

                        // All groups of the field write into the guidance collection of the same
                        // field, after any guidance carried over from an existing card.
                        ICNHV2SetupGuidanceColl cnhGuidanceColl = cnhField.SetupGuidanceCollection;
                        try
                        {
                            foreach (AdaptiveCurve L in resultB)
                            {
                                // A curve with fewer than two points is skipped and does not take
                                // a swath number.
                                if (L.Points.Count >= 2)
                                {

                                    ICNHV2SetupGuidance cnhGuidance = cnhGuidanceColl.NewSetupGuidance();

                                    cnhGuidance.SwathType = CNHV2SwathType.CNHV2_ADAPTIVE_CURVE;

                                    // If the group SUID is empty, the SUID of the first new
                                    // guidance becomes the group SUID shared by the rest of the
                                    // group.
                                    if (curveSUID == string.Empty)
                                    {
                                        curveSUID = cnhGuidance.SUID;
                                    }
                                    cnhGuidance.SwathGroup = curveSUID;
                                    curveSeq += 1;
                                    cnhGuidance.SwathNumber = curveSeq;
                                    cnhGuidance.Name = curveName;

                                    List<Point> curvePts = null;
                                    // With ipts set, the points are thinned with DMAX through
                                    // Espacamento_Minimo. Otherwise the original list is sent as
                                    // it is.
                                    if (ipts)
                                    {
                                        curvePts = L.Points.Espacamento_Minimo(DMAX);
                                    }
                                    else
                                    {
                                        curvePts = L.Points;
                                    }
                                    ICNHV2SpatialPointColl GISPOINTCOLL_Aux = cnhGuidance.SpatialPointCollection;
                                    for (int i = 0; i < curvePts.Count(); i++)
                                    {
                                        ICNHV2SpatialPoint GISPoint_Aux = null;
                                        GISPOINTCOLL_Aux.NewPoint(curvePts[i].Y, curvePts[i].X, ref GISPoint_Aux);
                                    }
                                    // Both timestamps use UTC, and so does the datum reference
                                    // date below.
                                    cnhGuidance.DateCreated = DateTime.UtcNow;
                                    cnhGuidance.DateModified = DateTime.UtcNow;

                                    if (CNH_EXPORT.datumApply)
                                    {
                                        // A datum failure on one curve is ignored, so the curve
                                        // stays without a datum and the group goes on.
                                        try
                                        {
                                            ICNHV2SetupDatum cnhDatum = cnhGuidance.CreateDatum();
                                            if (cnhDatum != null)
                                            {
                                                cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                                                cnhDatum.ReferenceDate = DateTime.UtcNow;
                                            }
                                        }
                                        catch { }
                                    }

                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            // The failure of one group is reported, and the loop continues with
                            // the next group. Guidance already added for the failed group stays in
                            // the card.
                            Msg.Alert(I18n.TXT("@CNH_Gravacao_Adapt_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        }
                    }
                }

                // Each AB curve gets its own swath group, equal to its own SUID. SwathNumber still
                // counts 1, 2, 3… across all curves of the field.
                if (blABCurve)
                {
                    try
                    {
                        int abSeq = 0;
                        string lastAB_CurveSUID = string.Empty;
                        LCurvesNames = new List<string>();
                        ICNHV2SetupGuidanceColl cnhGuidanceColl = cnhField.SetupGuidanceCollection;
                        for (int i = 0, ll = f.ABCurves.Count; i < ll; i++)
                        {
                            var L = f.ABCurves[i];
                            if (L.Points.Count >= 2)
                            {
                                ICNHV2SetupGuidance cnhGuidance = cnhGuidanceColl.NewSetupGuidance();

                                cnhGuidance.SwathType = CNHV2SwathType.CNHV2_CURVE;

                                if (lastAB_CurveSUID == string.Empty)
                                {
                                    lastAB_CurveSUID = cnhGuidance.SUID;
                                }
                                abSeq += 1;
                                cnhGuidance.SwathNumber = abSeq;
                                cnhGuidance.SwathGroup = cnhGuidance.SUID;

                                string abName = L.Name;
                                if (string.IsNullOrEmpty(abName))
                                {
                                    abName = I18n.TXT("@CNH_Gravacao_CAB_Nome");
                                }
                                // A repeated name gets " n" appended, where n is one more than the
                                // number of used names that start with it. "Main", "Main", "Main"
                                // become "Main", "Main 2" and "Main 3". Any other name starting
                                // with "Main" also counts toward n.
                                if (!LCurvesNames.Contains(abName))
                                {
                                    LCurvesNames.Add(abName);
                                }
                                else
                                {
                                    var index = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                                    abName = abName + " " + (index + 1).ToString();
                                    LCurvesNames.Add(abName);
                                }
                                cnhGuidance.Name = abName;

                                //Aplicar espacamento mínimo aqui também!
                                List<Point> curvePts = null;
                                // The same DMAX thinning as for adaptive curves applies to AB
                                // curves.
                                if (ipts)
                                {
                                    curvePts = L.Points.Espacamento_Minimo(DMAX);
                                }
                                else
                                {
                                    curvePts = L.Points;
                                }
                                ICNHV2SpatialPointColl GISPOINTCOLL_Aux = cnhGuidance.SpatialPointCollection;
                                for (int p = 0; p < curvePts.Count; p++)
                                {
                                    ICNHV2SpatialPoint GISPoint_Aux = null;
                                    GISPOINTCOLL_Aux.NewPoint(curvePts[p].Y, curvePts[p].X, ref GISPoint_Aux);
                                }
                                // Only DateCreated is set here, while adaptive curves also get
                                // DateModified.
                                cnhGuidance.DateCreated = DateTime.UtcNow;

                                if (CNH_EXPORT.datumApply)
                                {
                                    // Unlike the adaptive section, a datum failure here ends the
                                    // whole AB-curve section through its catch.
                                    ICNHV2SetupDatum cnhDatum = cnhGuidance.CreateDatum();
                                    if (cnhDatum != null)
                                    {
                                        cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_CAB_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        blABCurve = false;
                    }
                }

                // Each AB line becomes a two-point guidance, A then B, and lines missing either
                // end are skipped. Naming and numbering follow the AB-curve rules, with their own
                // LCurvesNames list.
                if (blABLine)
                {
                    try
                    {
                        int abSeq = 0;
                        string lastAB_SUID = string.Empty;
                        LCurvesNames = new List<string>();
                        ICNHV2SetupGuidanceColl cnhGuidanceColl = cnhField.SetupGuidanceCollection;
                        for (int i = 0, ll = f.ABLines.Count; i < ll; i++)
                        {
                            var L = f.ABLines[i];
                            if (L.A != null && L.B != null)
                            {
                                ICNHV2SetupGuidance cnhGuidance = cnhGuidanceColl.NewSetupGuidance();

                                cnhGuidance.SwathType = CNHV2SwathType.CNHV2_AB_LINE;

                                if (lastAB_SUID == string.Empty)
                                {
                                    lastAB_SUID = cnhGuidance.SUID;
                                }
                                abSeq += 1;
                                cnhGuidance.SwathNumber = abSeq;
                                cnhGuidance.SwathGroup = cnhGuidance.SUID;

                                string abName = L.Name;
                                if (string.IsNullOrEmpty(abName))
                                {
                                    abName = I18n.TXT("@CNH_Gravacao_LAB_Nome");
                                }
                                if (!LCurvesNames.Contains(abName))
                                {
                                    LCurvesNames.Add(abName);
                                }
                                else
                                {
                                    var index = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                                    abName = abName + " " + (index + 1).ToString();
                                    LCurvesNames.Add(abName);
                                }
                                cnhGuidance.Name = abName;

                                ICNHV2SpatialPointColl GISPOINTCOLL_Aux = cnhGuidance.SpatialPointCollection;
                                ICNHV2SpatialPoint GISPoint_Aux = null;
                                GISPOINTCOLL_Aux.NewPoint(L.A.Y, L.A.X, ref GISPoint_Aux);
                                GISPOINTCOLL_Aux.NewPoint(L.B.Y, L.B.X, ref GISPoint_Aux);
                                cnhGuidance.DateCreated = DateTime.UtcNow;

                                if (CNH_EXPORT.datumApply)
                                {
                                    ICNHV2SetupDatum cnhDatum = cnhGuidance.CreateDatum();
                                    if (cnhDatum != null)
                                    {
                                        cnhDatum.EPSG = CNH_EXPORT.datumNumber;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        // AB lines added before the failure stay in the card, and the export goes
                        // on with the next field.
                        Msg.Alert(I18n.TXT("@CNH_Gravacao_LAB_Erro")+":\n\n" + key + "\n\n" + exc.Message, I18n.TXT("@CNH_Gravacao_Erro"), "OK", "Warning");
                        blABLine = false;
                    }
                }
            }

            try
            {                
                // WriteCard creates the card folder named CardName inside cardPath. In update mode
                // the steps below must run in this order: task files are copied before "shared" is
                // deleted, and the folder is copied up before it is removed.
                setupCard.WriteCard();
                if (updateCard)
                {
                    // For example, with cardPath C:\x\Card.cn1, the build is at
                    // C:\x\Card.cn1\<CardName>. After the old index.vy1 and shared folder are
                    // removed, its contents are copied up into C:\x\Card.cn1 and the build folder
                    // is deleted.
                    String cardFullName = cardDir.FullName + @"\" + setupCard.CardName;
                    CopyExistingTaskFiles(cardDir.FullName, cardFullName);
                    File.Delete(cardDir.FullName + @"\index.vy1");
                    Directory.Delete(cardDir.FullName + @"\shared", true);
                    Utils_Export.DirectoryCopy(cardFullName, cardPath, true);
                    Directory.Delete(cardDir.FullName + @"\" + setupCard.CardName, true);
                }
            }
            catch (Exception exc)
            {
                // The full exception goes to standard error, and only a generic localized write
                // error reaches the outer catch and its alert.
                Console.Error.WriteLine(exc.ToString());
                throw new Exception(I18n.TXT("@CNH_Gravacao_ErroGravacao"));
            }
            return true;
        }
        catch (Exception exc)
        {            
            // Every error that reaches this point, including license failure and write failure,
            // ends here with an alert showing the full exception text.
            Msg.Alert(I18n.TXT("@CNH_Gravacao_ErroGeral") + "\n\n" + exc.ToString(), "", "OK", "None");
            if (setupCard != null) {                
                //apagar diretorio em caso de erro
                var buildDir = new DirectoryInfo(cardPath + "\\" + setupCard.CardName);
                if (buildDir.Exists) {
                    buildDir.Delete(true);
                }
            }            
            return false;
        }
    }

    /// <summary>
    /// Copies growers, farms and fields from the existing card when their SUID is not yet in the
    /// setup card. Each field's boundaries and guidance are copied only when the export has none of
    /// that kind for the field, so the newly exported geometry replaces the old one. Tasks and area
    /// are copied in every case.
    /// </summary>
    private static void CopyCardContents(ICNHV2SetupCard setupCard, ICNHV2Card existingCard, List<Field> LFields)
    {
        //copy growers, farms and fields
        for (int i = 0; i < existingCard.GrowerCollection.Count; i++)
        {
            // Growers are copied before farms, so a farm added below already has its grower in the
            // setup card.
            ICNHV2Grower sg = existingCard.GrowerCollection.Entry(i);
            ICNHV2SetupGrower setupGrower = null;

            string growerSuid = sg.SUID;
            // The lookup sets setupGrower only when the SUID is already present, so a null result
            // means the grower must be added.
            setupCard.SetupGrowerCollection.IsGrowerInColl(ref growerSuid, ref setupGrower);

            if (setupGrower == null) //if not exists
            {
                setupCard.SetupGrowerCollection.AddGrower(sg, ref setupGrower);
            }
        }

        for (int i = 0; i < existingCard.FarmCollection.Count; i++)
        {
            ICNHV2Farm farm = existingCard.FarmCollection.Entry(i);
            ICNHV2SetupFarm setupFarm = null;

            string farmSuid = farm.SUID;
            // The farm lookup uses ref like the grower lookup, and setupFarm is left null when the
            // SUID is missing.
            setupCard.SetupFarmCollection.IsFarmInColl(ref farmSuid, ref setupFarm);

            if (setupFarm == null) //if not exists
            {
                setupCard.SetupFarmCollection.AddFarm(farm, ref setupFarm);
            }

            string growerName = farm.GrowerName;
            for (int c = 0; c < farm.FieldCollection.Count; c++){
                var field = farm.FieldCollection.Entry(c);
                // The export field with the same client, farm and field names, ignoring case, or
                // null when the card's field is not being exported.
                var matchField = LFields.Find(x => x.FieldName.Equals(field.Name, StringComparison.OrdinalIgnoreCase) && x.FarmName.Equals(farm.Name, StringComparison.OrdinalIgnoreCase) && x.ClientName.Equals(growerName, StringComparison.OrdinalIgnoreCase));
                ICNHV2SetupField setupField = null;                
                string fieldSuid = field.SUID;

                // A field found by SUID is reused. Otherwise it is copied from the existing card.
                setupFarm.SetupFieldCollection.IsFieldInColl(ref fieldSuid, ref setupField);

                if (setupField == null) { //if not exists
                    setupFarm.SetupFieldCollection.AddField(field, ref setupField);
                }

                //field-boundary
                if (matchField == null || ((matchField.Boundaries?.Count ?? 0) == 0 && (matchField.Headlands?.Count ?? 0) == 0)) {
                    // Old boundary polygons are copied with their own polygon type, name and
                    // latitude and longitude points. A card field without a Boundary counts as
                    // having 0 polygons.
                    for (int blCount = 0; blCount < (field.Boundary?.BoundaryPolygonCollection.Count ?? 0); blCount++) {
                        var B = field.Boundary.BoundaryPolygonCollection.Entry(blCount);

                        ICNHV2SetupBoundaryPolygon polyFieldBoundary_aux = setupField.SetupBoundary.NewSetupBoundaryPolygon(B.SpatialPolygon.Type);
                        ICNHV2SpatialPointColl cCollectionPts_aux = polyFieldBoundary_aux.SpatialPolygon.SpatialPointCollection;
                        for (int pBl = 0; pBl < B.SpatialPolygon.SpatialPointCollection.Count; pBl++)
                        {
                            var P = B.SpatialPolygon.SpatialPointCollection.Entry(pBl);
                            ICNHV2SpatialPoint pointAux = null;
                            cCollectionPts_aux.NewPoint(P.Latitude, P.Longitude, ref pointAux);
                        }
                        polyFieldBoundary_aux.Name = B.Name;
                    }
                }
                //field-guidance
                if (matchField == null || ((matchField.ABCurves?.Count ?? 0) == 0 && (matchField.ABLines?.Count ?? 0) == 0 && (matchField.Adaptives?.Count ?? 0) == 0)) {
                    // Old guidance is kept only when the export field has no adaptive curves, AB
                    // curves or AB lines. A guidance already in the setup card is not added a
                    // second time.
                    for (int gCount = 0; gCount < field.GuidanceCollection.Count; gCount++)
                    {
                        var gui = field.GuidanceCollection.Entry(gCount);
                        ICNHV2SetupGuidance setupGui = null;
                        string guidanceSuid = gui.SUID;

                        setupField.SetupGuidanceCollection.IsGuidanceInColl(ref guidanceSuid, ref setupGui);

                        if (setupGui == null)
                        {
                            //if not exists
                            setupField.SetupGuidanceCollection.AddGuidance(gui, ref setupGui);
                        }
                        else //guia setupCard duplicada não tem SpatialPointCollection
                             //copiando aqui a guia nova para a posicao da guia antiga
                        {
                            // The first guidance of the field (gCount 0) is never refilled. A
                            // point that fails to copy is skipped, and the remaining points are
                            // still copied.
                            if (gCount > 0 && setupGui.SpatialPointCollection.Count == 0)
                            { //only for guides that are not the initial one
                                for (int ps = 0; ps < gui.SpatialPointCollection.Count; ps++)
                                {
                                    var p = gui.SpatialPointCollection.Entry(ps);
                                    ICNHV2SpatialPoint p_insert = null;
                                    try
                                    {
                                        setupGui.SpatialPointCollection.NewPoint(p.Latitude, p.Longitude, ref p_insert);
                                    }
                                    catch { }
                                }
                            }
                        }
                    }
                }

                //field-tasks
                for (int t = 0; t < field.TaskCollection.Count; t++)
                {
                    // Every task of the card field is appended, including when the field already
                    // existed in the setup card.
                    var fTask = field.TaskCollection.Entry(t);
                    ICNHV2Task sTask = null;
                    setupField.SetupTaskCollection.AddTask(fTask, ref sTask);
                }
                // The area from the existing card is used for now. The main loop overwrites it
                // when it exports a field boundary for this field.
                setupField.Area = field.Area;
            }
        }
    }

    /// <summary>
    /// Walks basePath\shared\&lt;folder&gt;\&lt;folder&gt; and copies each file that matches
    /// "*.t*o" to the same relative path under newPath, overwriting any file already there. A file
    /// that fails to copy is skipped, while a missing "shared" folder throws to the caller.
    /// </summary>
    private static void CopyExistingTaskFiles(String basePath, String newPath)
    {
        string[] cropsFolders = Directory.EnumerateDirectories(Path.Combine(basePath, "shared")).ToArray();

        foreach (string crop in cropsFolders)
        {
            string[] taskDbFiles = Directory.EnumerateDirectories(crop).ToArray();
            foreach (string cropDBFile in taskDbFiles)
            {
                string[] tdo_to = Directory.EnumerateFiles(cropDBFile, "*.t*o").ToArray();
                foreach (string taskFile in tdo_to)
                {
                    try
                    {
                        // The target path is made by text replacement. With basePath C:\c and
                        // newPath C:\c\B, C:\c\shared\x\y\f.tao is copied to
                        // C:\c\B\shared\x\y\f.tao. File.Copy needs the target folder to exist
                        // already.
                        string targetPath = new FileInfo(taskFile).FullName.Replace(basePath, newPath);
                        File.Copy(taskFile, targetPath, true);
                    }
                    catch (Exception err) { err.ToString(); }
                }
            }
        }
    }

    /// <summary>
    /// Splits a code on '#' and returns true only when there are exactly three parts, which become
    /// client, farm and field. "A#B#C" gives A, B and C. "A#B" and "A#B#C#D" return false with all
    /// three outputs empty. Empty parts are allowed, so "A##C" succeeds with an empty farm.
    /// </summary>
    internal static bool LeCodigo(string codigo, out string cLIENTE, out string fAZENDA, out string tALHAO) {
        string[] codigos = codigo.Split(_separador);
        codigos.ToString();
        cLIENTE = string.Empty;
        fAZENDA = string.Empty;
        tALHAO = string.Empty;
        if (codigos.Length != 3)
        {
            return false;
        }
        else
        {
            cLIENTE = codigos[0];
            fAZENDA = codigos[1];
            tALHAO = codigos[2];
            return true;
        }
    }

    }
}
