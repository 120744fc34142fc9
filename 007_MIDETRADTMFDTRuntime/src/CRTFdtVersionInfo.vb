' Holds FDT version numbers as four-part values and records the versions that a frame application
' and a parent report in XML. FdtVersion turns strings and XML attributes into Major, Minor,
' Release and Build. It also writes them back into XML form fragments and compares them, either
' field by field or by ordering. ReadXML checks the namespace of an incoming document's root to
' decide whether to fill FrameFdtVersion or ParentFdtVersion. The shared properties expose fixed
' reference versions that callers can compare against with Includes.
Imports FDT121 = Jigfdt.fdt100

<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTFdtVersionInfo

#Region "Types"

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure FdtVersion

#Region "Initialization"

        Public Sub New(ByVal astrVersion As String)
            Parse(astrVersion)
        End Sub

        Public Sub New(ByVal aVersion As FdtVersion)
            Major = aVersion.Major
            Minor = aVersion.Minor
            Release = aVersion.Release
            Build = aVersion.Build
        End Sub

#End Region

#Region "Public Methods"

        Public Sub Parse(ByVal astrVersion As String)
            ' Splitting on any of the three separators means "2.0.3", "2 0 3" and "2_0_3" all
            ' parse alike. Parts after the fourth are ignored. An empty string still yields one
            ' empty part, which Int32.Parse rejects with FormatException.
            Dim aVersionParts As String() = astrVersion.Split("."c, " "c, "_"c)

            Dim nLastEntry As Integer = aVersionParts.Length - 1

            If nLastEntry >= 0 Then
                Major = Int32.Parse(aVersionParts(0))
            Else
                Major = 0
            End If

            If nLastEntry >= 1 Then
                Minor = Int32.Parse(aVersionParts(1))
            Else
                Minor = 0
            End If

            If nLastEntry >= 2 Then
                Release = Int32.Parse(aVersionParts(2))
            Else
                Release = 0
            End If

            If nLastEntry >= 3 Then
                Build = Int32.Parse(aVersionParts(3))
            Else
                Build = 0
            End If

        End Sub

        ''' <summary>
        ''' major and minor are parsed directly with no empty-value fallback, so Int32.Parse raises
        ''' FormatException or OverflowException for bad text; ReadXML catches both.
        ''' </summary>
        Public Sub ReadFromNode(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As System.Xml.XmlNode)
            Major = Int32.Parse(aXMLHelpers.ReadAttribute("major", aNode))
            Minor = Int32.Parse(aXMLHelpers.ReadAttribute("minor", aNode))

            ' release and build are read with False as the fourth argument, and an empty result
            ' counts as absent and gives 0, so a node with only major="1" minor="2" reads as
            ' 1.2.0.0.
            Dim strValue As String = aXMLHelpers.ReadAttribute("release", aNode, , False)
            If strValue <> "" Then
                Release = Int32.Parse(strValue)
            Else
                Release = 0
            End If
            strValue = aXMLHelpers.ReadAttribute("build", aNode, , False)
            If strValue <> "" Then
                Build = Int32.Parse(strValue)
            Else
                Build = 0
            End If

        End Sub

        ''' <summary>
        ''' Fills the version placeholders in the caller's fragment in place (ByRef). Without FDT
        ''' 1.2.1 behaviour, only major and minor are filled. The release and build tagged
        ''' attributes are then passed to ExtractXMLFormTaggedAttribute instead of receiving values.
        ''' </summary>
        Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, ByVal aXMLHelpers As CRTXmlHelpers, ByVal abFdt121Behaviour As Boolean)
            aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "FdtVersionMajor", Major)
            aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "FdtVersionMinor", Minor)
            If abFdt121Behaviour Then
                aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "FdtVersionRelease", Release)
                aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "FdtVersionBuild", Build)
            Else
                ' The same start position variable, starting at 0, is shared by both extraction
                ' calls.
                Dim nStartPos As Integer
                aXMLHelpers.ExtractXMLFormTaggedAttribute(aXmlFrag, "FdtVersionRelease", nStartPos)
                aXMLHelpers.ExtractXMLFormTaggedAttribute(aXmlFrag, "FdtVersionBuild", nStartPos)
            End If

        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}.{1}.{2}.{3}", Major, Minor, Release, Build)
        End Function

        ''' <summary>
        ''' Field-by-field equality; any object that is not an FdtVersion, including Nothing, is
        ''' unequal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If TypeOf obj Is FdtVersion Then
                Dim aVersion2 As FdtVersion = DirectCast(obj, FdtVersion)

                If aVersion2.Major <> Major OrElse _
                    aVersion2.Minor <> Minor OrElse _
                     aVersion2.Release <> Release OrElse _
                      aVersion2.Build <> Build Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        Public Overloads Function Equals(ByVal astrVersion As String) As Boolean
            Return Me.Equals(New FdtVersion(astrVersion))
        End Function

        Public Function Includes(ByVal obj As Object) As Boolean
            If TypeOf obj Is FdtVersion Then
                Dim aVersion2 As FdtVersion = DirectCast(obj, FdtVersion)

                If aVersion2.Major > Major Then
                    Return False
                ElseIf aVersion2.Major < Major Then
                    Return True
                End If

                If aVersion2.Minor > Minor Then
                    Return False
                ElseIf aVersion2.Minor < Minor Then
                    Return True
                End If

                If aVersion2.Release > Release Then
                    Return False
                ElseIf aVersion2.Release < Release Then
                    Return True
                End If

                If aVersion2.Build > Build Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        End Function

        Public Function Includes(ByVal astrVersion As String) As Boolean
            Return Me.Includes(New FdtVersion(astrVersion))
        End Function

#End Region

#Region "Properties"

        Public ReadOnly Property IsDefined() As Boolean
            Get
                If Me.Major = 0 AndAlso Me.Minor = 0 AndAlso Me.Release = 0 AndAlso Me.Build = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
#End Region

#Region "Member Fields"

        ' Version 
        Public Major As Integer
        Public Minor As Integer
        Public Release As Integer
        Public Build As Integer
#End Region
    End Structure

#End Region

#Region "Public Functions"

    '------------------------------------------------------------------------------
    ''' <param name="xmlString">Xml Document Text.</param>
    ''' <returns>True on success, false on failure.</returns>
    '''------------------------------------------------------------------------------
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim bResult As Boolean = False
        Try
            With RTContext.XmlHelpers
                ' Only one of the two version fields is written per call, chosen by the root
                ' namespace, and the other keeps its previous value. Reading an environment
                ' document and then a connect response therefore fills both.
                Dim xmlDoc As System.Xml.XmlDocument = .CreateDocFromXML(xmlString, False)

                ' The nsp_dtminfo prefix is bound to the DTM information schema so the paths below
                ' can address the FDTVersion element in that namespace; their first step carries
                ' no prefix.
                Dim nmsMngr As New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)
                Dim sNamespaceURI As String = "x-schema:DTMInformationSchema.xml"
                Dim sPrefix As String = "nsp_dtminfo"
                nmsMngr.AddNamespace(sPrefix, sNamespaceURI)

                If xmlDoc.DocumentElement.NamespaceURI = "x-schema:DTMEnvironmentSchema.xml" Then
                    ' Frame Version
                    Dim nodeFdtVersion As System.Xml.XmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "FrameVersion/" & sPrefix & ":FDTVersion", True, nmsMngr)
                    FrameFdtVersion.ReadFromNode(RTContext.XmlHelpers, nodeFdtVersion)
                ElseIf xmlDoc.DocumentElement.NamespaceURI = "x-schema:FDTConnectResponseSchema.xml" Then
                    ' Parent Version
                    Dim nodeFdtVersion As System.Xml.XmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "ParentVersion/" & sPrefix & ":FDTVersion", True, nmsMngr)
                    ParentFdtVersion.ReadFromNode(RTContext.XmlHelpers, nodeFdtVersion)
                Else
                    Throw New CRTXmlHelpers.CRTXmlException(String.Format("Unknow document namespace '{0}'", xmlDoc.DocumentElement.NamespaceURI))
                End If

                bResult = True
            End With
        Catch exc As Exception When TypeOf exc Is ApplicationException OrElse TypeOf exc Is FormatException OrElse TypeOf exc Is OverflowException
            bResult = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & exc.Message)
        End Try
        Return bResult
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' FdtVersion is a structure, so these properties return copies and callers cannot alter the
    ''' shared reference versions through them.
    ''' </summary>
    Public Shared ReadOnly Property DefaultFdtVersion() As FdtVersion
        Get
            Return m_DefaultFdtVersion
        End Get
    End Property

    Public Shared ReadOnly Property FdtVersion121() As FdtVersion
        Get
            Return m_FdtVersion121
        End Get
    End Property

    ''' <summary>
    ''' From this version on, device type attributes are written inline.
    ''' </summary>
    Public Shared ReadOnly Property FdtVersion203() As FdtVersion
        Get
            Return m_FdtVersion203
        End Get
    End Property

#End Region

#Region "Member Fields"

    Public FrameFdtVersion As FdtVersion

    Public ParentFdtVersion As FdtVersion

#End Region

    ' Privates
    Private Shared m_DefaultFdtVersion As New FdtVersion("1.2")
    ''' <summary>
    ''' Built once at type initialization through Parse, so "1.2.1" gives 1.2.1.0.
    ''' </summary>
    Private Shared m_FdtVersion121 As New FdtVersion("1.2.1")
    Private Shared m_FdtVersion203 As New FdtVersion("2.0.3")
End Class
