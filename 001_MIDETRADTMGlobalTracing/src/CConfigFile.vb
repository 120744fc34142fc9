' Reads an XML configuration file and answers lookups of named values in it. Load keeps only the
' document's root element. Sections are elements named section with a name attribute and may nest,
' and each holds entry elements with name and value attributes. A lookup goes from the root to a
' section by name and then to an entry by name. The instance methods return a caller-given default
' when any level is missing, while the shared helpers list the sections and entries for code that
' walks the whole tree.
Option Explicit On 
Option Strict On

Imports System.Xml
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CConfigFile

#Region "Members"

    Protected m_Settings As XmlElement

#End Region

#Region "Methods"

    ''' <summary>
    ''' With no file name the object holds no settings, so every lookup returns its default until
    ''' LoadConfiguration is called.
    ''' </summary>
    Public Sub New(Optional ByVal aFileName As String = Nothing)
        If Not (aFileName Is Nothing) Then
            LoadConfiguration(aFileName)
        End If
    End Sub

    Public Sub LoadConfiguration(ByVal aFileName As String)
        Dim oDoc As New XmlDocument
        ' Clearing the resolver keeps Load from fetching external DTDs or entities that the
        ' document refers to.
        oDoc.XmlResolver = Nothing
        oDoc.Load(aFileName)

        ' Only the root is kept, and a later call replaces the earlier settings.
        m_Settings = oDoc.DocumentElement
    End Sub

    Public Function GetSection(ByVal aSectionName As String, Optional ByVal aParentSection As XmlElement = Nothing) As XmlElement
        ' Without a parent the search starts at the root, so only top-level sections are found; a
        ' nested section needs its parent passed in.
        If aParentSection Is Nothing Then aParentSection = m_Settings

        If Not (aParentSection Is Nothing) Then
            Return CType(aParentSection.SelectSingleNode("section[@name = """ & aSectionName & """]"), XmlElement)
        Else
            Return Nothing
        End If
    End Function

    Public Overloads Function GetValue(ByVal aSection As XmlElement, ByVal aEntryName As String, Optional ByVal aDefaultValue As String = Nothing) As String
        Try
            ' A missing section, a missing entry and any exception from the query all give the
            ' default, so callers never see an error here.
            If aSection Is Nothing Then Return aDefaultValue
            Dim oNode As XmlNode = aSection.SelectSingleNode("entry[@name = """ & aEntryName & """]/@value")
            If oNode Is Nothing Then Return aDefaultValue
            Return oNode.Value
        Catch
            Return aDefaultValue
        End Try
    End Function

    Public Overloads Function GetValue(ByVal aSectionName As String, ByVal aEntryName As String, Optional ByVal aDefaultValue As String = Nothing, Optional ByVal aParentSection As XmlElement = Nothing) As String
        Try
            Return GetValue(GetSection(aSectionName, aParentSection), aEntryName, aDefaultValue)
        Catch
            Return aDefaultValue
        End Try
    End Function

    Public Shared Function GetSections(ByVal aParentSection As XmlElement, Optional ByVal abRecurse As Boolean = False) As XmlNodeList
        Dim oSections As XmlNodeList = Nothing
        Try
            If Not (aParentSection Is Nothing) Then
                If abRecurse Then
                    ' .//section matches sections at every depth below the parent, not only its
                    ' direct children.
                    oSections = aParentSection.SelectNodes(".//section")
                Else
                    oSections = aParentSection.SelectNodes("section")
                End If
            End If
        Catch
        End Try
        Return oSections
    End Function

    Public Shared Function GetEntries(ByVal aSection As XmlElement) As XmlNodeList
        Dim oEntries As XmlNodeList = Nothing
        Try
            If Not (aSection Is Nothing) Then
                oEntries = aSection.SelectNodes("entry")
            End If
        Catch
        End Try
        Return oEntries
    End Function

    Public Overloads Shared Function GetValue(ByVal aEntry As XmlElement) As String
        ' GetAttribute gives an empty string, not Nothing, when the attribute is absent.
        Dim sValue As String = aEntry.GetAttribute("value")
        Return sValue
    End Function

    Public Shared Function GetName(ByVal aEntry As XmlElement) As String
        Dim sValue As String = aEntry.GetAttribute("name")
        Return sValue
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property Settings() As XmlElement
        Get
            Return m_Settings
        End Get
    End Property

#End Region

End Class
