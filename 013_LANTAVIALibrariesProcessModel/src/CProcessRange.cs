/*
 * Holds one or more min..max intervals of process values and parses, tests, merges and prints
 * them. All intervals share one array: the first Count entries are the minimums and the next Count
 * entries the matching maximums. Interval i is therefore m_MinMax[i] and m_MinMax[i + Count], and
 * a null array means a range with Count 0. Parse splits comma-separated text into intervals
 * through a delegate (CProcessValue.Parse or TryParse). IsBetween, GetNearest, Sort and Optimize
 * all rely on the split layout, and Sort and Optimize rebuild the array.
 */
using System;
using System.Text;
using System.Globalization;

using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>
    /// Because m_Culture is static, m_MinMax is the only per-instance state that gets serialized.
    /// </summary>
    [Serializable]
    public class CProcessRange
    {
	#region Members

	// special constants
        public const string cDotDot = "..";
        public const string cLine = "-";

	public const string cSeparator = "..";
        /// <summary>
        /// Returned by the ToString overloads when there is nothing to print.
        /// </summary>
        public const string cEmptyString = "?..?";
        protected static System.Globalization.CultureInfo m_Culture = System.Globalization.CultureInfo.InvariantCulture;

	// internal structures
	CProcessValue[] m_MinMax = null; // this is the internal structure used for items (tags, pins...).

	#endregion

	#region Construction/Destruction

	/// <summary>
	/// One interval with both ends Empty, so IsEmpty is true until SetRange is called.
	/// </summary>
	public CProcessRange()
        {
	    Create(1);
	}

	public CProcessRange(System.TypeCode type)
	{
	    Create(1, type);
	}
	
	public CProcessRange(CProcessValue min, CProcessValue max)
	{
	    Create(1);
	    SetRange(min, max);
	}

	public CProcessRange(int count, System.TypeCode type)
	{
	    Create(count, type);
	}
	
	/// <summary>
	/// Each of the count intervals starts out spanning the full Double range.
	/// </summary>
	public CProcessRange(int count)
	{
	    Create(count, System.TypeCode.Double);
	}

	/// <summary>
	/// A source with Count 0 leaves m_MinMax null, so the copy is empty too. Otherwise the type
	/// comes from the source's first minimum and every value is cloned.
	/// </summary>
	public CProcessRange(CProcessRange range)
	{
	    int count = range.Count;
	    if (count == 0)
	    {
		return;
	    }
	    Create(count, range.Min.DataType);
	    for (int i = 0; i < m_MinMax.Length; i++)
	    {
		m_MinMax[i] = range.m_MinMax[i].Clone();
	    }
	}

	public CProcessRange Clone()
	{
	    return new CProcessRange(this);
	}
	#endregion

	private int Length
	{
	    get
	    {
		return (m_MinMax != null) ? m_MinMax.Length : 0;
	    }
	}
	
	/// <summary>
	/// Slots can be null while Sort runs, and such a slot counts as invalid.
	/// </summary>
	private bool IsValidItem(int pos)
	{
	    if (m_MinMax == null)
	    {
		return false;
	    }
	    return (pos < m_MinMax.Length) && (m_MinMax[pos] != null);
	}

	/// <summary>
	/// Two slots per interval. For example, 3 intervals give 6 slots: minimums at 0..2 and maximums
	/// at 3..5.
	/// </summary>
	private CProcessValue[] Alloc(int count) // count = Count of Ranges
	{
	    CProcessValue[] newArray = new CProcessValue[count * 2];
	    newArray.Initialize();
	    return newArray;
	}

	/// <summary>
	/// Always allocates a fresh array and sets both ends of every interval to Empty.
	/// </summary>
	private bool Create(int count)
	{
	    if (Count != count)
	    {
		m_MinMax = null;
	    }
	    m_MinMax = Alloc(count);

	    Init(CProcessValue.Empty, CProcessValue.Empty);
	    return true;
	}

	private bool Create(int count, System.TypeCode type)
	{
	    if (!Create(count))
	    {
		return false;
	    }
	    // Overwrites the Empty ends with the type's full MinValue..MaxValue span, so a typed range
	    // starts as total. TypeCode.Empty keeps the ends Empty.
	    if (type != TypeCode.Empty)
	    {
	        CProcessValue min = new CProcessValue(CProcessValue.MinValue(type));
	        CProcessValue max = new CProcessValue(CProcessValue.MaxValue(type));
	        Init(min, max);
	    }
	    return true;
	}

	private System.TypeCode DataType
	{
	    get
	    {
		if (Length == 0)
		{
		    return System.TypeCode.Empty;
		}
		// The element type is read from slot 0, the first minimum.
		return m_MinMax[0].DataType;
	    }
	}


	// remove NEmpty (no min or no max value) objects from the array
	private void RemoveEmpties()
	{
	    int count = Count;
	    // Despite its name, emptyCount counts complete intervals, those with both ends non-empty.
	    int emptyCount = 0;
	    int i = 0;
	    for (i = 0; i < count; i++)
	    {
		if (!m_MinMax[i].IsEmpty && !m_MinMax[i + count].IsEmpty)
		{
		    emptyCount++;
		}
	    }
	    if (emptyCount == count)
	    {
		return; // nothing to remove
	    }
	    // No complete interval leaves a null array and Count 0.
	    if (emptyCount == 0) // no valid item found - create empty SPECIAL range
	    {
		m_MinMax = null;
		return;
	    }
	    else
	    {
		// Keeps the complete intervals in order. Example: with 3 intervals where the second lacks
		// a max, a 4-slot array holds intervals 0 and 2 as the new 0 and 1.
		CProcessValue[] arr = Alloc(emptyCount);
		int count1 = 0;
		for (count1 = 0, i = 0; i < count; i++)
		{
		    if (!m_MinMax[i].IsEmpty && !m_MinMax[i + count].IsEmpty)
		    {
			arr[count1] = m_MinMax[i];
			arr[count1 + emptyCount] = m_MinMax[i + count];
			count1++;
		    }
		}
		m_MinMax = arr;
	    }
	}



	private CProcessValue GetItem(int pos)
	{
	    if (!IsValidItem(pos))
	    {
		// An invalid position yields double 0 instead of throwing.
		return new CProcessValue((double)0, System.TypeCode.Double);
	    }

	    // Returns a clone so callers cannot change stored values.
	    return m_MinMax[pos].Clone();
	}

	private void SetItem(int pos, CProcessValue item)
	{
	    // csak akkor, ha letezik
	    if (pos < Length)
	    {
		// Stores a clone. Positions past the array are silently ignored.
		m_MinMax[pos] = item.Clone();
	    }
	}

	private bool IsBetween(int pos, CProcessValue prcValue, CValueInterval interval, ref string refString)
	{
	    // The tested value is first converted to the range's DataType; a failed conversion means
	    // not inside.
	    CProcessValue value = new CProcessValue(DataType);
	    if (value.SetConvertValue(prcValue) == CProcessValue.eConvertValue.Ok)
	    {
	        CProcessValue min = GetMin(pos);
	        CProcessValue max = GetMax(pos);
		// For strings, refString is a mask shared across all intervals. Each character of the
		// value that lies between the first characters of min and max is copied into it at its
		// position. The value counts as inside once every position is filled. Example: intervals
		// a..f and 0..9 with value "b7": interval 0 gives "b ", interval 1 gives "b7", so interval
		// 1 returns true.
		if (DataType == TypeCode.String)
		{
		    string strPrcValue = string.Empty;
		    value.GetValue(ref strPrcValue);
		    if (refString == string.Empty)
		    {
			refString = new string(' ', strPrcValue.Length);
		    }
		    string strMin = string.Empty;
		    min.GetValue(ref strMin);
		    string strMax = string.Empty;
		    max.GetValue(ref strMax);
		    if(strPrcValue.Length > 0)
		    {
			StringBuilder strBuild = new StringBuilder(refString);
			for(int j = 0; j < strPrcValue.Length; j++)
			{
			    if(strPrcValue[j] >= strMin[0] && strPrcValue[j] <= strMax[0])
			    {
				strBuild[j] = strPrcValue[j];
			    }
			}
			refString = strBuild.ToString();
		    }
		    return refString == strPrcValue;
		}

		// Bounds are inclusive. Outside them, the interval tolerance can still accept a value near
		// either bound; a null interval means no tolerance.
		if (value >= min && value <= max) 
		{
		    return true;
		}

		if (interval == null) 
		{
		    return false; 
		}
		return min.IsInInterval(value, interval) || max.IsInInterval(value, interval);
	    }	
	    return false;
	}

	private delegate CProcessValue ParseDelegate(string range, System.TypeCode type);
	private static CProcessRange Parse(string range, string separator, System.TypeCode type, ParseDelegate pParse, bool ignInvalid)
	{
	    if (range == string.Empty)
            {
		return new CProcessRange(type);
            }
	    // Empty text and "#NDEF#" both give one interval spanning the type's full range.
	    if (range == "#NDEF#")
	    {
		return new CProcessRange(type);
	    }
	    bool bAfterComma = false;
	    // For strings, a literal comma is written as ",,," anywhere or as ",," at either end.
	    // Those marks are stripped and remembered in bAfterComma. Example: "a..z,,," becomes
	    // "a..z,", the trailing comma is stripped, and "," is appended, giving "a..z,". The split
	    // then yields "a..z" and an item replaced by ",", so the comma becomes a single-character
	    // interval.
	    if (type == System.TypeCode.String)
	    {
		if (range.IndexOf(",,,") != -1)
		{
		    bAfterComma = true;
		    range = range.Replace(",,,", ",");
		}
		bool bBeforeComma = range.StartsWith(",,"); 
		bool bEndsWithComma = range.EndsWith(",,");
		if (bBeforeComma || bEndsWithComma)
		{
	    	    bAfterComma = true;
		    if (bBeforeComma)
		    {
		    	range = range.Substring(2);
		    }
		    if (bEndsWithComma)
		    {
		    	range = range.Substring(0, range.Length - 2);
		    }
		}
	    }
	    if (range.StartsWith(","))
	    {
		range = range.Substring(1);
	    }
	    if (range.EndsWith(","))
	    {
		range = range.Substring(0, range.Length - 1);
	    }
	    if (bAfterComma)
	    {
	    	range = range + ",";
	    }

	    string[] parseArray = range.Split(new char[] {','});
	    if (parseArray.Length == 0)
	    {
		return new CProcessRange(System.TypeCode.Empty);
	    }
	    if (bAfterComma)
	    {
	        parseArray[parseArray.Length - 1] = ",";
	    }
	    // Allocates one interval per item, pre-filled with the type's full span.
	    CProcessRange prcRange = new CProcessRange(parseArray.Length, type);
            int countValid = 0;
	    for (int i = 0; i < parseArray.Length; i++)
	    {
	        string item = parseArray[i];
		int sepItem = item.IndexOf(separator);
	        int lenItem = separator.Length;
	        CProcessValue min = CProcessValue.Empty;
	        CProcessValue max = CProcessValue.Empty;
	        // A bare value gives a degenerate interval where min equals max. A string value is
	        // accepted only if it is one character; anything longer leaves both ends Empty.
	        if (sepItem == -1)
	        {
		    item = item.Trim();
		    if (type != System.TypeCode.String || item.Length == 1)
		    {
		        min = pParse(item,  type);
		        max = min;
		    }
	        }
	        else
	        {
		    string sMin = item.Substring(0, sepItem).Trim();
		    if (type != System.TypeCode.String || sMin.Length == 1)
		    {
		        // A missing side opens the interval: "..5" becomes MinValue..5.
		        if (sMin == String.Empty)
		        {
			    min = new CProcessValue(CProcessValue.MinValue(type));
		        }
		        else
		        {
			    min = pParse(sMin,  type);
		        }
		    }
	        
		    string sMax = item.Substring(sepItem + lenItem).Trim();
		    if (type != System.TypeCode.String || sMax.Length == 1)
		    {
		        if (sMax == String.Empty)
		        {
			    // Likewise, "5.." becomes 5..MaxValue.
			    max = new CProcessValue(CProcessValue.MaxValue(type));
		        }
		        else
		        {
			    max = pParse(sMax,  type);
		        }
		    }
	        }
		// If either end is still Empty, the whole parse stops and returns a range typed
		// TypeCode.Empty. This can happen with a string item longer than one character, or when
		// pParse returns Empty.
		if (!min.IsEmpty && !max.IsEmpty)
		{
	            countValid++;
		}
		else
		{
		    return new CProcessRange(System.TypeCode.Empty);
		}
		prcRange.SetMin(i, min);
		prcRange.SetMax(i, max);
	    }
	    if (countValid < prcRange.Count)
	    {
		prcRange.RemoveEmpties();
	    }
	    return prcRange;
	}

	internal bool Compare(CProcessRange range)
	{
	    // The comparison ignores order: counts must match, and each interval of the argument must
	    // equal some interval here.
	    if (range.Count != this.Count)
	    {
		return false;
	    }
	    for (int i = 0; i < range.Count; i++)
	    {
		CProcessValue min = range.GetMin(i);
		CProcessValue max = range.GetMax(i);
		int j = 0;
		for (j = 0; j < this.Count; j++)
		{
		    if (min == GetMin(j) && max == GetMax(j))
		    {
			break;
		    }
		}
		if (j == this.Count)
		{
		    return false;
		}
	    }
	    return true;
	}

	// return element count (NOT length!!!!)
	public int Count
	{
	    get
	    {
		// The count of intervals is half the array length.
		return (m_MinMax != null ) ? m_MinMax.Length / 2 : 0;
	    }
	}

	// init range
	public void Init(CProcessValue min, CProcessValue max)
	{
	    // Every interval gets the same ends, and SetItem clones them.
	    for (int i = 0; i < Count; i++)
	    {
		SetRange(i, min, max);
	    }    
	}

	// Min & Max OOP
	public CProcessValue GetMin(int pos)
	{
	    if (pos < Count)
	    {
		return GetItem(pos);
	    }
	    
	    // Past the end, GetMin returns Double.MaxValue and GetMax returns Double.MinValue, a pair
	    // with min above max.
	    return new CProcessValue((object)Double.MaxValue); 
	}

	public CProcessValue GetMax(int pos)
	{
	    if (pos < Count)
	    {
		return GetItem(pos + Count);
	    }
	    return new CProcessValue((object)Double.MinValue); 
	}

	public void GetRange(int pos, ref CProcessValue min, ref CProcessValue max)
	{
	    min = GetMin(pos);
	    max = GetMax(pos);
	}

	public void GetRange(ref CProcessValue min, ref CProcessValue max)
	{
	    GetRange(0, ref min, ref max);
	}

	public void SetMin(int pos, CProcessValue min)
	{
	    SetItem(pos, min);
	}

	public void SetMax(int pos, CProcessValue max)
	{
	    // The maximum's slot is pos + Count. With Count 2, SetMax(1, v) writes slot 3.
	    SetItem(pos + Count, max);
	}

	public CProcessValue Min
	{
	    get 
	    {
		return GetMin(0);
	    }

	    set 
	    { 
		SetMin(0, value); 
	    }
	}

	public CProcessValue Max
	{
	    get 
	    { 
		return GetMax(0);
	    }

	    set 
	    { 
		SetMax(0, value); 
	    }
	}

	public CProcessValue AbsoluteMin
	{
	    get
	    {
		// Starts at the type's MaxValue and keeps the lowest defined minimum.
		CProcessValue min = new CProcessValue(CProcessValue.MaxValue(DataType));
		for(int i = 0; i < Count; i++)
	        {
		    CProcessValue range = GetMin(i);
		    if ((!CVariantValue.IsUndefined(range)) && min > range)
		    {
		        min = range;
		    }
	        }			 		
		return min;
	    }
	}

	public CProcessValue AbsoluteMax
	{
	    get
	    {
		// Starts at the type's MinValue and keeps the highest defined maximum.
		CProcessValue max = new CProcessValue(CProcessValue.MinValue(DataType));
		
		for(int i = 0; i < Count; i++)
	        {
		    CProcessValue range = GetMax(i);
		    if ((!CVariantValue.IsUndefined(range)) && max < range)
		    {
		        max = range;
		    }
	        }			 		
		return max;
	    }
	}

	#region methods

 	/// <summary>
 	/// Expects sorted, non-overlapping intervals, as produced by Sort or Optimize. A value below
 	/// the first min or above the last max is clamped to that bound.
 	/// </summary>
 	public CProcessValue GetNearest(CProcessValue prcValue)
	{
	    if (IsEmpty)
	    {
		return CProcessValue.Empty;
	    }
	    if (IsBetween(prcValue))
	    {
		return prcValue;
	    }
	    if (prcValue < GetMin(0))
	    {
		return GetMin(0);
	    }
	    if (prcValue > GetMax(Count -1))
	    {
		return GetMax(Count -1);
	    }
	    for (int i = 0; i < Count - 1; i++)
	    {
	        // In a gap, the nearer bound wins after conversion to double. Example: with 0..10 and
	        // 20..30, a value of 14 is 4 from 10 and 6 from 20, so it gives 10; 16 gives 20; on a
	        // tie at 15, 10 wins.
	        if (prcValue > GetMin(i) && prcValue < GetMax(i + 1))
	        {
		    double val = 0;
		    prcValue.GetConvertValue(ref val);
		    double val1 = 0;
		    GetMax(i).GetConvertValue(ref val1);
		    double val1Proc = val - val1;
		    GetMin(i + 1).GetConvertValue(ref val1);
		    double val2Proc = val1 - val;
		    if (val1Proc > val2Proc)
		    {
			return GetMin(i + 1);
		    }
		    return GetMax(i);
	        }
	    }
	    return prcValue;
	}


	// set start and end values
	public void SetRange(int pos, CProcessValue min, CProcessValue max)
	{
	    SetMin(pos, min);
	    SetMax(pos, max);
	}

	public void SetRange(CProcessValue min, CProcessValue max)
	{
	    SetRange(0, min, max);
	}

	// check if the range is empty
	public bool IsEmpty
	{
	    get
	    {
		if(m_MinMax == null || m_MinMax.Length == 0)
		{
		    return true;
		}
		// Any single Empty end makes the whole range count as empty.
		for(int i = 0; i < m_MinMax.Length; i++)
		{
		    if(m_MinMax[i].IsEmpty)
		    {
			return true;
		    }
		}
		return false;
	    }
	}

	// check if the given value is between the range
	public bool IsBetween(CProcessValue prcValue, CValueInterval interval)
	{
	    if (IsEmpty) // empty range - no value is in it
	    {
		return false;
	    }
	    // One mask is shared by all intervals, so for strings different characters may be
	    // satisfied by different intervals.
	    string strBuild = string.Empty;
	    for (int i = 0; i < Count; i++)
	    {
		if(IsBetween(i, prcValue, interval, ref strBuild))
		{
		    return true;
		}
	    }
	    return false;
	}

	public bool IsBetween(CProcessValue prcValue)
	{
	    return IsBetween(prcValue, CValueInterval.Empty);
	}

	public bool IsTotal
	{
	    get
	    {
		if (Count == 0)
		{
		    return false;
		}
		if (Count != 1 /* more than 1 range */)
		{
		    return false;
		}
		// True only for exactly one interval spanning the type's full range, as with a fresh
		// CProcessRange(TypeCode.Int32).
		CProcessRange range = this;
		System.TypeCode type = range.Min.DataType;
		return (CProcessValue.MinValue(type) == range.Min) && (CProcessValue.MaxValue(type) == range.Max);
	    }
	}

	// Check if min is less equal than max Range
	public void CheckAndSwap()
	{
	    for(int i = 0; i < Count; i++)
	    {
		// Swaps only when min is above max, so 9..3 becomes 3..9.
		if(!(GetMin(i) <= GetMax(i)))
		{
		    CProcessValue temp = GetMin(i);
		    SetMin(i, GetMax(i));
		    SetMax(i, temp);
		}
	    }
	}
	public bool Sort()
	{
	    if (Count == 1)
	    {
		return true;
	    }
	    CProcessValue[] newArray = Alloc(Count);
	    for (int i = 0; i < Count; i++)
	    {
		newArray[i] = m_MinMax[i];
	    }
	    // Only the minimums are sorted. Each maximum is then reattached by finding the original
	    // slot holding an equal minimum.
	    CProcessValueCompare compare = new CProcessValueCompare();
	    Array.Sort(newArray, 0, Count, compare);
	    for (int i = 0; i < Count; i++)
	    {
		for(int j = 0; j < Count; j++)
		{
		    CProcessValue min = m_MinMax[j];
		    if (min != null && newArray[i] == min)
		    {
			newArray[i + Count] = m_MinMax[j + Count];
			// Nulling the matched slot stops equal minimums from picking up the same maximum
			// twice.
			m_MinMax[j] = null;
			break;
		    }
		}		
	    }
	    m_MinMax = newArray;
	    return true;
	}

        public int Optimize()
	{
	    // Each interval i records in arrMergedValues the last interval j that contains its
	    // minimum. A record pointing to itself means the interval survives, and countDel counts
	    // those survivors.
	    CheckAndSwap();
	    int[] arrMergedValues = new int[Count];
	    for (int i = 0; i < Count; i++)
	    {
		arrMergedValues[i] = i;
		for(int j = 0; j < Count; j++)
		{
		    if(i != j)
		    {
			string strBuild = string.Empty;
		    	// of two ranges with the same minimum, the later merges into the earlier
		    	if (IsBetween(j, GetMin(i), CValueInterval.Empty, ref strBuild) && (j < i || GetMin(j) != GetMin(i)))
		    	{
			    arrMergedValues[i] = j;
		    	}
		    }
		}
	    }
	    int countDel = 0;
	    for (int i = 0; i < Count; i++)
	    {
		if (arrMergedValues[i] == i)
		{
		    countDel++;
		}
	    }
	    // When no interval merged, the method returns 0 with only the swaps applied.
	    if (countDel == Count)
	    {
		return 0;
	    }
	    for (int i = 0; i < Count; i++)
	    {
		int k = arrMergedValues[i];
		// Follows the chain of merges to a surviving interval and widens its bounds. Example: with
		// 1..5, 3..8 and 10..12 the records are [0,0,2]. 3..8 merges into 1..8, the result is 1..8
		// and 10..12, and the method returns 1.
		while(k != -1 && k != i)
		{
		    SetMin(k, CProcessValue.Min(GetMin(k), GetMin(i)));
		    SetMax(k, CProcessValue.Max(GetMax(k), GetMax(i)));
		    int l = arrMergedValues[k];
		    if (l == k)
		    {
			k = -1;
		    }
		    else
		    {
		    	k = l;
		    }
		}
	    }
	    CProcessValue[] newArray = Alloc(countDel);
	    for (int i = 0, o = 0; i < Count && o < countDel; i++)
	    {
		if (arrMergedValues[i] == i)
		{
		    newArray[o] = m_MinMax[i];
		    newArray[o + countDel] = m_MinMax[i + Count];
		    o++;
		}
	    }
	    arrMergedValues = null;
	    int oldCount = Count - countDel;
	    m_MinMax = null;
	    m_MinMax = newArray;
	    // Returns how many intervals were removed.
	    return oldCount;
	}

	public static TypeCode TypeToParse(string range, string separator)
	{
	    if (range == string.Empty)
	    {
		return System.TypeCode.Empty; // empty
	    }
	    if (range == "#NDEF#")
	    {
		return System.TypeCode.Empty; // empty
	    }
	    // Every item must contain the separator, otherwise the result is Empty; bare values are
	    // rejected here even though Parse accepts them.
	    string[] parseArray = range.Split(new char[] {','});
	    bool bWasString = true;
            bool bWasNumeric = true;
            bool bWasFloat = true;
	    for (int i = 0; i < parseArray.Length; i++)
	    {
		string item = parseArray[i];
		int sepItem = item.IndexOf(separator);
	        if (sepItem == -1)
	        {
		    return System.TypeCode.Empty; // bad format
                }
		int lenItem = separator.Length;
	        string sMin = item.Substring(0, sepItem).Trim();
		TypeCode typeMin = CVariantValue.TypeToParse(sMin);
		// String is kept only while every end is recognized and one character long, and it is
		// checked before the numeric types.
		bWasString &= typeMin != TypeCode.Empty && sMin.Length == 1;
		bWasNumeric &= (typeMin == TypeCode.Int32) || (typeMin == TypeCode.Double);
		// Despite its name, bWasFloat stays true only while every end is Int32. Any Double end
		// turns the result into Double.
		bWasFloat &= (typeMin == TypeCode.Int32);
		if (!bWasString && !bWasNumeric)
		{
		    return System.TypeCode.Empty; // bad format
		}
		string sMax = item.Substring(sepItem + lenItem).Trim();
		TypeCode typeMax = CVariantValue.TypeToParse(sMax);
		bWasString &= typeMax != TypeCode.Empty && sMax.Length == 1;
		bWasNumeric &= (typeMax == TypeCode.Int32) || (typeMax == TypeCode.Double);
		bWasFloat &= (typeMax == TypeCode.Int32);
		if (!bWasString && !bWasNumeric)
		{
		    return System.TypeCode.Empty; // bad format
		}
	    }
	    if (bWasString)
	    {
	        return TypeCode.String;
	    }
	    if (!bWasFloat)
	    {
		return TypeCode.Double;
	    }
	    return TypeCode.Int32;
	}

        public static CProcessRange Parse(string range, string separator, System.TypeCode type)
        {
            // Parse and TryParse differ only in the per-value delegate they pass.
            return CProcessRange.Parse(range, separator, type, new ParseDelegate(CProcessValue.Parse), false);
	}

        public static CProcessRange TryParse(string range, string separator, System.TypeCode type)
        {
            return CProcessRange.Parse(range, separator, type, new ParseDelegate(CProcessValue.TryParse), false);
	}

       public static CProcessRange Parse(string range, System.TypeCode type)
        {
	    return Parse(range, cSeparator, type);
        }

        public static CProcessRange TryParse(string range, System.TypeCode type)
        {
	    return TryParse(range, cSeparator, type);
        }

	public string ToString(int pos, string separator)
	{
	    // An index past the end prints cEmptyString. The format and culture overloads check only
	    // for Count 0.
	    if (pos >= Count)
	    {
		return cEmptyString;
	    }
	    CProcessValue min = GetMin(pos);
	    CProcessValue max = GetMax(pos);
	    // A degenerate interval prints as a single value, so 5..5 becomes "5".
	    if (min == max)
	    {
		return min.ToString();
	    }
	    return min.ToString() + separator + max.ToString();
	}

	public string ToString(int pos, string separator, string format)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    CProcessValue min = GetMin(pos);
	    CProcessValue max = GetMax(pos);
	    if (min == max)
	    {
		return min.ToString(format);
	    }
	    return min.ToString(format) + separator + max.ToString(format);
	}

	public string ToString(int pos, string separator, System.Globalization.CultureInfo culture)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    CProcessValue min = GetMin(pos);
	    CProcessValue max = GetMax(pos);
	    if (min == max)
	    {
		return min.ToString(culture);
	    }
	    return min.ToString(culture) + separator + max.ToString(culture);
	}

	public string ToString(CultureInfo culture)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    string strt = string.Empty;
	    for (int i = 0; i < Count; i++)
	    {
		string item = ToString(i, cDotDot, culture);
		// For floating types, commas inside an item become dots so they cannot clash with the ','
		// between intervals. For example, "1,5..2,5" becomes "1.5..2.5".
		if (CVariantValue.IsFloatingType(DataType))
		{
		    item = item.Replace(",", ".");		
		}
		strt += item + ',';
		
	    }
	    // Drops the trailing comma added after the last item.
	    return strt.Substring(0, strt.Length - 1);
	}

	public string ToString(string separator)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    string strt = string.Empty;
	    for (int i = 0; i < Count; i++)
	    {
		string item = ToString(i, separator);
		if (CVariantValue.IsFloatingType(DataType))
		{
		    item = item.Replace(",", ".");		
		}
		strt += item + ',';
		
	    }
	    return strt.Substring(0, strt.Length - 1);
	}

	public string ToString(string separator, string format)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    string strt = string.Empty;
	    for (int i = 0; i < Count; i++)
	    {
		string item = ToString(i, separator, format);
		if (CVariantValue.IsFloatingType(DataType))
		{
		    item = item.Replace(",", ".");		
		}
		strt += item + ',';
	    }
	    return strt.Substring(0, strt.Length - 1);
	}

	public string ToString(string separator, System.Globalization.CultureInfo culture)
	{
	    if (Count == 0)
	    {
		return cEmptyString;
	    }
	    string strt = string.Empty;
	    for (int i = 0; i < Count; i++)
	    {
		string item = ToString(i, separator, culture);
		if (CVariantValue.IsFloatingType(DataType))
		{
		    item = item.Replace(",", ".");		
		}
		strt += item + ',';
	    }
	    return strt.Substring(0, strt.Length - 1);
	}
	#endregion

        #region IFormattable

 	public override String ToString()
        {
	    // Uses ".." and the invariant culture, the same separator Parse reads by default.
	    return ToString(CProcessRange.cDotDot, m_Culture);
	}
        #endregion
    }
}
