' Stands in for a HART channel database that needs no storage. Open, IsOpen and OpenLanguage
' always report success, Close does nothing, and every table factory returns Nothing, so callers
' must accept a Nothing table. Since the constructor is protected, code outside subclasses makes
' instances through the shared Create factory.
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Hart
  Public Class CHartChannelBase
    Inherits CZenvitecChannelBase

    Public Const PROTOCOLKEY As String = "HART"

    Protected Sub New(aDatabase As CZenvitecModelDatabase, astrFileName As String, astrProtocol As String)
      MyBase.New(aDatabase, astrFileName, astrProtocol)
    End Sub

    Public Shared Function Create(aDatabase As CZenvitecModelDatabase, astrFileName As String, astrProtocol As String) As CZenvitecChannelBase
      Return New CHartChannelBase(aDatabase, astrFileName, astrProtocol)
    End Function

    Public Overrides Sub Close()
    End Sub

    Public Overrides Function Open() As Boolean
      Return True
    End Function

    Public Overrides ReadOnly Property IsOpen() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Returning Nothing means a HART base supplies no channel table for any name.
    ''' </summary>
    Public Overrides Function CreateChannelTable(aTableName As String) As CModuleTable
      Return Nothing
    End Function

    Public Overrides Function CreateBMCPDefaultTable() As CModuleTable
      Return Nothing
    End Function

    Public Overrides Function CreateModuleCodeTable() As CModuleTable
      Return Nothing
    End Function

    Public Overrides Function CreateModuleDefaultsTable() As CModuleTable
      Return Nothing
    End Function

    Public Overrides Function OpenLanguage(astrLanguageId As String) As Boolean
      Return True
    End Function

  End Class
End Namespace
