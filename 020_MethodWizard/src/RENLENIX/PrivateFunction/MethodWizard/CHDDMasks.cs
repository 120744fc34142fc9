/*
 * Decides whether a process tag error code should be flagged, using one mask byte each for
 * communication status, communication error, device status and no-device, plus a list of command
 * response codes. IsSetMask ANDs each mask byte with the matching status byte and returns true on
 * the first non-zero result; otherwise it looks the first response byte up in the list. The ON_
 * and IGNORE_ methods set or clear bits and list entries after construction. CHDDDataMasks adds a
 * per-byte data mask that must also match. CAbortMasks and CRetryMasks preset opposite defaults,
 * and the Cmd48 subclasses give them a 25-byte data mask.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.MethodWizard
{
  public class CHDDMasks
  {
    /// <summary>
    /// Upper bound for SetAllResponseCodeValues. AdjustDataMask also subtracts data bytes from it,
    /// so with the default 255, 255 - b equals the bitwise complement of b within a byte.
    /// </summary>
    protected virtual int MaxResponseCodes ()
    {
      return 255;
    }

    //
    // Bit settings
    //
    protected const byte C_ALL_BITS_SET = 0xFF;
    protected const byte C_NO_BITS_SET = 0x00;

    /// <summary>
    /// Indexed by eMask and sized to lastMask, so it has four entries. They start at zero, so every
    /// mask ignores all bits until a constructor or ON_ method sets it.
    /// </summary>
    protected byte [] m_Masks = null;

    /// <summary>
    /// lastMask is a count used to size m_Masks, not a mask slot of its own.
    /// </summary>
    protected enum eMask
    {
      comm_status,
      comm_error,
      device_status,
      no_device,

      lastMask
    };

    //
    // Communications status flag values
    //
    protected const byte C_COMM_ERROR = 0xFF;
    protected const byte C_IGNORE_COMM_ERROR = 0x00;

    //
    // No device status flag value
    //
    protected const byte C_NO_DEVICE = 0xFF;
    protected const byte C_IGNORE_NO_DEVICE = 0x00;

    //
    // Bitmasks for Response Codes
    //
    protected const byte C_RESPCODE_ACCESS_RESTRICTED = 0x10;
    protected const byte C_RESPCODE_CMD_NOT_IMPLEMENTED = 0x40;

    //
    // Bitmasks for Device Status
    //
    protected const byte C_DEVSTATUS_DEVICE_MALFUNCTION = 0x80;

    /// <summary>
    /// Holds boxed byte values; Contains and Remove compare by value and type, so only byte
    /// arguments match an entry.
    /// </summary>
    protected ArrayList m_ResponseCodes = null;

    //
    // Constructor
    //
    public CHDDMasks ()
    {
      m_Masks = new byte[(byte)eMask.lastMask];
      m_ResponseCodes = new ArrayList ();
    }

    private void SetAllResponseCodeValues ()
    {
      int i;

      // Starts at 1, so response code 0 is never added. With the default maximum this adds codes 1
      // to 255, skipping any already present; the byte cast keeps the entries comparable with
      // later lookups.
      for (i = 1; i <= MaxResponseCodes (); i++)
      {
        if (!m_ResponseCodes.Contains ((byte)i))
        {
          m_ResponseCodes.Add ((byte)i);
        }
      }
    }

    private void AddResponseCodeValue (byte responseCode)
    {
      if (!m_ResponseCodes.Contains (responseCode))
      {
        m_ResponseCodes.Add (responseCode);
      }
    }

    private void ClearAllResponseCodeValues ()
    {
      m_ResponseCodes.Clear ();
    }

    private void RemoveResponseCodeValue (byte responseCode)
    {
      if (m_ResponseCodes.Contains (responseCode))
      {
        m_ResponseCodes.Remove (responseCode);
      }
    }

    //
    // Check an errorcode against the masks
    //
    public bool IsSetMask (CProcessTagErrorCode errorCode)
    {
      // Example: a comm_status mask of 0x40 against CommunicationStatus 0xC0 gives 0x40, so the
      // code is flagged.
      if ((m_Masks[(byte)eMask.comm_status] & errorCode.CommunicationStatus) != 0)
      {
        return true;
      }

      // comm_error and no_device are also tested against CommunicationStatus, so once either is
      // 0xFF any non-zero communication status byte flags the code.
      if ((m_Masks[(byte)eMask.comm_error] & errorCode.CommunicationStatus) != 0)
      {
        return true;
      }

      if ((m_Masks[(byte)eMask.device_status] & errorCode.DeviceStatus) != 0)
      {
        return true;
      }

      if ((m_Masks[(byte)eMask.no_device] & errorCode.CommunicationStatus) != 0)
      {
        return true;
      }

      // Only the first response byte is checked, and an empty response skips the list.
      byte[] response = errorCode.CommandResponse;
      if ((response.Length != 0) && m_ResponseCodes.Contains (response[0]))
      {
        return true;
      }

      return false;
    } // IsSetMask

    // 
    // Adjust the masks
    //
    // All Values
    public void ON_ALL_COMM_STATUS ()
    {
      m_Masks[(byte)eMask.comm_status] = C_ALL_BITS_SET;
    }

    public void ON_ALL_DEVICE_STATUS ()
    {
      m_Masks[(byte)eMask.device_status] = C_ALL_BITS_SET;
    }

    public void ON_ALL_RESPONSE_CODES ()
    {
      SetAllResponseCodeValues ();
    }

    // Single value
    public void ON_COMM_ERROR ()
    {
      m_Masks[(byte)eMask.comm_error] = C_COMM_ERROR;
    }

    public void ON_COMM_STATUS (byte comm_status)
    {
      // ORs bits in and keeps those already set; for example, mask 0x01 with 0x80 becomes 0x81.
      m_Masks[(byte)eMask.comm_status] |= comm_status;
    }

    public void ON_DEVICE_STATUS (byte device_status)
    {
      m_Masks[(byte)eMask.device_status] |= device_status;
    }

    public void ON_NO_DEVICE ()
    {
      m_Masks[(byte)eMask.no_device] = C_NO_DEVICE;
    }

    public void ON_RESPONSE_CODE (byte response_code)
    {
      AddResponseCodeValue (response_code);
    }

    // All values
    public void IGNORE_ALL_COMM_STATUS ()
    {
      m_Masks[(byte)eMask.comm_status] = C_NO_BITS_SET;
    }

    public void IGNORE_ALL_DEVICE_STATUS ()
    {
      m_Masks[(byte)eMask.device_status] = C_NO_BITS_SET;
    }

    public void IGNORE_ALL_RESPONSE_CODES ()
    {
      ClearAllResponseCodeValues ();
    }

    // Single value
    public void IGNORE_COMM_ERROR ()
    {
      m_Masks[(byte)eMask.comm_error] = 0x00;
    }

    public void IGNORE_COMM_STATUS (byte comm_status)
    {
      // Clears only the given bits; for example, mask 0x81 with 0x80 becomes 0x01.
      m_Masks[(byte)eMask.comm_status] &= ((byte)~comm_status);
    }

    public void IGNORE_DEVICE_STATUS (byte device_status)
    {
      m_Masks[(byte)eMask.device_status] &= ((byte)~device_status);
    }

    public void IGNORE_NO_DEVICE ()
    {
      m_Masks[(byte)eMask.no_device] = 0x00;
    }

    public void IGNORE_RESPONSE_CODE (byte response_code)
    {
      RemoveResponseCodeValue (response_code);
    }

  } // CHDDMask class


  //
  // Mask that can include a DATA field check
  //
  public class CHDDDataMasks : CHDDMasks
  {
    /// <summary>
    /// One mask byte per data position. It is null after the parameterless constructor and
    /// zero-length for CAbortMasks() and CRetryMasks(); in both cases no data ever matches.
    /// </summary>
    byte [] m_DataMask = null;

    // Don't allow constructor w/o datalen
    protected CHDDDataMasks ()
    {
    }

    protected CHDDDataMasks (int datalen)
    {
      m_DataMask = new byte[datalen];
      for (int i = 0; i < datalen; i++)
      {
        m_DataMask[i] = C_NO_BITS_SET;
      }
    }

    protected bool IsMatchDataMask (byte [] data)
    {
      int datalen;

      if ((m_DataMask == null) || (data == null))
      {
        return false;
      }

      // Data masks might be different lengths
      datalen = (m_DataMask.Length > data.Length) ? data.Length : m_DataMask.Length;

      for (int i = 0; i < datalen; i++)
      {
        if ((m_DataMask[i] & data[i]) != 0)
        {
          return true;
        }
      }

      return false;
    }  // IsMatchDataMask

    // Utility function for data mask handler
    protected void AdjustDataMask (byte [] data, bool include)
    {
      int datalen;

      if ((m_DataMask == null) || (data == null))
      {
        return;
      }

      // Data masks might be different lengths
      datalen = (m_DataMask.Length > data.Length) ? data.Length : m_DataMask.Length;

      for (int i = 0; i < datalen; i++)
      {
        if (include)
        {
          m_DataMask[i] |= data[i];
        }
        else
        {
          // Clears the bits given in data[i]. For example, mask 0x3C with data 0x0C gives 0x3C &
          // (255 - 0x0C) = 0x3C & 0xF3 = 0x30.
          m_DataMask[i] = (byte)(m_DataMask[i] & (MaxResponseCodes () - data[i]));
        }
      }
    } // AdjustDataMask

    // Check Method for Derived Masks
    public bool IsSetMask (CProcessTagErrorCode errorCode, byte [] data)
    {
      // Both the base masks and the data mask must hit, so a flagged error code with no matching
      // data byte yields false.
      bool setMask = IsSetMask (errorCode);

      return (setMask && IsMatchDataMask (data));
    }

    //
    // Adjust Masks
    //
    public void ON_DATA (byte [] data)
    {
      AdjustDataMask (data, true);
    }

    public void IGNORE_DATA (byte [] data)
    {
      AdjustDataMask (data, false);
    }

  } // CHHDDDataMasks class

  //
  // Command 48 Masks
  //
  //
  // Abort Masks
  //
  public class CAbortMasks : CHDDDataMasks
  {
    public CAbortMasks () : this (0)
    {
    }

    protected CAbortMasks (int datalen) : base (datalen)
    {
      // Abort presets flag response codes 0x10 and 0x40, any communication error, the
      // device-malfunction bit and no-device, while single communication status bits stay off.
      m_ResponseCodes.Add (C_RESPCODE_ACCESS_RESTRICTED);
      m_ResponseCodes.Add (C_RESPCODE_CMD_NOT_IMPLEMENTED);

      m_Masks[(byte)eMask.comm_status] = C_NO_BITS_SET;
      m_Masks[(byte)eMask.comm_error] = C_COMM_ERROR;
      m_Masks[(byte)eMask.device_status] = C_DEVSTATUS_DEVICE_MALFUNCTION;
      m_Masks[(byte)eMask.no_device] = C_NO_DEVICE;
    } // constructor

  } // CAbortMasks class

  //
  // Retry Masks
  //
  //
  // Utility class for retries
  //
  public class CRetryMasks : CHDDDataMasks
  {
    public CRetryMasks () : this (0)
    {
    }

    protected CRetryMasks (int datalen) : base (datalen)
    {
      // Retry presets work the other way: every communication status bit flags, while comm error,
      // device status and no-device are cleared and the response code list stays empty.
      m_Masks[(byte)eMask.comm_status] = C_ALL_BITS_SET;
      m_Masks[(byte)eMask.comm_error] = C_IGNORE_COMM_ERROR;
      m_Masks[(byte)eMask.device_status] = C_NO_BITS_SET;
      m_Masks[(byte)eMask.no_device] = C_IGNORE_NO_DEVICE;
    } // constructor
  } // RetryMasks

  //
  // Masks for Cmd 48 Additional Device Status Abort and Retry checks
  //
  public class CCmd48AbortMasks : CAbortMasks
  {
    /// <summary>
    /// Sizes the data mask, so longer data is checked only on its first 25 bytes.
    /// </summary>
    private const int CCMD48_DATALEN = 25;

    public CCmd48AbortMasks () : base (CCMD48_DATALEN)
    {
    } // constructor
  } // CCmd48AbortMasks class

  public class CCmd48RetryMasks : CRetryMasks
  {
    private const int CCMD48_DATALEN = 25;

    public CCmd48RetryMasks () : base (CCMD48_DATALEN)
    {
    } // constructor
  } // CCmd48RetryMasks class
} // RENLENIX.PrivateFunction.MethodWizard namespace
