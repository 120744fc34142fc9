' A Windows Forms MenuItem subclass that keeps a designer component container, disposes it along
' with the item, and declares Win32 menu-item flag constants and a MENUITEMINFO interop structure.
Imports System.ComponentModel
Public Class CMenuItem
	Inherits System.Windows.Forms.MenuItem

#Region " Private Data Members "


	''' <summary>
	''' Created by InitializeComponent on every constructor path and disposed only when Dispose runs
	''' with disposing True.
	''' </summary>
	Private components As IContainer


	Private Const MIIM_STATE As Integer = &H1
	Private Const MIIM_ID As Integer = &H2
	Private Const MIIM_TYPE As Integer = &H10
	Private Const MIIM_SUBMENU As Integer = &H4
	Private Const MIIM_CHECKMARKS As Integer = &H8
	Private Const MIIM_BITMAP As Integer = &H80
	Private Const MIIM_DATA As Integer = &H20

	Public Const MIIM_FTYPE As Integer = &H100
	Public Const MIIM_STRING As Integer = &H40

	Public Const MF_BYPOSITION As Integer = &H400

	Public Const HBMMENU_SYSTEM As Integer = 1
	Private Const MFT_BITMAP As Integer = &H4

	Private m_Bitmap As Bitmap
	''' <summary>
	''' Field order and types follow the Win32 MENUITEMINFO layout, so reordering or retyping a
	''' field breaks marshalling; dwTypeData is passed as a pointer to a UTF-16 string.
	''' </summary>
	Public Structure MENUITEMINFO
		Public cbSize As Integer
		Public fMask As Integer
		Public fType As Integer
		Public fState As Integer
		Public wID As Integer
		Public hSubMenu As IntPtr
		Public hbmpChecked As IntPtr
		Public hbmpUnchecked As IntPtr
		Public dwItemData As IntPtr
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> _
		Public dwTypeData As String
		Public cch As Integer
		Public hbmpItem As IntPtr
	End Structure

#End Region


#Region " Construction and disposal "
	''' <summary>
	''' Adding the item to the container makes the container dispose it when the container itself is
	''' disposed.
	''' </summary>
	Public Sub New(ByVal Container As IContainer)
		Me.New()
		Container.Add(Me)
	End Sub

	Public Sub New()
		MyBase.New()

		InitializeComponent()

	End Sub

	Public Sub New(ByVal text As String, ByVal onClick As System.EventHandler)
		MyBase.New(text, onClick)

		InitializeComponent()
	End Sub

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

#End Region


#Region " Component Designer generated code "

	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.  Do not modify it
	'using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
	End Sub

#End Region

End Class
