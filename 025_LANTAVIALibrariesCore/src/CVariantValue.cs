/*
 * Holds one value together with the TypeCode it is meant to have, and routes everything that comes
 * in or goes out through the single static Convert routine. SetConvertValue and the constructors
 * write through it, the GetValue and GetConvertValue readers convert the stored value into the
 * requested type through it, and ToString reuses it with String as target. Equality and hashing
 * compare numbers by amount across numeric types, while other values must share the data type. A
 * null stored value means empty, whatever the data type.
 */
using System;
using System.Globalization;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// A value of a given data type (TypeCode) that may be empty. Values given in another type
  /// are converted to the data type; text is read in the invariant culture.
  /// </summary>
  [Serializable]
  public class CVariantValue
  {
    #region enums
    public enum eCompare
    {
      cvLess = -1,
      cvEqual = 0,
      cvGreater = 1,
      cvUnequal = 2
    }
    public enum eOverwrite
    {
      cvNone = 0,
      cvOnlyEmpty,
      cvIfPossible,
      cvAll
    }
    /// <summary>
    /// The result of a conversion. The failure has the value 0.
    /// </summary>
    public enum eConvertValue
    {
      /// <summary>
      /// Aliased names share a value and compare equal with ==; Convert and SetConvertValue return
      /// only cvMismatching, Ok and cvEmpty, while Error_PotRaw (3) stands alone.
      /// </summary>
      cvMismatching = 0,
      ConvertFailed = cvMismatching,
      CANT_CONVERT = cvMismatching,
      conv_error = cvMismatching,
      Failed = cvMismatching,
      Ok = 1,
      Error_Ok = Ok,
      cvEmpty = 2,
      InvalidValue = cvEmpty,
      Error_PotRaw = 3
    }
    #endregion

    #region Members
    /// <summary>
    /// Fixed by the constructor or, while still Empty, by the first non-null value SetConvertValue
    /// stores; Empty and Object targets keep values unconverted.
    /// </summary>
    protected TypeCode m_DataType = TypeCode.Empty;
    /// <summary>
    /// Null means empty; otherwise it holds the result of a successful Convert into m_DataType.
    /// </summary>
    protected object m_Value = null;
    #endregion

    #region ctor
    public CVariantValue(TypeCode dataType)
    {
      m_DataType = dataType;
    }
    /// <summary>
    /// The conversion result is dropped: text that does not read, such as "abc" for Int32, leaves
    /// the value empty, while " 42 " is trimmed and stored as 42.
    /// </summary>
    public CVariantValue(string value, TypeCode dataType)
    {
      m_DataType = dataType;
      SetConvertValue(value);
    }
    #endregion

    #region static
    /// <summary>
    /// Each read builds a new instance, so a caller changing the returned value cannot alter what
    /// later readers get.
    /// </summary>
    public static CVariantValue Empty
    {
      get { return new CVariantValue(TypeCode.Empty); }
    }
    public static CVariantValue True
    {
      get { CVariantValue value = new CVariantValue(TypeCode.Boolean); value.SetValue(true); return value; }
    }
    public static CVariantValue False
    {
      get { CVariantValue value = new CVariantValue(TypeCode.Boolean); value.SetValue(false); return value; }
    }

    public static bool IsFloatingType(TypeCode dataType)
    {
      return (dataType == TypeCode.Double) || (dataType == TypeCode.Single);
    }
    protected static bool IsNumericType(TypeCode dataType)
    {
      // TypeCode numbers SByte through Decimal contiguously, so the range takes every integer
      // type, Single, Double and Decimal but not Boolean or Char.
      return (dataType >= TypeCode.SByte) && (dataType <= TypeCode.Decimal);
    }
    public static bool IsNaN(CVariantValue value)
    {
      double dbl = 0;
      // Only Double and Single values can be NaN here; GetFloating refuses other types, so a
      // Decimal or the text "NaN" stored as String yields false.
      return (value != null) && value.GetFloating(ref dbl) && double.IsNaN(dbl);
    }
    public static bool IsInfinity(CVariantValue value)
    {
      double dbl = 0;
      return (value != null) && value.GetFloating(ref dbl) && double.IsInfinity(dbl);
    }
    /// <summary>
    /// True for no value, an empty value or a floating value that is not a number.
    /// </summary>
    public static bool IsUndefined(CVariantValue value)
    {
      return (value == null) || value.IsEmpty || IsNaN(value);
    }
    /// <summary>
    /// The TypeCode named by the text ("Double", "int32", ...); Empty for an unknown name.
    /// </summary>
    public static TypeCode StringToType(string typeName)
    {
      if (string.IsNullOrEmpty(typeName))
        return TypeCode.Empty;
      try
      {
        // Case is ignored and spaces are trimmed, so " int32 " gives Int32; an unknown name throws
        // ArgumentException, caught below.
        return (TypeCode)Enum.Parse(typeof(TypeCode), typeName.Trim(), true);
      }
      catch (ArgumentException)
      {
      }
      return TypeCode.Empty;
    }
    /// <summary>
    /// The type that the text reads as: Int32 for an integer, Double for another number,
    /// String for other text and Empty for no text.
    /// </summary>
    public static TypeCode TypeToParse(string text)
    {
      if (string.IsNullOrEmpty(text))
        return TypeCode.Empty;
      int intValue = 0;
      // Integer is tried first, so "42" gives Int32; "1e3" and "3000000000" fail it (exponent,
      // overflow) and read as Double.
      if (int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out intValue))
        return TypeCode.Int32;
      double dblValue = 0;
      if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out dblValue))
        return TypeCode.Double;
      return TypeCode.String;
    }
    /// <summary>
    /// The text read as a value of the data type; an empty value of that type when it does not read.
    /// </summary>
    public static CVariantValue TryParse(string text, TypeCode dataType)
    {
      CVariantValue value = new CVariantValue(dataType);
      // With an Empty dataType the text fixes the type to String, so TryParse("12",
      // TypeCode.Empty) holds the string "12", not a number.
      if (value.SetConvertValue(text) != eConvertValue.Ok)
        value.m_Value = null;
      return value;
    }
    #endregion

    #region Property
    public TypeCode DataType
    {
      get { return m_DataType; }
    }
    public bool IsEmpty
    {
      get { return m_Value == null; }
    }
    #endregion

    #region Conversion
    /// <summary>
    /// Converts a value to the data type. Text is read in the invariant culture; a number
    /// that does not fit the type does not convert.
    /// </summary>
    protected static eConvertValue Convert(object source, TypeCode dataType, out object result)
    {
      result = null;
      // Null, DBNull and an empty CVariantValue all report cvEmpty with a null result.
      if ((source == null) || (source is DBNull))
        return eConvertValue.cvEmpty;
      if (source is CVariantValue)
      {
        CVariantValue variant = (CVariantValue)source;
        if (variant.IsEmpty)
          return eConvertValue.cvEmpty;
        source = variant.m_Value;
      }

      // Empty and Object targets accept the source as is, including objects that are not
      // IConvertible.
      if ((dataType == TypeCode.Empty) || (dataType == TypeCode.Object))
      {
        result = source;
        return eConvertValue.Ok;
      }
      if (dataType == TypeCode.DBNull)
        return eConvertValue.cvMismatching;
      if (!(source is IConvertible))
        return eConvertValue.cvMismatching;

      try
      {
        if (dataType == TypeCode.String)
        {
          // Floating values use the round-trip "R" format so reading the text back yields the same
          // number; everything else goes through the invariant culture, so true gives "True".
          if (source is double)
            result = ((double)source).ToString("R", CultureInfo.InvariantCulture);
          else if (source is float)
            result = ((float)source).ToString("R", CultureInfo.InvariantCulture);
          else
            result = System.Convert.ToString(source, CultureInfo.InvariantCulture);
          return eConvertValue.Ok;
        }

        string text = source as string;
        if (text != null)
        {
          // The trimmed copy feeds only the Boolean and numeric parses below; other targets such
          // as DateTime reach ChangeType with the original source.
          text = text.Trim();
          // Boolean first accepts "true" or "false" in any case; other text falls into the numeric
          // parse, so "1" becomes true and "0" false.
          if (dataType == TypeCode.Boolean)
          {
            bool flag = false;
            if (bool.TryParse(text, out flag))
            {
              result = flag;
              return eConvertValue.Ok;
            }
          }
          if (IsNumericType(dataType) || (dataType == TypeCode.Boolean))
          {
            double number = 0;
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
              return eConvertValue.cvMismatching;
            // Single and Double take the parsed double directly; ChangeType narrows it for Single.
            if (IsFloatingType(dataType))
            {
              result = System.Convert.ChangeType(number, dataType, CultureInfo.InvariantCulture);
              return eConvertValue.Ok;
            }
            // Integral, Decimal and Boolean targets go through decimal when the text fits it,
            // keeping digits a double would lose: "9007199254740993" to Int64 stays exact, and
            // "12.7" to Int32 rounds to 13.
            decimal exact = 0;
            // Text beyond the decimal range, such as "1e30", falls back to the double, which then
            // overflows for integral and Decimal targets and fails the conversion.
            if (decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out exact))
              source = exact;
            else
              source = number;
          }
        }

        // Non-text sources convert by ChangeType: Double 2.5 to Int32 gives 2 (halves round to
        // even), and Int32 300 to Byte overflows.
        result = System.Convert.ChangeType(source, dataType, CultureInfo.InvariantCulture);
        return eConvertValue.Ok;
      }
      catch (FormatException)
      {
      }
      catch (InvalidCastException)
      {
      }
      catch (OverflowException)
      {
      }
      // Format, cast and overflow failures all end here as cvMismatching with a null result; other
      // exceptions are not caught.
      result = null;
      return eConvertValue.cvMismatching;
    }

    /// <summary>
    /// Sets the value converted to the data type (a value without data type takes the
    /// value's type). The value stays unchanged when the conversion fails.
    /// </summary>
    public eConvertValue SetConvertValue(object value)
    {
      TypeCode dataType = m_DataType;
      object source = (value is CVariantValue) ? ((CVariantValue)value).m_Value : value;
      // A still untyped value takes the type of what is stored, e.g. SetConvertValue(5) makes it
      // Int32, and a CVariantValue argument passes on the runtime type of its inner value.
      if ((dataType == TypeCode.Empty) && (source != null))
        dataType = Type.GetTypeCode(source.GetType());

      object result = null;
      eConvertValue ret = Convert(value, dataType, out result);
      // cvEmpty clears the value but keeps the data type; a mismatch changes nothing, so the
      // previous value survives a failed set.
      if (ret == eConvertValue.cvEmpty)
        m_Value = null;
      else if (ret == eConvertValue.Ok)
      {
        m_DataType = dataType;
        m_Value = result;
      }
      return ret;
    }
    private eConvertValue GetConvertValue(TypeCode dataType, out object result)
    {
      // Passing this lets Convert unwrap the stored value and report cvEmpty when there is none.
      return Convert(this, dataType, out result);
    }
    private bool GetFloating(ref double value)
    {
      if (IsEmpty || !IsFloatingType(m_DataType))
        return false;
      value = System.Convert.ToDouble(m_Value, CultureInfo.InvariantCulture);
      return true;
    }

    public eConvertValue GetConvertValue(ref int value)
    {
      object result;
      eConvertValue ret = GetConvertValue(TypeCode.Int32, out result);
      // The ref argument is written only on Ok, so its incoming value serves as default when the
      // value is empty or does not fit, such as Int64 5000000000.
      if (ret == eConvertValue.Ok)
        value = (int)result;
      return ret;
    }
    public eConvertValue GetConvertValue(ref long value)
    {
      object result;
      eConvertValue ret = GetConvertValue(TypeCode.Int64, out result);
      if (ret == eConvertValue.Ok)
        value = (long)result;
      return ret;
    }
    public eConvertValue GetConvertValue(ref double value)
    {
      object result;
      eConvertValue ret = GetConvertValue(TypeCode.Double, out result);
      if (ret == eConvertValue.Ok)
        value = (double)result;
      return ret;
    }
    public eConvertValue GetConvertValue(ref object value)
    {
      object result;
      // Object as target hands back the stored object itself, unconverted.
      eConvertValue ret = GetConvertValue(TypeCode.Object, out result);
      if (ret == eConvertValue.Ok)
        value = result;
      return ret;
    }

    public bool GetValue(ref bool value)
    {
      object result;
      // Text other than true, false or a number, such as "yes", fails; numbers convert by nonzero,
      // so Int32 0 gives false.
      if (GetConvertValue(TypeCode.Boolean, out result) != eConvertValue.Ok)
        return false;
      value = (bool)result;
      return true;
    }
    public bool GetValue(ref byte value)
    {
      object result;
      if (GetConvertValue(TypeCode.Byte, out result) != eConvertValue.Ok)
        return false;
      value = (byte)result;
      return true;
    }
    public bool GetValue(ref int value)
    {
      return GetConvertValue(ref value) == eConvertValue.Ok;
    }
    public bool GetValue(ref double value)
    {
      return GetConvertValue(ref value) == eConvertValue.Ok;
    }
    public bool GetValue(ref string value)
    {
      object result;
      if (GetConvertValue(TypeCode.String, out result) != eConvertValue.Ok)
        return false;
      value = (string)result;
      return true;
    }
    public bool GetValue(ref object value)
    {
      return GetConvertValue(ref value) == eConvertValue.Ok;
    }

    public bool SetValue(bool value)
    {
      return SetConvertValue(value) == eConvertValue.Ok;
    }
    #endregion

    #region operator
    public static bool operator ==(CVariantValue value1, CVariantValue value2)
    {
      // ReferenceEquals avoids re-entering this overloaded operator; two nulls are equal, one null
      // is not.
      if (ReferenceEquals(value1, value2))
        return true;
      if (ReferenceEquals(value1, null) || ReferenceEquals(value2, null))
        return false;
      return value1.Equals(value2);
    }
    public static bool operator !=(CVariantValue value1, CVariantValue value2)
    {
      return !(value1 == value2);
    }
    /// <summary>
    /// Equal are two empty values, numbers of equal amount and other values of one type that equal.
    /// </summary>
    public override bool Equals(object obj)
    {
      CVariantValue other = obj as CVariantValue;
      if (ReferenceEquals(other, null))
        return false;
      if (IsEmpty || other.IsEmpty)
        return IsEmpty && other.IsEmpty;
      // Numbers compare by amount across types: Int32 5 equals Double 5.0 through double, while
      // two non-floating numbers use decimal, so Int64 9007199254740993 and 9007199254740992 stay
      // unequal.
      if (IsNumericType(m_DataType) && IsNumericType(other.m_DataType))
      {
        if (IsFloatingType(m_DataType) || IsFloatingType(other.m_DataType))
          return System.Convert.ToDouble(m_Value, CultureInfo.InvariantCulture)
            == System.Convert.ToDouble(other.m_Value, CultureInfo.InvariantCulture);
        return System.Convert.ToDecimal(m_Value, CultureInfo.InvariantCulture)
          == System.Convert.ToDecimal(other.m_Value, CultureInfo.InvariantCulture);
      }
      // Non-numeric values need the same data type, so String "5" differs from Int32 5 and Boolean
      // true from Int32 1.
      if (m_DataType != other.m_DataType)
        return false;
      return m_Value.Equals(other.m_Value);
    }
    public override int GetHashCode()
    {
      if (IsEmpty)
        return 0;
      // Numbers hash as their double so that values Equals treats as equal across types, like
      // Int32 5 and Double 5.0, hash alike.
      if (IsNumericType(m_DataType))
        return System.Convert.ToDouble(m_Value, CultureInfo.InvariantCulture).GetHashCode();
      return m_Value.GetHashCode();
    }
    #endregion

    /// <summary>
    /// The value as text in the invariant culture; empty text for an empty value.
    /// </summary>
    public override string ToString()
    {
      object result;
      // An empty value yields cvEmpty and so empty text; a non-IConvertible object under Object
      // type also fails the String conversion and gives empty text.
      if (GetConvertValue(TypeCode.String, out result) != eConvertValue.Ok)
        return string.Empty;
      return (string)result;
    }
  }
}
