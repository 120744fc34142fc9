' Wraps the external control, its function dependency, that function's application environment and
' its communication object as CRemoteStub stubs for a remote DTM client, and flattens function
' arguments and communication events into object arrays for the message stream. Each stub forwards
' its interface members to the object it wraps. Each stub also lists, in a creator table, the
' factory that wraps the next object in that chain. CRemoteFunctionDepend.ProcessPackedResponse
' answers the attach, detach and get-function messages, packing arguments as a count, one indexed
' key per argument and a trailing client key. The array classes fix their slot order with a
' private Fields enum.
Imports System.Windows.Forms
Imports FDTDTM100
Imports LANTAVIA.Libraries.Core
Imports MIDETRA.DTM
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

Namespace Remoting
    ''' <summary>
    ''' Implements the stubs to access to the remote interface of <see cref="IFunctionDepend">IFunctionDepend</see> interface from the remote DTM Server.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFunctionDepend
        Inherits CRemoteStub
        Implements IFunctionDepend

#Region " Declaration "
        ' ----------------------------------------------------------------------------------------------------
        '   Identifier of the messages.
        ' ----------------------------------------------------------------------------------------------------
        Public Const MTDGETFUNCTION As String = "$GetFunction"
        ''' <summary>
        ''' These names are matched against the "$Method" item in ProcessPackedResponse. The attach
        ''' message sends the current arguments back in the stream. The detach message carries
        ''' edited arguments and a client name, which are handed back to the wrapped object.
        ''' </summary>
        Public Const MTDATTACHARGS As String = "$AttachArgs"
        Public Const MTDDETACHARGS As String = "$DetachArgs"

        ' ----------------------------------------------------------------------------------------------------
        '   Creator_table.
        ' ----------------------------------------------------------------------------------------------------
        Private m_creatorTable() As TItem = New TItem() _
                                            {New TItem(GetType(IAppEnvironment), _
                                                       New CreatorDelegate(AddressOf Me.CreateAppEnvironment))}

#End Region

#Region " Construction / Destruction "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.New.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal aFunctionDepend As IFunctionDepend)
            MyBase.New()
            ' The wrapped instance receives every forwarded call and message. CreateAppEnvironment
            ' and the IFunctionDepend members dereference it without a check, so a Nothing
            ' argument fails only on first use.
            m_FunctionDepend = aFunctionDepend
        End Sub
#End Region

#Region " Stub Management "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.CreateAppEnvironment.
        ' ----------------------------------------------------------------------------------------------------
        Private Function CreateAppEnvironment(ByVal astrArgs() As String) As CRemoteStub
            ' Reached through the creator table when IAppEnvironment is requested. Each request
            ' builds a new CRemoteFuncAppEnvironment around whatever Environment the wrapped
            ' object returns at that moment, and the string arguments are ignored.
            Return New CRemoteFuncAppEnvironment(m_FunctionDepend.Environment)
        End Function

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.CreatorTable.
        ' ----------------------------------------------------------------------------------------------------
        Protected Overrides ReadOnly Property CreatorTable() As TItem()
            Get
                ' The table is filled by a field initializer, which VB runs only after
                ' MyBase.New() returns, so during the CRemoteStub constructor this property still
                ' yields Nothing. Its single entry pairs the IAppEnvironment type with
                ' CreateAppEnvironment.
                Return m_creatorTable
            End Get
        End Property

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.PackArgs.
        '
        ' The arguments <var>aFuncArgs</var> is packed in the message stream <var>aMessageStream</var>.
        ' ----------------------------------------------------------------------------------------------------
        Public Overloads Shared Function PackArgs(ByVal aFuncArgs() As IFunctionArgument, _
          ByVal astrClient As String, ByVal aMessageStream As CMessageStream) As Boolean
            Dim iArg As Integer

            ' aFuncArgs must not be Nothing. The count is written under "$ArgCount" before the
            ' Try, so reading Length on Nothing throws to the caller instead of producing False.
            ' UnpackArgs reads this key to size its array.
            aMessageStream.Add("$ArgCount", CObj(aFuncArgs.Length))
            Try
                ' Example with two arguments: ArgumentId(0) and ArgumentId(1) hold each argument's
                ' 19-slot array, and ArgumentId(2) holds the client name. The client key is
                ' therefore one index past the last argument, and with no arguments it sits at
                ' ArgumentId(0).
                For iArg = 0 To aFuncArgs.Length - 1
                    ' Snapshots every readable property of the argument, plus the TypeCode parsed
                    ' from its Value, into a new array. Later changes to the source argument do
                    ' not reach the stream.
                    Dim methodArg As CRemoteFunctionArgument = New CRemoteFunctionArgument(aFuncArgs(iArg))
                    Dim strArgumentName As String = CRemoteFormatter.ArgumentId(iArg)

                    ' ToStream hands over the argument's own array, so the stream entry and
                    ' methodArg share the same slots.
                    aMessageStream.Add(strArgumentName, methodArg.ToStream())
                Next
                ' UnpackArgs finds this entry by computing ArgumentId of the count it read, so
                ' count and key positions must stay in step.
                aMessageStream.Add(CRemoteFormatter.ArgumentId(aFuncArgs.Length), astrClient)
                Return True
            Catch ex As Exception
            End Try
            ' Reached only when an exception was swallowed above. Entries added before the
            ' failure, including "$ArgCount", remain in the stream.
            Return False
        End Function

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.UnpackArgs.
        '
        ' The arguments <var>aFuncArgs</var> is unpacked from the message stream <var>aMessageStream</var>.
        ' ----------------------------------------------------------------------------------------------------
        Public Overloads Shared Function UnpackArgs(ByVal aMessageStream As CMessageStream, _
          ByRef astrClient As String) As IFunctionArgumentEx()
            ' The count decides how many indexed items are fetched. It is read outside the Try, so
            ' any exception from reading it reaches the caller instead of becoming Nothing.
            Dim iArgCount As Integer = aMessageStream.IntItem("$ArgCount")
            ' VB array bounds are inclusive, so this array has exactly iArgCount slots. A count of
            ' 0 gives an empty array; the loop is then skipped and the client is read from
            ' ArgumentId(0).
            Dim funcArgs(iArgCount - 1) As IFunctionArgumentEx

            Try
                For iArg As Integer = 0 To funcArgs.Length - 1
                    Dim arrArgs() As Object = aMessageStream.Items(CRemoteFormatter.ArgumentId(iArg))
                    ' The received array is wrapped as-is, not copied, so the new argument reads
                    ' and writes the stream's own slots in the Fields order that PackArgs
                    ' produced.
                    funcArgs(iArg) = New CRemoteFunctionArgument(arrArgs)
                Next
                ' astrClient is assigned only on success; if any earlier step throws, the caller's
                ' variable keeps the value it came in with.
                astrClient = aMessageStream.StringItem(CRemoteFormatter.ArgumentId(funcArgs.Length))
                Return funcArgs
            Catch ex As Exception
            End Try
            ' Any failure while reading or wrapping the items yields Nothing rather than a partly
            ' filled array.
            Return Nothing
        End Function

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.UnpackArgs.
        '
        ' The arguments <var>aFuncArgs</var> is unpacked from the message stream <var>aMessageStream</var>.
        ' ----------------------------------------------------------------------------------------------------
        Public Overloads Shared Function UnpackArgs(ByVal aMessageStream As CMessageStream, _
          ByVal aFuncArgs() As IFunctionArgumentEx, ByRef astrClient As String) As IFunctionArgumentEx()
            ' The first overload builds fresh CRemoteFunctionArgument objects from the stream and
            ' sets astrClient.
            Dim funcArgs() As IFunctionArgument = UnpackArgs(aMessageStream, astrClient)

            Try
                ' If the first overload returned Nothing, reading its Length throws inside the
                ' Try, and the Catch turns that into Nothing too. A count that differs from the
                ' caller's array also yields Nothing, with no argument changed.
                If funcArgs.Length <> aFuncArgs.Length Then Return Nothing

                For iArg As Integer = 0 To funcArgs.Length - 1
                    ' Arguments are matched by position only: the i-th received argument updates
                    ' the i-th existing one. Only the attributes Copy transfers change, so name,
                    ' ID, unit, range and other read-only data of the existing argument stay.
                    CRemoteFunctionArgument.Copy(funcArgs(iArg), aFuncArgs(iArg))
                Next

                ' Returns the caller's own array, now updated in place, so the caller keeps
                ' working with the objects it already holds.
                Return aFuncArgs
            Catch ex As Exception
            End Try
            ' An exception part way through the copy loop leaves the earlier arguments already
            ' updated.
            Return Nothing
        End Function

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.ProcessPackedResponse.
        '
        ' Receive a specific message for the _exe on the remote server.
        ' ----------------------------------------------------------------------------------------------------
        Public Overrides Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
            ' The "$Method" item selects the operation; an unknown method name matches no case and
            ' leaves the stream unchanged.
            Select Case aMessageStream.StringItem("$Method")
            Case CRemoteFunctionDepend.MTDATTACHARGS
                Dim funcArgs() As IFunctionArgument = m_FunctionDepend.AttachArgs()

                ' The reply is written into the same stream that carried the request, in the
                ' PackArgs layout, with an empty string in the client slot.
                PackArgs(funcArgs, String.Empty, aMessageStream)
            Case CRemoteFunctionDepend.MTDDETACHARGS
                ' Fetches the wrapped object's current arguments first, so the incoming values are
                ' copied onto those same instances.
                Dim funcArgs() As IFunctionArgumentEx = m_FunctionDepend.AttachArgs()
                Dim strClient As String = String.Empty

                ' Copies the changed attributes from the stream onto the arguments just fetched
                ' and reads the client name. On a count mismatch or a failure, funcArgs becomes
                ' Nothing, and that is what DetachArgs receives.
                funcArgs = CRemoteFunctionDepend.UnpackArgs(aMessageStream, funcArgs, strClient)
                m_FunctionDepend.DetachArgs(funcArgs, strClient)
            Case CRemoteFunctionDepend.MTDGETFUNCTION
                ' Adds the wrapped object's function information dictionary to the reply stream.
                aMessageStream.Add(m_FunctionDepend.GetFunctionInfo)
            End Select
        End Function
#End Region

#Region " Implements IFunctionDepend "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.FunctionDepend.
        '
        ' Access to the <see cref="IFunctionDepend">IFunctionDepend</see> interface from the remote DTM server.
        ' ----------------------------------------------------------------------------------------------------
#Region " IFunctionDepend Attach Methods "
        ''' <summary>
        ''' The wrapped function object; it is assigned only in the constructor and never replaced.
        ''' </summary>
        Private m_FunctionDepend As IFunctionDepend = Nothing
        ''' <summary>
        ''' Gives the CRemoteStub base the wrapped object itself rather than this stub.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_FunctionDepend
            End Get
        End Property

        ''' <summary>
        ''' Each IFunctionDepend member below passes straight through to the wrapped object with the
        ''' same arguments and does no packing. Only messages arriving through ProcessPackedResponse
        ''' use the stream layout.
        ''' </summary>
        Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
            Return m_FunctionDepend.AttachArgs()
        End Function

        Public Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String) Implements IFunctionDepend.DetachArgs
            m_FunctionDepend.DetachArgs(aFuncArgs, astrClient)
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.Execute.
        '
        ' Execute the function in the remote server.
        ' ----------------------------------------------------------------------------------------------------
        Public Function Execute(ByVal astrClient As String) As Object Implements IFunctionDepend.Execute
            Return m_FunctionDepend.Execute(astrClient)
        End Function

        Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
            Return m_FunctionDepend.Update(apUpdate, aAction, astrClient)
        End Function

        Public Function GetFunctionInfo() As System.Collections.IDictionary Implements IFunctionDepend.GetFunctionInfo
            Return m_FunctionDepend.GetFunctionInfo
        End Function

        Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
            Get
                Return m_FunctionDepend.Environment
            End Get
        End Property

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionDepend.RefreshEnvironmentFromAction.
        '
        ' The action changed and need an update.
        ' ----------------------------------------------------------------------------------------------------
        Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction) Implements IFunctionDepend.RefreshEnvironmentFromAction
            m_FunctionDepend.RefreshEnvironmentFromAction(anGlobalAction)
        End Sub
#End Region
#End Region
    End Class

    ' ********************************************************************************************************
    '   Class CRemoteFunctionArgument.
    '
    ' Implements the stubs to access to the remote interface of <see cref="IFunctionArgumentEx">IFunctionArgumentEx</see> interface from Windows Client.
    ' ********************************************************************************************************
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFunctionArgument
        Implements IFunctionArgumentEx

#Region " Declaration "
        ' ----------------------------------------------------------------------------------------------------
        '   Declares the property keys used in the ordered collection entries pResults.
        ' ----------------------------------------------------------------------------------------------------
        Private Enum Fields As Integer
            ''' <summary>
            ''' Slot indices into m_Args, counting from 0. The order must match the initializer in
            ''' the first constructor and any array handed to the second one, so inserting or
            ''' reordering a member shifts every field after it.
            ''' </summary>
            Comment
            CommunicationItem
            DataSource
            DefaultValue
            DirectoryFlags
            DoubleValue
            ErrorMessage
            ID
            IconIndex
            IntValue
            Name
            ParameterFlags
            Range
            SeparatorFlags
            ShortName
            TreeItemFlags
            Unit
            Value
            ''' <summary>
            ''' Slot 18 records how Value was classified. The DoubleValue and IntValue getters
            ''' return their numbers only when it is not String.
            ''' </summary>
            TypeCode
        End Enum

        ''' <summary>
        ''' Holds all 19 field values. It is shared, not copied, with whoever passed it in or
        ''' received it from ToStream.
        ''' </summary>
        Private m_Args() As Object = Nothing
#End Region

#Region " Construction / Destruction "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionArgument.New.
        ' ----------------------------------------------------------------------------------------------------
        Sub New(ByVal aFunctionArgument As IFunctionArgument)
            ' New Object(18) has 19 slots, 0 through 18, one per Fields member in declaration
            ' order. The last slot is not a property of the source; CVariantValue.TypeToParse
            ' derives it from the source's Value string.
            m_Args = New Object(18) {aFunctionArgument.Comment, aFunctionArgument.CommunicationItem, _
                                     aFunctionArgument.DataSource, aFunctionArgument.DefaultValue, _
                                     aFunctionArgument.DirectoryFlags, aFunctionArgument.DoubleValue, _
                                     aFunctionArgument.ErrorMessage, aFunctionArgument.ID, _
                                     aFunctionArgument.IconIndex, aFunctionArgument.IntValue, _
                                     aFunctionArgument.Name, aFunctionArgument.ParameterFlags, _
                                     aFunctionArgument.Range, aFunctionArgument.SeparatorFlags, _
                                     aFunctionArgument.ShortName, aFunctionArgument.TreeItemFlags, _
                                     aFunctionArgument.Unit, aFunctionArgument.Value, _
                                     CVariantValue.TypeToParse(aFunctionArgument.Value)}
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionArgument.New.
        '
        ' Initialize a new isntance of this object from an object array.
        ' ----------------------------------------------------------------------------------------------------
        Sub New(ByVal aArgs() As Object)
            ' The array is adopted by reference. It must have at least 19 slots in Fields order,
            ' or property access throws IndexOutOfRangeException.
            m_Args = aArgs
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionArgument.ToStream.
        '
        ' Pack the current instance to an object array ready to be sent.
        ' ----------------------------------------------------------------------------------------------------
        Public Function ToStream() As Object()
            ' Returns the live array: setters called afterwards change what the holder of this
            ' array sees, and changes made by the holder show up here.
            Return m_Args
        End Function
#End Region

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFunctionArgument.Copy.
        '
        ' Transfers the attributes which can be changed in an existing arguments <var>afuncArgDst</var> that
        ' send from the server recently.
        ' ----------------------------------------------------------------------------------------------------
        Public Overloads Shared Sub Copy(ByVal afuncArgSrc As IFunctionArgument, ByVal afuncArgDst As IFunctionArgument)
            ' Copies only the writable attributes. Identity and descriptive fields such as Name,
            ' ID, Unit and Range keep the destination's values.
            afuncArgDst.DirectoryFlags = afuncArgSrc.DirectoryFlags
            ' When the destination is a CRemoteFunctionArgument, each numeric setter also rewrites
            ' the other numeric slot, Value and TypeCode. DoubleValue, IntValue and Value
            ' therefore overwrite one another in turn, and Value, set last, re-derives both
            ' numbers from the string.
            afuncArgDst.DoubleValue = afuncArgSrc.DoubleValue
            afuncArgDst.ErrorMessage = afuncArgSrc.ErrorMessage
            afuncArgDst.IconIndex = afuncArgSrc.IconIndex
            afuncArgDst.IntValue = afuncArgSrc.IntValue
            afuncArgDst.ParameterFlags = afuncArgSrc.ParameterFlags
            afuncArgDst.SeparatorFlags = afuncArgSrc.SeparatorFlags
            afuncArgDst.TreeItemFlags = afuncArgSrc.TreeItemFlags
            ' Example for a CRemoteFunctionArgument destination with source Value "7". IntValue 7
            ' resets DoubleValue to 7.0, then Value "7" re-parses. If TypeToParse reports Int32,
            ' the result is 7 and 7.0; a String result would reset both numbers to 0.
            afuncArgDst.Value = afuncArgSrc.Value
        End Sub

#Region " Implements IFunctionArgumentEx "
        ''' <summary>
        ''' No property has its own backing field; each getter indexes m_Args by Fields and converts
        ''' the boxed value back.
        ''' </summary>
        Public ReadOnly Property Comment() As String Implements IFunctionArgumentEx.Comment
            Get
                Return CStr(m_Args(CInt(Fields.Comment)))
            End Get
        End Property

        Public ReadOnly Property CommunicationItem() As String Implements IFunctionArgumentEx.CommunicationItem
            Get
                Return CStr(m_Args(CInt(Fields.CommunicationItem)))
            End Get
        End Property

        Public ReadOnly Property DataSource() As TDataSource Implements IFunctionArgumentEx.DataSource
            Get
                Return CType(m_Args(CInt(Fields.DataSource)), TDataSource)
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String Implements IFunctionArgumentEx.DefaultValue
            Get
                Return CStr(m_Args(CInt(Fields.DefaultValue)))
            End Get
        End Property

        ''' <summary>
        ''' The flag setters replace only their own slot; unlike the numeric setters, they leave
        ''' Value and TypeCode untouched.
        ''' </summary>
        Public Property DirectoryFlags() As TDirectoryFlags Implements IFunctionArgumentEx.DirectoryFlags
            Get
                Return CType(m_Args(CInt(Fields.DirectoryFlags)), TDirectoryFlags)
            End Get
            Set(ByVal Value As TDirectoryFlags)
                m_Args(CInt(Fields.DirectoryFlags)) = CObj(Value)
            End Set
        End Property

        Public Property DoubleValue() As Double Implements IFunctionArgumentEx.DoubleValue
            Get
                ' When TypeCode is String, the getter ends without a Return, so VB yields the
                ' default 0.0 whatever the DoubleValue slot holds.
                If CType(m_Args(CInt(Fields.TypeCode)), TypeCode) <> TypeCode.String Then
                    Return CDbl(m_Args(CInt(Fields.DoubleValue)))
                End If
            End Get
            Set(ByVal Value As Double)
                ' Keeps the four value slots consistent. CInt rounds half to even (2.5 gives 2,
                ' 3.5 gives 4) and throws OverflowException outside the Int32 range.
                ' Double.ToString formats with the current culture.
                m_Args(CInt(Fields.DoubleValue)) = CObj(Value)
                m_Args(CInt(Fields.IntValue)) = CObj(CInt(Value))
                m_Args(CInt(Fields.Value)) = CObj(Value.ToString())
                ' TypeCode becomes Double even for a whole number, so a later IntValue or
                ' DoubleValue read returns the stored number.
                m_Args(CInt(Fields.TypeCode)) = TypeCode.Double
            End Set
        End Property

        Public Property ErrorMessage() As String Implements IFunctionArgumentEx.ErrorMessage
            Get
                Return CStr(m_Args(CInt(Fields.ErrorMessage)))
            End Get
            Set(ByVal Value As String)
                m_Args(CInt(Fields.ErrorMessage)) = CObj(Value)
            End Set
        End Property

        ''' <summary>
        ''' Always returns Nothing; an argument stub does no token lookup.
        ''' </summary>
        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgumentEx.GetObjectFromToken
            Return Nothing
        End Function

        Public Property IconIndex() As Integer Implements IFunctionArgumentEx.IconIndex
            Get
                Return CInt(m_Args(CInt(Fields.IconIndex)))
            End Get
            Set(ByVal Value As Integer)
                m_Args(CInt(Fields.IconIndex)) = CObj(Value)
            End Set
        End Property

        Public ReadOnly Property ID() As String Implements IFunctionArgumentEx.ID
            Get
                Return CStr(m_Args(CInt(Fields.ID)))
            End Get
        End Property

        Public Property IntValue() As Integer Implements IFunctionArgumentEx.IntValue
            Get
                ' Same rule as DoubleValue: a String type code makes the getter return 0.
                If CType(m_Args(CInt(Fields.TypeCode)), TypeCode) <> TypeCode.String Then
                    Return CInt(m_Args(CInt(Fields.IntValue)))
                End If
            End Get
            Set(ByVal Value As Integer)
                ' Example: setting 5 stores 5.0, 5 and "5", and marks TypeCode as Int32.
                m_Args(CInt(Fields.DoubleValue)) = CObj(CDbl(Value))
                m_Args(CInt(Fields.IntValue)) = CObj(Value)
                m_Args(CInt(Fields.Value)) = CObj(Value.ToString())
                m_Args(CInt(Fields.TypeCode)) = TypeCode.Int32
            End Set
        End Property

        Public ReadOnly Property Name() As String Implements IFunctionArgumentEx.Name
            Get
                Return CStr(m_Args(CInt(Fields.Name)))
            End Get
        End Property
        Public Property ParameterFlags() As TParameterFlags Implements IFunctionArgumentEx.ParameterFlags
            Get
                Return CType(m_Args(CInt(Fields.ParameterFlags)), TParameterFlags)
            End Get
            Set(ByVal Value As TParameterFlags)
                m_Args(CInt(Fields.ParameterFlags)) = CObj(Value)
            End Set
        End Property

        Public ReadOnly Property Range() As String Implements IFunctionArgumentEx.Range
            Get
                Return CStr(m_Args(CInt(Fields.Range)))
            End Get
        End Property
        Public Property SeparatorFlags() As TSeparatorFlags Implements IFunctionArgumentEx.SeparatorFlags
            Get
                Return CType(m_Args(CInt(Fields.SeparatorFlags)), TSeparatorFlags)
            End Get
            Set(ByVal Value As TSeparatorFlags)
                m_Args(CInt(Fields.SeparatorFlags)) = CObj(Value)
            End Set
        End Property

        Public ReadOnly Property ShortName() As String Implements IFunctionArgumentEx.ShortName
            Get
                Return CStr(m_Args(CInt(Fields.ShortName)))
            End Get
        End Property

        Public Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgumentEx.TreeItemFlags
            Get
                Return CType(m_Args(CInt(Fields.TreeItemFlags)), TTreeItemFlags)
            End Get
            Set(ByVal Value As TTreeItemFlags)
                m_Args(CInt(Fields.TreeItemFlags)) = CObj(Value)
            End Set
        End Property

        Public ReadOnly Property Unit() As String Implements IFunctionArgumentEx.Unit
            Get
                Return CStr(m_Args(CInt(Fields.Unit)))
            End Get
        End Property

        Public Property Value() As String Implements IFunctionArgumentEx.Value
            Get
                Return CStr(m_Args(CInt(Fields.Value)))
            End Get
            Set(ByVal Value As String)
                ' Classifies the new string with CVariantValue.TypeToParse; that TypeCode decides
                ' which numeric slots receive a parsed number.
                Dim typColumn As TypeCode = CVariantValue.TypeToParse(Value)
                ' Both numbers start at 0. A String type code, or any type code other than Int32
                ' and Double, therefore stores 0 in both numeric slots.
                Dim dblValue As Double = 0
                Dim iValue As Integer = 0

                If typColumn <> TypeCode.String Then
                    Dim variantValue As CVariantValue = New CVariantValue(Value, typColumn)

                    If typColumn = TypeCode.Int32 Then
                        ' An Int32 string fills the integer first and then widens it; for example,
                        ' "42" gives 42 and 42.0.
                        variantValue.GetValue(iValue)
                        dblValue = CDbl(iValue)
                    ElseIf typColumn = TypeCode.Double Then
                        variantValue.GetValue(dblValue)
                        ' A Double string is read first and then narrowed with CInt; for example,
                        ' "2.5" gives 2.5 and 2 under round-half-to-even. A value outside the
                        ' Int32 range throws OverflowException here, before any slot changes.
                        iValue = CInt(dblValue)
                    End If
                End If
                m_Args(CInt(Fields.DoubleValue)) = CObj(dblValue)
                m_Args(CInt(Fields.IntValue)) = CObj(iValue)
                m_Args(CInt(Fields.Value)) = CObj(Value)
                ' Value keeps the raw string unchanged, while the numeric slots hold its parsed
                ' form.
                m_Args(CInt(Fields.TypeCode)) = CObj(typColumn)
            End Set
        End Property

        ''' <summary>
        ''' The notification members have no effect on the slots; Detach returns the default ftEvent
        ''' value.
        ''' </summary>
        Public Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionNotify.Attach
        End Sub

        Public Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent Implements IFunctionNotify.Detach
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Implements the stubs to access to the remote interface of <see cref="IAppEnvironment">IAppEnvironment</see> interface from the remote DTM Server.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFuncAppEnvironment
        Inherits CRemoteStub
        Implements IAppEnvironment

        ' -------------------------------------------------------------------------------------------
        '   Creator_table.
        ' -------------------------------------------------------------------------------------------
        Private m_creatorTable() As TItem = New TItem() _
                                            {New TItem(GetType(Global.MIDETRA.DTM.Model.DataModel.ICommunicationRemote), _
                                                       New CreatorDelegate(AddressOf Me.CreateCommunication))}


        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFuncAppEnvironment.New.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal aAppEnvironment As IAppEnvironment)
            MyBase.new()
            ' The wrapped environment; every IAppEnvironment member below forwards to it
            ' unchanged.
            m_AppEnvironment = aAppEnvironment
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFuncAppEnvironment.CreateCommunication.
        '
        ' This method is called by the CRemoteStub class when the communication interface is
        ' requested from the server. We check the interface available for Remoting.
        ' ----------------------------------------------------------------------------------------------------
        Private Function CreateCommunication(ByVal astrArgs() As String) As CRemoteStub
            ' -------------------------------------------------------------------------------------------
            '   If the interface cannot be remoted yet only if it has been registered in remoting.
            ' -------------------------------------------------------------------------------------------
            Dim objCommunication As Global.MIDETRA.DTM.PrivateFunctions.ICommunication = m_AppEnvironment.Communication
            ' Returns Nothing when the environment's communication object does not implement
            ' ICommunicationRemote, so no stub is created. A Communication of Nothing also takes
            ' this path, because TypeOf on Nothing is False.
            If Not TypeOf objCommunication Is Global.MIDETRA.DTM.Model.DataModel.ICommunicationRemote Then Return Nothing

            ' Communication is read again here for the cast, and the new CRemoteCommunication
            ' wraps that object.
            Return New CRemoteCommunication(CType(m_AppEnvironment.Communication, Global.MIDETRA.DTM.Model.DataModel.ICommunicationRemote))
        End Function

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFuncAppEnvironment.CreatorTable.
        ' ----------------------------------------------------------------------------------------------------
        Protected Overrides ReadOnly Property CreatorTable() As TItem()
            Get
                ' As in CRemoteFunctionDepend, the field initializer runs after MyBase.New(), so
                ' the table is Nothing until the base constructor finishes. Its only entry maps
                ' ICommunicationRemote to CreateCommunication.
                Return m_creatorTable
            End Get
        End Property

#Region " Members "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteFuncAppEnvironment.DispatchInterface.
        '
        ' Access to the <see cref="IAppEnvironment">IAppEnvironment</see> interface from the remote DTM server.
        ' ----------------------------------------------------------------------------------------------------
        Private m_AppEnvironment As IAppEnvironment = Nothing
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' Gives the CRemoteStub base the wrapped environment rather than this stub.
                Return m_AppEnvironment
            End Get
        End Property

        Public ReadOnly Property ApplicationRemoteControl() As Global.MIDETRA.DTM.PrivateFunctions.IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
            Get
                Return m_AppEnvironment.ApplicationRemoteControl
            End Get
        End Property
        Public ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
            Get
                Return m_AppEnvironment.AppPath
            End Get
        End Property
        Public ReadOnly Property Communication() As Global.MIDETRA.DTM.PrivateFunctions.ICommunication Implements IAppEnvironment.Communication
            Get
                Return m_AppEnvironment.Communication
            End Get
        End Property
        Public ReadOnly Property CurrentAction() As Global.MIDETRA.DTM.PrivateFunctions.TCurrentAction Implements IAppEnvironment.CurrentAction
            Get
                Return m_AppEnvironment.CurrentAction
            End Get
        End Property
        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
            Return m_AppEnvironment.GetObjectFromToken(a_strToken)
        End Function
        Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
            Get
                Return m_AppEnvironment.Language
            End Get
        End Property
        Public ReadOnly Property OperationPhase() As Global.MIDETRA.DTM.PrivateFunctions.TOperationPhase Implements IAppEnvironment.OperationPhase
            Get
                Return m_AppEnvironment.OperationPhase
            End Get
        End Property
        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
            Get
                Return m_AppEnvironment.PrivateDialogEnabled
            End Get
        End Property
        Public ReadOnly Property AppropriateGuiLabel() As String Implements IAppEnvironment.AppropriateGuiLabel
            Get
                Return m_AppEnvironment.AppropriateGuiLabel
            End Get
        End Property
        Public Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IAppEnvironment.ShowMessage
            ' Passes all five message box options through and returns the wrapped environment's
            ' DialogResult unchanged.
            Return m_AppEnvironment.ShowMessage(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton)
        End Function
        Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
            Get
                Return m_AppEnvironment.SystemTag
            End Get
        End Property
        Public ReadOnly Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
            Get
                Return m_AppEnvironment.UserLevel
            End Get
        End Property
        Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
            Get
                Return m_AppEnvironment.VersionInformationName
            End Get
        End Property
        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
            ' The default value goes along unchanged; whether it comes back is decided by the
            ' wrapped environment.
            Return m_AppEnvironment.GetConfigValue(astrKey, aDefaultValue)
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Implements the stubs to access to the remote interface of <see cref="IDtmExternalControl">IDtmExternalControl</see> interface from the remote DTM Server.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteExternalControl
        Inherits CRemoteStub
        Implements IDtmExternalControl

        ' -------------------------------------------------------------------------------------------
        '   Creator_table.
        ' -------------------------------------------------------------------------------------------
        Private m_creatorTable() As TItem = New TItem() _
                                            {New TItem(GetType(IFunctionDepend), _
                                                       New CreatorDelegate(AddressOf Me.CreateFunctionDepend))}


        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteExternalControl.New.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal aExternalControl As IDtmExternalControl)
            MyBase.new()
            ' The wrapped external control is the root of the stub chain: a FunctionDepend request
            ' builds a CRemoteFunctionDepend, which in turn builds the environment stub.
            m_ExternalControl = aExternalControl
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteExternalControl.CreateFunctionDepend.
        ' ----------------------------------------------------------------------------------------------------
        Private Function CreateFunctionDepend(ByVal astrArgs() As String) As CRemoteStub
            ' Builds a new stub per request around the FunctionDepend that the control returns at
            ' that moment; the string arguments are ignored.
            Return New CRemoteFunctionDepend(m_ExternalControl.FunctionDepend)
        End Function


        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteExternalControl.CreatorTable.
        ' ----------------------------------------------------------------------------------------------------
        Protected Overrides ReadOnly Property CreatorTable() As TItem()
            Get
                ' Same initializer rule as the other stubs; the single entry maps IFunctionDepend
                ' to CreateFunctionDepend.
                Return m_creatorTable
            End Get
        End Property

#Region " Members "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteExternalControl.DispatchInterface.
        '
        ' Access to the <see cref="IDtmExternalControl">IDtmExternalControl</see> interface from the remote DTM server.
        ' ----------------------------------------------------------------------------------------------------
        Private m_ExternalControl As IDtmExternalControl = Nothing
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_ExternalControl
            End Get
        End Property

        Public ReadOnly Property FunctionDepend() As IFunctionDepend Implements IDtmExternalControl.FunctionDepend
            Get
                ' Returns the control's own FunctionDepend, not a CRemoteFunctionDepend; the
                ' remote wrapper is made only through the creator table.
                Return m_ExternalControl.FunctionDepend
            End Get
        End Property
#End Region
    End Class

#Region " Specific Methods "
    ' ********************************************************************************************************
    '   Class CRemoteCommunicationArg.
    '
    '   The class the informs the client from a method of remoting client <see cref="MIDETRA.DTM.GUIInterface.CRemoteFormClient">CRemoteFormClient</see>.
    ' ********************************************************************************************************
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteCommunicationArg
        Implements ICommunicationItemEventArgs

#Region " Declaration "
#Region " Declaration "
        ' ----------------------------------------------------------------------------------------------------
        '   Declares the property keys used in the ordered collection entries pResults.
        ' ----------------------------------------------------------------------------------------------------
        Private Enum Fields As Integer
            ''' <summary>
            ''' Slot indices 0 to 5 in m_Args, matching the constructor's initializer.
            ''' CRemoteCommunicationReadArg continues the numbering at 6, so these six must stay
            ''' first and in this order.
            ''' </summary>
            Item
            ResponseCode
            ResponseCodeClass
            ResponseCodeText
            CommunicationStatus
            DeviceStatus
        End Enum
#End Region

        ''' <summary>
        ''' Protected so that CRemoteCommunicationReadArg can fill a longer array after calling the
        ''' parameterless constructor.
        ''' </summary>
        Protected m_Args() As Object = Nothing
#End Region

#Region " Construction / Destruction "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteCommunicationArg.New.
        ' ----------------------------------------------------------------------------------------------------
        Protected Sub New()
        End Sub

        Public Sub New(ByVal communicationArg As ICommunicationItemEventArgs)
            ' Copies the six event values into a fresh array in Fields order; ResponseCode is
            ' stored as the same Int32 array reference.
            m_Args = New Object() {communicationArg.Item, communicationArg.ResponseCode, communicationArg.ResponseCodeClass, _
                                      communicationArg.ResponseCodeText, communicationArg.CommunicationStatus, communicationArg.DeviceStatus}
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteCommunicationArg.New.
        '
        ' Initialize a new isntance of this object from an object array.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal aArgs() As Object)
            ' Adopts the received array by reference; it must hold at least six slots in Fields
            ' order.
            m_Args = aArgs
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteCommunicationArg.ToStream.
        '
        ' Pack the current instance to an object array ready to be sent.
        ' ----------------------------------------------------------------------------------------------------
        Public Function ToStream() As Object()
            ' Returns the live array, not a copy.
            Return m_Args
        End Function
#End Region

#Region " Implements ICommunicationItemEventArgs "
        Public ReadOnly Property Item() As String Implements ICommunicationItemEventArgs.Item
            Get
                Return CStr(m_Args(CInt(Fields.Item)))
            End Get
        End Property

        Public ReadOnly Property ResponseCode() As Global.System.Int32() Implements ICommunicationItemEventArgs.ResponseCode
            Get
                ' The slot is cast back to an Int32 array; a slot holding Nothing yields Nothing.
                Return CType(m_Args(CInt(Fields.ResponseCode)), Global.System.Int32())
            End Get
        End Property

        Public ReadOnly Property ResponseCodeClass() As TResponseCodeClass Implements ICommunicationItemEventArgs.ResponseCodeClass
            Get
                Return CType(m_Args(CInt(Fields.ResponseCodeClass)), TResponseCodeClass)
            End Get
        End Property

        Public ReadOnly Property ResponseCodeText() As String Implements ICommunicationItemEventArgs.ResponseCodeText
            Get
                Return CStr(m_Args(CInt(Fields.ResponseCodeText)))
            End Get
        End Property

        Public ReadOnly Property CommunicationStatus() As Int32 Implements ICommunicationItemEventArgs.CommunicationStatus
            Get
                ' CType turns a Nothing slot into 0 for both status properties.
                Return CType(m_Args(CInt(Fields.CommunicationStatus)), Int32)
            End Get
        End Property

        Public ReadOnly Property DeviceStatus() As Int32 Implements ICommunicationItemEventArgs.DeviceStatus
            Get
                Return CType(m_Args(CInt(Fields.DeviceStatus)), Int32)
            End Get
        End Property
#End Region
    End Class

    ' ********************************************************************************************************
    '   Class CRemoteCommunicationReadArg.
    '
    '   The class the informs the client from a method of remoting client <see cref="MIDETRA.DTM.GUIInterface.CRemoteFormClient">CRemoteFormClient</see>.
    ' ********************************************************************************************************
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteCommunicationReadArg
        Inherits CRemoteCommunicationArg
        Implements IReadItemEventArgs

#Region " Declaration "
        ' ----------------------------------------------------------------------------------------------------
        '   Declares the property keys used in the ordered collection entries pResults.
        ' ----------------------------------------------------------------------------------------------------
        Private Enum Fields As Integer
            ''' <summary>
            ''' Continues the slot numbering after the base's DeviceStatus at 5, so DoubleValue,
            ''' IntValue and Value occupy slots 6, 7 and 8. Within this class, this private enum
            ''' hides the base enum.
            ''' </summary>
            DoubleValue = 6
            IntValue
            Value
        End Enum
#End Region

#Region " Construction / Destruction "
        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteCommunicationReadArg.New.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal communicationArg As IReadItemEventArgs)
            MyBase.New()
            ' Builds a nine-slot array. The first six values are read through the
            ' ICommunicationItemEventArgs view, so they land where the base getters look, and the
            ' read results follow in slots 6 to 8.
            m_Args = New Object() {CType(communicationArg, ICommunicationItemEventArgs).Item, CType(communicationArg, ICommunicationItemEventArgs).ResponseCode, CType(communicationArg, ICommunicationItemEventArgs).ResponseCodeClass, _
                                      CType(communicationArg, ICommunicationItemEventArgs).ResponseCodeText, CType(communicationArg, ICommunicationItemEventArgs).CommunicationStatus, CType(communicationArg, ICommunicationItemEventArgs).DeviceStatus, _
                                      communicationArg.DoubleValue, communicationArg.IntValue, communicationArg.Value}
        End Sub

        ' ----------------------------------------------------------------------------------------------------
        '   CRemoteCommunicationReadArg.New.
        '
        ' Initialize a new isntance of this object from an object array.
        ' ----------------------------------------------------------------------------------------------------
        Public Sub New(ByVal aArgs() As Object)
            ' The base constructor adopts the array by reference; it needs nine slots for the
            ' read-value properties to work.
            MyBase.New(aArgs)
        End Sub
#End Region

#Region " Implements IReadItemEventArgs "
        Public ReadOnly Property DoubleValue() As Double Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.DoubleValue
            Get
                ' Slots 6 to 8 are read with CType, so a value of another numeric or string type
                ' there is converted rather than rejected.
                Return CType(m_Args(CInt(Fields.DoubleValue)), Double)
            End Get
        End Property
        Public ReadOnly Property IntValue() As Integer Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.IntValue
            Get
                Return CType(m_Args(CInt(Fields.IntValue)), Int32)
            End Get
        End Property
        Public ReadOnly Property Value() As String Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.Value
            Get
                Return CType(m_Args(CInt(Fields.Value)), String)
            End Get
        End Property
#End Region
    End Class
#End Region
End Namespace
