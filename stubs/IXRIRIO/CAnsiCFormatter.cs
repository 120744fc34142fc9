// Stand-in for IXRIRIO.CommonTools2.CAnsiCFormatter of the vendor library IXRIRIO, written from
// the project's calls (009 parameter display through the "Edit" formats, 021 ident area,
// 022 bar charts, 024 trend): formatString formats values like ANSI C printf.
//
// A conversion is %[flags][width][.precision][length]type:
// - flags '-' (left-justify), '+' (always a sign), ' ' (space for a plus sign), '#' (alternate
//   form), '0' (pad numbers with zeros); width and precision are numbers or '*' (taken from the
//   arguments); the length modifiers h, hh, l, ll, L, q, j, z, t, I, I32, I64 are read, and h/hh
//   narrow unsigned conversions of negative values as in C;
// - types d i u o x X (integers), f F e E g G (floating point; "nan"/"inf" for those values),
//   c (character), s (text), %% (a percent sign).
// Numbers are written in the invariant culture (decimal point '.'). A numeric conversion of a
// text argument parses the text (invariant culture); an argument that does not fit its
// conversion, or a missing argument, throws a FormatException.

using System;
using System.Globalization;
using System.Numerics;
using System.Text;

namespace IXRIRIO.CommonTools2
{
	/// <summary>
	/// C printf-style formatting.
	/// </summary>
	public class CAnsiCFormatter
	{
		private static readonly CultureInfo m_Invariant = CultureInfo.InvariantCulture;

		/// <summary>
		/// Formats one text value.
		/// </summary>
		public static string formatString(string astrFormat, string astrValue)
		{
			return formatString(astrFormat, new object[] { astrValue });
		}

		/// <summary>
		/// Formats one floating point value.
		/// </summary>
		public static string formatString(string astrFormat, double adValue)
		{
			return formatString(astrFormat, new object[] { adValue });
		}

		/// <summary>
		/// Formats the arguments, one for each conversion (and each '*') of the format.
		/// </summary>
		public static string formatString(string astrFormat, params object[] aArgs)
		{
			if (astrFormat == null)
				return string.Empty;
			if (aArgs == null)
				aArgs = new object[0];

			StringBuilder result = new StringBuilder();
			int nArg = 0;
			int i = 0;
			while (i < astrFormat.Length)
			{
				char c = astrFormat[i++];
				if (c != '%')
				{
					result.Append(c);
					continue;
				}
				if (i >= astrFormat.Length)
				{
					result.Append(c);
					break;
				}
				if (astrFormat[i] == '%')
				{
					result.Append('%');
					i++;
					continue;
				}

				// flags
				bool bLeft = false, bPlus = false, bSpace = false, bAlt = false, bZero = false;
				for (; i < astrFormat.Length; i++)
				{
					char f = astrFormat[i];
					if (f == '-') bLeft = true;
					else if (f == '+') bPlus = true;
					else if (f == ' ') bSpace = true;
					else if (f == '#') bAlt = true;
					else if (f == '0') bZero = true;
					else break;
				}

				// width
				int nWidth = 0;
				if (i < astrFormat.Length && astrFormat[i] == '*')
				{
					nWidth = (int)ToLong(NextArg(aArgs, ref nArg));
					if (nWidth < 0)
					{
						bLeft = true;
						nWidth = -nWidth;
					}
					i++;
				}
				else
					nWidth = ReadNumber(astrFormat, ref i);

				// precision
				int nPrecision = -1;
				if (i < astrFormat.Length && astrFormat[i] == '.')
				{
					i++;
					if (i < astrFormat.Length && astrFormat[i] == '*')
					{
						nPrecision = (int)ToLong(NextArg(aArgs, ref nArg));
						if (nPrecision < 0)
							nPrecision = -1;
						i++;
					}
					else
						nPrecision = ReadNumber(astrFormat, ref i);
				}

				// length
				int nBits = 0;
				if (i < astrFormat.Length)
				{
					if (string.CompareOrdinal(astrFormat, i, "hh", 0, 2) == 0) { nBits = 8; i += 2; }
					else if (string.CompareOrdinal(astrFormat, i, "I64", 0, 3) == 0) { nBits = 64; i += 3; }
					else if (string.CompareOrdinal(astrFormat, i, "I32", 0, 3) == 0) { nBits = 32; i += 3; }
					else if (string.CompareOrdinal(astrFormat, i, "ll", 0, 2) == 0) { nBits = 64; i += 2; }
					else if (astrFormat[i] == 'h') { nBits = 16; i++; }
					else if ("lLqjztI".IndexOf(astrFormat[i]) != -1) { i++; }
				}

				if (i >= astrFormat.Length)
					throw new FormatException("Incomplete conversion in format \"" + astrFormat + "\"");
				char type = astrFormat[i++];

				string strBody;
				string strSign = string.Empty;
				bool bNumeric = true;
				object arg;
				switch (type)
				{
					case 'd':
					case 'i':
						{
							long nValue = ToLong(NextArg(aArgs, ref nArg));
							if (nValue < 0)
								strSign = "-";
							else if (bPlus)
								strSign = "+";
							else if (bSpace)
								strSign = " ";
							strBody = nValue == long.MinValue
								? "9223372036854775808"
								: Math.Abs(nValue).ToString(m_Invariant);
							strBody = IntegerPrecision(strBody, nPrecision);
							break;
						}
					case 'u':
					case 'o':
					case 'x':
					case 'X':
						{
							ulong nValue = ToUnsigned(ToLong(NextArg(aArgs, ref nArg)), nBits);
							if (type == 'u')
								strBody = nValue.ToString(m_Invariant);
							else if (type == 'o')
								strBody = Convert.ToString((long)nValue, 8);
							else
								strBody = nValue.ToString(type == 'x' ? "x" : "X", m_Invariant);
							strBody = IntegerPrecision(strBody, nPrecision);
							if (bAlt && type == 'o' && !strBody.StartsWith("0"))
								strBody = "0" + strBody;
							if (bAlt && nValue != 0 && (type == 'x' || type == 'X'))
								strSign = type == 'x' ? "0x" : "0X";
							break;
						}
					case 'f':
					case 'F':
					case 'e':
					case 'E':
					case 'g':
					case 'G':
						{
							double dValue = ToDouble(NextArg(aArgs, ref nArg));
							if (dValue < 0 || (dValue == 0 && double.IsNegativeInfinity(1 / dValue)))
								strSign = "-";
							else if (bPlus)
								strSign = "+";
							else if (bSpace)
								strSign = " ";
							if (double.IsNaN(dValue) || double.IsInfinity(dValue))
							{
								strBody = double.IsNaN(dValue) ? "nan" : "inf";
								if (char.IsUpper(type))
									strBody = strBody.ToUpperInvariant();
								bZero = false;
								break;
							}
							strBody = FormatFloat(Math.Abs(dValue), type, nPrecision < 0 ? 6 : nPrecision, bAlt);
							break;
						}
					case 'c':
						{
							arg = NextArg(aArgs, ref nArg);
							string strArg = arg as string;
							strBody = strArg != null
								? (strArg.Length > 0 ? strArg.Substring(0, 1) : string.Empty)
								: ((char)ToLong(arg)).ToString();
							bNumeric = false;
							break;
						}
					case 's':
						{
							arg = NextArg(aArgs, ref nArg);
							strBody = arg == null ? "(null)" : Convert.ToString(arg, m_Invariant);
							if (nPrecision >= 0 && strBody.Length > nPrecision)
								strBody = strBody.Substring(0, nPrecision);
							bNumeric = false;
							break;
						}
					default:
						throw new FormatException("Unknown conversion %" + type + " in format \"" + astrFormat + "\"");
				}

				// padding: zeros go between sign and digits, unless left-justified or an integer
				// conversion has a precision
				int nPad = nWidth - strSign.Length - strBody.Length;
				if (nPad <= 0)
					result.Append(strSign).Append(strBody);
				else if (bLeft)
					result.Append(strSign).Append(strBody).Append(' ', nPad);
				else if (bZero && bNumeric && !(nPrecision >= 0 && "diuoxX".IndexOf(type) != -1))
					result.Append(strSign).Append('0', nPad).Append(strBody);
				else
					result.Append(' ', nPad).Append(strSign).Append(strBody);
			}
			return result.ToString();
		}

		private static int ReadNumber(string astrFormat, ref int i)
		{
			int nValue = 0;
			while (i < astrFormat.Length && char.IsDigit(astrFormat[i]))
				nValue = nValue * 10 + (astrFormat[i++] - '0');
			return nValue;
		}

		private static object NextArg(object[] aArgs, ref int nArg)
		{
			if (nArg >= aArgs.Length)
				throw new FormatException("Too few arguments for the format");
			return aArgs[nArg++];
		}

		private static string IntegerPrecision(string astrDigits, int anPrecision)
		{
			if (anPrecision == 0 && astrDigits == "0")
				return string.Empty;
			if (anPrecision > astrDigits.Length)
				return new string('0', anPrecision - astrDigits.Length) + astrDigits;
			return astrDigits;
		}

		private static ulong ToUnsigned(long anValue, int anBits)
		{
			switch (anBits)
			{
				case 8: return (byte)anValue;
				case 16: return (ushort)anValue;
				case 64: return (ulong)anValue;
				default:
					// int-sized as in C, unless the value needs more bits
					return anValue >= int.MinValue && anValue <= uint.MaxValue ? (uint)anValue : (ulong)anValue;
			}
		}

		private static long ToLong(object aArg)
		{
			if (aArg == null)
				throw new FormatException("Missing value for an integer conversion");
			if (aArg is string)
			{
				string strArg = ((string)aArg).Trim();
				long nValue;
				if (long.TryParse(strArg, NumberStyles.Integer, m_Invariant, out nValue))
					return nValue;
				return (long)ToDouble(strArg);
			}
			if (aArg is char)
				return (char)aArg;
			if (aArg is double || aArg is float || aArg is decimal)
			{
				double dValue = Convert.ToDouble(aArg, m_Invariant);
				if (double.IsNaN(dValue) || double.IsInfinity(dValue))
					throw new FormatException("Value " + dValue + " has no integer form");
				return (long)Math.Truncate(dValue);
			}
			if (aArg is ulong)
				return unchecked((long)(ulong)aArg);
			try
			{
				return Convert.ToInt64(aArg, m_Invariant);
			}
			catch (Exception ex)
			{
				throw new FormatException("Value " + aArg + " has no integer form", ex);
			}
		}

		private static double ToDouble(object aArg)
		{
			if (aArg == null)
				throw new FormatException("Missing value for a floating point conversion");
			if (aArg is string)
			{
				double dValue;
				if (!double.TryParse(((string)aArg).Trim(), NumberStyles.Float, m_Invariant, out dValue))
					throw new FormatException("Text \"" + aArg + "\" is no number");
				return dValue;
			}
			try
			{
				return Convert.ToDouble(aArg, m_Invariant);
			}
			catch (Exception ex)
			{
				throw new FormatException("Value " + aArg + " has no floating point form", ex);
			}
		}

		/// <summary>
		/// Formats a non-negative finite value for f, e or g. Digits are exact for the binary value
		/// and rounded half to even, as C does (2.675 with "%.2f" gives "2.67").
		/// </summary>
		private static string FormatFloat(double adValue, char acType, int anPrecision, bool abAlt)
		{
			string strBody;
			int nExponent;
			switch (char.ToLowerInvariant(acType))
			{
				case 'f':
					strBody = Fixed(adValue, anPrecision);
					if (abAlt && anPrecision == 0)
						strBody += ".";
					return strBody;
				case 'e':
					strBody = Exponential(adValue, anPrecision, abAlt, out nExponent);
					return acType == 'E' ? strBody.ToUpperInvariant() : strBody;
				default:
					{
						// %g: precision significant digits; %e form when the exponent is below -4
						// or not below the precision, otherwise %f form
						int nPrecision = anPrecision == 0 ? 1 : anPrecision;
						strBody = Exponential(adValue, nPrecision - 1, abAlt, out nExponent);
						if (nExponent < -4 || nExponent >= nPrecision)
						{
							if (!abAlt)
							{
								int nE = strBody.IndexOf('e');
								strBody = TrimZeros(strBody.Substring(0, nE)) + strBody.Substring(nE);
							}
						}
						else
						{
							strBody = Fixed(adValue, nPrecision - 1 - nExponent);
							if (!abAlt)
								strBody = TrimZeros(strBody);
							else if (strBody.IndexOf('.') == -1)
								strBody += ".";
						}
						return acType == 'G' ? strBody.ToUpperInvariant() : strBody;
					}
			}
		}

		/// <summary>
		/// ddd.ddd with the given number of decimals.
		/// </summary>
		private static string Fixed(double adValue, int anPrecision)
		{
			string strDigits = Scaled(adValue, anPrecision).ToString(m_Invariant);
			if (anPrecision == 0)
				return strDigits;
			if (strDigits.Length <= anPrecision)
				strDigits = new string('0', anPrecision + 1 - strDigits.Length) + strDigits;
			return strDigits.Substring(0, strDigits.Length - anPrecision) + "."
				+ strDigits.Substring(strDigits.Length - anPrecision);
		}

		/// <summary>
		/// d.ddde+XX with at least two exponent digits; gives the decimal exponent.
		/// </summary>
		private static string Exponential(double adValue, int anPrecision, bool abAlt, out int anExponent)
		{
			BigInteger nDigits = BigInteger.Zero;
			anExponent = 0;
			if (adValue != 0)
			{
				BigInteger nLow = BigInteger.Pow(10, anPrecision);
				BigInteger nHigh = nLow * 10;
				anExponent = (int)Math.Floor(Math.Log10(adValue));
				for (int nTry = 0; nTry < 4; nTry++)
				{
					nDigits = Scaled(adValue, anPrecision - anExponent);
					if (nDigits >= nHigh)
						anExponent++;
					else if (nDigits < nLow)
						anExponent--;
					else
						break;
				}
			}
			string strDigits = nDigits.ToString(m_Invariant).PadLeft(anPrecision + 1, '0');
			string strMantissa = strDigits.Substring(0, 1);
			if (anPrecision > 0 || abAlt)
				strMantissa += ".";
			strMantissa += strDigits.Substring(1);
			return strMantissa + "e" + (anExponent < 0 ? "-" : "+")
				+ Math.Abs(anExponent).ToString("00", m_Invariant);
		}

		/// <summary>
		/// The value times 10^anPower, rounded half to even to an integer, computed exactly.
		/// </summary>
		private static BigInteger Scaled(double adValue, int anPower)
		{
			long nBits = BitConverter.DoubleToInt64Bits(adValue);
			int nBinaryExponent = (int)((nBits >> 52) & 0x7FF);
			long nMantissa = nBits & 0xFFFFFFFFFFFFFL;
			if (nBinaryExponent == 0)
				nBinaryExponent = 1;
			else
				nMantissa |= 1L << 52;
			nBinaryExponent -= 1075;

			BigInteger nNumerator = nMantissa;
			BigInteger nDenominator = BigInteger.One;
			if (nBinaryExponent >= 0)
				nNumerator <<= nBinaryExponent;
			else
				nDenominator <<= -nBinaryExponent;
			if (anPower >= 0)
				nNumerator *= BigInteger.Pow(10, anPower);
			else
				nDenominator *= BigInteger.Pow(10, -anPower);

			BigInteger nRemainder;
			BigInteger nQuotient = BigInteger.DivRem(nNumerator, nDenominator, out nRemainder);
			int nCompare = (nRemainder * 2).CompareTo(nDenominator);
			if (nCompare > 0 || (nCompare == 0 && !nQuotient.IsEven))
				nQuotient += 1;
			return nQuotient;
		}

		private static string TrimZeros(string astrNumber)
		{
			if (astrNumber.IndexOf('.') == -1)
				return astrNumber;
			return astrNumber.TrimEnd('0').TrimEnd('.');
		}
	}
}
