Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTPersist
  ''' <summary>
  ''' Initializes a new instance of a component. If not implemented
  ''' a minimal implementation must be provided which creates the internal
  ''' default values
  ''' </summary>
  ''' <param name="aDtmInit">initial values for the data</param>
  Sub InitNew(ByVal aDtmInit As CRTDtmInit)

  ''' <summary>
  ''' Reads the data from the persistent storage or data-set
  ''' </summary>
  ''' <param name="aPropBag">property bag to read data from</param>
  Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)

  ''' <summary>
  ''' Writes the data to the persistent storage or data-set
  ''' </summary>
  ''' <param name="aPropBag">property bag to write data to</param>
  Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)

  ''' <summary>
  ''' Defines the states of a persistent in memory data
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(True)> _
  Enum RTDataPersistState
    ''' <summary>
    ''' This enum is exposed to COM although the interface is not. COM clients see the numbers
    ''' dpsPersistent = 0 and dpsTransient = 1. Reordering the members changes what those clients
    ''' receive.
    ''' </summary>
    dpsPersistent
    dpsTransient
    ' Other spellings of transient: the data changed and is not saved yet.
    Modified = dpsTransient
    Dirty = dpsTransient
    DoneOKDirty = dpsTransient
  End Enum
End Interface
