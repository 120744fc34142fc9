''' <summary>
''' Every value is read from row 0 of the given table, so it must already be narrowed to one
''' parameter's row, as CZenvitecParamDesc does with Select.
''' </summary>
Public Class CZenvitecParamSemanticDesc
   Implements IParamSemanticDesc

   Private m_ID As String = String.Empty
   Private m_SemanticTable As CZenvitecSemanticTable = Nothing

   Protected Sub New()
      'Do not call. Kept private
   End Sub

   Public Sub New(ByVal aSemanticTable As CZenvitecSemanticTable)
      m_SemanticTable = aSemanticTable
      'None, values will be accessed from m_SemanticTable
   End Sub

#Region "Properties: ISemanticDesc implementation"
   Private ReadOnly Property Type() As String Implements IParamSemanticDesc.Type
      Get
         Return m_SemanticTable.GetDataType(0)
      End Get
   End Property

   Private ReadOnly Property Kind() As String Implements IParamSemanticDesc.Kind
      Get
         Return m_SemanticTable.GetKind(0)
      End Get
   End Property

   Private ReadOnly Property Domains() As String() Implements IParamSemanticDesc.Domains
      Get
         Return m_SemanticTable.Domains
      End Get
   End Property

   Private ReadOnly Property DomainValues() As String() Implements IParamSemanticDesc.DomainValues
      Get
         Return m_SemanticTable.GetDomainValues(0)
      End Get
   End Property
#End Region
End Class
