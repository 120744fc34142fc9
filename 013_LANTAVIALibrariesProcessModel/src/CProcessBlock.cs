using System;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.ProcessModel
{
    public abstract class CProcessBlock: IProcessObject, ICloneSource, IProcessTagCreator
    {
        static char cLineFeed = (char)13; // Symbol für Wagenrücklauf
    
        protected enum eState
        {
            pbDoubleDefined,
            pbPrcChanged,
            pbRsvChanged
        }
        
        public enum eRegType
        {
            rtTag,
            rtAspect,
            rtEvent
        }
        
        // Tag Tabelle
        private CProcessTagList m_Tags = new CProcessTagList();
        // Tabelle der Aspekte
        private CProcessAspectList m_Aspects = new CProcessAspectList();
        // Tabelle der Events
        private CProcessEventList m_Events = new CProcessEventList();
        // Referenzierte Blockobjekte des Datenspeichers
        private CDelimitList m_BlockRefs = new CDelimitList(',');


        // Blockname
        protected CProcessKey m_Key = new CProcessKey();
        // Konfigurierter Blocktyp
        protected string m_Type = string.Empty;
        // Typ aus Datenspeicher
        protected string m_Text = string.Empty;
        // Konfigurierter Typ
        protected string m_ConfType = string.Empty;
        // Funktionsbereich
        protected string m_FunctionArea = string.Empty;
        // Semantische Klasse des Blocks (control,non-control,unknown)
        protected CProcessBlockDef.eClass m_Class = CProcessBlockDef.eClass.bdUnknown;
        // Zustandsinformation
        protected CBitmask m_State = new CBitmask();

        protected CProcessBlock()
        {
        }

        protected CProcessBlock(CProcessKey key)
        {
            m_Key = key.Clone();
        }

        protected CProcessBlock(CProcessBlock block)
        {
        }

        private void InitNull()
        {
        }

        protected abstract CProcessTag CreateTag(String tagName, System.TypeCode type);
        private bool CreateTag(CProcessTagDesc tagDesc)
        {
            string name = tagDesc.TagName;
            bool success = false;
            CProcessTag tag = null;
          
            try
            {
                System.TypeCode type = tagDesc.TagDataType;

                // Tag-Objekt erzeugen
                IProcessTagCreator creator = tagDesc.GetTagCreator(this);
                tag = creator.CreateTag(name, type);
                if (tag != null)
                {
                    m_Tags.Add(tag);
                }
                success = true;
            }
            catch (Exception)
            {
                tag = null;
            }
      
            if (!success)
            {
                CTraceLog.TraceErrorCC(EventLog, "Error creating tag {0}.{1} ({2})",
                    Name, name, m_Type);
            }
            
            return true;
        }

        /// <summary>
        /// Preparing tags by register names
        /// </summary>
        /// <param name="names">list of tag names to register</param>
        /// <returns></returns>
        private CProcessTagList GetListToRegister(String[] names)
        {
            if (names == null)
                return m_Tags;
                
            CProcessTagList tagList = new CProcessTagList();
            tagList.Alloc(names.Length);
            for (int i=0;i < names.Length;++i)
            {
                int index = FindTag(names[i]);
                if (index != -1)
                    tagList.Add(m_Tags[index]);
            }
            return tagList;
        }

        /// <summary>
        /// Makes from a blockRef a list of tags
        /// </summary>
        /// <param name="blockRef">A block reference to select</param>
        /// <param name="eventsOnly"></param>
        /// <param name="tagList">list of tags sorted by blockref</param>
        /// <returns></returns>
        private bool GetNcBlockTagList(string blockRef, bool eventsOnly,
            CProcessNcBlockTagList tagList)
        {
            // Referenz leer bedeutet alle Tags
            bool collectAll = (blockRef == string.Empty);
            
            for (int i=0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
            
                // Ist das Tag verknüpft
                string linkedBlockRef = tag.BlockRef;
                if (linkedBlockRef == string.Empty) // Nein, weiter im Loop
                    continue;
                    
                // Keine Filterung nach Blockreferenz gewünscht
                // oder es soll nur nach einer bestimmten Referenz gesucht werden
                if (collectAll || blockRef == linkedBlockRef)
                {
                    // Es sollen alle verknüpften Tags gesammelt werden
                    // oder eben nur die Events
                    if (!eventsOnly || tag.IsEvent)
                        tagList.Add(tag);
                }
            }
            
            return true;
        }

        protected bool CreateAspects(CProcessBlockDesc blockDesc)
        {
            int nAspects = blockDesc.AspectCount;
            if (nAspects == 0)
                return true;
      
            bool success = true;
            if (success=m_Aspects.Alloc(nAspects))
            {
               for (int i = 0; i < nAspects; ++i)
               {
                  string aspectName = blockDesc.GetAspectName(i);
                  CProcessAspect aspect = new CProcessAspect(aspectName);
                  success &= aspect.AddTags(m_Type, blockDesc.GetAspectDesc(i), m_Tags);
                  m_Aspects.Add(aspect); // in Tabelle einfügen
               }
            }
            return success;
        }

        protected bool CreateEvents(CProcessBlockDesc blockDesc)
        {
            int nEvents = blockDesc.EventCount;
            if (nEvents == 0)
                return true;
                
            bool success = true;
            if (success=m_Events.Alloc(nEvents))
            {
                // Einträge in die Ereignisliste einfügen
                for (int i = 0; i < nEvents; ++i)
                {
                    // Namen des Eregnisses holen
                    string eventName = blockDesc.GetEventName(i);
                    CProcessEvent processEvent= new CProcessEvent(eventName);
                    try
                    {
                        if (processEvent.AddTags(blockDesc.GetEventDesc(i), m_Tags))
                        {
                            // Ereignis in Ereignisliste mit der Bereichsliste verknüpfen
                            processEvent.RegisterSink(m_Events);
                            // Ereignis in Liste einfügen
                            m_Events.Add(processEvent);
                        }
                        else
                            success = false;
                    }
                    catch (Exception)
                    {
                        success = false;
                    }
                } // for
            }
            // Für alle vorher eingefügten Events Ereignistypen bestimmen
            m_Events.MakeEventTypes();
            return success;
        }

        /// <summary>
        /// Holt einen Aspekt zum Namen
        /// </summary>
        /// <param name="name">Aspektname</param>
        /// <param name="regType">Registrierungstyp</param>
        protected CProcessAspect GetAspect(String name, CProcessBlock.eRegType regType)
        {
            CProcessAspect result = null;
            if (regType == CProcessBlock.eRegType.rtAspect)
            {
                int index = m_Aspects.Find(name);
                if (index != -1)
                    result = m_Aspects[index];
            }
            else
            {
                int index = m_Events.Find(name);
                if (index != -1)
                    result =  m_Events[index].Aspect;
            }
            return result;
        }

        /// <summary>
        /// Check weather tag belonging to this block is writable
        /// </summary>
        /// <returns>true if tag is writable, otherwise false</returns>
        protected bool CheckAcquired(CProcessTag tag, bool checkTag)
        {
            string message = string.Empty;
            if (IsAcquired)
            {
                if (checkTag == false) // keine Prüfung auf das einzelne Tag gewünscht
                    return true;
                    
                if (tag != null && tag.IsAcquired)  // Nein
                    return true;

                // Ja. Tag nicht zum Schreiben angemeldet
                string tagName = tag != null ? tag.Name : "UNKNOWN";
                message = string.Format("Tag {0}.{1} ({2}) is not acquired", Name, tagName, m_Type);
            }
            else
            {
                // Nein. Block nicht zum Schreiben angemeldet
                message = string.Format("Block {0} ({1}) is not acquired", Name, m_Type);
            }          
            CTraceLog.TraceWarningCC(EventLog, "{0}", message);
            return false;
        }

        /// <summary>
        /// Standard-Prüfung ob Block bzw Tag zum Schreiben verfügbar ist
        /// Tag hat bereits das Bearbeitet Flag==FALSE
        /// </summary>
        protected bool CheckAcquired(CProcessTag tag)
        {
            return CheckAcquired(tag, true);
        }

        /// <summary>
        /// Blockdependent initialization
        /// </summary>
        /// <param name="provider"></param>
        /// <returns></returns>
        protected virtual bool Init(ICloneProvider provider)
        {
            return true;
        }

        /// <summary>
        /// Distributes types of tags and text of the block from description into the block
        /// </summary>
        /// <param name="blockDesc">Source block description</param>
        /// <param name="blockData">Provides data for all tags in block</param>
        /// <returns></returns>
        protected virtual bool Init(CProcessBlockDesc blockDesc, CProcessBlockData blockData)
        {
            bool success = true;
        
            // Init types of tags from description data
            int i;
            for (i = 0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
                CProcessTagDesc tagDesc = blockDesc.GetTagDesc(tag.Name) as CProcessTagDesc;
                
                success &= tag.Init(tagDesc);
            }

            // Init tags from store data
            
            // Create dummy tag data (server-key and address)
            CProcessTagData tagData = blockData.CreateTagData();
            for (i=0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
                string address = tag.Address;
                string blockRef = tag.BlockRef;
                
                tagData.Select(address, blockRef);
                success &= tag.Init(tagData);
            }
            
            // Init block text
            m_Text = blockData.Text;
            
            ICloneProvider provider = blockDesc.CloneProvider;
            if (provider != null)
                Init(provider);
                
            return success;
        }

        /// <summary>
        /// Holt das EventLog-Objekt (RefObject speicherung)
        /// </summary>
        protected virtual IEventLog EventLog
        {
            get {return null;}
        }

        /// <summary>
        /// Reads block data from model base and initializes the block
        /// </summary>
        internal bool ReadModelData(CProcessModelBase modelBase)
        {
            // Blockdatenobjekt vom Modell erzeugen lassen und damit das
            // Block aus dem Datenspeicher lesen
            CProcessBlockData blockData = modelBase.CreateBlockData();
            bool success = false;
            if (blockData.Select(m_Key))
            {
                success = true;

                // Create a Tagdata object to read from datastore
                CProcessTagData tagData = blockData.CreateTagData();
                
                // All tags will read their data via Read-Methode
                // Tag objects may be object of classes CProcessTag or CProcessNcTag
                for (int i=0;i < m_Tags.Count;++i)
                {
                    CProcessTag tag = m_Tags[i] as CProcessTag;
                    string address = tag.Address;
                    string blockRef = tag.BlockRef;
                    
                    tagData.Select(address, blockRef);
                    success &= tag.Init(tagData);
                }
                
                // Read blocktext from datastore
                m_Text = blockData.Text;
            }
            blockData = null;
            return success;
        }

        // All Registrierbaren Instanzen (Tags, Aspekte, Events) der Block-Instanz
        // erhalten das GlobalData-Objekt Im Normalfall wird ein CProcessModel übergeben
        // wenn der Block geschrieben oder gelesen wird, muss das GoblalData-Objekt entsprechend
        // auf das Modell, das Mirror oder auf null gesetzt werden
        // Mirror-Tags müssen wissen auf welches Modell sie verweisen
        internal IProcessMirrorGlobalData GlobalData
        {
            set
            {
                for (int i=0;i < m_Tags.Count;++i)
                    m_Tags[i].GlobalData = value;
            }
        }

        // Die Liste der Transportkennungen die der Block an den Automatisierratengeber liefert
        internal CProcessTransIdList TransIdList
        {
            get
            {
                CProcessTransIdList list = new CProcessTransIdList();
                for (int i=0;i < m_Tags.Count; ++i)
                    list.Add(m_Tags[i].TransId);
                return list;
            }
        }

        // Anhand einer Transportkennung ein Tag holen
        internal CProcessTag GetTag(IProcessTransId transId, CProcessTagList.eCompare compare)
        {
            int index = m_Tags.Find(transId, compare);
            if (index == -1)
                return null;
            return m_Tags[index];
        }

        // Ein oder mehrere Tags zum Schreiben registrieren
        // Gleichzeitig diese als Block markieren zum Schreiben
        // Es können auch falsche Tags registriert sein.
        // Wenn alle Registrierungen falsch sind wird FALSE geliefert
        // null für tags entspricht Register aller Tags
        internal bool Register(String[] tagNames, CProcessTrigger trigger)
        {
            if (m_Tags.Count == 0)
                return true;

			CProcessTagList searchTags = GetListToRegister(tagNames);
            for (int i=0;i < searchTags.Count;++i)
            {
                CProcessTag tag = searchTags[i];
            
                tag.Register(trigger, true);
            }
            return searchTags.Count > 0;
        }

        internal bool Register(string tagName, CProcessTrigger trigger)
        {
            return Register(new string[]{tagName}, trigger);
        }

        internal bool Register(String name, CProcessBlock.eRegType regType,
            CProcessTrigger trigger)
        {
            if (regType == CProcessBlock.eRegType.rtTag)
                return Register(name, trigger);
                
            CProcessAspect aspect = GetAspect(name, regType);
            if (aspect == null)
                return false;
                
            aspect.Register(trigger);
            // Wenn der Aspekt Ereignisse verwendet, werden die Ereignisse ebenfalls
            // angemeldeet
            if (aspect.IsUseEvents)
                m_Events.Register(trigger);
                
            return true;
        }

        // Remove one or more tags from the write list
        // if no tags deregistered and there are other tags in write list,
        // the block still marked to write
        // null for tags means all tags
        internal bool Deregister(string[] tagNames, CProcessTrigger trigger)
        {
            if (m_Tags.Count == 0)
                return true;

            CProcessTagList writeTags = GetListToRegister(tagNames);
            for (int i = 0; i < writeTags.Count; ++i)
            {
                // Das eigentliche Tag zur Liste an "zu schreibende" Zeitstempel deregistrieren
                CProcessTag tag = writeTags[i];
                if (!tag.Deregister(trigger, true))
                {
                    CTraceLog.TraceWarningCC(EventLog, "Tag {0}.{1} ({2}) was not registered\n",
                        Name, tag.Name, m_Type);
                }
            }
            return writeTags.Count > 0;
        }

        internal bool Deregister(string tagName, CProcessTrigger trigger)
        {
            return Deregister(new string[]{tagName}, trigger);
        }

        internal bool Deregister(string name, CProcessBlock.eRegType regType,
            CProcessTrigger trigger)
        {
            if (regType == CProcessBlock.eRegType.rtTag)
                return Deregister(name, trigger);
                
            CProcessAspect aspect = GetAspect(name, regType);
            if (aspect == null)
                return false;
        
            aspect.Deregister(trigger);
            // Use aspect with events? Deregister events too
            if (aspect.IsUseEvents)
                m_Events.Deregister(trigger);
                
            return true;
        }

        /// <summary>
        /// Enhances the list of tags for ready to write
        /// </summary>
        /// <param name="writeOrder"></param>
        internal virtual int PickUpResolvedTags(CProcessOrder writeOrder)
        {
            if (!m_State.IsSet((long)CProcessBlock.eState.pbRsvChanged))
                return 0;
                
            m_State.Reset((long)CProcessBlock.eState.pbRsvChanged);
            int result = 0;
            for (int i = 0; i < m_Tags.Count; ++i)
            {
                CProcessTag tag = m_Tags[i];
                if (tag.PickUpResolved(writeOrder))
                    ++result;
            }
            return result;
        }

        internal virtual int BuildTagList(string aspect, CProcessTagList tagList)
        {
            if (tagList == null)
                return 0;
                
            CProcessTagList tags=null;
            
            // Tag in Tbaelle einfügen Aspect Tags holen
            if (aspect != string.Empty)
            {
                CProcessAspect aspectObj = GetAspect(aspect,
                    CProcessBlock.eRegType.rtAspect);
                if (aspectObj != null)
                    tags = aspectObj.Tags;
            }
            if (tags == null)
                tags = m_Tags;
            
            int index=0;
            for (int i=0;i < tags.Count;++i)
            {
                CProcessTag tag = tags[i];
                if (tag != null)
                {
                    tagList.Add(tag);
                       index++;
                }
            }
            
            return index;
        }

        /// <summary>
        /// Reads all registered Tags in Readlist from datastore
        /// </summary>
        /// <returns>
        /// Number of tags successfully read or only checked for already read
        /// </returns>
        internal virtual int ReadTags(CProcessOrder readOrder, CProcessHistoryProvider provider)
        {
            int result = 0;
            
            // Non-cyclic order reads all Tags
            if (!readOrder.IsCyclic)
            {
                for (int i=0;i < m_Tags.Count;++i)
                {
                    CProcessTag tag = m_Tags[i];
                    if (tag != null)
                        if (tag.Read(readOrder, provider))
                            ++result;
                }
            }
            else // cyclic order reads registered tags only
            {
                for (int i=0;i < m_Tags.RefCount;++i)
                {
                    CProcessTag tag = m_Tags.GetRefTag(i);
                    CheckAcquired(tag);
                    if (tag != null)
                        if (tag.Read(readOrder, provider))
                            ++result;
                }
            }
            if (m_Events.Read(readOrder))
                ++result;

            if (result > 0)
                m_State.Set((long)CProcessBlock.eState.pbPrcChanged);
            return result;
        }

        /// <summary>
        /// Passes PrcUser.NotifyChange to all Tags
        /// </summary>
        internal virtual int NotifyChange(CProcessOrder order)
        {
            // Make a list with all tags informed of PrcUser calls NotifyChange
            // This list can be read faster by PickUpWriteTags
            m_Tags.ClearRef();
            for (int i=0;i < m_Tags.Count;++i)
            {
                if (m_Tags[i].NotifyChange(order))
                    m_Tags.AddRef(i);
            }
            return m_Tags.RefCount;
        }

        /// <summary>
        /// Distribution of trigger event
        /// </summary>
        internal virtual int NotifyTriggered()
        {
            int result =0;
            for (int i=0;i < m_Tags.RefCount;++i)
            {
                CProcessTag tag = m_Tags.GetRefTag(i);
                if (tag != null)
                {
                    CheckAcquired(tag);
                    if (tag.NotifyTriggered())
                        result++;
                }
            }
            return result;
        }

        /// <summary>
        /// Referenzen der Nutzeraufträge auf Tags auflösen
        /// Tag in CProcessOrderTable::Prepare()
        /// </summary>
        internal int ResolveOperationTags(IProcessOperationTag[] tags)
        {
            int i,n = tags.Length;
            int result = 0;
      
            for (i = 0; i < n; ++i)
            {
                IProcessOperationTag tag = tags[i];
                if (tag.Key != CProcessKey.cEmptyKey)
                    if (tag.Key != Key)
                        continue;
      
                CProcessTag pTag = GetTag(tag.Name);
                if (pTag != null)
                {
                    tag.Tag = pTag;
                    ++result;
                }
            }
            return result;
        }
        
        internal int ResolveDepend(CProcessHistoryProvider provider)
        {
            int result=0;
            int i;
            
            for (i=0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
                if (tag.ResolveDepend(provider))
                    result++;
            }
           
            // Mindestens ein Tag hat sich geändert.
            // Es müssen die geänderten Tags zur Rückgabe an CProcessModel gesammelt werden
            if (result > 0)
                m_State.Set((long)CProcessBlock.eState.pbRsvChanged);
            return result;
        }
          
        internal void ClearServerTransId()
        {
            for (int i=0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
                tag.TransId.ServerKey = string.Empty;
            }
        }

    // -----------------------------------------------------------------------------
 
        /**
         * @brief Get a list of tags by their names.
         *        Theses tags can be for exampled written to the process model.
         * @param condition Names of tags or string array with empty entry
         * @return List of tag object pointers.
         */
        internal CProcessTagList SelectTags(IProcessObjectSelectCondition condition)
        {
            return m_Tags.Select(condition);
        }
    
        /**
         * @brief Get a list of aspects by their names.
         * @param condition Names of aspect or string array with empty entry
         * @return List of aspect object pointers.
         */
        internal CProcessAspectList SelectAspects(IProcessObjectSelectCondition condition)
        {
            return m_Aspects.Select(condition);
        }
    
        /// <summary>
        /// Creates the block with its tags, aspects and events
        /// from the block definition of the model
        /// </summary>
        /// <param name="modelBase">Model providing definition and description</param>
        /// <param name="blockKey">Key of the new block</param>
        /// <param name="blockType">Configured block type</param>
        /// <returns>true if all parts were created, otherwise false</returns>
        public bool Create(CProcessModelBase modelBase, CProcessKey blockKey, string blockType)
        {
            CProcessBlockDef blockDef = modelBase.GetBlockDefinition();
            if (!blockDef.Open())
                return false;

            // Name der Blockbeschreibung zum konfigurierten Typ holen
            string descType = blockDef.GetBlockDesc(blockType);
            CProcessBlockDesc blockDesc = modelBase.CreateBlockDesc();
            if (!blockDesc.Open(descType))
                return false;

            int nTags = blockDesc.TagCount;
            bool success;
            if (success = m_Tags.Alloc(nTags, true))
            {
                m_Key = blockKey;
                m_Type = descType;
                m_ConfType = blockType;
                m_Class = blockDef.GetClass(blockType);
                for (int i = 0; i < nTags; ++i)
                {
                    // Tagbeschreibung holen
                    CProcessTagDesc tagDesc = blockDesc.GetTagDesc(i);
                    success &= CreateTag(tagDesc);
                }
            }
            success &= CreateAspects(blockDesc);
            success &= CreateEvents(blockDesc);

            blockDesc.Close();
            blockDesc = null;
            return success;
        }

        /// <summary>
        /// Initialization of a block from model
        /// This function assumes the block is already created
        /// Only an initialisation of data will done.
        /// Mentioned in 1.validation, 2.Mirror, 3.establishing Acgift
        /// </summary>
        public bool Init(CProcessModelBase modelBase)
        {
            CProcessBlockDesc blockDesc = modelBase.CreateBlockDesc();
            CProcessBlockData blockData = modelBase.CreateBlockData();
            if ( !blockData.Select(m_Key) ||
                !blockDesc.Open(m_Type) )
                return false;
                
            bool success = Init(blockDesc, blockData);
            
            // Close all objects
            blockDesc.Close();
            blockData.Close();
            blockDesc = null;
            blockData = null;
            
            return success;
        }

        /// <summary>
        /// Create a list of transaction id
        /// </summary>
        public bool SetTransIdList(CProcessTagList tagList)
        {
            bool result = true;
            for (int i=0;i < m_Tags.Count;++i)
            {
                CProcessTag tag = m_Tags[i];
                if (tag.IsEvent)
                   result &= tagList.SetTag(tag);
            }
            if (!result)
            {
                CTraceLog.TraceWarningCC(EventLog,
                    "Preparing FaultAnalysis. Block {0} (TranaktionId) already exists", Name);
            }

            return true;
        }

        /// <summary>
        /// Informs whether this block belongs to the control class
        /// </summary>
        public bool IsControl
        {
            get {return m_Class == CProcessBlockDef.eClass.bdControl;}
        }
        /// <summary>
        /// Informs whether this block is of the non control class
        /// </summary>
        public bool IsNonControl
        {
            get {return m_Class == CProcessBlockDef.eClass.bdNonControl;}
        }

        /// <summary>
        /// Informs whether the block is locked for selection (acquired)
        /// </summary>
        public bool IsAcquired
        {
            get {return m_Tags.RefCount != 0;}
        }

        /// <summary>
        /// Overall blockname.
        /// It consists of the blockname and a possibly redundant
        /// group name
        /// </summary>
        public CProcessKey Key
        {
            get {return m_Key;}
        }

        /// <summary>
        /// Returns the block type for data
        /// </summary>
        public string Type
        {
            get {return m_Type;}
        }
        
        /// <summary>
        /// Block text
        /// </summary>
        public string Text
        {
            get {return m_Text;}
        }

        /// <summary>
        ///  returns the block type configured in the block description
        /// </summary>
        public string ConfType
        {
            get {return m_ConfType;}
        }

        /// <summary>
        /// Get the function area of the block
        /// </summary>
        public string FunctionArea
        {
            get {return m_FunctionArea;}
        }

        /// <summary>
        /// Get the TagList
        /// </summary>
        public CProcessTagList Tags
        {
            get {return m_Tags;}
        }

        /// <summary>
        /// Holt zu einem Aspektnamen die definierten Tags
        /// </summary>
        public CProcessTagList GetAspectTags(String name)
        {
            CProcessAspect aspect = GetAspect(name, CProcessBlock.eRegType.rtAspect);
            if (aspect == null)
                return new CProcessTagList();
            return aspect.Tags;
        }

        /// <summary>
        /// Liefert eine Liste der Aspektnamen als Namen
        /// </summary>
        public string[] AspectNameArray()
        {
            return m_Aspects.NameArray();
        }

        /// <summary>
        /// Holt das Tag zum Operation-Tag nach Name, ggf. nach Instance und Gruppe
        /// </summary>
        public CProcessTag GetTag(IProcessOperationTag operationTag)
        {
            CProcessTag result=null;
            if (operationTag.Tag != null)
            {
                result = operationTag.Tag;
                // Prüfung, ob das Referenztag auch diesem Block angehört.
                // Kann durch ResolveTags entstanden sein!
                if (FindTag(result.Name) == -1)
                    return null;
            }
            else
            {
                if (!operationTag.Key.IsEmpty)
                { // Gruppe wurde angegben prüfen, ob Block zur Gruppe gehört
                    if (Key != operationTag.Key) // Block gehört nicht zur Gruppe
                        return null;
                }
                result = GetTag(operationTag.Name);
            }
            return result;
        }

        /// <summary>
        /// Aufbau einer Tagliste aus CProcessOperationTag-Tabelle
        /// </summary>
        public CProcessTagList GetTagListFromOperationTags(IProcessOperationTag[] tags)
        {
            CProcessTagList result = new CProcessTagList();
            // Aufbau einer Taglist mit Tags zum Schreiben der Aufträge
            if (tags == null || tags.Length==0)
                return result;
                
            if (ResolveOperationTags(tags) == 0)
                return result;
                
            result.Alloc(tags.Length);
            for (int i=0;i < tags.Length;++i)
            {
                CProcessTag tag = tags[i].Tag;
                if (tag != null)
                    result.Add(tag);
            }
            return result;
        }

        /// <summary>
        /// Findet ein Prozeßtag nach Namen
        /// </summary>
        public int FindTag(String tagName)
        {
            int index = ((CProcessObjectArray)m_Tags).Find(tagName);
            if (index == -1)
            {
                CTraceLog.TraceErrorCC(EventLog, "Tag {0}.{1} ({2}) not found",
                    Name, tagName, m_Type);
            }
            return index;
        }

        /// <summary>
        /// Holt ein Prozeßtag nach Namen
        /// </summary>
        public CProcessTag GetTag(String tagName)
        {
            // Wenn der Name mit @ beginnt ist es ein Ereignis
            if (CProcessEvent.IsEvent(tagName))
                return GetEvent(tagName);
                
            CProcessTag result = m_Tags.GetTag(tagName);
            if (result == null)
            {
                CTraceLog.TraceErrorCC(EventLog, "Tag {0}.{1} ({2}) not found",
                    Name, tagName, m_Type);
            }
            return result;
        }

        /// <summary>
        /// Holt ein Prozeßtag nach Transaktionskennung
        /// </summary>
        public CProcessTag GetTag(IProcessTransId transId)
        {
            return GetTag(transId, CProcessTagList.eCompare.cmpEqual);
        }

        /// <summary>
        /// Holt ein Ereignis nach Name
        /// </summary>
        public CProcessEvent GetEvent(string eventName)
        {
            CProcessEvent result = m_Events.GetEvent(eventName);
            if (result == null)
            {
                CTraceLog.TraceErrorCC(EventLog, "Event {0}.{1} ({2}) not found",
                    Name, eventName, m_Type);
            }
            return result;
        }

        /// <summary>
        /// Bereitet die Fehleranalyse der Ereignisse für eine Gruppe vor
        /// </summary>
        public bool PrepareFaultAnalysis(string group)
        {
            return m_Events.PrepareFaultAnalysis(group);
        }

        /// <summary>
        /// Initialisiert die Fehleranalyse der Ereignisse
        /// </summary>
        public void InitFaultAnalysis()
        {
            m_Events.InitFaultAnalysis();
        }
   
        /// <summary>
        /// Liefert die Anzahl der referenzierten Blöcke
        /// </summary>
        public int BlockRefCount
        {
            get {return m_BlockRefs.Count;}
        }

        /// <summary>
        /// Liefert die referenzierten Blöcke des Datenpsichers (ohne -AS)
        /// </summary>
        /// <param name="eventsOnly">
        /// true, wenn nur referenzierte Blöcke der Ereignisse gesammelt werden sollen
        /// </param>
        /// <returns>Liste der referenzierten Blöcke als Zeichenkette</returns>
        public string GetBlockRefs(bool eventsOnly)
        {
            if (!eventsOnly)
                return m_BlockRefs.ToString();
                
            // Zusätzliche Auswertung nach Ereignissen
            CDelimitList result = new CDelimitList(',');
            for (int i = 0; i < m_Tags.Count; ++i)
            {
                CProcessTag tag = m_Tags[i];
                if (tag.IsEvent)
                    result.Add(tag.BlockRef);
            }
            return result.ToString();
        }

        /// <summary>
        /// Liefert die referenzierten Blöcke des Datenpsichers (ohne -AS)
        /// </summary>
        /// <returns>Liste der referenzierten Blöcke als Zeichenkette</returns>
        public string GetBlockRefs()
        {
            return GetBlockRefs(false);
        }

        /// <summary>
        /// Bildet für eine NC-Block-Instanz die Liste der Tags, die NC-Referenzen enthalten.
        /// </summary>
        /// <param name="eventsOnly">
        /// true, wenn nur referenzierte Blöcke der Ereignisse gesammelt werden sollen
        /// </param>
        /// <returns>
        ///  true, wenn Referenzen gefunden wurden, ansonsten false
        /// </returns>
        public bool GetBlockRefTagList(bool eventsOnly, CProcessNcBlockTagList tagList)
        {
            if (IsControl)
                return false;
            return GetNcBlockTagList(string.Empty, eventsOnly, tagList);
        }

        /// <summary>
        /// Bildet für die angegebene NC-Block-Referenz die Liste der Tags
        /// </summary>
        /// <param name="blockRef">die NC-Block-Referenz</param>
        /// <param name="eventsOnly">
        /// true, wenn nur referenzierte Blöcke der Ereignisse gesammelt werden sollen
        /// </param>
        /// <returns>
        /// true, wenn Referenzen gefunden wurden, ansonsten false
        /// </returns>
        public bool GetBlockRefData(String blockRef, bool eventsOnly,
            CProcessNcBlockTagList tagList)
        {
            if (IsControl)
                return false;
                
            int index;
            if ((index = m_BlockRefs.Find(blockRef)) == -1)
                return false;
                
            return GetNcBlockTagList(blockRef, eventsOnly, tagList);
        }

        /// <summary>
        /// Recordset of the block; no records are added
        /// </summary>
        /// <returns>Number of records, always 0</returns>
        public int GetRecordset(CProcessRecordset recordset)
        {
			return 0;
        }
        
        /// <summary>
        /// dumps all Tags in block
        /// </summary>
        /// <param name="aspect">name tags of this aspect only</param>
        /// <returns>ASCII text with tab-divided columns</returns>
        public string TagDump(string aspect, ref int rows, ref int cols)
        {
            if (aspect==string.Empty)
                return m_Tags.Dump(ref rows, ref cols);

            CProcessAspect aspectObj = GetAspect(aspect, CProcessBlock.eRegType.rtAspect);
            if (aspectObj!=null)
                return aspectObj.TagDump(ref rows, ref cols);
            rows=0;cols=0;
            return string.Empty;
        }
        public string EventDump(ref int rows, ref int cols)
        {
            return m_Events.Dump(ref rows, ref cols);
        }

        /// <summary>
        /// Dump
        /// </summary>
        public string Dump(ref int cols)
        {
            string result;
            string typeDump = m_Type;
            
            if (m_Type != m_ConfType)
                typeDump+="/"+m_ConfType;
                
            result = string.Format("{0}\t{1}\t{2}", m_Tags.RefCount, Name, typeDump);
            result += cLineFeed;
            cols = 3;
            return result;
        }

        /// <summary>
        /// Holt die aktuellen Werte (Aktion PrcUser.GetProcessData)
        /// Diese Funktion wird durch den Auftrag PROCESS_READ des Kommandotasks ausgelöst
        /// </summary>
        public virtual int ReadTags(CProcessOrder readOrder)
        {
            return ReadTags(readOrder, null);
        }

        /// <summary>
        /// Makes a list of tags ready to write
        /// </summary>
        public virtual int PickUpWriteTags(CProcessOrder order, bool forced)
        {
            int result = 0;
            for (int i=0; i < m_Tags.RefCount;++i)
            {
                CProcessTag tag = m_Tags.GetRefTag(i);
                CheckAcquired(tag);
                if (tag != null)
                {
                    if (tag.PickUpWrite(order, forced))
                        ++result;
                }
            }
            return result;
        }

        /// <summary>
        /// Triggers all modified Tags for S7 write
        /// </summary>
        public virtual void Trigger(CProcessTriggerOrder order)
        {
            if (!m_State.IsSet((long)(CProcessBlock.eState.pbPrcChanged)))
                return;

            m_State.Reset((long)CProcessBlock.eState.pbPrcChanged);
            CProcessKey blockKey = Key;
            
            // Trigger all aspects
            for (int i=0;i < m_Aspects.Count;++i)
                m_Aspects[i].Trigger(blockKey, order);
            
            // Trigger all events
            m_Events.Trigger(blockKey, order);
            // Trigger all tags
            for (int i=0;i < m_Tags.RefCount;++i)
            {
                CProcessTag tag = m_Tags.GetRefTag(i);
                CheckAcquired(tag);
                if (tag != null)
                    tag.Trigger(blockKey, order);
            }
        }
        
        public virtual void JoinEvent(CProcessTag tag)
        {
		      if (tag == null)
			      return;

		    if (!m_Events.IsEvent(tag.Name))
                return;
		
		    int nIndex = m_Events.Find(tag.Name);
            CProcessEvent processEvent;
		    if (nIndex == -1)
		    {
                CTraceLog.TraceErrorCC(EventLog,
                    "Event {0} for Block {1} ({2}) not found\n", tag.Name, Name, m_Type);
                return;
            }
      
		    // Einträge im Eregnis (Prozeßtags verknüpfen, Eregnistyp bestimmen)
		    processEvent= m_Events[nIndex];
		    processEvent.JoinTags();
	
		    // Anmelde-IDs vollständig bestimmt, Ereignis holen und bei dem Tag als Wert
		    // setzen
		    CProcessValue value = processEvent.Level;
		    tag.SetMaxValue(value);
            
        }

		public string Name { get {return m_Key.Name;}}

		#region IProcessObject Members

		public IProcessObject Clone(ICloneProvider provider)
		{
			return (CProcessBlock)CCloneProvider.SelfCloneOf(provider, this);
		}

		#endregion


		#region ICloneSource Members

		public abstract ICloneSource SelfClone(ICloneProvider provider);

		#endregion


		#region ICloneSource Members

		bool ICloneSource.Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, 
			ICloneProvider provider)
		{
			return false;
		}

		#endregion


		#region IProcessTagCreator Members

		CProcessTag IProcessTagCreator.CreateTag(string tagName, TypeCode type)
		{
			return CreateTag(tagName, type);
		}

		#endregion
    }
    
    /// <summary>
    /// Eine Liste der für die Prozeßsteuung relevanten Blockobjekte.
    ///
    /// Die Blöcke sind nach Gruppen sortiert. Die Gruppen können sich überlappen.
    /// In der Gruppe sind wiederum die Blockobjekte sortiert. Die Sortierung erfolgt
    /// nach Blöcken, für die ein Schreibauftrag vorliegt. In der Liste werden nun
    /// Manager für diese Blöcke eingerichtet.
    /// </summary>
    public class CProcessBlockList: CProcessObjectArray
    {
        // Transaktionsidentifikation aus der Blockliste
        IProcessTransId m_MaxTransId = CProcessTag.cInvTransID;

        public CProcessBlockList() {}

        protected CProcessBlockList(CProcessBlockList blockList) : base(blockList)
        {
        }

        /// <summary>
        /// Returns a duplicated of this object
        /// </summary>
        protected override CProcessObjectArray Clone()
        {
            return new CProcessBlockList(this);
        }

        CProcessBlock ToProcessBlock(IProcessObject prcObject)
        {
            try{return prcObject as CProcessBlock;}
            catch(Exception){}
            return null;
        }

        /// <summary>
        /// Searches a Block by key
        /// </summary>
        /// <param name="pos1">index to start searching</param>
        /// <param name="pos2">index to stop searching (exclusive)</param>
        /// <param name="key">key of searched block</param>
        /// <returns>
        /// -1 if no block found, otherwise index in the list
        /// </returns>
        protected int Find(int pos1, int pos2, CProcessKey key)
        {
            if (key.IsEmpty)
                return -1; // key not specified

            bool ignoreGrp = key.IsEmptyId;

            int result = -1;
            for (int i=pos1; i < pos2; ++i)
            {
                CProcessBlock block = this[i];
                if (ignoreGrp)
                {
                    if (! (key.Name == block.Key.Name))
                        continue;
                }
                else
                {
                    if (!key.CompareNameId(block.Key))
                        continue;
                }
                string groupIn = block.Key.Group;
                if (key.Group == groupIn)
                    return i;
                if (groupIn == string.Empty)
                    result = i;
            }
            return result;
        }

        /// <summary>
        /// Prüft ob das Blockobjekt zum Namen vorhanden ist
        /// </summary>
        /// <param name="pos1">Startindex</param>
        /// <param name="pos2">Endindex (exklusiv)</param>
        /// <param name="key">Gesuchter Blockname</param>
        /// <param name="type">Blockname</param>
        /// <returns>-1 nicht vorhanden, ansonsten der Index</returns>
        protected int Find(int pos1, int pos2, CProcessKey key, String type)
        {
            if (key.IsEmpty) 
                return -1; // Name nicht angegeben

            int i;
            CProcessBlock pBlock;
            for (i=pos1; i < pos2;++i)
            {
                i = Find(i, pos2, key);
                if (i==-1)
                    return -1;
                
                // Über den Namen ist ein Block gefunden worden, nun noch
                // den Typ aus dem Blockobjekt prüfen 
                pBlock = this[i];
                if (type == string.Empty || type == pBlock.Type)
                    return i;
            }

            string blockName = key.Name;
            string msg;
            if (type==string.Empty)
                msg = string.Format("Block {0} not found", blockName);
            else
                msg = string.Format("Block {0} ({1}) not found", blockName, type);
                
            CTraceLog.TraceError("{0}", msg);
            return -1;
        }

        protected int Find(int pos, CProcessKey key)
        {
            return Find(pos, Count, key, string.Empty);
        }

        protected override IProcessObject AsType(IProcessObject prcObject)
        {
            return prcObject as CProcessBlock;
        }

        protected override CProcessObjectArray CloneEmpty()
        {
            return new CProcessBlockList();
        }

		public new CProcessBlock this[int index] {get{return ToProcessBlock(base[index]);}}

        /**
         * @brief Determines the Tag from the block object which has the transaction id.
         * @param transId Transaction Id which belongs to IProcessTransId.
         * @param compare Comparison mode for search.
         * @return Pointer to the process tag
         */
        /// <summary>
        /// Determines the Tag from the block object which has the Transaction id
        /// </summary>
        /// <param name="transId">Transaction Id which belongs to IProcessTransId</param>
        /// <param name="compare">Comparison mode for search</param>
        /// <returns>Pointer to the process tag</returns>
        internal CProcessTag FindTag(IProcessTransId transId, CProcessTagList.eCompare compare)
        {
            for (int i=0; i < Count; ++i)
            {
                CProcessTag result = this[i].GetTag(transId, compare);
                if (result != null)
                    return result;
            }
            return null;
        }

        /// <summary>
        /// Get/set TransID max. value in blocklist
        /// </summary>
        internal IProcessTransId MaxTransId
        {
            get {return m_MaxTransId;}
            set
            {
                if(value.MirrorId > m_MaxTransId.MirrorId)
                    m_MaxTransId = value;
            }
        }

// Member Methoden -----------------------------------------------------------

        /**
         * @brief Holt die Blockobjektzeiger an Hand der Transportkennung
         * @param transId Zeiger auf ein Objekt, daß das Interface IProcessTransId
         *				  unterstützt
         * @param compare Vergleichsmodus bei der Suche nach der Transportkennung
         */
        /// <summary>
        /// Holt das Blockobjektzeiger an Hand der Transportkennung
        /// </summary>
        /// <param name="transId">Object, that implements the interface IProcessTransId</param>
        /// <param name="compare">In Comparison mode to the search result the transport</param>
        internal CProcessTag GetTag(IProcessTransId transId, CProcessTagList.eCompare compare)
        {
            return FindTag(transId, compare);
        }

        /**
         * @brief Liefert Blöcke optional nur mit Verbindungen als Stringarray
         * @param acquired true, wenn nur angeschlossene Blockobjekte
         */
        /// <summary>
        /// Liefert Blöcke optional nur mit Verbindungen als Stringarray
        /// </summary>
        /// <param name="acquired">true, if only connected block</param>
        public string[] NameArray(bool acquired)
        {
            string[] result = new string[Count];
            for (int i=0;i < Count;++i)
            {
                CProcessBlock block= this[i];
                if(!acquired || block.IsAcquired)
                {
                    CProcessKey key = block.Key;
                    result[i] = key.ToString();
                }
            }
            return result;
        }
    

        /**
         * @brief Prüft ob das Blockobjekt vorhanden ist
         * @param key Gesuchter Blockname
         * @param type Blockname
         * @return -1 nicht vorhanden, ansonsten der Index
         */
        public int Find(CProcessKey key, String type)
        {
            return Find(0, Count, key, type);
        }
        public int Find(CProcessKey key)
        {
            return Find(key, string.Empty);
        }

        /**
         * @brief Suche nach einem Blockobjekt ab der Position index mit
         *        Überlauf am Ende der Tabelle
         * @param pos	  Startindex
         * @param key	  Gesuchter Blockname
         * @param type Blockname
         * @return  -1 nicht vorhanden, ansonsten der Index
         */
        public int FindARound(int pos, CProcessKey key, String type)
        {
            int result = Find(pos,Count, key, type);
            if (result != -1)
                return result;
            
            // Not found
            return Find(0,pos, key, type);
        }
        private int FindARound(int pos, CProcessKey key)
        {
            return FindARound(pos, key, string.Empty);
        }

        /**
         * @brief Liefert ein Blockobjekt an Hand des Blocknamens
         * @param blockKey	Gesuchter Eintrag
         * @return Zeiger auf CProcessBlock oder NULL wenn der Block nicht vorhanden ist
         */
        public CProcessBlock GetBlock(CProcessKey blockKey)
        {
            int n;
            if ( (n = Find(blockKey)) == -1)
                return null;

            return this[n];
        }

        /**
         * @brief Liefert ein Blockobjekt an Hand der Blockreferenz
         * @param index	Index auf das Referenztabelle
         * @return Zeiger auf CProcessBlock oder 0 wenn der der Index ungültig ist
         */
        public CProcessBlock GetRefBlock(int index)
        {
            return ToProcessBlock(GetRefObject(index));
        }

        /// <summary>
        /// Liefert ein Blockobjekt an Hand des Blocknamens
        /// </summary>
        /// <param name="blockKey">Gesuchter Eintrag</param>
        /// <param name="tagName">tag name</param>
        /// <returns>Zeiger auf CProcessTag oder null wenn der Block/Tag nicht vorhanden ist</returns>
        public CProcessTag GetTag(CProcessKey blockKey, String tagName)
        {
            int n;
            if ((n = Find(blockKey)) == -1)
                return null;
            
            return this[n].GetTag(tagName);
        }

        /** @brief Gibt das CProcessTag-Objekt zur gelisten Transportkennung
         * @param transId  Objekt das IProcessTransId unterstüzt
         * @return Zeiger auf die CProcessTag-Instanz
         */
        /// <summary>
        /// Gives the CProcessTag object to output the transportation
        /// </summary>
        /// <param name="transId">Object implements the interface IProcessTransId</param>
        /// <returns>Pointer to instance of CProcessTag</returns>
        public CProcessTag GetTag(IProcessTransId transId)
        {
            return FindTag(transId, CProcessTagList.eCompare.cmpEqual);
        }
    
   
        /// <summary>
        /// Ersetzt ein Blockobjekt durch Abgeben eines anderen Blockobjektes (move)
        /// Das Blockobjekt welches ersetzen soll wird wie folgt unterschieden:<br>
        /// Ist blocks==null wird das Element an der Position pos mit der
        /// Gesamtzahl count ersetzt<br>
        /// Ist blocks != null wird das Blockobjekt mit dem Blocknamen des angegebenen
        /// Blockobjektes ersetzt<br>
        /// Wird nichts ersetzt wird FALSE geliefert.
        ///
        /// Nach dem Aufruf liegt das referenzierte Datenobjekt nur noch beim aufrufenden
        /// Blockobjekt.<br>
        /// Achtung: Wichtige Methode CProcessModel::ManagerUpdateNotify
        /// </summary>
        /// <param name="blocks">Pointer auf zu ersetztendes Datenobjekt<br>
        ///		Ist dieses NULL, wird der gespeicherte Zeiger benutzt</param>
        /// <param name="pos">Bei angegebenen Datenobject hält es den Index der
        ///		ersetzt werden soll.<br>Ist TagData NULL wird der Datensatz hinter diesem
        ///		Index ersetzt</param>
        /// <param name="count">Gesamtanzahl der Datensätze die beim ersetzen vorgegeben
        ///		werden sollen. Das ist wichtig, wenn die Anzahl der im Datenobjekt enthaltenen
        ///		Datensätze kleiner ist als count. Die übrig bleibenden Datensätze werden
        ///		gelöscht.</param>
        /// <returns>Timestamp updated</returns>
        public bool Replace(CProcessBlockList blocks, int pos, int count)
        {
            return base.Replace(blocks, pos, count);
        }

        public bool Replace(CProcessBlockList blocks)
        {
            return Replace(blocks, 0, 0);
        }

        /// <summary>
        /// Ersetzt alle CProcessBlock-Instanzen, die zur angegebenen Gruppe gehören
        /// durch die CProcessBlock-Instanz die in der Zeitstempelliste liegen.
        /// Liegen in der Liste keine Zeitstempel zur Gruppe vor, liefert die Methode FALSE
        /// </summary>
        /// <param name="group">Gruppenname</param>
        /// <param name="blocks">Liste mit den durch die Gruppe betroffenen Blöcken</param>
        /// <returns>true, wenn die Liste den Gruppenumfang umfasst und Ersetzungen durchgeführt
        /// wurden, ansonsten false</returns>
        public bool Replace(String group, CProcessBlockList blocks)
        {
            int j = 0;
            for (int i=0;i < Count;++i)
            {
                if (this[i]==null)
                    continue;
                CProcessKey key = this[i].Key;
                if (key.Group != group)
                    continue;
                    
                CProcessBlock pBlock = this[i];
                if (j<blocks.Count)
                    base[i] = blocks[j++];
                else
                    base[i]=null;
                if (pBlock!=null)
                    pBlock=null;
            }

            // Prüfmöglichkeit ob alle Blöcke in der Tabelle ersetzt wurden
            return j == blocks.Count;
        }

        public void CheckDoubleDefined()
        {
            for (int i=0;i < Count;++i)
            {
                CProcessKey key = this[i].Key;
                String type = this[i].Type;
                
                int index = i;
                while (++index < Count)
                {
                    if ((index = Find(index,key)) == -1)
                        break;
                        
                    CProcessBlock pBlock = this[index];
                    if (type == pBlock.Type)
                        break;
                }
            }
        }

        /// <summary>
        /// Selects the blocks matching the condition
        /// </summary>
        public CProcessBlockList Select(IProcessObjectSelectCondition condition)
        {
            return (CProcessBlockList)base.Select(condition);
        }

        /// <summary>
        /// dumps all blocks to ASCII string
        /// </summary>
        /// <param name="acquired">only acquired blocks</param>
        public String Dump(bool acquired, ref int cols)
        {
            String result = String.Empty;
            for (int i=0;i < Count;++i)
            {
                CProcessBlock block = this[i];
            
                if(!acquired || block.IsAcquired)
                    result += block.Dump(ref cols);
            }
            return result;
        }

        public override void DeleteAll()
        {
            for (int i=0; i < Count; ++i)
            {
                CProcessBlock block = this[i];
                if (block!=null)
                    block=null;
            }
        }
    }    
}
