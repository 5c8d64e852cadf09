// Helper of the stand-in (not a host type): value conversion to a field's type.
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>Turns a value into the kind a field keeps (DBNull for no value), as a row's Value does on set.</summary>
    public static class RowValues
    {
        public static object ToFieldType(IField field, object value)
        {
            if (value == null || value is DBNull) return DBNull.Value;
            if (value is string s && s.Length == 0 && field.Type != esriFieldType.esriFieldTypeString) return DBNull.Value;
            try
            {
                switch (field.Type)
                {
                    case esriFieldType.esriFieldTypeSmallInteger: return Convert.ToInt16(Num(value), CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeInteger:
                    case esriFieldType.esriFieldTypeOID: return Convert.ToInt32(Num(value), CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeSingle: return Convert.ToSingle(Num(value), CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeDouble: return Convert.ToDouble(Num(value), CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeDate: return value is DateTime ? value : Convert.ToDateTime(value, CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeString:
                    case esriFieldType.esriFieldTypeGUID:
                    case esriFieldType.esriFieldTypeGlobalID: return Convert.ToString(value, CultureInfo.InvariantCulture);
                    case esriFieldType.esriFieldTypeGeometry:
                        if (!(value is IGeometry)) throw new InvalidCastException();
                        return value;
                }
                return value;
            }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
            {
                throw new COMException("The value type is incompatible with the field type of " + field.Name + ".", unchecked((int)0x80040952));
            }
        }
        private static object Num(object v)
        {
            if (v is bool b) return b ? 1 : 0;
            if (v is string s)
            {
                double d;
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out d)) return d;
            }
            return v;
        }
    }
}
