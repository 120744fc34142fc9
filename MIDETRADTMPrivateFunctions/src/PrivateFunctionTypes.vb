Option Explicit On
Option Strict On

' The value types of the contract between the DTM and its private-function plug-ins. Where the
' two sides spell one meaning differently (the DTM's data model and the C# plug-ins), both names
' stand here with the same value.

''' <summary>
''' Where an argument's value comes from.
''' </summary>
Public Enum TDataSource
    ''' <summary>No source set yet.</summary>
    NULL = 0
    ''' <summary>The initial (default) value of the parameter.</summary>
    parInit = 1
    ''' <summary>The value of the instance data set (group).</summary>
    parGroup = 2
    ''' <summary>The value read from the device.</summary>
    parDevice = 3
    DEVICE = parDevice
    eLoadFromDevice = parDevice
    ''' <summary>A value held by the plug-in itself, entered by hand.</summary>
    FDT_LOCAL = 4
    Manuell = FDT_LOCAL
    ''' <summary>Parameters that the data source filters before handing them on.</summary>
    dsParameterWithFilter = 5
End Enum

<Flags()> _
Public Enum TParameterFlags
    FDTPARAM_NONE = 0
    pfReadable = 1
    eRead = pfReadable
    pfWriteable = 2
    pfVisible = 4
    pfLocked = 8
    pfModified = 16
    ''' <summary>The value is invalid; set after a negative response or a communication error.</summary>
    pfInvalid = 32
    ERR = pfInvalid
    pfNonPersistent = 64
End Enum

<Flags()> _
Public Enum TTreeItemFlags
    TIF_NONE = 0
    tiReadable = 1
    tiWriteable = 2
    tiVisible = 4
    TI_VISIBLE = tiVisible
    ''' <summary>Shown greyed: not editable.</summary>
    tiLocked = 8
    TI_GRAY = tiLocked
End Enum

<Flags()> _
Public Enum TDirectoryFlags
    FDTDIR_NONE = 0
End Enum

<Flags()> _
Public Enum TSeparatorFlags
    ''' <summary>The argument is no separator.</summary>
    FDTSEP_INVALID = 1
End Enum

''' <summary>
''' The action during which the DTM calls a private function. 0 is no particular action.
''' </summary>
Public Enum TCurrentAction
    READ_DEVICE = 1
    eMachineAction = 2
    eTrend = 3
End Enum

''' <summary>
''' The FDT operation phase the DTM runs in. No plug-in asks for a particular phase.
''' </summary>
Public Enum TOperationPhase
    opNone = 0
End Enum

''' <summary>
''' How openConnection validates the communication: not at all, once (address only) or on
''' every transaction (address and type of data).
''' </summary>
Public Enum TValidateType
    none = 0
    vtNone = none
    one = 1
    vtAddress = one
    all = 2
    vtAddressAndTypeOfData = all
End Enum

''' <summary>
''' Class of a device response code. Neutral is a good value.
''' </summary>
Public Enum TResponseCodeClass
    Neutral = 0
    rcGoodValue = Neutral
    rcCommunication = 1
    rcFatalDevice = 2
    rcUnknownDefault = 3
End Enum

''' <summary>
''' ICommunicationItemEventArgs.CommunicationStatus carries these values as an Int32: 0 is no
''' error, any other value is the transport's error code.
''' </summary>
Public Enum CommunicationStatus
    NoError = 0
End Enum

Public Delegate Sub CommunicationResultEventHandler(ByVal obj As ICommunicationItemEventArgs)
Public Delegate Sub ReadResultEventHandler(ByVal obj As IReadItemEventArgs)
Public Delegate Sub UpdateDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
''' <summary>
''' Progress of a complete device upload or download, in percent.
''' </summary>
Public Delegate Sub ProgressDelegate(ByVal anProgress As Integer)
