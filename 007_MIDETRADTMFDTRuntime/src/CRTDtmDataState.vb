Imports System.Threading
Imports MIDETRA.DTM.FDT.Channels
Imports Jigfdt.Fdt100

''' <summary>
''' Data persistence state constants.
''' </summary>
''' <remarks>
''' Every modifyable data context has a persistence state. If a data context is in
''' <see cref="IRTPersist.RTDataPersistState.dpsPersistent">persistent</see> state, every modification of the data
''' context, e.g. by calling the set and update parameter methods, will be sent to the field device.
'''
''' Otherwise, it the data context is in <see cref="IRTPersist.RTDataPersistState.dpsTransient">transient</see> state,
''' it is assumed that the modification is done for preparetion of a modification process scheduled by FDT, that will
''' take care for sending the modification at the proper time.
'''
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTDtmDataState

	Implements IRTPersist

	''' <summary>
	''' Data set state constants
	''' </summary>
	''' <remarks>
	''' Informs the DTM what operation is currently executed on the data set or tells the DTM what data set operation
	''' has finished. Wrong sequences of calls leads into faulty data sets and serious consequences. Therefore don't mix
	''' these calls up and carefully follow the rules.
	''' </remarks>
	<System.Runtime.InteropServices.ComVisible(False)>
	Public Enum RTDtmDataSetState
		dssDefault = 0              ''''' =0. Data sets work as before. This is the default state.
		dssValidModified = 1        ''''' =1. A valid data set modification has been finished
		dssInvalidModified = 2      ''''' =2. An invalid data set modification has been finished
		dssAllDataLoaded = 3        ''''' =3. Data are loaded on GoOnline and SetupDevice
		dssZombie = 4               ''''' =4. Zombie state. Do not modifiy the data set after state has been set to zombie. No modification will be persisted after this state has been set. Zombie state meant for illegal DTMs.
		Checksum_Available = 5      ' A checksum of the data set is available.
		Checksum_Unvalid = 6        ' The data set's checksum does not match.
		' Other spellings of the states above.
		CleanState = dssDefault
		DataSet_Empty = dssDefault
		DownloadModified = dssValidModified
		ValidateModified = dssInvalidModified
		DataSet_Inconsistent = dssInvalidModified
		DataSet_Consistent = dssAllDataLoaded
	End Enum

	''' <summary>
	''' Name of data set state persistent property.
	''' </summary>
	''' <remarks>
	''' This property is used to persist the current <see cref="RTDtmDataSetState">data set state</see>
	''' of the parent <see cref="CRTDtmInterface">DTM interface</see>.
	''' </remarks>
	Private Const DATASTATE_PROPERTY_NAME As String = "DTMRuntime.DataSetState"

	''' <summary>
	''' Name of modifiedInDevice persistent property.
	''' </summary>
	''' <remarks>
	''' This property is used to persist the current modifiedInDevice data state
	''' of the parent <see cref="CRTDtmInterface">DTM interface</see>.
	''' </remarks>
	Private Const MODIFIEDINDEVICE_PROPERTY_NAME As String = "DTMRuntime.ModifiedInDevice"

#Region "Initialization"

	''' <summary>
	''' Initializes the object for persistence purposes.
	''' </summary>
	''' <param name="aDtmInit"></param>
	''' <remarks>
	''' <para>
	''' Initializes the persistable data context and the implementing object. An object is expected to set
	''' the persistence state (or persistence states of the contained data context(s)) to default values
	''' (<see cref="IRTPersist.RTDataPersistState.dpsPersistent">persistent</see> for modifyable data, e.g. instance data
	''' and <see cref="IRTPersist.RTDataPersistState.dpsTransient">transient</see> for unmodifyable data contexts). All
	''' internally managed objects that run in different threads may be started and made ready to process.
	''' </para>
	''' </remarks>
	''' <overloads>
	''' <summary>
	''' Initializes the object according the persistent data context semantic.
	''' </summary>
	''' </overloads>
	Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew

		'''''' InitNew should never touch data state flags not being involved in the DTM data set.

		Dim transAfterDSState As Boolean

		' Registered objects are initialized first, in collection order, before this object's own
		' state is reset.
		Dim persistObj As IRTPersist
		For Each persistObj In m_PersistColl
			persistObj.InitNew(aDtmInit)
		Next

		' The switch to transient is turned off while defaults are applied, so initialization
		' never moves DataPersistState to transient or takes a data set lock. The caller's setting
		' is restored afterwards.
		transAfterDSState = m_bTransientAfterDataSetStateChanged
		' Clear the transient flag => The following calls will not set DPS to transient
		m_bTransientAfterDataSetStateChanged = False
		DataSetState = RTDtmDataSetState.dssDefault
		ModifiedInDevice = False
		m_bTransientAfterDataSetStateChanged = transAfterDSState

	End Sub

	''' <summary>
	''' Reads all the properties from the morphing property bag.
	''' </summary>
	''' <param name="aPropBag"></param>
	''' <remarks>
	''' A DTM has not to do anything here, if it isn't persistent. Persistent data however have not to
	''' be written to/read from the Fieldtool project files as serialized XML. The conserver is expected
	''' to call WriteToPropertyBag and ReadFromPropertyBag methods instead. CRTDtmDataState will follow this
	''' approach only for the <see cref="DataSetState">data set state</see> information. The property bag
	''' will be serialized as XML by the consumer servant. See also:
	''' <see cref="IRTPersist.ReadFromPropBag">ReadFromPropBag</see>,
	''' <see cref="CRTPropertyBag">CRTPropertyBag</see>.
	''' </remarks>
	''' <overloads>
	''' <summary>
	''' Supplies the morphing property bag with all persistable data.
	''' </summary>
	''' </overloads>
	Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag

		' Registered objects read their properties first, in registration order, before this
		' object restores its own state.
		Dim persistObj As IRTPersist
		For Each persistObj In m_PersistColl
			persistObj.ReadFromPropBag(aPropBag)
		Next
		' Loading a saved state must not count as a modification, so the switch to transient is
		' off while DataSetState and ModifiedInDevice are assigned. Missing properties fall back
		' to dssDefault and False.
		Dim transAfterDSState As Boolean = m_bTransientAfterDataSetStateChanged
		'' Clear the transient flag => The following calls will not set DPS to transient
		m_bTransientAfterDataSetStateChanged = False
		'' ReadFromPropBag() should never touch busy flag.
		DataSetState = CType(aPropBag.ReadProperty(DATASTATE_PROPERTY_NAME, CType(RTDtmDataSetState.dssDefault, Object)), RTDtmDataSetState)
		'' Load modifiedInDevice information
		ModifiedInDevice = CType(aPropBag.ReadProperty(MODIFIEDINDEVICE_PROPERTY_NAME, CType(False, Object)), Boolean)
		m_bTransientAfterDataSetStateChanged = transAfterDSState

	End Sub

	''' <summary>
	''' Writes all the properties to the morphing property bag.
	''' </summary>
	''' <param name="aPropBag"></param>
	''' <remarks>
	''' <para>
	''' A DTM has not to do anything here, if it isn't persistent. Persistent data however have not to
	''' be written to/read from the Fieldtool project files as serialized XML. The conserver is expected
	''' to call WriteToPropertyBag and ReadFromPropertyBag methods instead. CRTDtmDataState will follow this
	''' approach only for the <see cref="DataSetState">data set state</see> information. The property bag
	''' will be serialized as XML by the consumer servant. See also:
	''' <see cref="IRTPersist.WriteToPropBag">WriteToPropBag</see>,
	''' <see cref="CRTPropertyBag">CRTPropertyBag</see>.
	''' </para>
	''' <para>
	''' The FDT Server doesn't do any field modifications during persistence, i.e. must not lock
	''' the data set for modifications.
	''' </para>
	''' </remarks>
	''' <overloads>
	''' <summary>
	''' Supplies the morphing property bag with all persistable data.
	''' </summary>
	''' </overloads>
	Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag

		Dim persistObj As IRTPersist
		For Each persistObj In m_PersistColl
			persistObj.WriteToPropBag(aPropBag)
		Next
		' The defaults given here match those in ReadFromPropBag, so a value equal to its default
		' reads back unchanged. DataSetState is read through the getter, which first refreshes it
		' from the data model.
		aPropBag.WriteProperty(DATASTATE_PROPERTY_NAME, DataSetState, CType(RTDtmDataSetState.dssDefault, Object))
		aPropBag.WriteProperty(MODIFIEDINDEVICE_PROPERTY_NAME, ModifiedInDevice, CType(False, Object))

	End Sub

#End Region

#Region "Data manager implementation"

	''' <summary>
	''' Number of OnParameterChanged calls currently running, counted with Interlocked. Nested calls
	''' also count.
	''' </summary>
	Private m_nOnParameterChangedDepth As Integer = 0
	''' <summary>
	''' Holds 0 or 1 and is switched only with Interlocked.CompareExchange, so FdtLock is raised
	''' once until OnUnlockDataSet raises FdtUnlock.
	''' </summary>
	Private m_nForeignLocked As Integer = 0

	Private m_LockObj As Object = New Object()
	Private m_DataPersistState As IRTPersist.RTDataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
	Private m_FdtDataSetState As RTDtmDataSetState = RTDtmDataSetState.dssDefault
	''' <summary>
	''' Nesting count of LockData. The container lock is taken only on the step from 0 to 1 and
	''' released only on the step from 1 to 0. For example, two LockData calls give 2; the first
	''' UnlockData returns False with 1 left, and the second releases the container lock and returns
	''' True.
	''' </summary>
	Private m_nLocked As Integer = 0
	''' <summary>
	''' True while a transient state was requested in an FDT state where the data set could not be
	''' locked yet.
	''' </summary>
	Private m_bDataPersistLockRequired As Boolean = False
	Private m_PersistColl As New Collection
	Private m_RTContext As CRTContext
	Private m_bTransientAfterDataSetStateChanged As Boolean = TRUE
	''' <summary>
	''' Integer rather than Boolean so Interlocked.Exchange can report the previous value.
	''' </summary>
	Private m_nModifiedInDevice As Integer = 0

	Public Sub New(ByVal RTContext As CRTContext)
		m_RTContext = RTContext
	End Sub

	Public Function LockData() As Boolean

		Dim lockSent As Boolean = FALSE

		Dim bRet As Boolean = FALSE
		SyncLock m_LockObj
			' A zombie data set or an unknown user level never gets a lock and is not counted.
			If m_FdtDataSetState = RTDtmDataSetState.dssZombie Or Me.m_RTContext.UserInformation.UserLevel <= CRTUserInformation.RTUserLevel.ulUnknown Then
				Return FALSE
			End If
			If m_nLocked = 0 Then
				With m_RTContext
					'' Lock the UserInterfaceLock
					If .FDTContainer.LockDataSet(.SystemTag) Then
						' A refused container lock leaves the count at 0, so the call returns
						' False.
						m_nLocked += 1
					Else
						' Try to send FdtLock event
						' Can only be send once
						If Interlocked.CompareExchange(m_nForeignLocked, 1, 0) = 0 Then
							lockSent = TRUE
						End If
					End If
				End With
			Else
				m_nLocked += 1
			End If
			bRet = m_nLocked > 0
		End SyncLock
		' The event is raised after m_LockObj is released, so its handlers do not run while the
		' lock is held.
		If lockSent Then
			m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtLock, Nothing)
		End If
		Return bRet

	End Function

	Public Function UnlockData() As Boolean
		SyncLock m_LockObj
			If m_FdtDataSetState = RTDtmDataSetState.dssZombie Then
				Return FALSE
			End If
			' Calling this without a lock held changes nothing and returns True.
			If m_nLocked > 0 Then
				If m_nLocked = 1 Then
					With m_RTContext
						' A failed container unlock is only logged; the count still drops to 0.
						If .FDTContainer.UnlockDataSet(.SystemTag) = FALSE Then
							.LogErrorMessage(.GetRuntimeDictionaryMessage("unlock_data_set_failed"))
						End If
					End With
				End If
				m_nLocked -= 1
			End If
			' return true if current state is not locked
			Return m_nLocked = 0
		End SyncLock
	End Function

	''' <summary>
	''' Called by consumer runtime to indicate parameter change outside the FDT container.
	''' </summary>
	''' <param name="aSystemTag">Identifies the parameter that's changed.</param>
	Public Sub OnChildParameterChanged(ByVal aSystemTag As String)
	End Sub

	''' <summary>
	''' Called by runtime to indicate that an explicit lock state should be set.
	''' </summary>
	Public Sub OnLockDataSet(ByVal aSystemTag As String, ByVal aUserName As String)
		' Try to send FdtLock event
		' Can only be send once
		If Interlocked.CompareExchange(m_nForeignLocked, 1, 0) = 0 Then
			m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtLock, Nothing)
		End If
	End Sub

	''' <summary>
	''' Called by runtime to indicate that an explicit unlock state should be set.
	''' </summary>
	Public Function OnUnlockDataSet(ByVal aSystemTag As String, ByVal aUserName As String) As Boolean

		' FdtUnlock is raised only if FdtLock was raised before. The result is always True.
		If Interlocked.CompareExchange(m_nForeignLocked, 0, 1) = 1 Then
			m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUnlock, Nothing)
		End If
		Return True

	End Function

	Public Sub OnParameterChanged(ByVal aSystemTag As String, ByVal aParameter As String)
		Dim nDepth As Integer = Interlocked.Increment(m_nOnParameterChangedDepth)

		Try
			' Nested calls only raise the depth count so that IsChangingFromOtherDTM reports them;
			' only the outermost call reads the XML. Exit Try still runs the decrement in Finally,
			' and read errors are swallowed.
			If nDepth <> 1 Then
				Exit Try
			End If

			' A successful read makes the data persistent again, which releases a lock taken for
			' the transient state, and asks every view to refresh.
			If CRTDtmParamPersist.ReadPrivatePersistenceXML(m_RTContext, aParameter, Me) Then
				''''' Do force a global update
				DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
				m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiUpdateAll, Nothing)
			End If

		Catch ex As Exception
			''''' Do not report any read errors occur
		Finally
			Interlocked.Decrement(m_nOnParameterChangedDepth)
		End Try

	End Sub

	Public Sub RegisterPersistObject(ByVal aPersistObj As IRTPersist, ByVal aKey As String, Optional ByVal aBefore As Object = Nothing, Optional ByVal aAfter As Object = Nothing)
		' Keys must be unique, because Collection.Add throws on a duplicate key. Position decides
		' the order of the InitNew, ReadFromPropBag and WriteToPropBag calls.
		m_PersistColl.Add(aPersistObj, aKey, aBefore, aAfter)
	End Sub

	Public Sub UnregisterPersistObject(ByVal aPersistObj As IRTPersist)
		Dim nIndex As Integer
		' Compares by reference and removes only the last matching entry. An object that was never
		' registered is ignored.
		For nIndex = m_PersistColl.Count To 1 Step -1
			Dim persistObj As IRTPersist = CType(m_PersistColl(nIndex), IRTPersist)
			If persistObj Is aPersistObj Then
				m_PersistColl.Remove(nIndex)
				Exit Sub
			End If
		Next
	End Sub

	Public Function GetPersistObject(ByVal aSelector As Object) As IRTPersist
		' The selector is a key string or a 1-based index. An unknown key throws.
		Return CType(m_PersistColl(aSelector), IRTPersist)
	End Function

	Public ReadOnly Property IsForeignLocked() As Boolean
		Get
			Return (m_nForeignLocked > 0)
		End Get
	End Property

	Public ReadOnly Property HaveLocked() As Boolean
		Get
			Return (m_nLocked > 0)
		End Get
	End Property

	''' <summary>
	''' Determine if we are changing from another modification method.
	''' </summary>
	Public ReadOnly Property IsChangingFromOtherDTM() As Boolean
		Get
			' True during any running OnParameterChanged call, including nested ones that skip
			' processing.
			Return m_nOnParameterChangedDepth > 0
		End Get
	End Property

	''' <summary>
	''' Determine if we are changing from set parameters call.
	''' </summary>
	Public ReadOnly Property IsChangingFromSetParameters() As Boolean
		Get
			Return m_RTContext.DtmParameters.InReadXML
		End Get
	End Property

	''' <summary>Setup transient persist state concerning foreign lock.</summary>
	''' <remarks>If DLL is locked by foreign instance, every modification will be transient. If
	''' we're going from persistent to transient persist state, we are required to get a 
	''' changeable DLL. If we're going from transient to persistent state, the lock could
	''' be removed as another DTM may have done some modifications and we did not propagate
	''' our internal data and may overwrite the other modifications.</remarks>
	Public Property DataPersistState() As IRTPersist.RTDataPersistState
		Get
			Return m_DataPersistState
		End Get
		Set(ByVal Value As IRTPersist.RTDataPersistState)
			SyncLock m_LockObj
				' A pending lock request makes a repeated assignment act again, so setting
				' transient a second time retries the lock once the FDT state allows it.
				If Value <> m_DataPersistState Or m_bDataPersistLockRequired Then
					Me.m_DataPersistState = Value
					If m_DataPersistState = IRTPersist.RTDataPersistState.dpsTransient Then
						' LockData re-enters m_LockObj on the same thread, which SyncLock permits.
						' If the lock fails, the failure is logged but the state stays transient.
						If m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet Then
							If Not LockData() Then
								m_RTContext.LogErrorMessage(m_RTContext.GetRuntimeDictionaryMessage("cannot_lock_data_set"))
								m_bDataPersistLockRequired = True
							Else
								m_bDataPersistLockRequired = False
							End If
						Else
							' Outside these FDT states the lock is deferred rather than taken.
							m_bDataPersistLockRequired = True
						End If
					ElseIf m_DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent Then
						' A deferred request never took a lock, so unlocking at this point would
						' release a lock held by another caller.
						If Not m_bDataPersistLockRequired Then
							UnlockData()
						End If
						m_bDataPersistLockRequired = False
					End If
				End If
			End SyncLock
		End Set
	End Property

	'''''' Concerning User interface lock if it's necessary
	Public Property DataSetState() As RTDtmDataSetState
		Get
			SyncLock m_LockObj
				' Once the state is zombie, the cached value is no longer refreshed from the data
				' model.
				If m_FdtDataSetState <> RTDtmDataSetState.dssZombie AndAlso m_RTContext.DataModel IsNot Nothing Then
					m_FdtDataSetState = m_RTContext.DataModel.DataSetState
				End If
				Return m_FdtDataSetState
			End SyncLock
		End Get
		Set(ByVal Value As RTDtmDataSetState)
			SyncLock m_LockObj
				Dim FdtOldState As RTDtmDataSetState = m_FdtDataSetState
				m_FdtDataSetState = Value

				' Unlike the getter, this assumes DataModel is set.
				m_RTContext.DataModel.DataSetState = value

				' Zombie releases the container lock whatever the nesting count and clears the
				' foreign-lock flag. From then on LockData and UnlockData return False.
				If Value = RTDtmDataSetState.dssZombie Then

					If m_nLocked > 0 Then
						With m_RTContext
							If .FDTContainer IsNot Nothing Then
								If .FDTContainer.UnlockDataSet(.SystemTag) = FALSE Then
									.LogErrorMessage(.GetRuntimeDictionaryMessage("unlock_data_set_failed"))
								End If
							End If
						End With
						m_nLocked = 0
					End If
					m_nForeignLocked = 0

				ElseIf Value <> FdtOldState AndAlso m_bTransientAfterDataSetStateChanged Then
					' Only a real change switches to transient. The comparison uses the cached
					' value, not the data model.
					DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
				End If

				If Value = RTDtmDataSetState.dssAllDataLoaded Then
					' Clearing ModifiedInDevice can itself switch to transient when the flag was
					' set.
					ModifiedInDevice = FALSE
				End If

			End SyncLock

		End Set
	End Property

	Public Property TransientAfterDataSetStateChanged() As Boolean
		Get
			Return m_bTransientAfterDataSetStateChanged
		End Get
		Set
			m_bTransientAfterDataSetStateChanged = Value
		End Set
	End Property

	Public Property ModifiedInDevice() As Boolean
		Get
			Return m_nModifiedInDevice <> 0
		End Get
		Set
			Dim nNewValue As Integer
			If Value = TRUE Then
				nNewValue = 1
			Else
				nNewValue = 0
			End If
			' Only a real change of the flag switches to transient; assigning the current value
			' does nothing.
			If Interlocked.Exchange(m_nModifiedInDevice, nNewValue) <> nNewValue Then
				If m_bTransientAfterDataSetStateChanged Then
					DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
				End If
			End If
		End Set
	End Property

#End Region

End Class
