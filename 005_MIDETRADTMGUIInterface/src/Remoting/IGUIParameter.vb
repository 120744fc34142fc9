Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.Remoting


Namespace Remoting


''''''''''''''''''''''''''''''''''''''''''''''''''''
' documentation : ref\interfaces.doc
''''''''''''''''''''''''''''''''''''''''''''''''''''


    Public Enum InstanceDataSetStates

        ''' <summary>
        ''' None is the first member and so has the value 0. A field of this type that was never
        ''' assigned reads as None.
        ''' </summary>
        None
        Initial
        AllDataLoaded
        ValidModified ' Values changed localy, but cans be transfered to DTM
        InvalidModified 'Values changed localy, cannot be transfered to DTM, Parameter range overriden
        ''' <summary>
        ''' The data set no longer matches the device.
        ''' </summary>
        Is_outdated
        ''' <summary>
        ''' A checksum of the data set is available, or found invalid.
        ''' </summary>
        CRC_available
        CRC_unvalid

        ' The names that the data server writes, each with the value of its meaning.
        Undefined = None
        Is_uptodate = AllDataLoaded

    End Enum

    ''' <summary>
    ''' Every value and limit here is a String, even for numeric parameters, so callers must parse
    ''' them before comparing. Because PersistentValue is the Default property, param(node) on an
    ''' IGUIParameter returns PersistentValue for that navigation node.
    ''' </summary>
    Public Interface IGUIParameter

        ''' <summary>
        ''' Persistent constant values
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' The name together with the path of the parameter in the data model.
        ''' </summary>
        ReadOnly Property FullName() As String

        ''' <summary>
        ''' Current parameter value
        ''' </summary>
        ReadOnly Property Value() As String

        ''' <summary>
        ''' Default parameter value
        ''' </summary>
        ReadOnly Property DefaultValue() As String

        ''' <summary>
        ''' Persistent parameter value 
        ''' </summary>
        Default ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String

        ''' <summary>
        ''' min value for absolute parameter range
        ''' </summary>
        ReadOnly Property RangeMinValueAbsolute() As String

        ''' <summary>
        ''' max value for absolute parameter range
        ''' </summary>
        ReadOnly Property RangeMaxValueAbsolute() As String

        ''' <summary>
        ''' number of valid ranges
        ''' wenn 0: Parameter hat keinen range
        ''' </summary>
        ReadOnly Property RangeCount() As Integer

        ''' <summary>
        ''' enthält maxima von n eindim Zellen (array mit n Eintraegen)
        ''' </summary>
        ReadOnly Property RangeMaxValues() As String()

        ''' <summary>
        ''' e.g. RangeMaxValues(0)...(RangeCount-1)
        ''' </summary>
        ReadOnly Property RangeMinValues() As String()

        ''' <summary>
        ''' This overload tests a string the caller passes in, so a value can be checked before it
        ''' becomes the current value.
        ''' </summary>
        Function IsOutOfRange(ByVal aValue As String) As Boolean

        ''' <summary>
        ''' This overload takes no input, so what it tests is up to the implementer.
        ''' </summary>
        Function IsOutOfRange() As Boolean

        ''' <summary>
        ''' Persistent name of parameter for display
        ''' </summary>
        ReadOnly Property Label() As String

        ''' <summary>
        ''' Persistent short name (a maximum of 8 character) 
        ''' </summary>
        ReadOnly Property ShortName() As String

        ''' <summary>
        ''' Short description o the parameter function
        ''' </summary>
        ReadOnly Property Help() As String

        ''' <summary>
        ''' Persistent Short Description for Tool Tip function
        ''' </summary>
        ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String

        ''' <summary>
        ''' Persistent engineering unit as string
        ''' </summary>
        ReadOnly Property Unit() As String

        ''' <summary>
        ''' Persistent parameter access 
        ''' </summary>
        ''' <remarks>true: read only parameter. No edit value field necessary, read result in value field</remarks>
        ReadOnly Property Style() As ParameterStyle

        ''' <summary>
        ''' Persistent flag to indicate if parameter is a numeric value or not
        ''' </summary>
        ''' <remarks>true: parameter is numeric. Input is checked for numeric values, check for range if defined</remarks>
        ReadOnly Property IsNumeric() As Boolean

        ''' <summary>
        ''' Persistent maximum input text field length
        ''' </summary>
        ReadOnly Property TextLength() As Integer

        ''' <summary>
        ''' Persistent access attribute.
        ''' </summary>
        ''' <remarks>True: Parameter can be read from device </remarks>
        ReadOnly Property IsReadable() As Boolean

        ''' <summary>
        ''' Persistent access attribute.
        ''' </summary>
        ''' <remarks>True: Parameter can be written to device </remarks>
        ReadOnly Property IsWriteable() As Boolean


        ''' <summary>
        ''' Persistent access attribute.
        ''' </summary>
        ''' <remarks>True: Parameter can be executed in device </remarks>
        ReadOnly Property IsExecutable() As Boolean

        ''' <summary>
        ''' Persistent access attribute
        ''' </summary>
        ''' <remarks>True: Parameter is an action parameter </remarks>
        ReadOnly Property IsAction() As Boolean

        ''' <summary>
        ''' Persistent value list. List of allowed values, seperated by ';' , no quotation
        ''' </summary>
        ReadOnly Property ValueList() As String

        ''' <summary>
        ''' Last communcation succeded or not
        ''' </summary>
        ''' <remarks>true&quot; when no error, accses on device was succesfull</remarks>
        ReadOnly Property IsCommunicationError() As Boolean

        ''' <summary>
        ''' May change with every device access
        ''' </summary>
        ''' <remarks>true: valid device/driver state </remarks>
        ReadOnly Property IsDeviceError() As Boolean
        ''' <summary>
        ''' May change with every device access
        ''' </summary>
        ''' <remarks>true: device state is error or comand response != ok </remarks>
        ReadOnly Property IsCommandError() As Boolean


        ''' <summary>
        ''' In_Range: value in band and no errors reported
        ''' Invalid: no value accessable
        ''' Out_of_Range: value or range min/max values currency out of band
        ''' </summary>
        ReadOnly Property State() As ParameterState

        ''' <summary>
        ''' returns "Error Text" when not IsDeviceError
        ''' returns "Device Error Text" when not IsCommandError
        ''' </summary>
        ReadOnly Property StateErrorText() As String

        ''' <summary>
        ''' Local "Device" or "Local"
        ''' </summary>
        ReadOnly Property Source() As ParameterSource


        ''' <summary>
        ''' prepare client for edit of parameter
        ''' </summary>
        ''' <returns>true when prepared, false when client not ready to edit</returns>
        Function DoPreEdit(ByVal astrClient As String) As Boolean

        ''' <summary>
        ''' transfer value to device/driver
        ''' </summary>
        Function DoPostEdit(ByVal astrClient As String) As Boolean

        ''' <summary>
        ''' Subclass to override MainGUIDisplay functionality
        ''' </summary>
        ''' <returns>new instance of an externel control</returns>
        ''' <remarks>when nothing is returned, do_pre_edit must read the value and transfer it to the value_edit field</remarks>
        Function GetExternalControl() As IGUIExternalControl

        ''' <summary>
        ''' index into imagestriplist in treeview
        ''' </summary>
        ReadOnly Property ValueIconIndex() As Integer

        ReadOnly Property IsInvalidModified() As Boolean
        ReadOnly Property ParameterIconIndex() As Integer
        ReadOnly Property IsUpperCase() As Boolean

        ''' <summary>
        ''' Reading is a read-only property but writing goes through SetProtectedByEdit, so callers
        ''' outside the implementation change the flag only through that method.
        ''' </summary>
        ReadOnly Property ProtectedByEdit() As Boolean
        Sub SetProtectedByEdit(ByVal abValue As Boolean)

    End Interface


    ''' <summary>
    ''' A separator has only text members, with no value, range, access or edit calls, so nothing on
    ''' it can be edited or written back. Its ToolTipText takes no node, unlike the parameter's, so
    ''' a separator shows the same tooltip on every navigation node.
    ''' </summary>
    Public Interface IGUISeparator
        ReadOnly Property Name() As String
        ReadOnly Property Label() As String
        ReadOnly Property Help() As String
        ReadOnly Property ToolTipText() As String
    End Interface


End Namespace
