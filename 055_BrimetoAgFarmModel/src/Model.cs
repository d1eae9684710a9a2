/*
 * Defines the farm model: clients, farms and fields with their landmarks and guidance groups;
 * tasks made of sessions with operators, implements, vehicles and products; and prescription maps.
 * Every entity derives from BaseObject, whose equality rests only on runtime type and Key, so
 * objects built with the same key compare equal in sets and lists. Objects link by reference
 * (field to farm to client), not by key. A field's landmarks live in an IsDeleteSet that keeps
 * removed items for writers to see.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel
{
    /// <summary>
    /// An object of the farm model: two objects of the same type with the same Key are the same
    /// object, so collections merge them (GetOrAdd).
    /// </summary>
    public abstract class BaseObject
    {
        protected BaseObject(string key)
        {
            // Key cannot change after construction. Equals and GetHashCode depend on it, so an
            // object's hash stays stable while it is in a set.
            Key = key;
        }

        public string Key { get; }

        /// <summary>
        /// Holds free-form extra values per object. Pivot.ToLine reads a stored Line from here, and
        /// PropertyExtensions reads typed values.
        /// </summary>
        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

        public override bool Equals(object obj)
        {
            // Exact runtime types are compared, so a Seed and a Product with the same key are not
            // equal. Keys are compared ordinally and case-sensitively.
            return obj != null && obj.GetType() == GetType() && string.Equals(((BaseObject)obj).Key, Key);
        }

        public override int GetHashCode()
        {
            // A null key hashes to 0, which agrees with Equals treating two null keys of the same
            // type as equal.
            return Key == null ? 0 : Key.GetHashCode();
        }

        public override string ToString()
        {
            return Key;
        }
    }

    public class Client : BaseObject
    {
        public Client(string key) : base(key) { }
        public string Name { get; set; }
    }

    public class Farm : BaseObject
    {
        public Farm(string key) : base(key) { }
        public string Name { get; set; }
        public Client Client { get; set; }
    }

    public class Field : BaseObject
    {
        public Field(string key) : base(key) { }
        public string Name { get; set; }
        public Farm Farm { get; set; }
        public Point Origin { get; set; }
        public MultiPolygon Boundary { get; set; }
        public DateTime? BoundaryUpdatedUTC { get; set; }
        /// <summary>
        /// Starts empty. Removing a landmark moves it to Landmarks.Deleted instead of losing it.
        /// </summary>
        public IsDeleteSet<Landmark> Landmarks { get; set; } = new IsDeleteSet<Landmark>(new Landmark[0]);
        public IList<PatternGroup> GuidanceGroups { get; set; } = new List<PatternGroup>();

        /// <summary>
        /// The field's origin; with create, a field without one gets the centre of its boundary's
        /// extent (null when it has no boundary either).
        /// </summary>
        public Point GetOrCreateOrigin(bool create)
        {
            // The origin is computed at most once. After that Origin is set and later calls return
            // it unchanged, even if the boundary changes.
            if (Origin == null && create && Boundary != null)
            {
                // Flattens polygons into rings and rings into points, so every ring counts. Points
                // spanning longitudes 10.0 to 10.4 and latitudes 52.0 to 52.2 give origin (10.2,
                // 52.1).
                var points = Boundary.SelectMany(p => p).SelectMany(l => l).ToList();
                // A boundary with no points leaves Origin null.
                if (points.Count > 0)
                    Origin = new Point
                    {
                        Longitude = (points.Min(p => p.Longitude) + points.Max(p => p.Longitude)) / 2,
                        Latitude = (points.Min(p => p.Latitude) + points.Max(p => p.Latitude)) / 2
                    };
            }
            return Origin;
        }

        /// <summary>
        /// The field's landmarks; obstacles (area, rectangle, circle) only with includeObstacles,
        /// deleted ones only with includeDeleted.
        /// </summary>
        public IEnumerable<Landmark> GetLandmarks(bool includeObstacles, bool includeDeleted)
        {
            // Deleted landmarks come after the live ones.
            var all = includeDeleted ? Landmarks.Concat(Landmarks.Deleted) : Landmarks;
            // Only the three obstacle types are filtered out; every other type, including Area and
            // Hazard, is returned.
            return all.Where(l => includeObstacles || !(l.Type == LandmarkType.AreaObstacle || l.Type == LandmarkType.RectangleObstacle || l.Type == LandmarkType.CircleObstacle));
        }
    }

    /// <summary>
    /// A set whose removed items are kept apart in Deleted, so a writer can still tell them.
    /// </summary>
    public class IsDeleteSet<T> : ICollection<T>
    {
        /// <summary>
        /// Kept in insertion order. Contains uses the item's Equals, so BaseObject items with the
        /// same type and key count as one.
        /// </summary>
        private readonly List<T> _items = new List<T>();

        public IsDeleteSet(IEnumerable<T> items)
        {
            foreach (var item in items)
                Add(item);
        }

        public IList<T> Deleted { get; } = new List<T>();

        public int Count => _items.Count;
        public bool IsReadOnly => false;

        public void Add(T item)
        {
            // A duplicate is not added twice. Adding an item also takes it out of Deleted, so
            // re-adding undoes a removal.
            if (!_items.Contains(item))
                _items.Add(item);
            Deleted.Remove(item);
        }

        public bool Remove(T item)
        {
            // An item not in the set returns false and leaves Deleted unchanged.
            if (!_items.Remove(item))
                return false;
            // An item removed, re-added and removed again appears in Deleted once, because Add
            // took it out in between.
            Deleted.Add(item);
            return true;
        }

        public void Clear()
        {
            // Loops over a snapshot because Remove changes _items; every cleared item moves into
            // Deleted.
            foreach (var item in _items.ToList())
                Remove(item);
        }

        /// <summary>
        /// Count, Contains and enumeration see only live items; removed ones are reached through
        /// Deleted.
        /// </summary>
        public bool Contains(T item) => _items.Contains(item);
        public void CopyTo(T[] array, int arrayIndex) => _items.CopyTo(array, arrayIndex);
        public IEnumerator<T> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
    }

    public class Crop : BaseObject
    {
        public Crop(string key) : base(key) { }
        public string Name { get; set; }
        /// <summary>
        /// Null and MasterCrop.None are distinct values here.
        /// </summary>
        public MasterCrop? MasterCrop { get; set; }
        public string Subcrop { get; set; }
    }

    public enum MasterCrop
    {
        None, Alfalfa, Almonds, Apples, Apricots, Asparagus, Barley, BeetSugarboot, Betts, BroadBeans, Broccoli,
        Bruess_Sprouts, Buckwheat, CanarySeed, Canola, Cantaloupe, Caraway, Cauliflower, Celeriac, Celery, ChickPeas,
        Chicory, Clover, Corn_silage, Cotton, Dill, DryBeans, Fescue, Flax, ForageOther, Fruits_and_Vegetables,
        Ginseng, GrassSeed, Hemp, Hops, Kale, Leeks, Lemons, Lentils, Lettuce, Melon, Millet, Mustard, Olives, Onions,
        Oranges, Peaches, Peanuts, Pears, Pepper, PerennialRyegrass, Potatoes_for_Seed, Radicchio, Radish, RapeSeed,
        RiceLong, Rye, Safflower, Shallots, Small_Grain, Small_grain_others, Sorghum, Soybeans, Spinach, SpringWheat,
        Squash, Strawberries, Sugarcane, Sunflower, SweetCorn, SweetPotatoes, Tobacco, Tomatoes, Triticale,
        VegetableBrassica, VegetableCucumis, VegetableCucurbit, Vetch, WinterPeas
    }

    /// <summary>
    /// Flags combine: Liquid | Dry is 6. NotSet, 0, is the value with no flag.
    /// </summary>
    [Flags]
    public enum TaskType
    {
        NotSet = 0,
        Harvest = 1,
        Liquid = 2,
        Dry = 4
    }

    /// <summary>
    /// One operation (event) on a field, made of sessions.
    /// </summary>
    public class Task : BaseObject
    {
        public Task(string key) : base(key) { }
        public string Name { get; set; }
        public Field Field { get; set; }
        public Crop Crop { get; set; }
        public TaskType Type { get; set; }
        /// <summary>Local time minus UTC on the machine that logged the task.</summary>
        public TimeSpan TimeOffset { get; set; }
        /// <summary>
        /// Sessions need not be in time order, because EndedUTC takes the largest EndUTC, not the
        /// last session's.
        /// </summary>
        public List<Session> Sessions { get; } = new List<Session>();
        public DateTime? UpdatedUTC { get; set; }

        /// <summary>The end of the last session, null without sessions.</summary>
        public DateTime? EndedUTC => Sessions.Count == 0 ? (DateTime?)null : Sessions.Max(s => s.EndUTC);
    }

    /// <summary>A reported figure and one estimated from the data.</summary>
    public class Totals
    {
        public double? Reported { get; set; }
        /// <summary>
        /// Either figure may be null independently of the other.
        /// </summary>
        public double? Estimated { get; set; }
    }

    public class Conditions
    {
        public double? WindSpeedKPH { get; set; }
        public double? WindGustSpeedKPH { get; set; }
        /// <summary>Degrees clockwise from north; NaN when not known.</summary>
        public double WindDirectionDEG { get; set; } = double.NaN;
        public double? Temperature { get; set; }
        public SoilCondition SoilCondition { get; set; }
        public SkyCondition SkyCondition { get; set; }
        public SoilType SoilType { get; set; }
    }

    public class Session : BaseObject
    {
        public Session(string key) : base(key) { }
        public string Name { get; set; }
        public DateTime StartUTC { get; set; }
        public DateTime EndUTC { get; set; }
        /// <summary>
        /// Stored separately from StartUTC and EndUTC and not computed from them here.
        /// </summary>
        public TimeSpan Duration { get; set; }
        /// <summary>
        /// The totals, the conditions and the use lists are get-only and created with the session,
        /// so they are never null and are filled in place.
        /// </summary>
        public Totals AreaHectares { get; } = new Totals();
        public Conditions Conditions { get; } = new Conditions();
        public ICollection<OperatorUse> Operators { get; } = new List<OperatorUse>();
        public ICollection<ImplementUse> Implements { get; } = new List<ImplementUse>();
        public ICollection<VehicleUse> Vehicles { get; } = new List<VehicleUse>();
        public ICollection<ProductUse> Products { get; } = new List<ProductUse>();
        public ICollection<DataSet> DataSets { get; } = new List<DataSet>();
    }

    public class Operator : BaseObject
    {
        public Operator(string key) : base(key) { }
        public string Name { get; set; }
        public string XREF { get; set; }
        public string XREFProvider { get; set; }
        public string LicenseNumber { get; set; }
    }

    public class OperatorUse
    {
        public Operator Operator { get; set; }
        /// <summary>Seconds.</summary>
        public Totals TimeTotals { get; } = new Totals();
    }

    public class Implement : BaseObject
    {
        public Implement(string key) : base(key) { }
        public string Name { get; set; }
    }

    public class ImplementUse
    {
        public Implement Implement { get; set; }
        /// <summary>Hectares.</summary>
        public Totals AreaTotals { get; } = new Totals();
        /// <summary>Seconds.</summary>
        public Totals TimeTotals { get; } = new Totals();
    }

    public class Vehicle : BaseObject
    {
        public Vehicle(string key) : base(key) { }
        public string Name { get; set; }
    }

    public class VehicleUse
    {
        public Vehicle Vehicle { get; set; }
        /// <summary>
        /// No unit is fixed for these totals, unlike the hectares and seconds given on
        /// ImplementUse.
        /// </summary>
        public Totals AreaTotals { get; } = new Totals();
        public Totals TimeTotals { get; } = new Totals();
    }

    public enum ProductForm
    {
        Unknown, Seed, Liquid, SolidGranularSeed, Solid, Anhydrous, Gas
    }

    public class Product : BaseObject
    {
        public Product(string key) : base(key) { }
        public string Name { get; set; }
        public ProductForm Form { get; set; }
        public Units Units { get; set; }
    }

    public class Seed : Product
    {
        public Seed(string key) : base(key) { }
        public Crop Crop { get; set; }
    }

    /// <summary>A harvested product.</summary>
    public class Commodity : Product
    {
        public Commodity(string key) : base(key) { }
    }

    /// <summary>
    /// Only the product reference is kept. SummaryExtensions.Products collects these across all
    /// task sessions and skips null ones.
    /// </summary>
    public class ProductUse
    {
        public Product Product { get; set; }
    }

    public enum ProductFilter
    {
        /// <summary>Products applied in some session (the materials of the coverage).</summary>
        CoverageMaterials
    }

    public enum SkyCondition { Unknown, Sunny, Cloudy, MostlyCloudy, Overcast }

    public enum SoilType { Unknown, Clay, ClayLoam, Sandy, SandyLoam, Silt, Loam }

    public enum SoilCondition { Unknown, Wet, Dry }

    public class Landmark : BaseObject
    {
        public Landmark(string key) : base(key) { }
        public string Name { get; set; }
        public LandmarkType Type { get; set; }
        public DateTime? UpdatedUTC { get; set; }
        /// <summary>
        /// The Brimeto export sets a point here for single-point landmarks and a polygon for area
        /// landmarks.
        /// </summary>
        public IGeometry Geometry { get; set; }
    }

    public enum LandmarkType
    {
        None, Default, SinglePoint, AreaObstacle, RectangleObstacle, CircleObstacle,
        Area, Barn, Bed, Bird, Boat, Bog, Bowl, Bridge, Building, Calf, Canal, Cattle, Chure, Corral, Cow, Culvert,
        Deck, Deer, Dike, Ditch, Dock2, Dog, Duck, ERTE, ElectricLine, Electrical, Excavation, Fence, FenceLine, Flag,
        Fountain, Gate, Grass, Gravel, Hazard, HighTensionPowerLine, Horses, HouseNonPgf, Hydrant, Lake, Lane,
        Location, Logo, LowArea, Marker, Metal, Misc, OpenDrain, Pasture, Picnic, Plants, Pond, RailRoad, River, Road,
        Rock, Rocks, Sand, Stream, TiledDrain, Tractor, Tree, Water, WaterDistribution, WaterDrainage, WaterWay, Well,
        WideSpot, Wire, Yard
    }

    /// <summary>A prescription to apply on a field.</summary>
    public class WorkOrder
    {
        public Field Field { get; set; }
        public RxMap RxMap { get; set; }
    }

    /// <summary>A rate map: one value per channel in each polygon.</summary>
    public class RxMap
    {
        public string Name { get; set; }
        public string CropZoneName { get; set; }
        public IList<RxChannel> Channels { get; } = new List<RxChannel>();
        public IList<RxPolygon> Polygons { get; } = new List<RxPolygon>();
    }

    public class RxChannel
    {
        public string Name { get; set; }
        public Units Units { get; set; }
        public Product Product { get; set; }
    }

    public class RxPolygon
    {
        public IList<double> Values { get; } = new List<double>();
        public IGeometry Geometry { get; set; }
    }
}
