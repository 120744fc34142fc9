Imports System.IO
Imports IXRIRIO.CommonTools2
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'*************************************************************
'*** Attention Il nous faut une composante DEPEND PARAM    ***
'*******   qui traite d'abord la plage des valeurs   *********
'*** ensuite cette composante servira de base pour les     ***
'***   parametres composité contenu dans l'objet file d'é  **
'*************************************************************
Public Class CParameterClass
    Inherits CProcessTagDepend
    Implements IPrivateFunctionArg

    ''' <summary>
    ''' Ends up in Name between the tag name and the depend names; stays empty when the
    ''' protected constructor is used.
    ''' </summary>
    Private m_strProperty As String = String.Empty
    Protected m_EditDepend As CProcessDepend = Nothing
    Protected m_ConvDepend As CProcessDepend = Nothing

    ''' <summary>
    ''' Leaves the property, edit depend and conversion depend unset, so Name shows empty parts
    ''' and IsResolved only checks the base.
    ''' </summary>
    Protected Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend,
                   ByVal aConv As CProcessDepend)
        MyBase.New(aParam)
        m_strProperty = astrProperty
        m_EditDepend = aEdit
        m_ConvDepend = aConv
        ' Registers this object as controlled by each depend that is given; Nothing is allowed
        ' for either and is skipped.
        If m_EditDepend IsNot Nothing Then
            m_EditDepend.AddControledDepend(Me)
        End If
        If m_ConvDepend IsNot Nothing Then
            m_ConvDepend.AddControledDepend(Me)
        End If
    End Sub

    ''' <summary>
    ''' Clone constructor. The depends are cloned through the provider, not shared with the
    ''' source object.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CParameterClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strProperty = aDepend.m_strProperty
        m_EditDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_EditDepend)
        m_ConvDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_ConvDepend)
    End Sub

    ' NOTE: Given a CProcessValue, a format, returns 
    ' a string return empty string only if aValue is empty
    Protected Shared Function Format(ByVal astrFormat As String, ByVal aValue As CProcessValue) As String
        Dim strDisplay As String = String.Empty
        If (aValue.IsEmpty) Then
            Return (String.Empty)
        End If
        astrFormat = astrFormat.Trim
        Try
            ' Strings are never converted to a number; they are formatted as text only when a
            ' format is given.
            If (aValue.IsString) Then
                ' REMARQUE pour avoir les caractéres accentiés
                ' le Formatage pour les variable type string génére un problémes!!
                ' car le codage unicode pose problème c'est un codage sur 2 caractéres 
                ' alors que pour un appel en mode ansi ce qui est c'est l'appel mode par défaut 
                ' utilisé 1 caractére est utilisé pour coder c'est à dire que le formatage va se 
                ' baser sur le codage  ANSI d'ou problème lors de l'affichage!
                ' pour régler ce problème le formatage n'est pas utilisé 
                ' si le format de la chaine n'est pas vide 
                ' Traitement à part pour les string
                strDisplay = aValue.ToString
                If (astrFormat = String.Empty) Then
                    ' Pas de formatage graphique
                    Exit Try
                End If
                strDisplay = CAnsiCFormatter.formatString(astrFormat, strDisplay)
                strDisplay = strDisplay.Trim
                Exit Try
            End If
            ' Traitement à part pour les nan et les infini
            If ((CVariantValue.IsNaN(aValue)) OrElse (CVariantValue.IsInfinity(aValue))) Then
                strDisplay = aValue.ToString
                Exit Try
            End If
            ' Transformation de la valeur en double
            Dim dblValue As Double = 0
            ' A value that cannot be converted to a double gives an empty string, even though
            ' the value itself is not empty.
            If (aValue.GetConvertValue(dblValue) = CVariantValue.eConvertValue.conv_error) Then
                Return (String.Empty)
            End If
            If (astrFormat = String.Empty) Then
                strDisplay = dblValue.ToString
                Exit Try
            End If
            strDisplay = CAnsiCFormatter.formatString(astrFormat, dblValue)
            strDisplay = strDisplay.Trim
        Catch Ex As Exception
            ' exception can generated from format conversion
            strDisplay = aValue.ToString
        End Try
        Return (strDisplay)
    End Function

    Protected Function DoIfConversionFunction(ByVal aValue As CProcessValue, _
     ByVal abRawToDisplay As Boolean, ByRef aConvValue As CProcessValue) As CProcessDepend
        ' Reset first, so aConvValue stays Empty on every path except a successful function
        ' call.
        aConvValue = CProcessValue.Empty
        Dim Depend As CProcessDepend = m_ConvDepend.Resolve(Nothing)
        Dim FuncDepend As CFunctionDepend = CFunctionDepend.[TryCast](Depend)
        ' A conversion depend that is not a function is handed back for the caller to use;
        ' Nothing means the function path was taken or could not run.
        If (FuncDepend Is Nothing) Then
            Return (Depend)
        End If
        Dim FuncParam As New CDependAction(FuncDepend, String.Empty, CCallContext.eAction.aaUnkown)
        ' The function must accept a single String argument; otherwise nothing is converted.
        If (Not FuncParam.IsExecutable(New TypeCode() {TypeCode.String})) Then
            Return (Nothing)
        End If
        Dim isConversionError As Boolean = False
        ' Execute the function with the text value
        ' unactive unused variable message restore  22/12/2011
        aConvValue = New CProcessValue(FuncParam.ExecuteConversion(abRawToDisplay, aValue, _
         isConversionError), TypeCode.String)
        Return (Nothing)
    End Function

#Region "Diverse..."

    ' Data access
    Protected Overridable ReadOnly Property ClassName() As String
        Get
            Return ("PC")
        End Get
    End Property

    ''' <summary>
    ''' Also returns Nothing for a Nothing argument, since TypeOf on Nothing is False.
    ''' </summary>
    Public Shared Function [TryCast](ByVal aDepend As CProcessDepend) As CParameterClass
        If (Not (TypeOf aDepend Is CParameterClass)) Then
            Return (Nothing)
        End If
        Return CType(aDepend, CParameterClass)
    End Function

    Public ReadOnly Property EditDepend() As CProcessDepend
        Get
            Return m_EditDepend
        End Get
    End Property
    ' NOTE: return empty string only if aValue is empty

    Public Overridable Function Format(ByVal aValue As CProcessValue, _
     ByVal aParameter As CParameter) As String
        ' Uses the edit depend's string value as the format; without an edit depend the value is
        ' shown unformatted.
        If (m_EditDepend Is Nothing) Then
            Return (Format(String.Empty, aValue))
        End If
        Return (Format(m_EditDepend.ValueIfString, aValue))
    End Function

    ' NOTE: return empty string only if m_ProcessTag.Value is empty
    Public Overridable Function Format(ByVal aParameter As CParameter) As String
        ' Calls the overridable two-argument Format, so subclass overrides apply here too.
        Return (Format(m_ProcessTag.Value, aParameter))
    End Function

    ''' <summary>
    ''' Only converts to the parameter's data type; no range check. See ParseRangeChecked.
    ''' </summary>
    Public Overridable Function Parse(ByVal astrValue As String, _
     ByVal aParameter As CParameter) As CProcessValue
        Dim ProcessValue As New CProcessValue(aParameter.DataType)
        If (ProcessValue.SetConvertValue(astrValue) = CVariantValue.eConvertValue.conv_error) Then
            Return (CProcessValue.Empty)
        End If
        Return (ProcessValue)
    End Function

    ' NOTE: return empty if the value is out of the allowed range
    ' NOTE2: return empty if a confirm said the string is not valid
    Public Overridable Function ParseRangeChecked(ByVal astrValue As String, _
     ByVal aParameter As CParameter) As CProcessValue
        Dim ProcessValue As New CProcessValue(aParameter.DataType)
        If (ProcessValue.SetConvertValue(astrValue) = CVariantValue.eConvertValue.conv_error) Then
            Return (CProcessValue.Empty)
        End If
        ' A value that converts but lies outside the parameter's range is also returned as
        ' Empty.
        If (Not aParameter.CheckRange(ProcessValue)) Then
            Return (CProcessValue.Empty)
        End If
        Return (ProcessValue)
    End Function

    ' For list parameter: returns all mute/display values
    ' aRange is on raw domaine
    Public Overridable Function GetRawDispValues(ByVal aRange As CProcessRange, _
     ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As String) As Boolean
        aRawValues = New CProcessValue() {m_ProcessTag.Value}
        aDisplayValues = New String() {Value.ToString}
        Return (True)
    End Function

    Public Overridable ReadOnly Property IsControl() As Boolean
        Get
            ' convert depend must be function 
            If (m_EditDepend Is Nothing) Then
                Return (False)
            End If
            Dim Depend As CProcessDepend = m_EditDepend.Resolve(Nothing)
            Dim FuncDepend As CFunctionDepend = CFunctionDepend.[TryCast](Depend)
            If (FuncDepend Is Nothing) Then
                Return (False)
            End If
            Return (FuncDepend.IsControl)
        End Get
    End Property

    Public Overridable ReadOnly Property ValueIconIndex() As Integer
        Get
            Return (-1)
        End Get
    End Property

    Public Overridable Function ResolveViewProperties() As Integer
        Return (0)
    End Function
#End Region

#Region "Need for Parameter class"
    ' Implementing abstract CProcessTagDepend
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim strEdit As String = String.Empty
            Dim strConv As String = String.Empty
            If (m_EditDepend IsNot Nothing) Then
                strEdit = m_EditDepend.Name
            End If
            If (m_ConvDepend IsNot Nothing) Then
                strConv = m_ConvDepend.Name
            End If
            ' Example: tag "T", property "P", edit "E", no conversion depend gives
            ' "[PC]T.P(E:)".
            Return (String.Format("[{0}]{1}.{2}({3}:{4})", ClassName, m_ProcessTag.Name, m_strProperty, _
             strEdit, strConv))
        End Get
    End Property

    Public Overrides ReadOnly Property IsResolved() As Boolean
        Get
            ' A missing edit or conversion depend does not block resolution; only a present
            ' but unresolved one does.
            If (Not MyBase.IsResolved) Then
                Return (False)
            End If
            If (m_EditDepend IsNot Nothing) Then
                If (Not m_EditDepend.IsResolved) Then
                    Return (False)
                End If
            End If
            If (m_ConvDepend IsNot Nothing) Then
                If (Not m_ConvDepend.IsResolved) Then
                    Return (False)
                End If
            End If
            Return (True)
        End Get
    End Property
    ' Implementing ICloneSource

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return (New CParameterClass(Me, aProvider))
    End Function
    ' Implementing IPivateFunctionArg

    Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            ' here we could manage the m_strProperty m_EditDepend m_ConvDepend
            ' from this two depend a CProcessValue can be defined
            Dim tmpVal As CProcessValue
            ' The argument carries only the current value; the property and the two depends
            ' are not part of it.
            tmpVal = Me.GetValue()
            Return (New CValueArgument(tmpVal))
        End Get
    End Property

    ' Implementing IPrivateFunctionArg;
    ' Not overriden; always null in a data dependency context
    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return (Nothing)
        End Get
    End Property

    ' Not overriden; always null in a data dependency context
    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Return (Nothing)
        End Get
    End Property
#End Region

End Class
