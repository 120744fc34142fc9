Imports System.Text.RegularExpressions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.Core.Algorithms
Imports LANTAVIA.Libraries.ProcessModel

'***********************************************************************************************
' Class which is used a function Argument for grouppar
'***********************************************************************************************
Public Class CGroupItemDepend
  Inherits CDependFuncArg
  Implements IViewProperty

  Protected m_GroupItem As CGroupItem = Nothing
  Public Sub New(ByVal aGroupItem As CGroupItem)
    m_GroupItem = aGroupItem
  End Sub

  ' Essential for cloning
  Protected Sub New(ByVal aDepend As CGroupItemDepend, ByVal aProvider As ICloneProvider)
    ' Each clone holds its own copy of the group item, made through the provider, never the
    ' source instance.
    m_GroupItem = aDepend.m_GroupItem.Clone(aProvider)
  End Sub

  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    Return (New CGroupItemDepend(Me, aProvider))
  End Function

#Region "Acces to view properties"
  ' Implementing IViewProperty
  '********* Attention cette classe est destiné a traiter les élément IBM
  '*** m_Group Cette élément est égale à nothing (cas dans zenvitec)
  '*** dans ces conditions la fonction ajoutée est de mettre le contexte 
  '*** pour tous les éléments présent dans le groupe    
  ' Gestion propriétés d'affichage dynamiques
  ' grp# = texte group 
  Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
    ' Forwards to the group item; m_GroupItem must not be Nothing.
    m_GroupItem.SetEnabled(astrProperty, abValue)
  End Sub
#End Region

End Class
