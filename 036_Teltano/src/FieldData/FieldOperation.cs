/*
 * Data model for one recorded field operation: client, farm and field names, operation name, date,
 * implement width, and an array of located samples. Each sample carries an optional elevation, a
 * timestamp, a product id and key/value/unit readings.
 */
using System;
using System.Collections.Generic;

namespace Teltano.FieldData
{
    public class FieldOperation
    {
        public string CLIENT { get; set; }
        public string FARM { get; set; }
        public string FIELD { get; set; }

        public string OP_NAME { get; set; }
        public DateTime OP_DATE { get; set; }
        public double IMPL_WIDTH { get; set; }

        public SpatialValue[] SpatiaData { get; set; }
    }

    public class MeterValue
    {
        public string key { get; set; }
        public string value { get; set; }
        public string unit { get; set; }
    }
    public struct SpatialValue
    {
        public double latitude { get; set; }
        public double longitude { get; set; }
        public double? elevation { get; set; }
        public DateTime timeStamp { get; set; }
        public string productId { get; set; }
        public List<MeterValue> atts { get; set; }
    }
}
