/*
 * Process values add to the variant value three things: a precision, a reference unit and a unit
 * table. Constructors either hand their input to SetConvertValue for a declared data type, or take
 * the data type from the object they are given. The static Compare gives the order behind the
 * relational operators, Min, Max, the comparer and CompareInterval, while == is left to
 * CVariantValue. Unit work goes from GetUnitValue to CProcessUnitTable.Convert, which passes
 * through the table's base unit. CXMLUnitTable fills such a table from an XML file.
 */
using System;
using System.Collections;
using System.Globalization;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>
    /// The value of a process tag: a variant value with an order, a precision and a
    /// reference unit that can be converted by a unit table.
    /// </summary>
    [Serializable]
    public class CProcessValue : CVariantValue, IComparable
    {
        /// <summary>
        /// Read as whole digits by ToPrecisionString, so 2.7 acts as 2; zero or less means nothing
        /// is cut.
        /// </summary>
        private double m_Precision = 0;
        /// <summary>
        /// The unit the stored number is expressed in; GetUnitValue and ChangeRefUnit convert away
        /// from it.
        /// </summary>
        private string m_RefUnit = string.Empty;
        /// <summary>
        /// The table is not serialized, so a deserialized value has no table and GetUnitValue fails
        /// for any unit other than RefUnit.
        /// </summary>
        [NonSerialized]
        private CProcessUnitTable m_UnitTable = null;

        #region ctor
        public CProcessValue(TypeCode dataType)
            : base(dataType)
        {
        }

        /// <summary>
        /// The result code of SetConvertValue is ignored here, unlike in Parse, so bad text does
        /// not throw.
        /// </summary>
        public CProcessValue(string value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
        }

        public CProcessValue(long value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
        }

        public CProcessValue(double value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
        }

        public CProcessValue(byte value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
        }

        public CProcessValue(object value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
        }

        /// <summary>
        /// SetConvertValue runs even for a null source; precision, unit and table are copied only
        /// from a non-null one.
        /// </summary>
        public CProcessValue(CProcessValue value, TypeCode dataType)
            : base(dataType)
        {
            SetConvertValue(value);
            if (value != null)
                CopyProperties(value);
        }

        /// <summary>
        /// Adopts the type of its argument: a process value lends its type, raw value and
        /// properties without conversion; a variant lends its type and is converted; any other
        /// object gives its runtime type code, e.g. a boxed 3.5 becomes Double. Null and DBNull
        /// leave the value Empty.
        /// </summary>
        public CProcessValue(object value)
            : base(TypeCode.Empty)
        {
            CProcessValue prcValue = value as CProcessValue;
            if (prcValue != null)
            {
                m_DataType = prcValue.m_DataType;
                m_Value = prcValue.m_Value;
                CopyProperties(prcValue);
                return;
            }
            CVariantValue variant = value as CVariantValue;
            if (variant != null)
            {
                m_DataType = variant.DataType;
                SetConvertValue(variant);
                return;
            }
            if ((value != null) && !(value is DBNull))
            {
                m_DataType = Type.GetTypeCode(value.GetType());
                m_Value = value;
            }
        }

        /// <summary>
        /// Goes through the object constructor, so the type becomes Double.
        /// </summary>
        public CProcessValue(double value)
            : this((object)value)
        {
        }

        /// <summary>
        /// Likewise the type becomes Int32.
        /// </summary>
        public CProcessValue(int value)
            : this((object)value)
        {
        }

        /// <summary>
        /// The text is stored as it is, with no conversion, even when it is null.
        /// </summary>
        public CProcessValue(string value)
            : base(TypeCode.String)
        {
            m_Value = value;
        }

        public CProcessValue(CVariantValue value)
            : this((object)value)
        {
        }

        /// <summary>
        /// Takes the first branch of the object constructor, so the new value holds the same
        /// m_Value object and shares the unit table.
        /// </summary>
        public CProcessValue(CProcessValue value)
            : this((object)value)
        {
        }
        #endregion

        /// <summary>
        /// The unit table is shared by reference, not duplicated.
        /// </summary>
        private void CopyProperties(CProcessValue value)
        {
            m_Precision = value.m_Precision;
            m_RefUnit = value.m_RefUnit;
            m_UnitTable = value.m_UnitTable;
        }

        #region static
        public static new CProcessValue Empty
        {
            // A new instance each call, so a caller may change it freely.
            get { return new CProcessValue(TypeCode.Empty); }
        }

        /// <summary>The smallest value of the data type; empty for a type without order.</summary>
        public static CProcessValue MinValue(TypeCode dataType)
        {
            // For a type with no case in RawMinValue the null result makes the object constructor
            // return an Empty value.
            return new CProcessValue(RawMinValue(dataType));
        }

        private static object RawMinValue(TypeCode dataType)
        {
            switch (dataType)
            {
                case TypeCode.Boolean: return false;
                case TypeCode.Char: return char.MinValue;
                case TypeCode.SByte: return sbyte.MinValue;
                case TypeCode.Byte: return byte.MinValue;
                case TypeCode.Int16: return short.MinValue;
                case TypeCode.UInt16: return ushort.MinValue;
                case TypeCode.Int32: return int.MinValue;
                case TypeCode.UInt32: return uint.MinValue;
                case TypeCode.Int64: return long.MinValue;
                case TypeCode.UInt64: return ulong.MinValue;
                case TypeCode.Single: return float.MinValue;
                case TypeCode.Double: return double.MinValue;
                case TypeCode.Decimal: return decimal.MinValue;
                case TypeCode.DateTime: return DateTime.MinValue;
                // Text bounds are one-character texts of the lowest and highest char, matching the
                // ordinal order Compare uses for texts.
                case TypeCode.String: return char.MinValue.ToString();
            }
            return null;
        }

        /// <summary>The largest value of the data type; empty for a type without order.</summary>
        public static CProcessValue MaxValue(TypeCode dataType)
        {
            return new CProcessValue(RawMaxValue(dataType));
        }

        private static object RawMaxValue(TypeCode dataType)
        {
            switch (dataType)
            {
                case TypeCode.Boolean: return true;
                case TypeCode.Char: return char.MaxValue;
                case TypeCode.SByte: return sbyte.MaxValue;
                case TypeCode.Byte: return byte.MaxValue;
                case TypeCode.Int16: return short.MaxValue;
                case TypeCode.UInt16: return ushort.MaxValue;
                case TypeCode.Int32: return int.MaxValue;
                case TypeCode.UInt32: return uint.MaxValue;
                case TypeCode.Int64: return long.MaxValue;
                case TypeCode.UInt64: return ulong.MaxValue;
                case TypeCode.Single: return float.MaxValue;
                case TypeCode.Double: return double.MaxValue;
                case TypeCode.Decimal: return decimal.MaxValue;
                case TypeCode.DateTime: return DateTime.MaxValue;
                case TypeCode.String: return char.MaxValue.ToString();
            }
            return null;
        }

        public static CProcessValue Min(CProcessValue value1, CProcessValue value2)
        {
            // On a tie the first argument is returned; Max below does the same.
            return (Compare(value1, value2) <= 0) ? value1 : value2;
        }

        public static CProcessValue Max(CProcessValue value1, CProcessValue value2)
        {
            return (Compare(value1, value2) >= 0) ? value1 : value2;
        }

        /// <summary>
        /// Reads the text as a value of the data type; throws a FormatException when it does not read.
        /// </summary>
        public static CProcessValue Parse(string text, TypeCode dataType)
        {
            CProcessValue value = new CProcessValue(dataType);
            // Any result but Ok throws, so a returned value always holds the converted text.
            if (value.SetConvertValue(text) != eConvertValue.Ok)
                throw new FormatException(string.Format("'{0}' is no value of type {1}", text, dataType));
            return value;
        }

        /// <summary>
        /// Reads the text as a value of the data type; an empty value when it does not read.
        /// </summary>
        public static new CProcessValue TryParse(string text, TypeCode dataType)
        {
            CProcessValue value = new CProcessValue(dataType);
            if (value.SetConvertValue(text) != eConvertValue.Ok)
                value.m_Value = null;
            return value;
        }

        /// <summary>
        /// Orders two values: empty values first, numbers by amount, text ordinal,
        /// otherwise by the value's own order.
        /// </summary>
        public static int Compare(CProcessValue value1, CProcessValue value2)
        {
            // Null counts as empty and empties sort first: empty against 5 gives 0 - 1 = -1, 5
            // against empty gives 1, two empties give 0.
            bool empty1 = ReferenceEquals(value1, null) || value1.IsEmpty;
            bool empty2 = ReferenceEquals(value2, null) || value2.IsEmpty;
            if (empty1 || empty2)
                return (empty1 ? 0 : 1) - (empty2 ? 0 : 1);

            double dbl1 = 0, dbl2 = 0;
            // Both values must have numeric data types; Int32 3 against Double 2.5 compares 3.0
            // with 2.5 and gives 1.
            if (value1.GetNumber(ref dbl1) && value2.GetNumber(ref dbl2))
                return dbl1.CompareTo(dbl2);

            // Once either side is text, both are compared as ordinal text, so "10" sorts before
            // "9" and a number against a text is compared by its text.
            if ((value1.m_DataType == TypeCode.String) || (value2.m_DataType == TypeCode.String))
                return string.CompareOrdinal(value1.ToString(), value2.ToString());

            // Own order only for two values of the same runtime type, e.g. two DateTimes; mixed
            // types fall back to text.
            IComparable comparable = value1.m_Value as IComparable;
            if ((comparable != null) && (value1.m_Value.GetType() == value2.m_Value.GetType()))
                return comparable.CompareTo(value2.m_Value);

            return string.CompareOrdinal(value1.ToString(), value2.ToString());
        }
        #endregion

        #region operator
        public static bool operator ==(CProcessValue value1, CProcessValue value2)
        {
            // Equality is whatever CVariantValue defines; precision, unit and table play no part
            // in it.
            return (CVariantValue)value1 == (CVariantValue)value2;
        }

        public static bool operator !=(CProcessValue value1, CProcessValue value2)
        {
            return !(value1 == value2);
        }

        public static bool operator <(CProcessValue value1, CProcessValue value2)
        {
            return Compare(value1, value2) < 0;
        }

        public static bool operator <=(CProcessValue value1, CProcessValue value2)
        {
            return Compare(value1, value2) <= 0;
        }

        public static bool operator >(CProcessValue value1, CProcessValue value2)
        {
            return Compare(value1, value2) > 0;
        }

        public static bool operator >=(CProcessValue value1, CProcessValue value2)
        {
            return Compare(value1, value2) >= 0;
        }

        public override bool Equals(object obj)
        {
            return base.Equals(obj);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        int IComparable.CompareTo(object obj)
        {
            // An argument that is not a process value becomes null and so counts as empty.
            return Compare(this, obj as CProcessValue);
        }
        #endregion

        #region Property
        /// <summary>
        /// Digits of the value: decimals of a floating value, the maximal length of a text; 0 = unlimited.
        /// </summary>
        public double Precision
        {
            get { return m_Precision; }
            set { m_Precision = value; }
        }

        public string RefUnit
        {
            get { return m_RefUnit; }
        }

        public bool IsNull
        {
            get
            {
                // Zero of any numeric type, false, empty text and an empty value count as null;
                // other values, such as a DateTime, never do.
                if (IsEmpty)
                    return true;
                double dbl = 0;
                if (GetNumber(ref dbl))
                    return dbl == 0;
                if (m_Value is bool)
                    return !(bool)m_Value;
                if (m_Value is string)
                    return ((string)m_Value).Length == 0;
                return false;
            }
        }

        public bool IsString
        {
            get { return m_DataType == TypeCode.String; }
        }

        /// <summary>A value that is neither "not a number" nor infinite.</summary>
        public bool IsValid
        {
            get { return !IsNaN(this) && !IsInfinity(this); }
        }

        /// <summary>The bare value (without precision and unit), for comparisons.</summary>
        public CProcessValue RawValue
        {
            get
            {
                // Built from the type code alone, so precision is 0, the unit empty and there is
                // no table.
                CProcessValue value = new CProcessValue(m_DataType);
                value.m_Value = m_Value;
                return value;
            }
        }
        #endregion

        private bool GetNumber(ref double value)
        {
            // The number is taken with the invariant culture, and only for numeric data types.
            if (IsEmpty || !IsNumericType(m_DataType))
                return false;
            value = System.Convert.ToDouble(m_Value, CultureInfo.InvariantCulture);
            return true;
        }

        public CProcessValue Clone()
        {
            return new CProcessValue(this);
        }

        #region compare
        /// <summary>
        /// Compares with a value; numbers within the interval count as equal.
        /// </summary>
        public eCompare CompareInterval(CProcessValue value, CValueInterval interval)
        {
            // The interval is checked first, so values within tolerance are equal even though
            // Compare would order them.
            if (IsInInterval(value, interval))
                return eCompare.cvEqual;
            if (IsEmpty || ReferenceEquals(value, null) || value.IsEmpty)
                return eCompare.cvUnequal;
            int cmp = Compare(this, value);
            // Compare finding no order is not enough for cvEqual; the base equality must hold too,
            // otherwise the result is cvUnequal.
            if (cmp == 0)
                return (this == value) ? eCompare.cvEqual : eCompare.cvUnequal;
            return (cmp < 0) ? eCompare.cvLess : eCompare.cvGreater;
        }

        public bool IsInInterval(CProcessValue value, CValueInterval interval)
        {
            if (this == value)
                return true;
            if (ReferenceEquals(value, null) || (interval == null))
                return false;
            double dbl1 = 0, dbl2 = 0;
            // Only two numbers can fall within an interval; texts and other types match only
            // through ==.
            if (GetNumber(ref dbl1) && value.GetNumber(ref dbl2))
                return interval.IsInInterval(dbl1, dbl2);
            return false;
        }
        #endregion

        #region set
        /// <summary>Sets the null value of the data type (0, false, empty text).</summary>
        public void SetNull()
        {
            // Types without a usable null value are cleared, text becomes empty and a date takes
            // DateTime.MinValue.
            switch (m_DataType)
            {
                case TypeCode.Empty:
                case TypeCode.Object:
                case TypeCode.DBNull:
                    m_Value = null;
                    return;
                case TypeCode.String:
                    m_Value = string.Empty;
                    return;
                case TypeCode.DateTime:
                    m_Value = DateTime.MinValue;
                    return;
            }
            // Every remaining type receives 0 through conversion.
            SetConvertValue(0);
        }

        /// <summary>Combines the value bitwise with another (integer types).</summary>
        public void Or(CProcessValue value)
        {
            // An empty argument changes nothing; an empty own value takes the argument through
            // conversion.
            if (ReferenceEquals(value, null) || value.IsEmpty)
                return;
            if (IsEmpty)
            {
                SetConvertValue(value);
                return;
            }
            if (m_DataType == TypeCode.Boolean)
            {
                // Booleans are joined directly with the flag read from the other value.
                bool flag = false;
                value.GetValue(ref flag);
                m_Value = (bool)m_Value | flag;
                return;
            }
            // Other types are joined as longs, e.g. 5 | 3 = 7; if either value does not convert,
            // the value stays as it is.
            long bits1 = 0, bits2 = 0;
            if ((GetConvertValue(ref bits1) == eConvertValue.Ok) && (value.GetConvertValue(ref bits2) == eConvertValue.Ok))
                SetConvertValue(bits1 | bits2);
        }

        /// <summary>Takes the other value if it is larger.</summary>
        public void Max(CProcessValue value)
        {
            if (ReferenceEquals(value, null) || value.IsEmpty)
                return;
            // The argument is first converted into the own type, or kept in its own type when this
            // value's type is Empty; a failed conversion changes nothing.
            CProcessValue converted = new CProcessValue(m_DataType == TypeCode.Empty ? value.DataType : m_DataType);
            if (converted.SetConvertValue(value) != eConvertValue.Ok)
                return;
            if (IsEmpty || (Compare(this, converted) < 0))
            {
                m_DataType = converted.m_DataType;
                m_Value = converted.m_Value;
            }
        }

        /// <summary>
        /// Picks the bit at the offset out of the value and returns it as a value of the data type.
        /// </summary>
        public CProcessValue PleaseABit(short bit, TypeCode dataType)
        {
            long bits = 0;
            // A value that does not convert to a long yields an empty value of the requested type.
            if (GetConvertValue(ref bits) != eConvertValue.Ok)
                return new CProcessValue(dataType);
            // Example: bits 10 (binary 1010) and bit 1 give (10 >> 1) & 1 = 1. As with any long
            // shift, only the low six bits of the offset count.
            long bitValue = (bits >> bit) & 1;
            if (dataType == TypeCode.Boolean)
                return new CProcessValue(bitValue != 0, dataType);
            return new CProcessValue(bitValue, dataType);
        }
        #endregion

        #region units
        public void SetRefUnit(string unit)
        {
            // Null is kept as empty text.
            m_RefUnit = (unit == null) ? string.Empty : unit;
        }

        /// <summary>
        /// Only sets table and unit; the stored number is not converted.
        /// </summary>
        public void SetUnitTable(CProcessUnitTable table, string refUnit)
        {
            m_UnitTable = table;
            SetRefUnit(refUnit);
        }

        /// <summary>
        /// Changes the reference unit; with a unit table holding both units the value is converted.
        /// </summary>
        public void ChangeRefUnit(string unit)
        {
            if (unit == null)
                unit = string.Empty;
            CProcessValue converted = null;
            // When no conversion is possible the unit is still renamed and the number kept.
            // Example: with cm gain 100 and m gain 1, 100 cm becomes (100 - 0) / 100 = 1, then 1 *
            // 1 + 0 = 1 m.
            if (!IsEmpty && (unit != m_RefUnit) && GetUnitValue(unit, ref converted))
            {
                m_DataType = converted.m_DataType;
                m_Value = converted.m_Value;
            }
            m_RefUnit = unit;
        }

        /// <summary>
        /// Converts the value from the reference unit into the given unit using the unit table.
        /// </summary>
        public bool GetUnitValue(string unit, ref CProcessValue value)
        {
            if (unit == m_RefUnit)
            {
                // The same unit needs no table: a copy with all properties is returned.
                value = Clone();
                return true;
            }
            // Without a table or without a numeric value, other units cannot be reached.
            if ((m_UnitTable == null) || IsEmpty)
                return false;
            double number = 0;
            if (!GetNumber(ref number))
                return false;
            double converted = 0;
            if (!m_UnitTable.Convert(number, m_RefUnit, unit, ref converted))
                return false;
            value = new CProcessValue(m_DataType);
            // Integer types get the rounded result; Math.Round rounds halves to even, so 2.5
            // becomes 2 and 3.5 becomes 4.
            if (value.SetConvertValue(IsFloatingType(m_DataType) ? (object)converted : Math.Round(converted)) != eConvertValue.Ok)
                return false;
            // The result keeps precision and table but carries the target unit.
            value.m_Precision = m_Precision;
            value.m_UnitTable = m_UnitTable;
            value.m_RefUnit = unit;
            return true;
        }
        #endregion

        #region text
        public string GetTypeString()
        {
            return m_DataType.ToString();
        }

        public string ToString(string format)
        {
            if (IsEmpty)
                return string.Empty;
            IFormattable formattable = m_Value as IFormattable;
            // The format is used only for formattable values and always with the invariant
            // culture.
            if ((formattable != null) && !string.IsNullOrEmpty(format))
                return formattable.ToString(format, CultureInfo.InvariantCulture);
            return ToString();
        }

        public string ToString(CultureInfo culture)
        {
            if (IsEmpty)
                return string.Empty;
            // The "R" format keeps every digit the double or float needs, shown in the given
            // culture.
            if (m_Value is double)
                return ((double)m_Value).ToString("R", culture);
            if (m_Value is float)
                return ((float)m_Value).ToString("R", culture);
            return System.Convert.ToString(m_Value, culture);
        }

        /// <summary>The value as text of the current (ANSI) culture.</summary>
        public string ToAnsiString()
        {
            return ToString(CultureInfo.CurrentCulture);
        }

        /// <summary>The value as text cut to its precision (decimals or text length).</summary>
        public string ToPrecisionString()
        {
            // Example: precision 2 shows Double 3.14159 as "3.14", and precision 3 cuts "ABCDEF"
            // to "ABC"; integers and other types are left whole.
            int digits = (int)m_Precision;
            if (IsEmpty || (digits <= 0))
                return ToString();
            if (IsFloatingType(m_DataType))
                return ToString("F" + digits.ToString(CultureInfo.InvariantCulture));
            string text = ToString();
            if ((m_DataType == TypeCode.String) && (text.Length > digits))
                return text.Substring(0, digits);
            return text;
        }
        #endregion
    }

    /// <summary>Orders process values (for sorting ranges).</summary>
    public class CProcessValueCompare : IComparer
    {
        public int Compare(object x, object y)
        {
            // Anything that is not a process value counts as empty and sorts first.
            return CProcessValue.Compare(x as CProcessValue, y as CProcessValue);
        }
    }

    /// <summary>
    /// A table of units of one quantity: each unit with gain and offset to the base unit
    /// (value = base value * gain + offset).
    /// </summary>
    public class CProcessUnitTable
    {
        /// <summary>
        /// Three parallel lists: one index names a unit, its gain and its offset, and Add keeps
        /// them aligned.
        /// </summary>
        protected ArrayList m_Units = new ArrayList();
        protected ArrayList m_Gains = new ArrayList();
        protected ArrayList m_Offsets = new ArrayList();
        /// <summary>
        /// Set only by a loader; Convert does not use it.
        /// </summary>
        protected string m_BaseUnit = string.Empty;

        public int Count
        {
            get { return m_Units.Count; }
        }

        public string BaseUnit
        {
            get { return m_BaseUnit; }
        }

        public void Add(string unit, double gain, double offset)
        {
            // Duplicates are not checked; Find returns the first one.
            m_Units.Add(unit);
            m_Gains.Add(gain);
            m_Offsets.Add(offset);
        }

        public int Find(string unit, bool ignoreCase)
        {
            if (unit == null)
                return -1;
            for (int i = 0; i < m_Units.Count; i++)
            {
                // Compared with the invariant culture, and with or without case as asked.
                if (string.Compare((string)m_Units[i], unit, ignoreCase, CultureInfo.InvariantCulture) == 0)
                    return i;
            }
            return -1;
        }

        public int Find(string unit)
        {
            return Find(unit, false);
        }

        public string GetUnit(int index)
        {
            // ArrayList throws for an index outside the list.
            return (string)m_Units[index];
        }

        public double GetGain(int index)
        {
            return (double)m_Gains[index];
        }

        public double GetOffset(int index)
        {
            return (double)m_Offsets[index];
        }

        /// <summary>Converts a number from one unit of the table into another.</summary>
        public bool Convert(double value, string fromUnit, string toUnit, ref double result)
        {
            // Units are found with case. A zero gain on the source unit is refused because it
            // would divide by zero. Example with C (gain 1, offset 0) and F (gain 1.8, offset 32):
            // 212 F gives (212 - 32) / 1.8 = 100 base, then 100 * 1 + 0 = 100 C.
            int from = Find(fromUnit);
            int to = Find(toUnit);
            if ((from == -1) || (to == -1) || (GetGain(from) == 0))
                return false;
            double baseValue = (value - GetOffset(from)) / GetGain(from);
            result = baseValue * GetGain(to) + GetOffset(to);
            return true;
        }
    }

    /// <summary>
    /// A unit table read from an XML file of unit tables:
    /// &lt;UnitTables&gt;&lt;UnitTable BaseUnit="..."&gt;&lt;Unit Name="..." Gain="..." Offset="..."/&gt;...
    /// LoadUnitTable takes the table that holds the given unit.
    /// </summary>
    public class CXMLUnitTable : CProcessUnitTable
    {
        public bool LoadUnitTable(string fileName, string unit)
        {
            // A missing file gives false; XML that does not parse, or a gain or offset that is no
            // number, throws.
            if (!System.IO.File.Exists(fileName))
                return false;
            System.Xml.XmlDocument document = new System.Xml.XmlDocument();
            document.Load(fileName);
            // Tables are searched anywhere in the document, in document order; each table's units
            // include nested Unit elements.
            foreach (System.Xml.XmlElement table in document.GetElementsByTagName("UnitTable"))
            {
                CXMLUnitTable read = new CXMLUnitTable();
                read.m_BaseUnit = table.GetAttribute("BaseUnit");
                foreach (System.Xml.XmlElement item in table.GetElementsByTagName("Unit"))
                {
                    // An attribute that is absent reads as empty text, so the defaults apply: gain
                    // 1, offset 0.
                    double gain = 1, offset = 0;
                    string text = item.GetAttribute("Gain");
                    if (text != string.Empty)
                        gain = double.Parse(text, CultureInfo.InvariantCulture);
                    text = item.GetAttribute("Offset");
                    if (text != string.Empty)
                        offset = double.Parse(text, CultureInfo.InvariantCulture);
                    read.Add(item.GetAttribute("Name"), gain, offset);
                }
                // The first table that holds the unit, found with case, replaces this table's
                // content; when none holds it the content stays unchanged.
                if (read.Find(unit) != -1)
                {
                    m_Units = read.m_Units;
                    m_Gains = read.m_Gains;
                    m_Offsets = read.m_Offsets;
                    m_BaseUnit = read.m_BaseUnit;
                    return true;
                }
            }
            return false;
        }
    }

    /// <summary>A reference unit within its unit table.</summary>
    public class CProcessUnit
    {
        /// <summary>
        /// Only keeps a table and a unit together; it converts nothing.
        /// </summary>
        private CProcessUnitTable m_UnitTable = null;
        private string m_RefUnit = string.Empty;

        public string RefUnit
        {
            get { return m_RefUnit; }
        }

        public CProcessUnitTable UnitTable
        {
            get { return m_UnitTable; }
        }

        public void SetRefUnit(string unit)
        {
            // Null is kept as empty text, as in CProcessValue.SetRefUnit.
            m_RefUnit = (unit == null) ? string.Empty : unit;
        }

        public void SetUnitTable(CProcessUnitTable table)
        {
            m_UnitTable = table;
        }
    }
}
