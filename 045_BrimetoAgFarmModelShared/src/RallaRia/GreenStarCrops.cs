/*
 * Maps crop descriptions onto entries of a fixed table of GreenStarCrop rows that the constructor
 * builds, and offers three lookups: by free text, by a Crop object's master crop plus its subcrop
 * and name text, and by GS2ID. Each text lookup goes through FindCrop, which does a
 * case-insensitive exact compare against each row's Key and takes the first hit in table order.
 * Each also goes through NameToKey, which drops everything from the first '(' so a more general
 * key can be retried. CropToGSCrop first narrows the table to rows whose BrimetoCrop equals the
 * crop's master crop, then falls back to TextToGSCrop over the whole table. The shown code does
 * not change the table after construction, and each instance holds its own copy.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Shared.RallaRia
{
    /// <summary>
    /// The whole class is built on the per-instance table. Lookups never mutate it, so one instance
    /// can serve any number of lookups once it has been constructed.
    /// </summary>
    public class GreenStarCrops
    {
        /// <summary>
        /// Insertion order matters: every lookup returns the first matching row, so when two rows
        /// share a Key, a BrimetoCrop or a GS2ID, the row added earlier in the constructor is the
        /// one returned.
        /// </summary>
        IList<GreenStarCrop> _crops = new List<GreenStarCrop>();

        /// <summary>
        /// Each row is added with the same eight-argument GreenStarCrop constructor. To change
        /// which row wins a lookup, move it relative to any other row with the same Key, master
        /// crop or GS2ID, because the lookups stop at the first match.
        /// </summary>
        public GreenStarCrops()
        {
            _crops.Add(new GreenStarCrop("Alfalfa", 1, 1, 12.0, 27.22, MasterCrop.Alfalfa, "kg1bale-1"));
            _crops.Add(new GreenStarCrop("Barley", 2, 2, 14, 21.77, MasterCrop.Barley, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Edible Beans", 3, 3, 14.5, 27.22, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Navy Beans", 4, 4, 14.5, 28.12, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Canola", 5, 5, 10, 23.59, MasterCrop.Canola, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Corn(Wet)", 6, 173, 15, 25.4, MasterCrop.Corn_silage, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Flax", 7, 6, 7, 25.4, MasterCrop.Flax, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Grass Seeds", 8, 7, 12, 9.98, MasterCrop.GrassSeed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lentils", 9, 8, 10.5, 27.22, MasterCrop.Lentils, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Millet", 10, 9, 11, 22.68, MasterCrop.Millet, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Mustard", 11, 10, 8, 27.22, MasterCrop.Mustard, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Oats", 12, 11, 14, 14.51, MasterCrop.Small_Grain, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Peas(Black-Eyed)", 13, 12, 12, 27.22, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Peas(Field)", 14, 13, 12, 27.22, MasterCrop.WinterPeas, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Popcorn(Yellow)", 15, 14, 14, 27.22, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Popcorn(White)", 16, 15, 14, 27.22, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rape Seed", 17, 16, 10, 23.59, MasterCrop.RapeSeed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rice(Long)", 18, 17, 14, 20.41, MasterCrop.RiceLong, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rice(Medium)", 19, 18, 14, 20.41, MasterCrop.RiceLong, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rye", 20, 19, 14, 25.4, MasterCrop.Rye, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Safflower", 21, 20, 6, 20.41, MasterCrop.Safflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sorghum", 22, 21, 13, 25.4, MasterCrop.Sorghum, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Soybeans", 23, 174, 13, 27.22, MasterCrop.Soybeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sunflower(Oil)", 24, 22, 14, 13.14, MasterCrop.Sunflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sunflower(Stripe)", 25, 23, 14, 9.07, MasterCrop.Sunflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Durum)", 26, 24, 13, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Hrd Rd Spr)", 27, 25, 13, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Hrd Rd Wtr)", 28, 26, 13, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Sft Rd Wtr)", 29, 27, 13, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(White)", 30, 28, 13, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Chickpeas", 31, 29, 12, 27.66, MasterCrop.ChickPeas, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lupins", 32, 30, 12, 24.04, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Barley(Euro Spr)", 33, 31, 14.5, 21.77, MasterCrop.Barley, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Barley(Euro Wtr)", 34, 32, 14.5, 21.77, MasterCrop.Barley, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Barley(Euro 6)", 35, 33, 14.5, 21.77, MasterCrop.Barley, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Corn(Euro)", 36, 34, 15, 25.4, MasterCrop.Corn_silage, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Oats(Euro)", 37, 35, 15, 14.51, MasterCrop.Small_Grain, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Peas(Euro)", 38, 36, 12, 27.22, MasterCrop.WinterPeas, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Popcorn(Euro)", 39, 37, 15.5, 27.22, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rape Seed(E Ind)", 40, 38, 8.5, 23.59, MasterCrop.RapeSeed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rye(Euro)", 41, 39, 14, 25.4, MasterCrop.Rye, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sunflower(E Ind)", 42, 40, 9, 11.33, MasterCrop.Sunflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sunflower(E Oil)", 43, 41, 9, 11.33, MasterCrop.Sunflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Triticale(Euro)", 44, 42, 14.5, 26.3, MasterCrop.Triticale, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Euro Feed)", 45, 43, 14.5, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wheat(Euro Wtr)", 46, 44, 14.5, 27.22, MasterCrop.SpringWheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rape Seed(E Oil)", 47, 45, 8.5, 23.59, MasterCrop.RapeSeed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Cotton", 48, 175, 1, 217.72, MasterCrop.Cotton, "kg1bale-1"));
            _crops.Add(new GreenStarCrop("Asparagus", 49, 46, 0, 0, MasterCrop.Asparagus, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Balm", 50, 47, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Beets", 51, 48, 0, 0, MasterCrop.Betts, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Belgian endive", 52, 49, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Broad Beans", 53, 50, 0, 0, MasterCrop.BroadBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Broccoli", 54, 51, 0, 0, MasterCrop.Broccoli, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Brussels Sprouts", 55, 52, 0, 0, MasterCrop.Bruess_Sprouts, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Buckwheat", 56, 53, 0, 0, MasterCrop.Buckwheat, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Cabbage-lettuce", 57, 54, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Caraway seed", 58, 55, 0, 0, MasterCrop.Caraway, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Carrots", 59, 56, 0, 0, MasterCrop.Fruits_and_Vegetables, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Castor beans", 60, 57, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Cauliflower", 61, 58, 0, 0, MasterCrop.Cauliflower, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Celery", 62, 59, 0, 0, MasterCrop.Celery, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Chervil", 63, 60, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Chicory", 64, 61, 0, 0, MasterCrop.Chicory, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Chinese cabbage", 65, 62, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Clover", 66, 63, 0, 0, MasterCrop.Clover, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Corn silage", 67, 64, 0, 0, MasterCrop.Corn_silage, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Corn cob mix", 68, 65, 0, 0, MasterCrop.Corn_silage, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Corn salad", 69, 66, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Crambe", 70, 67, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Cucumber", 71, 68, 0, 0, MasterCrop.VegetableCucumis, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Digitalis lanate", 72, 69, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Dill", 73, 70, 0, 0, MasterCrop.Dill, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Elephant-grass", 74, 71, 0, 0, MasterCrop.Small_grain_others, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Endives", 75, 72, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("English rye grass", 76, 73, 0, 0, MasterCrop.PerennialRyegrass, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Evening primrose", 77, 74, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Field meadow-grass", 78, 75, 0, 0, MasterCrop.Small_grain_others, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Fodderbeet", 79, 76, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("French beans", 80, 77, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Gherkin", 81, 78, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Ginseng", 82, 79, 0, 0, MasterCrop.Ginseng, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Grain maize", 83, 80, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Grass forage", 84, 81, 0, 0, MasterCrop.Small_grain_others, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Grassland", 85, 82, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Green cabbage", 86, 83, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Green peas", 87, 84, 0, 0, MasterCrop.WinterPeas, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Hard fescue grass", 88, 85, 0, 0, MasterCrop.Fescue, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Haricot beans", 89, 86, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Headed cabbage", 90, 87, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Hemp", 91, 88, 0, 0, MasterCrop.Hemp, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Hops", 92, 89, 0, 0, MasterCrop.Hops, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Hypericum", 93, 90, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Iceberg salad", 94, 91, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Italian rye-grass", 95, 92, 0, 0, MasterCrop.PerennialRyegrass, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Jerusalem artichoke", 96, 93, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Kale", 97, 94, 0, 0, MasterCrop.Kale, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Leek", 98, 95, 0, 0, MasterCrop.Leeks, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lettuce", 99, 96, 0, 0, MasterCrop.Lettuce, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lucerne", 100, 97, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lupine", 101, 98, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Marowfat peas", 102, 99, 0, 0, MasterCrop.WinterPeas, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Melon", 103, 100, 0, 0, MasterCrop.Melon, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Mushrooms", 104, 101, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Onions", 105, 102, 0, 0, MasterCrop.Onions, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Oregano", 106, 103, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Parsley", 107, 104, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Peanuts", 108, 105, 0, 0, MasterCrop.Peanuts, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Picklers", 109, 106, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Poppy seed", 110, 107, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Potatoes sweet", 111, 108, 0, 0, MasterCrop.SweetPotatoes, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Potatoes for chips", 112, 109, 0, 0, MasterCrop.Potatoes_for_Seed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Potatoes for retail", 113, 110, 0, 0, MasterCrop.Potatoes_for_Seed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Potatoes for starch", 114, 111, 0, 0, MasterCrop.Potatoes_for_Seed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Pumpkins", 115, 112, 0, 0, MasterCrop.VegetableCucurbit, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Radicchio", 116, 113, 0, 0, MasterCrop.Radicchio, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Raddice", 117, 114, 0, 0, MasterCrop.Radish, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Red beet", 118, 115, 0, 0, MasterCrop.Betts, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Red cabbage", 119, 116, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Red fescue grass", 120, 117, 0, 0, MasterCrop.Fescue, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Red kidney beans", 121, 118, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rettich", 122, 119, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Rhubarb", 123, 120, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Salad", 124, 121, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Savoy cabbage", 125, 122, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Scorzonera", 126, 123, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Seed potatoes", 127, 124, 0, 0, MasterCrop.Potatoes_for_Seed, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sesame", 128, 125, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Shallots", 129, 126, 0, 0, MasterCrop.Shallots, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Silver Onions", 130, 127, 0, 0, MasterCrop.Onions, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Spear grass", 131, 128, 0, 0, MasterCrop.Small_grain_others, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Spinach", 132, 129, 0, 0, MasterCrop.Spinach, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Strawberries", 133, 130, 0, 0, MasterCrop.Strawberries, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Stubbel tuber", 134, 131, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sugarbeet", 135, 132, 0, 0, MasterCrop.BeetSugarboot, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sugar cane", 136, 133, 0, 0, MasterCrop.Sugarcane, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sugar corn", 137, 134, 0, 0, MasterCrop.Corn_silage, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tankard turnip", 138, 135, 0, 0, MasterCrop.ForageOther, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tick beans", 139, 136, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tobacco", 140, 137, 0, 0, MasterCrop.Tobacco, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tomatoes", 141, 138, 0, 0, MasterCrop.Tomatoes, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tuber fennel", 142, 139, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Turnip cabbage", 143, 140, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Turnip-rooted celery", 144, 141, 0, 0, MasterCrop.Celeriac, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Vetch", 145, 142, 0, 0, MasterCrop.Vetch, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("White beans", 146, 143, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("White cabbage", 147, 144, 0, 0, MasterCrop.VegetableBrassica, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Wood carrot", 148, 145, 0, 0, MasterCrop.Fruits_and_Vegetables, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Set aside", 149, 146, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("No Crop present", 150, -1, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Hyracinth", 151, 147, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Tulip", 152, 148, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Narcissus", 153, 149, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Gladiolus", 154, 150, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Crocus", 155, 151, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lily", 156, 152, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Iris", 157, 153, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Dahlia", 158, 154, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Apples", 159, 155, 0, 0, MasterCrop.Apples, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Pears", 160, 156, 0, 0, MasterCrop.Pears, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Peaches", 161, 157, 0, 0, MasterCrop.Peaches, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Apricots", 162, 158, 0, 0, MasterCrop.Apricots, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Melons tree", 163, 159, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Oranges", 164, 160, 0, 0, MasterCrop.Oranges, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lemons", 165, 161, 0, 0, MasterCrop.Lemons, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Almonds", 166, 162, 0, 0, MasterCrop.Almonds, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Vines", 167, 163, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Olives", 168, 164, 0, 0, MasterCrop.Olives, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Jalapeño", 169, 165, 0, 0, MasterCrop.Pepper, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Cantaloupe", 170, 166, 0, 0, MasterCrop.Cantaloupe, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Honeydew", 171, 167, 0, 0, MasterCrop.None, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Squash", 172, 168, 0, 0, MasterCrop.Squash, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Green Beans", 173, 169, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Lima Beans", 174, 170, 0, 0, MasterCrop.DryBeans, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Sweet Corn", 175, 171, 0, 0, MasterCrop.SweetCorn, "kg1bu-1"));
            _crops.Add(new GreenStarCrop("Canary Seed", 176, 172, 0, 0, MasterCrop.CanarySeed, "kg1bu-1"));
        }

        /// <summary>
        /// Resolves free text in up to three attempts, each only if the previous one found nothing:
        /// the text as given, the text cut before its first '(', and that cut text without a
        /// leading "grain ". Returns null when none matches. A null text throws at ToLower, so
        /// callers must pass a string.
        /// </summary>
        public GreenStarCrop TextToGSCrop(string text)
        {
            GreenStarCrop o = null;
            // Lowering serves the exact "soybean" comparison below. Matching in FindCrop ignores
            // case on its own, and the "grain " prefix test also ignores case.
            text = text.ToLower();
            // The alias applies only when the whole lowered text is "soybean". For "Soybean (RR)"
            // the lowered text is "soybean (rr)", so it is not aliased, and the second attempt
            // searches for "soybean".
            if (text.Equals("soybean"))
            {
                text = "soybeans";
            }

            // First attempt: an exact case-insensitive key match on the lowered text, for example
            // "wheat(durum)" against each row's Key.
            o = FindCrop(text);
            if (o == null)
            {
                // Second attempt: the text is replaced by its part before the first '('. The
                // reassignment carries into the "grain " step below, which therefore sees no
                // parenthetical.
                text = NameToKey(text);
                o = FindCrop(text);
            }

            // Third attempt, only for text that still starts with "grain " after stripping. Worked
            // example: "Grain Sorghum (feed)" lowers to "grain sorghum (feed)", then strips to
            // "grain sorghum", then drops its first six characters to become "sorghum". Each step
            // runs only when the previous key found no row.
            if (o == null && text.StartsWith("grain ", StringComparison.OrdinalIgnoreCase))
            {
                // Six is the length of "grain " including the trailing space, so the remaining
                // text starts at the next word with no leading blank.
                text = text.Substring(6);
                o = FindCrop(text);
            }
            // The result is null if none of the attempts matched. CropToGSCrop treats that null as
            // the signal to try its next fallback.
            return o;
        }

        /// <summary>
        /// Searches the given sequence, or the whole table when none is passed, for the first row
        /// whose Key equals the key, ignoring case with ordinal rules so culture does not affect
        /// the compare. Returns null when nothing matches. CropToGSCrop passes its master-crop
        /// subset here so that subcrop and name matching stays within that group.
        /// </summary>
        GreenStarCrop FindCrop(string key, IEnumerable<GreenStarCrop> crops = null)
        {
            // A null sequence means "search everything". This default lets TextToGSCrop call with
            // the key alone.
            if (crops == null)
            {
                crops = _crops;
            }
            // FirstOrDefault stops at the first equal key, so duplicate keys resolve to the
            // earlier table row, and a miss yields null rather than an exception.
            return crops.FirstOrDefault(o => o.Key.Equals(key, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Produces a fallback key by keeping only the text before the first '(' and trimming it.
        /// Worked example: "rice (long)" has '(' at index 5, so Substring gives "rice " and Trim
        /// gives "rice". Text with no '(' comes back unchanged and untrimmed.
        /// </summary>
        string NameToKey(string name)
        {
            var key = name;
            // Only the first '(' counts. For "a(b(c)" the key is "a", whatever follows.
            var pos = key.IndexOf('(');
            if (pos >= 0)
            {
                // Substring(0, pos) keeps the characters before the bracket. When the text starts
                // with '(', pos is 0 and the key becomes empty.
                key = key.Substring(0, pos);
                // Trimming happens only in this branch, so "Peas (Field)" becomes "Peas". A name
                // with spaces and no bracket keeps its spaces.
                key = key.Trim();
            }
            return key;
        }

        /// <summary>
        /// Finds the row for a Crop. It first looks among rows sharing the crop's master crop,
        /// trying Subcrop then Name, each exact and then stripped at '('. If that fails it tries
        /// TextToGSCrop on Subcrop and then on Name across the whole table. A null crop throws at
        /// the first member access, and a null Name throws inside TextToGSCrop once that fallback
        /// is reached.
        /// </summary>
        public GreenStarCrop CropToGSCrop(Crop crop)
        {
            GreenStarCrop greenCrop = null;
            // Rows whose master crop is None are not grouped by master crop, so a crop without a
            // specific master crop goes straight to the text fallbacks below.
            if (crop.MasterCrop != null && crop.MasterCrop != MasterCrop.None)
            {
                // The result is a deferred query, so Any, Count, First and each FindCrop call
                // below rescan the table. Each scan filters on the same master crop and so gives
                // the same subset.
                var crops = _crops.Where(o => o.BrimetoCrop == crop.MasterCrop);
                if (crops.Any())
                {
                    // When only one row carries this master crop it is taken without comparing any
                    // text, even if the crop's Subcrop or Name would match a different row
                    // elsewhere.
                    if (crops.Count() == 1)
                    {
                        greenCrop = crops.First();
                    }
                    else
                    {
                        // With two or more candidates, Subcrop is tried before Name. A subcrop
                        // that matches therefore decides which of the rows sharing a master crop
                        // is chosen.
                        if (!string.IsNullOrEmpty(crop.Subcrop))
                        {
                            // The match is limited to the candidate subset, so a subcrop text that
                            // names a row under a different master crop is not accepted at this
                            // stage.
                            greenCrop = FindCrop(crop.Subcrop, crops);
                            if (greenCrop == null)
                            {
                                // Worked example: a Subcrop of "Barley (Euro 6)" finds no
                                // candidate key on its own, so it is retried as "Barley" through
                                // NameToKey.
                                var subcrop = NameToKey(crop.Subcrop);
                                greenCrop = FindCrop(subcrop, crops);
                            }
                        }
                        // The Name steps run only when the Subcrop steps produced nothing or
                        // Subcrop was empty, and they use the same exact-then-stripped order.
                        if (greenCrop == null)
                        {
                            greenCrop = FindCrop(crop.Name, crops);
                            if (greenCrop == null)
                            {
                                var name = NameToKey(crop.Name);
                                greenCrop = FindCrop(name, crops);
                            }
                        }
                    }
                }
            }

            // Whole-table fallback. It runs when the master crop is None, when no row has this
            // master crop, or when none of the candidates matched. It also gains the soybean alias
            // and the "grain " stripping that TextToGSCrop adds.
            if (greenCrop == null && !string.IsNullOrEmpty(crop.Subcrop))
                greenCrop = TextToGSCrop(crop.Subcrop);

            // The last resort uses Name. If it also fails, the method returns null and the caller
            // must handle a crop with no table row.
            if (greenCrop == null)
                greenCrop = TextToGSCrop(crop.Name);

            return greenCrop;
        }

        /// <summary>
        /// Returns the first row whose GS2ID equals the given id, or null when no row has it. No
        /// text rules apply, and a duplicate id resolves to the earlier row in the table.
        /// </summary>
        public GreenStarCrop GetByGs2Id(int gs2Id)
        {
            return _crops.FirstOrDefault(c => c.GS2ID == gs2Id);
        }
    }
}
