Imports System.ComponentModel
Imports MIDETRA.DTM.GUI.Pattern.Mediator

Namespace MenuBar
	<EditorBrowsable(EditorBrowsableState.Never)> _
	Public Class CMenuBar

		Public Sub New()
			MyBase.New()

			' This call is required by the Windows Form Designer.
			InitializeComponent()

		End Sub

		''' <summary>
		''' Reports every event as dispatched and changes nothing, whatever its kind.
		''' </summary>
		Public Overrides Function UpdateGUI(ByVal eventData As CGUIEventData) As CGUIEventData.eResult
			Return CGUIEventData.eResult.Dispatched
		End Function

	End Class
End Namespace
