''' <summary>
''' Wraps an external control from a DTM as a GUI data control. The shared factory checks the
''' interface type, builds the wrapper from the control's function dependency, and creates it for a
''' GUI id. Update requests from the GUI are translated into data-model call-context actions for the
''' base class.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmExternalControl
	Inherits MIDETRA.DTM.Model.DataModel.CExternalControl
	Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl

	' This code is used to create a DTM's external control's from an IExternal GUI
	Public Shared Function CreateFromInterface(aExternalControl As MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl, aGuiId As String) As MIDETRA.DTM.GUI.Interface.IGUIDataControl
		' Any other IGUIExternalControl implementation gives Nothing instead of an exception.
		If Not TypeOf aExternalControl Is MIDETRA.DTM.DeviceDTM.Business.Remoting.IDtmExternalControl Then Return Nothing
		Dim lDtmExternalControl As MIDETRA.DTM.DeviceDTM.Business.Remoting.IDtmExternalControl = aExternalControl
		Dim lExternalControl As New CDtmExternalControl(lDtmExternalControl)
		' A failed Create gives Nothing, so callers never get a half-created wrapper.
		If lExternalControl.Create(aGuiId) Then
			Return lExternalControl
		Else
			Return Nothing
		End If
	End Function

	Protected Sub New(aExternalControl As MIDETRA.DTM.DeviceDTM.Business.Remoting.IDtmExternalControl)
		MyBase.New(aExternalControl.FunctionDepend)
	End Sub

	Public Overrides Function Close() As Boolean Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl.Close

		Return MyBase.Close()

	End Function

	Public Overloads Overrides ReadOnly Property FormControl As Windows.Forms.Control Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl.FormControl

		Get
			Return MyBase.FormControl
		End Get

	End Property

	Public Overloads ReadOnly Property IsExternal As Boolean Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl.IsExternal
		Get
			' Always True, which marks these controls as external to the GUI.
			Return True
		End Get
	End Property

	Public Overrides Sub SetLanguage(ByVal astrLanguage As String) Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl.SetLanguage

		MyBase.SetLanguage(astrLanguage)

	End Sub

	Public Function UpdateData(aUpdateAction As MIDETRA.DTM.GUI.Interface.UpdateDataAction) As Boolean Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl.UpdateData
		' Starts at 0, so an update action without a matching case passes 0 to the base
		' UpdateData.
		Dim l_CallContextAction As MIDETRA.DTM.Model.DataModel.CCallContext.eAction = 0

		' Loading data maps to a total write, online data to a write to online, and offline data
		' to a read from online.
		Select Case aUpdateAction
			Case MIDETRA.DTM.GUI.Interface.UpdateDataAction.updateLoadData
				l_CallContextAction = MIDETRA.DTM.Model.DataModel.CCallContext.eAction.acTotalWrite

			Case MIDETRA.DTM.GUI.Interface.UpdateDataAction.updateOnlineData
				l_CallContextAction = MIDETRA.DTM.Model.DataModel.CCallContext.eAction.acWriteToOnline

			Case MIDETRA.DTM.GUI.Interface.UpdateDataAction.updateOfflineData
				l_CallContextAction = MIDETRA.DTM.Model.DataModel.CCallContext.eAction.acReadFromOnline
		End Select

		Return MyBase.UpdateData(l_CallContextAction)

	End Function

End Class
