''' <summary>
''' Named values of a DTM instance that other parts keep with the instance's data set, stored
''' under their names in the data set's property bag.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTPersistMan
    Implements IRTPersist

    Private Const PROPERTY_NAME As String = "PersistMan.Contents"

    Private ReadOnly m_RTContext As CRTContext
    Private m_Values As New CRTPropertyBag

    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
    End Sub

    Public Function ReadProperty(ByVal aName As String, ByVal aDefault As Object) As Object
        Return m_Values.ReadProperty(aName, aDefault)
    End Function

    ''' <summary>
    ''' Stores a value. Unless aSilent, the data set counts as modified (it must be saved).
    ''' </summary>
    Public Sub WriteProperty(ByVal aName As String, ByVal aValue As Object, ByVal aDefault As Object, ByVal aSilent As Boolean)
        m_Values.WriteProperty(aName, aValue, aDefault)
        If Not aSilent Then m_RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
    End Sub

    Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        m_Values = New CRTPropertyBag
    End Sub

    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        m_Values = New CRTPropertyBag
        m_Values.Contents = CType(aPropBag.ReadProperty(PROPERTY_NAME, Nothing), Byte())
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        aPropBag.WriteProperty(PROPERTY_NAME, m_Values.Contents, Nothing)
    End Sub

End Class
