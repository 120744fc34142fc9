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
Public Class CParamControlClass
  Inherits CParameterClass

  Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CFunctionDepend)
    ' The conversion depend is the shared null exemplar, so it is never Nothing in this class.
    MyBase.New(aParam, astrProperty, aEdit, CNullDepend.Exemplar)
  End Sub

  Protected Sub New(ByVal aDepend As CParamControlClass, ByVal aProvider As ICloneProvider)
    MyBase.New(aDepend, aProvider)
  End Sub

  ''' <summary>
  ''' Ignores the preceding depend and always resolves to the edit function.
  ''' </summary>
  Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
    Return (m_EditDepend)
  End Function

#Region "Diverse ..."

  ' Data access
  Protected Overrides ReadOnly Property ClassName() As String
    Get
      Return ("ACTION")
    End Get
  End Property

  Public Overrides ReadOnly Property IsControl() As Boolean
    Get
      ' Always a control, whatever the edit depend resolves to.
      Return (True)
    End Get
  End Property

  ' NOTE: return empty string only if aValue is empty
  Public Overrides Function Format(ByVal aValue As CProcessValue, _
   ByVal aParameter As CParameter) As String
    ' Always empty. The one-argument Format in the base calls this override, so it is empty as
    ' well.
    Return (String.Empty)
  End Function

#End Region

#Region "Need for Parameter class"
  ' Implementing ICloneSource
  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CParamControlClass(Me, aProvider))
  End Function
#End Region

End Class
