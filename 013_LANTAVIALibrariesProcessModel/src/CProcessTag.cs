namespace LANTAVIA.Libraries.ProcessModel
{
    using System;

    using LANTAVIA.Libraries.Core;
    using LANTAVIA.Libraries.EventLog;

    /// <summary>
    /// The class Represents a ProcessDataTag.
    /// </summary>
    /// <remarks>
    /// This class represents a iProcess Data Tag associated with a ProcessBlock
    /// as well as with a Process. It's value can be read from or written to 
    /// a drive process object<br/>
    /// Aside from its normal behavior it has the ability to inform the parent
    /// block of having an event request, which is turned off by default.
    /// </remarks>
    [Serializable]
    public class CProcessTag : IProcessObject, ICloneSource, IProcessDependController
    {
        public enum eMode
        {
            ptmUndefined = 0,
            ptmReadable = 1,
            ptmWriteable = 2,
            ptmReadWrite = 3
        }

        //------------------------------------------------------------------
        public enum eScope
        {
            tsUndefined = 0,
            tsProcess = 1,
            tsInternal = 2,
            tsGlobal = 3,
            Local = tsProcess
        }

        //------------------------------------------------------------------
        public enum eSetCondition
        {
            svInRange = 0,
            svUnchanged = 1,
            svViolate = 2
        }

        //------------------------------------------------------------------
        public enum eClass
        {
            tcUnknown = -1,
            tcDefault = 0,
            tcEventTag = 1,
            tcEvent = 2,
        }

        private CProcessTag()
        {
            m_State.Set((int) eState.ptValueNotAssigned);
        }

        /// <summary>
        /// Creates a ProcessTag with an empty trans id which is used for the creation
        /// of a ProcessTag on the server.
        /// </summary>
        /// <param name="name">name of the data tag</param>
        public CProcessTag(string name)
        {
            m_Name = name;
            m_State.Set((int) eState.ptValueNotAssigned);
            Mode = eMode.ptmReadable;
        }

        /// <summary>
        /// Creates a ProcessTag with an empty trans id which is used for the creation
        /// of a ProcessTag on the server.
        /// </summary>
        /// <param name="name">name of the data tag</param>
        /// <param name="type">data type</param>
        public CProcessTag(string name, TypeCode type)
        {
            m_Name = name;
            m_DataType = type;
            m_Value = new CProcessValue(type);
            m_State.Set((int) eState.ptValueNotAssigned);
            Mode = eMode.ptmReadable;
        }

        /// <summary>
        /// Creates a ProcessTag with an empty trans id which is used for the creation
        /// of a ProcessTag on the server.
        /// </summary>
        /// <param name="name">name of the data tag</param>
        /// <param name="type">data type</param>
        /// <param name="globalData">interface to access global data</param>
        public CProcessTag(string name, TypeCode type, IProcessMirrorGlobalData globalData)
        {
            m_Name = name;
            m_DataType = type;
            m_Value = new CProcessValue(type);
            m_State.Set((int) eState.ptValueNotAssigned);
            m_GlobalData = globalData;
            Mode = eMode.ptmReadable;
        }

        /// <summary>
        /// Creates a ProcessTag with the given trans id.
        /// </summary>
        /// <param name="name">name of the data tag</param>
        /// <param name="transId">The tag unique id</param>
        public CProcessTag(string name, IProcessTransId transId)
        {
            m_Name = name;
            m_TransId = transId;
            m_State.Set((int) eState.ptValueNotAssigned);
            Mode = eMode.ptmReadable;
        }

        /// <summary>
        /// Creates a ProcessTag with the given trans id.
        /// </summary>
        /// <param name="name">name of the data tag</param>
        /// <param name="type">data type</param>
        /// <param name="transId">The tag unique id</param>
        public CProcessTag(string name, TypeCode type, IProcessTransId transId)
        {
            m_Name = name;
            m_TransId = transId;
            m_DataType = type;
            m_Value = new CProcessValue(type);
            m_State.Set((int) eState.ptValueNotAssigned);
            Mode = eMode.ptmReadable;
        }

        /// <summary>
        /// Clone constructor
        /// </summary>
        /// <param name="tag">the source tag to clone from</param>
        public CProcessTag(CProcessTag tag)
        {
            m_Name = tag.m_Name;
            m_DataType = tag.m_DataType;
            m_TransId = tag.m_TransId;
            m_GlobalData = tag.m_GlobalData;
            m_Text = tag.m_Text;
            m_Value = tag.m_Value.Clone();
            m_Range = tag.m_Range.Clone();
            Mode = tag.Mode;
            m_Scope = tag.m_Scope;
            m_Address = tag.m_Address;
            m_Offset = tag.m_Offset;
        }

        /// <summary>
        /// marks the tag to be cloned on its next value change
        /// </summary>
        protected internal CProcessTag CloneOnDemand()
        {
            m_State.Set((int) eState.ptCloneOnDemand);
            return this;
        }

        protected internal void NotifyClone()
        {
            if (m_ControlledDepends != null)
            {
                m_ControlledDepends.NotifyClone(this);
            }
        }

        private void NotifyDependChange()
        {
            if (m_ControlledDepends != null)
            {
                m_ControlledDepends.NotifyChange(this);
            }
        }

        /// <summary>
        /// used to check whether the value is within its range.
        /// a tag status flag is set, that can be cleared
        /// when the value is in its range again
        /// </summary>
        private void CheckOutOfRange()
        {
            bool isOutOfRange =  ! CheckRange(m_Value);

            m_State.Set((int) eState.ptOutOfRange, isOutOfRange);
            if (isOutOfRange)
            {
                CTraceLog.TraceWarning("{0}: value {1} out of range: {2}", m_Name, m_Value, m_Range.ToString());
            }
        }

        /// <summary>
        /// this method raises a warning when the actual tag is of different type
        /// as described in the configuration.
        /// </summary>
        private void CheckTypeViolated()
        {
            bool isTypeDisturbed =  ! (m_DataType == m_Value.DataType);

            m_State.Set((int) eState.ptTypeViolated, isTypeDisturbed);
            if (isTypeDisturbed)
            {
                CTraceLog.TraceWarning("{0}: type violation {1} should be {2}",
                    m_Name, m_DataType.ToString(), m_Value.DataType.ToString());
            }
        }

        private void CheckValueUnassigned()
        {
        }

        private bool SetStartValue(string startValue)
        {
            if ((m_Value.DataType != TypeCode.String) && (startValue == string.Empty))
            {
                return false;
            }

            bool valueConvertMismatch = m_Value.SetConvertValue(startValue)
                == CVariantValue.eConvertValue.cvMismatching;

            if (valueConvertMismatch)
            {
                CTraceLog.TraceErrorCC(EventLog, "{0}: default value {1} could not be converted to data type {2}",
                    m_Name, startValue, m_Value.DataType);
            }

            m_State.Set((int) eState.ptValueNotAssigned, valueConvertMismatch);
            m_State.Set((int) eState.ptTypeViolated, ! (m_Value.DataType == m_DataType ));
            return ! valueConvertMismatch ;
        }

        /// <summary>
        /// splits an address string into the address and an optional
        /// offset behind the address delimiter
        /// </summary>
        /// <param name="address">an address string</param>
        protected void SetAddress(string address)
        {
            int addressOffset = address.IndexOf(m_AdrDelimit);

            if (addressOffset == -1)
            {
                m_Address = address;
                m_Offset = -1;
            }
            else
            {
                m_Address = address.Substring(0, addressOffset);
                m_Offset = short.Parse(address.Substring(addressOffset + 1));
            }
        }

        /// <summary>
        /// Readable representation of mode
        /// </summary>
        protected eMode Mode
        {
            get
            {
                if (IsReadWriteable)
                {
                    return eMode.ptmReadWrite;
                }

                if (IsReadable)
                {
                    return eMode.ptmReadable;
                }
                else
                {
                    return eMode.ptmWriteable;
                }
            }

            set
            {
                m_State.Set((int) eState.ptReadable, eMode.ptmReadable == value
                    || eMode.ptmReadWrite == value);
                m_State.Set((int) eState.ptWriteable, eMode.ptmWriteable == value
                    || eMode.ptmReadWrite == value);
            }
        }

        /// <summary>
        /// Sets a new range for the tag. The tag range is assigned by a string
        /// like "100..200" or "200&lt;400..600"
        /// </summary>
        /// <param name="range">The range to be assigned</param>
        /// <param name="separator">a range separator descideding the
        ///  pair of lower- and upper-limit</param>
        /// <returns>true - range well formated / false - range badly formatted or empty</returns>
        protected bool ParseRange(string range, string separator)
        {
            m_Range = CProcessRange.Parse(range, separator, m_DataType);

    
            CheckOutOfRange();
      
            return ! m_Range.IsEmpty;
        }

        /// <summary>
        /// default impelmentation does nothing
        /// is for derived class dependant usage
        /// </summary>
        /// <param name="provider"></param>
        /// <returns></returns>
        protected virtual bool Init(ICloneProvider provider)
        {
            return true;
        }

        protected virtual IEventLog EventLog
        {
            get { return null; }
        }

        /// <summary>
        /// Formats the tag value for dump
        /// </summary>
        /// <returns></returns>
        protected virtual string DumpValue()
        {
            return m_Value.ToString();
        }

        /// <summary>
        /// Converts a readable mode string into its mode
        /// </summary>
        /// <param name="mode">the mode string</param>
        /// <returns>the mode or ptmUndefined if the string is unknown</returns>
        internal static eMode ParseMode(string mode)
        {
            mode = mode.ToLower();

            for (int index = 0; index < m_cMode.Length; index++)
            {
                if (mode == m_cMode[index])
                {
                    if (index < m_cMode.Length - 1)
                    {
                        return (eMode) index;
                    }

                    return eMode.ptmReadWrite;
                }
            }

            return eMode.ptmUndefined;
        }

        internal IProcessMirrorGlobalData GlobalData
        {
            set { m_GlobalData = value; }
        }

        /// <summary>
        /// retrieves the actual value data type
        /// </summary>
        internal TypeCode ValueDataType
        {
            get { return m_Value.DataType; }
        }

        /// <summary>
        /// this method sets a new value
        /// </summary>
        /// <param name="newValue">The value</param>
        /// <param name="notifyChange">flag if changes should be notified</param>
        /// <returns></returns>
        internal bool SetValueOnDemandClone(CProcessValue newValue, bool notifyChange,
            CProcessHistoryProvider provider)
        {
            if (m_State.IsSet((int) eState.ptCloneOnDemand))
            {
                CProcessTag tag = (CProcessTag) Clone(null);
                tag.NotifyClone();
                m_State.Reset((int) eState.ptCloneOnDemand);
                tag.m_State.Reset((int) eState.ptCloneOnDemand);
                return tag.SetValue(newValue, notifyChange);
            }

            bool isSaved = false;

            if (provider != null)
            {
                isSaved = provider.SaveValue(this, newValue);
            }

            // a value without a unit of its own (an edit, a value from text) keeps the tag's unit
            if (newValue.RefUnit.Length == 0)
                newValue.SetRefUnit(m_Value.RefUnit);
            m_Value = newValue;

            if (notifyChange)
            {
                m_State.Set((int)eState.ptCnsChanged);
                m_State.Reset((int)eState.ptCnsWritten);
            }

            m_State.Set((int) eState.ptSynchronize, isSaved);

            m_State.Reset((int) eState.ptValueNotAssigned);

            CheckTypeViolated();
            CheckOutOfRange();
            return true;
        }

        internal bool SetValue(CProcessValue prcValue, CValueInterval tolerance,
            CVariantValue.eOverwrite overWrite, bool notifyChange, CProcessHistoryProvider provider)
        {
            if (m_Value == prcValue)
            {
                return false;
            }

            bool isSameType = m_DataType == prcValue.DataType;

            bool isTolerant = (tolerance != null && CVariantValue.IsFloatingType(m_DataType));

            if (isSameType)
            {
                if (isTolerant && m_Value.CompareInterval(prcValue, tolerance)
                    == CVariantValue.eCompare.cvEqual)
                {
                    return false;
                }

                overWrite = CVariantValue.eOverwrite.cvAll;
            }
            else
            {
                if (overWrite == CVariantValue.eOverwrite.cvNone)
                {
                    return false;
                }

                if (overWrite == CVariantValue.eOverwrite.cvOnlyEmpty)
                {
                    if (m_Value.IsEmpty)
                    {
                        if (prcValue.IsEmpty)
                        {
                            return false;
                        }
                        else
                        {
                            overWrite = CVariantValue.eOverwrite.cvAll;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
            }

            bool valueChanged = false;

            if (overWrite == CVariantValue.eOverwrite.cvAll)
            {
                valueChanged = SetValueOnDemandClone(prcValue.Clone(), notifyChange, provider);
            }
            else
            {
                if (overWrite == CVariantValue.eOverwrite.cvIfPossible)
                {
                    CProcessValue newValue = new CProcessValue(m_DataType);

                    if (newValue.SetConvertValue(prcValue) == CVariantValue.eConvertValue.cvMismatching)
                    {
                        return false;
                    }

                    if (isTolerant && m_Value.CompareInterval(newValue, tolerance)
                        == CVariantValue.eCompare.cvEqual)
                    {
                        return false;
                    }

                    valueChanged = SetValueOnDemandClone(newValue, notifyChange, provider);
                }
            }

            notifyChange |= IsInternal;

            return valueChanged;
        }

        /// <summary>
        /// This method assigns a new value, which will be normally sent to the process.
        /// </summary>
        /// <param name="prcValue"> a process value, tag will be to updated </param>
        /// <param name="notifyChange">notify a change acros trigger if a value is been set
        /// even the value not change</param>
        internal bool SetValue(CProcessValue prcValue, bool notifyChange, CProcessHistoryProvider provider)
        {

            return SetValue(prcValue, ValueTolerance, CVariantValue.eOverwrite.cvOnlyEmpty, notifyChange, provider);
        }

        /// <summary>
        /// this method assigns a new value, which can be normally sent to
        /// the process. that behaviour can´t be changed by the calling party
        /// and reflects directly through to the process
        /// </summary>
        internal bool SetValue(CProcessTag tag, CProcessHistoryProvider provider)
        {
            if (m_Value.DataType != tag.m_Value.DataType)
            {
                return false;
            }
            else
            {
                return SetValue(tag.m_Value, true, provider);
            }
        }

        /// <summary>
        /// This method accepts a new range, which has been immediately
        /// take over from the process.
        /// </summary>
        /// <param name="range"> a process range, tag will be to updated</param>
        internal void SetRange(CProcessRange range)
        {
            m_Range = range;
            CheckOutOfRange();
        }

        /// <summary>
        /// This method assigns a new value, which can be normally sent to
        /// the process. Depending on the status of the range of the tag,
        /// the value might´ve been corrected to it borders, aligned to the nearest
        /// member or refused.<br/>The last will not be changed.
        /// </summary>
        internal eSetCondition SetValueInRange(CProcessValue prcValue, eSetCondition condition, CProcessHistoryProvider provider)
        {
            if (m_Value == prcValue)
            {
                return eSetCondition.svUnchanged;
            }

            eSetCondition returnCondition = condition;

            bool valueIsInRange = CheckRange(prcValue, RangeTolerance);

            if (! valueIsInRange)
            {
                if (eSetCondition.svUnchanged == condition)
                {
                    CheckOutOfRange();
                    return eSetCondition.svUnchanged;
                }

                if (eSetCondition.svInRange == condition)
                {
                    CTraceLog.TraceCC(EventLog, "value {0} captured into range {1}", 
                                                prcValue.ToString(), 
                                                m_Range.ToString());

                    prcValue = m_Range.GetNearest(prcValue);
                }
            }

            returnCondition = condition; 
            
            if (! SetValue(prcValue, true, provider))
            {
                returnCondition = eSetCondition.svUnchanged;
            }
            else
            {
                returnCondition = (valueIsInRange) ? 
                        eSetCondition.svInRange : 
                        eSetCondition.svViolate;
            }

            CheckOutOfRange();
            return returnCondition;
        }

        internal void SetRange(CProcessRange range, CProcessHistoryProvider provider)
        {
            if (provider != null && provider.SaveRange(this, range))
            {
                m_State.Set((int) eState.ptSynchronize);
            }
            
            SetRange(range);
        }

        internal eSetCondition SetValueInRange(CProcessValue prcValue, CProcessHistoryProvider provider)
        {
            return SetValueInRange(prcValue, eSetCondition.svUnchanged, provider);
        }

        internal void SetUnitTable(CProcessUnitTable table, string refUnit, 
            CProcessHistoryProvider provider)
        {
            if (provider != null && provider.SaveUnit(this, refUnit))
            {
                m_State.Set((int) eState.ptSynchronize);
            }

            m_Value.SetUnitTable(table, refUnit);
        }

        internal void SetUnit(string unit, CProcessHistoryProvider provider)
        {
            if (provider != null && provider.SaveUnit(this, unit))
            {
                m_State.Set((int) eState.ptSynchronize);
            }

            SetUnit(unit);
        }

        internal void SetUnit(string unit)
        {
            m_Value.ChangeRefUnit(unit);
        }

        internal void NotifyRecorded()
        {
            m_State.Reset((int) eState.ptSynchronize);
        }

        internal CValueInterval ValueTolerance
        {
            get 
            { 
                if (m_GlobalData != null)
                {
                    return m_GlobalData.ValueTolerance;
                }

                return cInterval;
            }
        }

        internal CValueInterval RangeTolerance
        {
            get 
            { 
                if (m_GlobalData != null)
                {
                    return m_GlobalData.RangeTolerance;
                }

                return cInterval;
            }
        }

        internal void SetMaxValue(CProcessValue prcValue)
        {
            m_Value.Max(prcValue);
        }

        internal virtual void Register(CProcessTrigger trigger, bool isRegister)
        {
            m_CurRefs++;

            if (trigger == null)
            {
                return;
            }

            m_TriggerRefs++;


            if (! isRegister)
            {
                return;
            }

            m_TriggerList.Add(trigger);
        }

        internal virtual bool Deregister(CProcessTrigger trigger, bool isDeregister)
        {
            if (m_CurRefs == 0)
            {
                return false;
            }

            m_CurRefs--;

            if (trigger == null)
            {
                return true;
            }

            m_TriggerRefs--;

            if (! isDeregister)
            {
                return true;
            }

            if (! m_TriggerList.Delete(trigger))
            {
                CTraceLog.TraceError("Tag Trigger '{0}' was not registered", trigger.Aspect);
            }

            return true;
        }

        internal virtual bool NotifyChange(CProcessOrder order)
        {
            m_State.Set((int) eState.ptAcquired, (m_CurRefs > 0));

            if (0 == m_CurRefs)
            {
                return false;
            }

            if (IsInternal)
            {
                return true;
            }

            return order.AddTag(this, false);
        }

        internal virtual bool NotifyTriggered()
        {
            bool retval = m_State.IsSet((int) eState.ptTrigger);

            m_State.Reset((int) eState.ptTrigger);
            return retval;
        }

        /// <summary>
        /// This method is called by a ReadOrder to keep the tag in sync.
        /// </summary>
        /// <param name="readOrder"></param>
        internal virtual bool Read(CProcessOrder readOrder, CProcessHistoryProvider provider)
        {
            int pos = readOrder.Find(this);

            if (-1 == pos)
            {
                return false;
            }

            IProcessTransId curTransId = readOrder.GetTransId(pos);

            if (curTransId.Suspend)
            {
                return false;
            }

            bool hasChanged = m_State.IsSet((int)eState.ptCnsChanged);
            bool hasResolvedChange = m_State.IsSet((int)eState.ptRsvChanged);
            bool isWritten = m_State.IsSet((int)eState.ptCnsWritten);

            m_State.Reset((int) eState.ptReadError);

            if (IsInternal)
            {
                if (m_State.IsSet((int) eState.ptCnsChanged))
                {
                    m_State.Reset((int) eState.ptCnsChanged);
                    m_State.Set((int)eState.ptCnsWritten);
                    m_State.Set((int) eState.ptTrigger);
                    return true;
                }

                return false;
            }

            if (readOrder.IsCyclic)
            {
                if (hasChanged && ! isWritten && ! hasResolvedChange)
                {
                    return false;
                }
            }

            CProcessValue readValue = readOrder.GetProcessValue(pos);
            CProcessValue newValue = m_Value.Clone();
            short addressOffset = AddressOffset;

            if (addressOffset != -1)
            {
                newValue = new CProcessValue(readValue.PleaseABit(addressOffset, newValue.DataType));
            }
            else if (newValue.SetConvertValue(readValue) == CVariantValue.eConvertValue.cvMismatching)
            {
                m_State.Set((int)eState.ptReadError);
                return false;
            }

            CVariantValue.eCompare valueIsEqual = m_Value.CompareInterval(newValue,
                                                                            ValueTolerance);

            bool valueIsNotEqual = ! (CVariantValue.eCompare.cvEqual == valueIsEqual);

            if (! (valueIsNotEqual || hasResolvedChange || isWritten)) 
            {
                return false;
            }

            if (valueIsNotEqual)
            {
                bool isSaved = false;
                
                if (! readOrder.IsCyclic && provider != null)
                {
                    isSaved = provider.SaveValue(this, newValue);
                }

                m_Value = newValue;
                m_State.Set((int) eState.ptSynchronize, isSaved);

                m_State.Reset((int) eState.ptValueNotAssigned);

                CheckTypeViolated();
                CheckOutOfRange();
            }

            m_State.Reset((int) eState.ptCnsWritten);

            if (valueIsNotEqual || isWritten)
            {
                readOrder.IncChanged();
                NotifyDependChange();
            }

            if (m_TriggerRefs > 0 || m_State.IsSet((int) eState.ptEvent))
            {
                if (m_TriggerRefs > 0)
                {
                    readOrder.IncTrigger();
                }

                if (m_State.IsSet((int) eState.ptEvent))
                {
                    readOrder.IncEvent();
                }

                m_State.Set((int) eState.ptTrigger);

                return true;
            }

            return false;
        }

        /// <summary>
        /// This method is called by a WriteOrder to check whether the value
        /// has changed.
        /// </summary>
        internal virtual bool PickUpWrite(CProcessOrder order, bool forced)
        {
            if (IsInternal)
            {
                return false;
            }

            bool hasForceArea = (order.IsSyncRegistered)? true : forced; 

            if (!hasForceArea && !IsWriteable)
            {
                return false;
            }

            CheckValueUnassigned();

            bool hasChanged = m_State.IsSet((int) eState.ptCnsChanged);

            if (!hasChanged && !forced)
            {
                return false;
            }

            m_State.Reset((int) eState.ptCnsChanged);
            m_State.Set((int) eState.ptCnsWritten);

            bool isRegistered = order.AddTag(this, hasForceArea);
                    
            return isRegistered;
        }
        
        /// <summary>
        /// This member informs the tag to resolve its assigned
        /// controller if depend dosn´t match anymore.
        /// </summary>
        internal virtual bool ResolveDepend (CProcessHistoryProvider provider)
        {
            CProcessValue newValue = CProcessValue.Empty;
            CProcessRange newRange = new CProcessRange();
            string newUnit = string.Empty;

            bool isDependent = ResolveDepend(ref newValue, ref newRange, ref newUnit);

            if (! isDependent)
            {
                return false;
            }

            bool retVal = false;
            
            if (! newValue.IsEmpty)
            {
                retVal = SetValue(newValue, false, provider);
            }

            if (! newRange.IsEmpty && ! newRange.Compare(m_Range))
            {
                SetRange(newRange, provider);
            }

            if (newUnit != string.Empty && newUnit != Unit)
            {
                SetUnit(newUnit, provider);
            }

            return retVal;
        }

        /// <summary>
        /// This method is called by a WriteOrder to check whether the value
        /// has changed.
        /// </summary>
        internal virtual bool PickUpResolved (CProcessOrder writeOrder)
        {
            if (! m_State.IsSet((int) eState.ptRsvChanged) || ! IsWriteable )
            {
                return false;
            }

            m_State.Reset((int) eState.ptUnstable);
            return writeOrder.AddTag(this, false);
        }

        /// <summary>
        /// Get or sets the member ErrorCode with its class instance.
        /// This property will be mirrored to the client.
        /// </summary>
        public CProcessTagErrorCode ErrorCode
        {
            get { return m_ErrorCode; }
            set { m_ErrorCode = value;}
        }

        /// <summary>
        /// Gets or sets the member ErrorText with its error description
        /// which belongs to the ErrorCode;
        /// </summary>
        public string ErrorText
        {
            get { return m_ErrorCode.ErrorText; }
            set { m_ErrorCode.ErrorText = value; }
        }

        public void ClearError()
        {
            m_ErrorCode.Clear();
        }

        public static bool IsDynTransId
        {
            get { return false; }
        }

        /// <summary>
        /// The value returns the valid state of the tag
        /// which is assigned by a unique trans id or not.
        /// </summary>
        public bool IsValidTransId
        {
            get { return ! (cInvTransID == m_TransId); }
        }

        /// <summary>
        /// The Value returns whether the tag belonges to the driver by
        /// being registered.
        /// </summary>
        public bool IsRegistered
        {
            get { return (0 < m_CurRefs); }
        }

        /// <summary>
        /// The Value returns whether the tag´s value has been sent the driver
        /// and checked in to the drive.
        /// </summary>
        public bool IsAcquired
        {
            get { return m_State.IsSet((int) eState.ptAcquired); }
        }

        public bool IsTrigger
        {
            get { return m_State.IsSet((int) eState.ptTrigger); }
        }

        public bool IsReadOnly
        {
            get { return (IsReadable && (! IsWriteable)); }
        }

        public bool IsWriteOnly
        {
            get { return (! IsReadable && IsWriteable); }
        }

        public bool IsReadWriteable
        {
            get { return (m_State.IsSet((int) eState.ptReadable) && m_State.IsSet((int) eState.ptWriteable)); }
        }

        /// <summary>
        /// The value returns whether the tag belonges to the drive by
        /// beeing member of list of blocks.
        /// </summary>
        public bool IsGlobal
        {
            get { return eScope.tsGlobal == m_Scope; }
        }

        /// <summary>
        /// The value returns whether the tag belonges to the drives process object only.
        /// </summary>
        public bool IsInternal
        {
            get { return eScope.tsInternal == m_Scope; }
        }

        /// <summary>
        /// Returns true if the tag is process related
        /// </summary>
        public bool IsProcess
        {
            get { return (IsValidTransId && eScope.tsProcess == m_Scope); }
        }

        /// <summary>
        /// The value returns whether the tag has an event assigned.
        /// </summary>
        public bool IsEvent
        {
            get { return m_State.IsSet((int) eState.ptEvent); }
        }

        public string Address
        {
            get { return m_Address; }
        }

        /// <summary>
        /// The member AddressOffset contains the address offset within a block area.
        /// The value is only set when the tag belongs to a block. This property is used
        /// as handle when reading or writing the value of the tag to and from the process.
        /// </summary>
        public short AddressOffset
        {
            get { return m_Offset; }
        }

        /// <summary>
        /// Readable representation of mode
        /// </summary>
        public string ModeString
        {
            get { return m_cMode[ (int) Mode ]; }
        }

        /// <summary>
        /// Readable representation of the scope bitmask
        /// </summary>
        public string ScopeString
        {
            get
            {
                string strRetVal = string.Empty;

                if (IsGlobal)
                {
                    strRetVal += m_cScope[3];
                }

                if (IsInternal)
                {
                    strRetVal += m_cScope[2];
                }
                else
                {
                    if (IsProcess)
                    {
                        strRetVal += m_cScope[1];
                    }
                }

                return strRetVal;
            }
        }

        public string Unit
        {
            get { return m_Value.RefUnit; }
            set { SetUnit(value, null); }
        }

        public string Text
        {
            get { return m_Text; }
        }

        public eScope Scope
        {
            get { return m_Scope; }
        }

        public CProcessEventSource EventSource
        {
            get { return m_EventSource; }
        }

        public string EventText
        {
            get { return m_EventSource.GetText(! m_Value.IsNull); }
        }

        public string GetBlockRef(string name)
        {
            if (m_BlockRef == string.Empty)
            {
                return name;
            }

            return m_BlockRef;
        }

        public string BlockRef
        {
            get { return GetBlockRef(string.Empty); }
        }

        public IProcessTransId TransId
        {
            get { return m_TransId; }
            set { m_TransId = value; }
        }

        public void SetUnitTable(CProcessUnitTable table, string refUnit)
        {
            SetUnitTable(table, refUnit, null);
        }

        public void SetNull ()
        {
            m_State.Reset((int) eState.ptValueNotAssigned);

            m_Value.SetNull();
        }

        /// <summary>
        /// Returns the Type of the member Value.
        /// </summary>
        public TypeCode DataType
        {
            get { return m_DataType; }
        }

        /// <summary>
        /// after the driver has retrieved some values it calls <br/>
        /// the Value property to set the value to the tag.
        /// </summary>
        public CProcessValue Value
        {
            get
            {
                CProcessValue CRetVal = m_Value.Clone();

                return CRetVal;
            }

            set { SetValue(value, true, null); }
        }

        /// <summary>
        /// Converts the internal stored value into the passed unit
        /// returns the internal value if the unit value is not supported
        /// </summary>
        /// <param name="unit">the value unit to retrieve</param>
        /// <returns>the unit value object or the internal value on fail</returns>
        public CProcessValue GetUnitValue(string unit)
        {
            if (unit == string.Empty)
            {
                return m_Value;
            }

            CProcessValue valueOut = null;
            
            if (! m_Value.GetUnitValue(unit, ref valueOut))
            {
                return m_Value;
            }

            return valueOut;
        }

        /// <summary>
        /// This method is an overloaded version of the default method SetValue.
        /// It is used, when the tag gets its value directly by reference to
        /// a process-tag. So the value could not be converted.
        /// </summary>
        /// <param name="prcValue"></param>
        /// <param name="notifyChange"></param>
        public bool SetValue(CProcessValue prcValue, bool notifyChange)
        {
            return SetValue(prcValue, notifyChange, null);
        }

        public bool SetValue(object objValue, bool notifyChange)
        {
           return SetValue(new CProcessValue(objValue), notifyChange);
        }

        public bool SetValue(CProcessValue prcValue)
        {
            return SetValue(prcValue, true);
        }

        public bool SetValue(CProcessTag tag)
        {
            return SetValue(tag, null);
        }

        /// <summary>
        /// This method is an overloaded version of the default method SetValue.
        /// It does a datatype conversion of the value trying to fit the needed
        /// data type and set its value to it.
        /// </summary>
        public bool SetConvertValue(CProcessValue prcValue, bool notifyChange)
        {
            CProcessValue newValue = prcValue;
            if (prcValue.DataType != m_DataType)
            {
                newValue = new CProcessValue(m_DataType);
                if (newValue.SetConvertValue(prcValue) == CVariantValue.eConvertValue.cvMismatching) 
                {
                    return false;
                }
            }

            return SetValue(newValue, notifyChange, null);
        }

        public bool SetConvertValue(object objValue, bool notifyChange)
        {
            return SetConvertValue(new CProcessValue(objValue), notifyChange);
        }

        public eSetCondition SetValueInRange(CProcessValue prcValue, eSetCondition cond)
        {
            return SetValueInRange(prcValue, cond, null);
        }

        public eSetCondition SetValueInRange(CProcessValue prcValue)
        {
            return SetValueInRange(prcValue, eSetCondition.svUnchanged, null);
        }

        /// <summary>
        /// This method is used to get an array of Objects from the Value
        /// </summary>
        public bool GetValue(ref object objValue)
        {
            return ! (m_Value.GetConvertValue(ref objValue) == CVariantValue.eConvertValue.cvMismatching);
        }

        public CProcessValue GetValue(IHistoryLinkOriginator originator, IProcessHistory history) 
        {
            if (history == null)
            {
                return m_Value.Clone();
            }

            return history.GetTagValue(originator, this);
        }

        /// <summary>
        /// This method returns the value range of the ProcessTag
        /// </summary>
        public CProcessRange Range
        {
            get { return m_Range; }
            set { SetRange(value); }
        }

        /// <summary>
        /// This method checks if the value resists within the valid
        /// value range of the ProcessTag
        /// </summary>
        /// <returns>true - value is in range or no range exist false - other</returns>
        public bool CheckRange(CProcessValue prcValue, CValueInterval interval)
        {
            return m_Range.IsBetween(prcValue, interval);
        }

        public bool CheckRange(CProcessValue prcValue)
        {
            if (m_GlobalData == null)
            {
                return true;
            }

            return CheckRange(prcValue, m_GlobalData.RangeTolerance);
        }

        /// <summary>
        /// This property returns the state of the tag.
        /// </summary>
        public CProcessTagState State
        {
            get 
            {
                m_State.Set((int) eState.ptEmpty, m_Value.IsEmpty);
                m_State.Set((int) eState.ptInvalidValue, ! m_Value.IsValid);
                return new CProcessTagState(m_State); 
            }
        }

        /// <summary>
        /// This method adds a depend object to the tag to 
        /// control depend objects. It combines tag and the
        /// controlled depend object as providercontroller relation.
        /// </summary>
        public bool AddControledDepend(CProcessDepend depend)
        {
            if (m_ControlledDepends == null)
            {
                m_ControlledDepends = new CProcessDependList();
            }

            return m_ControlledDepends.Add(depend);
        }

        public CProcessDepend GetControlDepend(string key)
        {
            if (m_ControlledDepends == null)
            {
                return CNullDepend.Exemplar; 
            }

            return m_ControlledDepends[key];
        }

        /// <summary>
        /// This member informs the tag to resolve its assigned
        /// controller if depend dosn´t match anymore.
        /// </summary>
        public virtual bool ResolveDepend (ref CProcessValue newValue, ref CProcessRange newRange, ref string newUnit)
        {
            return false;
        }

        public CProcessEventSource RegisterEventSink(IProcessEventSink sink)
        {
            if (sink != null)
            {
                m_EventSource.RegisterSink(sink);
            }

            m_State.Set((int) eState.ptEvent);

            return m_EventSource;
        }

        public void ResetEventSink()
        {
            m_EventSource.ResetSink();
        }

        public void TriggerEventSink(uint eventClass, bool isComing, bool isQuit)
        {
            m_EventSource.TriggerSink(eventClass, isComing, isQuit);
        }

        public string EventSinkGroup
        {
            get { return m_EventSource.Group; }
        }

        /// <summary>
        /// Class identifier
        /// </summary>
        public virtual eClass Class
        {
            get
            {
                if (IsEvent)
                {
                    return eClass.tcEventTag;
                }
                else
                {
                    return eClass.tcDefault;
                }
            }
        }

        public virtual bool Init(CProcessTagDesc tagDesc)
        {
            SetAddress(tagDesc.TagAddress);
            Mode = tagDesc.TagMode;
            m_DataType = tagDesc.TagDataType;
            m_Value = new CProcessValue(m_DataType);
            SetStartValue(tagDesc.StartValue);
            m_Value.Precision = tagDesc.Precision;
            m_Scope = tagDesc.Scope;

            ICloneProvider provider = tagDesc.CloneProvider;

            if (provider != null)
            {
                Init(provider);
            }
            
            return true;
        }

        public virtual bool Init(CProcessTagData tagData)
        {
            if (tagData == null)
            {
                return false;
            }

            m_Text = tagData.Text;
            SetStartValue(tagData.StartValue);
            string rangeString = tagData.Range;
            ParseRange(rangeString, "..");

            if (m_Range.IsEmpty)
            {
                CTraceLog.TraceErrorCC(EventLog, "{0}: invalid range {1}", m_Name, m_Range.ToString());
            }
            else
            {
                CProcessValue startValue = new CProcessValue(m_Value);
                SetValueInRange(startValue, eSetCondition.svViolate, null);
            }

            m_Value.SetRefUnit(tagData.Unit);
            return true;
        }

        public virtual void Synchronize(CProcessTag tag)
        {
            m_DataType = tag.m_DataType;
            m_Value = tag.m_Value.Clone();
            m_Range = tag.m_Range.Clone();
            Mode = tag.Mode;
            m_Scope = tag.m_Scope;
        }

        public virtual bool ConfirmOrder(CProcessOrder order, int pos)
        {
            return true;
        }

        public virtual void OrderCompleted(CProcessOrder order, int pos)
        {
        }

        public virtual void ResponseOrder(CProcessOrder order, int pos)
        {
        }

        public virtual void Trigger(CProcessKey blockKey, CProcessTriggerOrder order)
        {
            if (! m_State.IsSet((int) eState.ptTrigger) || m_TriggerList.Count == 0)
            {
                return;
            }

            order.AddList(m_TriggerList, blockKey);
        }

        /// <summary>
        /// Returns whether the tag is readable or not
        /// </summary>
        public virtual bool IsReadable
        {
            get { return m_State.IsSet((int) eState.ptReadable); }
        }

        /// <summary>
        /// Returns whether the tag is writeable or not
        /// </summary>
        public virtual bool IsWriteable
        {
            get { return m_State.IsSet((int) eState.ptWriteable); }
        }

        public virtual string Name
        {
            get { return m_Name; }
        }

        public IProcessObject Clone(ICloneProvider provider)
        {
            return (CProcessTag) CCloneProvider.SelfCloneOf(provider, this);
        }

        public virtual ICloneSource SelfClone(ICloneProvider provider)
        {
            if (IsGlobal)
            {
                return this;
            }

            return new CProcessTag(this);
        }

        /// <summary>
        /// resume method of ICloneSource
        /// </summary>
        /// <returns>returns true if type of reEntryPoint is valid and method ended successfully</returns>
        bool ICloneSource.Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, ICloneProvider provider)
        {
            return false;
        }

        public virtual string Dump(ref int cols)
        {
            string adress = (m_BlockRef == string.Empty) ? m_Address : m_BlockRef + "." + m_Address;
            string eventList = m_EventSource.TypeList;
            string valueType = m_Value.GetTypeString();
            string modeString = ModeString;
            string scopeString = ScopeString;
            string range = (m_Range.IsTotal) ? string.Empty : m_Range.ToString();
            string transId = (m_TransId.IsInternal) ? "Internal" : m_TransId.ToString();
            string unit = m_Value.RefUnit;
            // cols has to correspond with the number of dumped columns
            cols = 13;
            string[] retVal =
            {
                m_CurRefs.ToString(), 
                m_Name, 
                adress, 
                transId,
                modeString, 
                valueType,
                DumpValue(),
                range,
                eventList,
                unit,
                m_Text,
                scopeString,
                ((int)m_Value.DataType).ToString()
            };

            return string.Format(@"{0}	{1}	{2}	{3}	{4}	{5}	{6}	{7}	{8}	{9}	{10}	{11}	{12}	", retVal);
        }

        internal enum eState
        {
            ptReadable = 0,
            ptWriteable = 1,
            ptEvent = 2,

            // runtime states
            ptAcquired = 3,
            ptTrigger = 4,
            ptUnstable = 5,
            ptCnsChanged = 6,
            ptCnsWritten = 7,
            ptRsvChanged = 8,
            ptReadError = 9,

            // build in syncronization
            ptSynchronize = 10,

            // tag states
            ptTypeOverdefined = 11,
            ptEmpty = 12,
            ptValueNotAssigned = 13,
            ptOutOfRange = 14,
            ptTypeViolated = 15,
            ptInvalidValue = 16,

            ptCloneOnDemand = 17
        };

        /// <summary>
        /// The static member cInterval holds the epsilonet tolerance with an infinite
        /// range. If the cInterval given as paramter in SetValue the overload is raised.
        /// </summary>
        public static readonly CValueInterval cInterval = new CValueInterval(double.MinValue);

        /// <summary>
        /// The static member AdrDelimit contains the section delimiter
        /// </summary>
        private static char m_AdrDelimit = ':';

        private IProcessMirrorGlobalData m_GlobalData = null;

        public static IProcessTransId cInvTransID = CProcessTransId.cInvalid;
        public static IProcessTransId cInternalTransID = CProcessTransId.cInternal;
        public static IProcessTransId cMinTransID = CProcessTransId.cMinValue;
        public static IProcessTransId cMaxTransID = CProcessTransId.cMaxValue;

        ushort m_CurRefs = 0;
        ushort m_TriggerRefs = 0;

        /// <summary>
        /// Holds a reference list to all toggle events.
        /// </summary>
        private CProcessTriggerList m_TriggerList = new CProcessTriggerList();

        /// <summary>
        /// the control depend objects
        /// </summary>
        CProcessDependList m_ControlledDepends = null;

        protected string m_Name = string.Empty;
        protected CBitmask m_State = new CBitmask();
        protected TypeCode m_DataType = TypeCode.Empty;
        protected CProcessValue m_Value = CProcessValue.Empty;
        protected CProcessRange m_Range = new CProcessRange();
        protected string m_Text = string.Empty;
        protected eScope m_Scope = eScope.tsUndefined;
        protected IProcessTransId m_TransId = CProcessTransId.cInvalid;
        protected CProcessTagErrorCode m_ErrorCode = CProcessTagErrorCode.SuccessCode;
        protected string m_Address = string.Empty;
        protected short m_Offset = 0;
        protected string m_BlockRef = string.Empty;
        protected CProcessEventSource m_EventSource = new CProcessEventSource();

        public static readonly string[] m_cMode = { "?", "r", "w", "rw", "wr" };
        public static readonly string[] m_cScope = { "?", "p", "i", "g" };
    }
}
