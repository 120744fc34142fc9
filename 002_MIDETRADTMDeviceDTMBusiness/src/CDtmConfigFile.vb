' Loads a flat key/value table from an XML configuration file and hands out typed values with
' fallbacks. The constructor picks the file, ParseConfiguration flattens every section entry into
' a key of the form Section.Entry, and GetConfigValue converts a stored value to the type of the
' caller's default and caches the result. When no file name is given, no file is found, or parsing
' fails, the table stays empty or partial and defaults are returned.
Option Explicit On
Option Strict On
Imports System
Imports System.Collections
Imports System.IO
Imports System.Reflection
Imports System.Xml

Imports MIDETRA.DTM.Global.Tracing

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmConfigFile
    Public Const ConfigFileExtension As String = ".xml"

#Region "Class memes"
    Private m_Tracer As CMethodTracer
    Private m_Entries As Hashtable
#End Region

#Region "Construction"
    Public Sub New(ByVal aTracer As CMethodTracer, _
                        ByVal aConfigFilePath As String, _
                        ByVal aConfigFileName As String)

        m_Tracer = aTracer

        m_Entries = New Hashtable()

        ' Without a file name the table stays empty, so every lookup yields its default.
        If aConfigFileName Is Nothing Then Return

        ' Extension is optional
        If Not aConfigFileName.ToLower.EndsWith(CDtmConfigFile.ConfigFileExtension) Then
            aConfigFileName += CDtmConfigFile.ConfigFileExtension
        End If

        ' Compose configuration file name either below the desktop folder and if not below DTM.
        Dim configFileName As String
        Dim userProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        configFileName = Path.Combine(userProfilePath, aConfigFileName)
        ' A copy on the desktop takes precedence over the one in the given folder.
        If Not File.Exists(configFileName) Then
            configFileName = Path.Combine(aConfigFilePath, aConfigFileName)
        End If

        If File.Exists(configFileName) Then
            ParseConfiguration(configFileName)
        End If
    End Sub
#End Region

#Region "Methods"
    Protected Sub ParseConfiguration(ByVal aConfigFile As String)
        Try
            Dim configFile As CConfigFile = New CConfigFile(Nothing)
            configFile.LoadConfiguration(aConfigFile)

            For Each sectionAsXmlElement As System.Xml.XmlElement In CConfigFile.GetSections(configFile.Settings, False)
                ' Keys are the section name, a dot, and the entry name; a later duplicate of the
                ' same key overwrites the earlier value.
                Dim sectionName As String = CConfigFile.GetName(sectionAsXmlElement) + "."

                For Each aEntryElement As XmlElement In CConfigFile.GetEntries(sectionAsXmlElement)
                    m_Entries(sectionName + CConfigFile.GetName(aEntryElement)) = _
                        CConfigFile.GetValue(aEntryElement)
                Next
            Next

        Catch e As Exception
            ' Errors are traced rather than thrown, and entries read before the failure remain in
            ' the table.
            m_Tracer.ReportException(e, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

    Public Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        ' The default decides the target type, so a call without one is traced as an error and
        ' returns Nothing.
        If aDefaultValue Is Nothing Then
            m_Tracer.ReportMessage(MethodInfo.GetCurrentMethod(), _
                "Default value cannot be null/Nothing.", "reading key " + aKey, ITracer.RTSeverity.Error)
            Return aDefaultValue
        End If

        Dim aValue As Object = m_Entries.Item(aKey)
        ' A missing key returns the default without storing it.
        If aValue Is Nothing Then
            aValue = aDefaultValue
        ElseIf Not aValue.GetType.Equals(aDefaultValue.GetType()) Then
            ' Data type differe? -> Assign here
            Try
                ' Convert value into type of default value
                If aDefaultValue.GetType.IsEnum Then
                    ' Enum targets are parsed from the value's text, by member name or numeric
                    ' string.
                    aValue = [Enum].Parse(aDefaultValue.GetType(), CStr(aValue))
                Else
                    ' For example, stored text 3 with the Integer default 0 converts to the
                    ' Integer 3.
                    aValue = Convert.ChangeType(aValue, aDefaultValue.GetType())
                End If

            Catch e As Exception
                m_Tracer.ReportMessage(MethodInfo.GetCurrentMethod(), _
                    e.Message, "reading key " + aKey, ITracer.RTSeverity.Error)
                ' Take over default value
                aValue = aDefaultValue
            End Try

            ' Fill table with converted value
            m_Entries(aKey) = aValue
        End If

        ' After the write-back the stored value has the default's type, so the next call for the
        ' same key skips conversion. After a failed conversion the default itself is stored and
        ' returned from then on.
        Return aValue
    End Function
#End Region


End Class
