/*
 * Holds 32 flags in one uint, numbered from 0 at the least significant bit. It supports single-bit
 * set, reset, test and toggle, inversion and combination with another mask, reading and writing a
 * bit field, counting, and parsing from text. Clone and the copy constructor copy the value, and
 * the explicit uint conversion exposes it.
 */
using System;

namespace LANTAVIA.Libraries.Core
{
  [Serializable]
  public class CBitmask
  {
    private uint m_BitMask = 0;

    #region ctor
    public CBitmask()
    {
    }
    public CBitmask(uint mask)
    {
      m_BitMask = mask;
    }
    public CBitmask(CBitmask mask)
    {
      m_BitMask = mask.m_BitMask;
    }
    #endregion

    #region operator
    public CBitmask Clone()
    {
      return new CBitmask(this);
    }
    public static explicit operator uint(CBitmask mask)
    {
      return mask.m_BitMask;
    }
    #endregion

    public void Clear()
    {
      m_BitMask = 0;
    }

    #region Property
    public bool IsClear
    {
      get { return (m_BitMask == 0); }
    }
    #endregion

    #region SetAndReset
    public void Set(int bit)
    {
      // C# keeps only the low five bits of an int shift count, so bit 32 acts as bit 0 and bit -1
      // as bit 31. The same holds for Reset and IsSet.
      m_BitMask |= (uint)(1 << bit);
    }
    public void Set(int bit, bool val)
    {
      if (val)
        Set(bit);
      else
        Reset(bit);
    }
    public void Reset(int bit)
    {
      m_BitMask &= ~(uint)(1 << bit);
    }
    public bool IsSet(int bit)
    {
      return (((int)m_BitMask & (int)(1 << bit)) != 0);
    }
    public void Set(long bit)
    {
      Set((int)bit);
    }
    public void Set(long bit, bool val)
    {
      Set((int)bit, val);
    }
    public void Reset(long bit)
    {
      Reset((int)bit);
    }
    public bool IsSet(long bit)
    {
      return IsSet((int)bit);
    }
    public bool Toggle(int bit)
    {
      bool isset = IsSet(bit);

      if (isset)
        Reset(bit);
      else
        Set(bit);

      return isset;
    }
    public bool XSet(int bit)
    {
      bool prevstate = IsSet(bit);
      Set(bit);
      return prevstate;
    }
    public bool XReset(int bit)
    {
      bool prevstate = IsSet(bit);
      Reset(bit);
      return prevstate;
    }
    #endregion

    #region Masking
    public void Invert()
    {
      m_BitMask = ~m_BitMask;
    }
    public void Or(CBitmask mask)
    {
      m_BitMask |= mask.m_BitMask;
    }
    public void And(CBitmask mask)
    {
      m_BitMask &= mask.m_BitMask;
    }
    #endregion

    #region Range
    /// <summary>
    /// Treats bit as the highest position of a field len bits wide and returns that field shifted
    /// down to bit 0; len is cut so the field stops at bit 0. Example: value 0xB0 with bit 7 and
    /// len 4 shifts right by 4 and masks with 0xF, giving 0xB. The mask is built from a 64-bit
    /// constant, so len 32 still gives 0xFFFFFFFF.
    /// </summary>
    public CBitmask GetRangeBits(int bit, int len)
    {
      if (bit + 1 - len < 0)
        len = bit + 1;

      uint ofs = m_BitMask >> (bit + 1 - len);
      uint mask = (uint)~(0xffffffffUL << len);

      return new CBitmask(ofs & mask);
    }
    /// <summary>
    /// Clears the field that GetRangeBits reads, then ORs in mask shifted up to the field's lowest
    /// position. For bit 7 and len 4, src keeps bits 8 to 31 and 0 to 3, so bits 4 to 7 are
    /// cleared, and mask is shifted left by 4. The 64-bit upper term becomes zero when bit is 31.
    /// </summary>
    public void SetBits(int bit, int len, CBitmask mask)
    {
      if (bit + 1 - len < 0)
        len = bit + 1;

      uint src = (uint)(0xffffffffUL << (bit + 1)) | ~((uint)0xffffffff << (bit + 1 - len));
      uint msk = (mask.m_BitMask << (bit + 1 - len));

      m_BitMask = (m_BitMask & src) | msk;
    }
    #endregion
    
    public int Length
    {
      get { return 32; }
    }
    /// <summary>
    /// Counts the bits equal to bit: set bits for any non-zero value, and clear bits for 0 by
    /// inverting a copy first.
    /// </summary>
    public int GetCountOf(int bit)
    {
      int len = Length;
      CBitmask mask = Clone();
      if (bit == 0)
        mask.Invert();

      int count = 0;
      for (int i = 0; i < len; i++)
        if (mask.IsSet(i))
          count++;

      return count;
    }

    /// <summary>
    /// Reads two notations. A string that starts with b, or is longer than one character with no
    /// '-' or ',', is a bit stream read right to left from bit 0; only its last 32 characters are
    /// kept and characters other than 0 and 1 are skipped, so "12" sets only bit 1. Anything else
    /// is a comma list of indexes and ranges: "1,3-5" gives 0x3A, "-4" covers 0 to 4, "28-" runs to
    /// 31, and entries that fail to parse are skipped.
    /// </summary>
    public static CBitmask Parse(string mask)
    {
      int firstIndex = mask.IndexOfAny(new char[] { '-', ',' });
      bool bstream = mask.StartsWith("b") || ((firstIndex == -1) && (mask.Length > 1));

      CBitmask bitmask = new CBitmask();
      if (bstream)
      {
        if (mask.Length > bitmask.Length)
          mask = mask.Substring(mask.Length - bitmask.Length);

        for (int i = 0; i < mask.Length; i++)
        {
          char b = mask[mask.Length - 1 - i];
          if (b == '0')
            bitmask.Set(i, false);
          else if (b == '1')
            bitmask.Set(i, true);
        }
      }
      else
      {
        string[] range = mask.Split(new char[] { ',' });
        for (int i = 0; i < range.Length; i++)
        {
          try
          {
            if ((range[i] == string.Empty) || (range[i] == "-"))
              continue;

            string[] element = range[i].Split(new char[] { '-' });
            if (element.Length > 2)
              continue;

            int startIndex = 0;
            if (element[0] != string.Empty)
              startIndex = int.Parse(element[0]);

            int stopIndex = startIndex + 1;
            if (element.Length == 2)
            {
              if (element[1] != string.Empty)
                stopIndex = int.Parse(element[1]) + 1;
              else
                stopIndex = bitmask.Length;
            }

            if (stopIndex > bitmask.Length)
              stopIndex = bitmask.Length;

            for (int j = startIndex; j < stopIndex; j++)
              bitmask.Set(j, true);
          }
          catch (Exception)
          {
          }
        }
      }

      return bitmask;
    }

    /// <summary>
    /// Inverts a copy when bit is 0, then counts the unbroken run of set bits from bit 0, stopping
    /// at id unless id is -1. It returns where the run ends only if every bit above that point is
    /// clear, and -1 otherwise. Example with bit 1: 0x7 gives 3, and 0x5 gives -1.
    /// </summary>
    private int SequenceOf(int bit, int id)
    {
      int length = Length;
      int maxIndex = (id == -1) ? length : id;

      CBitmask mask = new CBitmask(m_BitMask);
      if (bit == 0)
        mask.Invert();

      int count = 0;
      for (count = 0; count < maxIndex; count++)
        if (mask.IsSet(count) == false)
          break;

      int startIndex = count;
      for (; count < length; count++)
        if (mask.IsSet(count) == true)
          return -1;

      return startIndex;
    }
    private int SequenceOf(int bit)
    {
      return SequenceOf(bit, -1);
    }
  }
}
