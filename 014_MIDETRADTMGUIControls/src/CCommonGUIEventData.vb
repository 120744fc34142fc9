Option Strict On
Imports MIDETRA.DTM.GUI.Pattern.Mediator

''' <summary>
''' The data for a common GUI event.
''' </summary>
''' <remarks>
''' <used>
''' The class is used in the CCommonGUIColleague
''' and in derived classes of DictionaryNodeView
''' </used>
''' </remarks>
Public Class CCommonGUIEventData
    Inherits CGUIEventData


#Region "Attributes"
    ''' <summary>
    ''' collection for ConfigurationEntries data
    ''' </summary>
    Private m_ConfigurationEntries As System.Collections.Hashtable
#End Region


#Region "Properties"
    ''' <summary>
    ''' hashtable of configuration data for GUI Views
    ''' </summary>
    Public Property ConfigurationEntries() As System.Collections.Hashtable
        Get
            Return Me.m_ConfigurationEntries
        End Get
        Set(ByVal m_ConfigurationEntries As System.Collections.Hashtable)
            ' Stores the caller's Hashtable reference itself, not a copy, so later changes made
            ' through either reference are shared. Nothing is accepted and returned as it is.
            Me.m_ConfigurationEntries = m_ConfigurationEntries
        End Set
    End Property
#End Region


#Region "Subroutines and Functions"

    ''' <summary>
    ''' Standard constructor
    ''' </summary>
    ''' <remarks>
    ''' <used>
    ''' The constructor is used in the derived classes of DictionaryNodeView
    ''' </used>
    ''' </remarks>
    ''' <param name="aEventId">The unique identifier of the event</param>
    Public Sub New(ByVal aEventId As Integer)
        ' Only the event id is set here; ConfigurationEntries stays Nothing until it is assigned.
        MyBase.New(aEventId)
    End Sub

#End Region

End Class
