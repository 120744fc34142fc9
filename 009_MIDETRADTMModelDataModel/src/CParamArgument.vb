' Presents a parameter as a function argument that holds edits locally until Detach. Data source,
' parameter flags, icon index and value each have a field whose empty state (NULL, a null
' CArgProperties, INVALIDICON or Nothing) means unchanged; reads return the held change if there
' is one and otherwise the parameter's own value. Detach writes each held change to the parameter,
' reports ftArgState for property changes and ftArgValue when the value is accepted, and merges in
' the base class's result. Descriptive properties such as Comment, Unit, Range and ShortName read
' straight from the parameter.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

Public Class CParamArgument : Inherits CValueArgument
    ''' <summary>
    ''' Marks that no local icon change is held.
    ''' </summary>
    Private Const INVALIDICON As Integer = -2
    ''' <summary>
    ''' Protected so that the group subclasses can look up tokens on the same parameter.
    ''' </summary>
    Protected m_Parameter As CParameter = Nothing
    Private m_ParameterFlags As CArgProperties = New CArgProperties()
    ''' <summary>
    ''' NULL means the parameter's own source is reported and nothing is written on Detach.
    ''' </summary>
    Private m_DataSource As TDataSource = TDataSource.NULL
    Private m_IconIndex As Integer = INVALIDICON

    Public Sub New(ByVal aParameter As CParameter)
        m_Parameter = aParameter
    End Sub

    ''' <summary>
    ''' Maps the three data sources; any other value returns Nothing, which becomes the enum's
    ''' default value.
    ''' </summary>
    Private Function TDataSourceToParameterSource(ByVal anDataSource As TDataSource) As ParameterSource
        Select Case anDataSource
            Case TDataSource.parInit
                Return ParameterSource.Initial
            Case TDataSource.parGroup
                Return ParameterSource.Dataset
            Case TDataSource.parDevice
                Return ParameterSource.Device
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Does the inverse mapping: Initial, Dataset and Device map back, and anything else gives
    ''' TDataSource's default.
    ''' </summary>
    Private Function ParameterSourceToTDataSource(ByVal anParamSource As ParameterSource) As TDataSource
        Select Case anParamSource
            Case ParameterSource.Initial
                Return TDataSource.parInit
            Case ParameterSource.Dataset
                Return TDataSource.parGroup
            Case ParameterSource.Device
                Return TDataSource.parDevice
            Case Else
                Return Nothing
        End Select

    End Function

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim eft As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        ' Each held property change is written to the parameter and marks ftArgState.
        If m_DataSource <> TDataSource.NULL Then
            m_Parameter.ParameterSource = TDataSourceToParameterSource(m_DataSource)
            eft = IFunctionNotify.ftEvent.ftArgState
        End If
        If Not m_ParameterFlags.IsNull Then
            m_Parameter.ArgProperties = m_ParameterFlags
            eft = IFunctionNotify.ftEvent.ftArgState
        End If
        If m_IconIndex <> INVALIDICON Then
            m_Parameter.IconIndex = m_IconIndex
            eft = IFunctionNotify.ftEvent.ftArgState
        End If
        ' The value goes last and only adds ftArgValue when SetValueModified returns True, so a
        ' pending value that is refused leaves just the state flags.
        If Not m_Value Is Nothing Then
            If m_Parameter.SetValueModified(astrClient, m_Value, False) Then
                eft = eft Or IFunctionNotify.ftEvent.ftArgValue
            End If
        End If

        Return eft Or MyBase.Detach(astrClient)
    End Function

    Public Overrides ReadOnly Property Comment() As String
        Get
            Return m_Parameter.Text
        End Get
    End Property

    Public Overrides ReadOnly Property CommunicationItem() As String
        Get
            Return m_Parameter.ResolveServerKey()
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource() As TDataSource
        Get
            If m_DataSource <> TDataSource.NULL Then
                Return m_DataSource
            End If
            ' With no local source the parameter's source is translated, e.g.
            ' ParameterSource.Dataset reads as parGroup.
            Return ParameterSourceToTDataSource(m_Parameter.ParameterSource)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultValue() As String
        Get
            Dim value As CProcessValue = m_Parameter.GetPropertyValue("Default")
            Return value.ToString()
        End Get
    End Property

    Public Overrides Property DoubleValue() As Double
        Get
            ' A pending value takes precedence over the parameter's stored value.
            Dim anValue As CVariantValue = m_Value
            If anValue Is Nothing Then
                anValue = m_Parameter.Value
            End If
            ' The result starts at 0.0 before the conversion.
            Dim result As Double = 0.0
            anValue.GetConvertValue(result)
            Return result
        End Get
        Set(ByVal Value As Double)
            ' The pending value is typed with the parameter's data type, not Double, and is
            ' written only on Detach.
            m_Value = New CProcessValue(Value, m_Parameter.DataType)
        End Set
    End Property

    Public Overrides Property ErrorMessage() As String
        Get
            Return m_Parameter.ErrorText
        End Get
        Set(ByVal Value As String)
            ' Written straight to the parameter, unlike the value and flags, which wait for
            ' Detach.
            m_Parameter.ErrorText = Value
        End Set
    End Property
    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' The lookup uses the "_PARAMETER" type key; Empty, compared by reference, maps to
        ' Nothing.
        Dim res As CProcessValue = m_Parameter.GetValueFromTypeKey(a_strToken, "_PARAMETER")
        If res Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return res.ToString
    End Function
    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_Parameter.Name
        End Get
    End Property

    Public Overrides Property IconIndex() As Integer
        Get
            If Not m_IconIndex = INVALIDICON Then
                Return CInt(m_IconIndex)
            End If
            Return m_Parameter.IconIndex
        End Get
        Set(ByVal Value As Integer)
            ' A value equal to the parameter's icon is not stored and leaves any earlier local
            ' change in place; e.g. with a parameter icon of 3, setting 5 and then 3 keeps 5.
            If m_Parameter.IconIndex <> Value Then
                m_IconIndex = Value
            End If
        End Set
    End Property

    Public Overrides Property IntValue() As Integer
        Get
            Dim anValue As CVariantValue = m_Value
            If anValue Is Nothing Then
                anValue = m_Parameter.Value
            End If
            Dim result As Integer = 0
            anValue.GetConvertValue(result)
            Return result
        End Get
        Set(ByVal Value As Integer)
            ' Widened to Long before the value is built with the parameter's data type.
            m_Value = New CProcessValue(CType(Value, Long), m_Parameter.DataType)
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Parameter.Label
        End Get

    End Property


    Public Overrides Property ParameterFlags() As MIDETRA.DTM.PrivateFunctions.TParameterFlags
        Get
            If Not m_ParameterFlags.IsNull Then
                Return m_ParameterFlags.ParameterFlags
                'return current changes processed by local IArgInfo caches
            End If
            Dim _argProperties As CArgProperties = m_Parameter.ArgProperties
            Return _argProperties.ParameterFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TParameterFlags)
            Dim _argProperties As CArgProperties = m_Parameter.ArgProperties
            ' Stores only a change from the parameter's flags; setting the parameter's own value
            ' back clears it.
            If _argProperties.ParameterFlags <> Value Then
                m_ParameterFlags = New CArgProperties(Value)
            Else
                m_ParameterFlags = New CArgProperties()
            End If
        End Set
    End Property


    Public Overrides ReadOnly Property Range() As String
        Get
            Return m_Parameter.Range.ToString()
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Return m_Parameter.GetPropertyString("ShortName")
        End Get
    End Property

    Public Overrides ReadOnly Property Unit() As String
        Get
            Return m_Parameter.Unit
        End Get
    End Property

    Public Overrides Property Value() As String
        Get
            ' Shows the pending value if one is held, otherwise the parameter's current value.
            If Not m_Value Is Nothing Then
                Return m_Value.ToString()
            End If
            Return m_Parameter.Value.ToString()
        End Get
        Set(ByVal aStrValue As String)
            ' The string is handed to CProcessValue with the parameter's data type and kept until
            ' Detach.
            m_Value = New CProcessValue(aStrValue, m_Parameter.DataType)
        End Set
    End Property


End Class
