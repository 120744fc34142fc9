' Shows the identification bar: a device picture and a company picture that can each open a linked
' document, three label/text lines, and an optional hosted control in pnlSpecificArea. UpdateGUI
' is the single entry for mediator events. Identification events load dictionary texts, line
' texts, images, configuration and the additional-info parameter. Navigation events pick the node
' whose control is hosted, and toolbar, login and timeout events toggle, close or refresh it. The
' image and information objects raise change events that the handlers copy into the designer
' controls, and label text changes are copied back; value-comparing setters stop that loop after
' one step. m_GuiDataServer comes from the first identification event and must be set before
' SelectGroup falls back to the mirror, and layout work waits for the Load event.
Imports System.ComponentModel

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Controls.ApplicationArea
Imports MIDETRA.DTM.GUI.Controls.NavigationArea
Imports MIDETRA.DTM.GUI.Controls.ToolBar
Imports MIDETRA.DTM.Global.Tracing

Namespace IdentificationArea
    ''' <summary>
    ''' The converter lets a property grid expand an instance of this control into its properties;
    ''' the base class makes it a mediator colleague that receives UpdateGUI calls and reports
    ''' through ChangedGUI.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class CIdentArea
        Inherits MIDETRA.DTM.GUI.Controls.CCommonGUIColleague

        ''' <summary>
        ''' InitializeComponent must run first because PostInitializeComponent reads the picture
        ''' boxes and the panel that it creates.
        ''' </summary>
        Public Sub New()

            ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            Call PostInitializeComponent()
        End Sub


        ''' <summary>
        ''' Content serialization makes the designer persist the properties of the returned object
        ''' instead of replacing it; the object itself is fixed, so the change handlers wired to it
        ''' stay attached (the same holds for the two properties below).
        ''' </summary>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property DeviceImage() As CIdentAreaImage
            Get
                Return m_DeviceImage
            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property CompanyImage() As CIdentAreaImage
            Get
                Return m_CompanyImage
            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property DeviceInformation() As CIdentAreaInformation
            Get
                Return m_DeviceInformation
            End Get
        End Property

        ''' <summary>
        ''' The change events of these objects are handled further down and copied into the matching
        ''' picture box or labels; the fields are never reassigned, so the WithEvents hooks stay in
        ''' place.
        ''' </summary>
        Private WithEvents m_DeviceImage As New CIdentAreaImage
        Private WithEvents m_CompanyImage As New CIdentAreaImage
        Private WithEvents m_DeviceInformation As New CIdentAreaInformation

        Private m_InfoLineParameter As IGUIParameter

        Private m_InfoLineLastValue As String = Nothing

        ''' <summary>
        ''' Icons keyed by the decimal string of a parameter's ValueIconIndex, copied in from the
        ''' SendingSpecificAreaDecoration event.
        ''' </summary>
        Private m_ValueImageList As Hashtable

        ''' <summary>
        ''' Set by the ADD_INFO_UPDATE_FLASH_FORECOLOR configuration entry; while it is Color.Empty,
        ''' a flash does not recolor the line-3 labels.
        ''' </summary>
        Private m_AddInfoUpdateFlashForecolor As Color

        ''' <summary>
        ''' When True, a changed line-3 value starts the flash timer even without a flash color.
        ''' </summary>
        Private m_AddInfoUpdateFlashShowImage As Boolean

        ''' <summary>
        ''' Runs once per flash: UpdateAdditionalInfoLine starts it with a 2000 ms interval, and its
        ''' Tick handler stops it and restores the fore color.
        ''' </summary>
        Private WithEvents m_AddInfoUpdateFlashTimer As New Timer


#Region "init"

        ''' <summary>
        ''' Setting Image raises ImageChanged, whose handler writes the image back into the picture
        ''' box and resizes its panel. The message label is placed in the specific panel, which
        ''' stays hidden until SetSpecificArea hosts a control; the same label is later handed to
        ''' GetExternGUIControl.
        ''' </summary>
        Private Sub PostInitializeComponent()
            'Copy images from resource files (e.g., icons) to CIdentAreaImage objects
            m_DeviceImage.Image = Me.pictDevice.Image
            m_CompanyImage.Image = Me.pictCompany.Image

            m_MessageLabel = New CMsgLabel()
            Me.pnlSpecificArea.Controls.Add(m_MessageLabel)
            Me.pnlSpecificArea.Visible = False
        End Sub

#End Region

#Region "image diagnostic"
        ''' <summary>
        ''' Makes the panel wide enough for the image to fill 80 percent of it: a 120 px wide image
        ''' gives 120 / 0.8 = 150 px. A Nothing image leaves the panel as it is.
        ''' </summary>
        Private Sub AdjustPanelWidthByImage(ByVal aImage As Image, ByVal aContainerWidth As Integer, ByVal aPanel As Panel)
            If aImage Is Nothing Then
                Return
            End If

            Dim a As Integer
            Dim b As Integer
            Dim c As Integer

            'bereich statistik = aContainerWidth / 3
            c = CType(aContainerWidth / 3, Integer)

            'Mindestbreite = aContainerWidth / 8
            a = CType(aContainerWidth / 8, Integer)

            b = CType(aImage.Width / 0.8, Integer)
            aPanel.Width = b

        End Sub

#End Region

#Region "Open Document"
        ''' <summary>
        ''' Taken from the mirror on each identification event; while it is Nothing, OpenDocument
        ''' skips the private-dialog check.
        ''' </summary>
        Private m_Environment As IGUIAppEnvironment

        Private Sub OpenDocument(ByVal filename As String)

            Dim exp As System.IO.FileNotFoundException

            ' When the environment forbids private dialogs, the dictionary message is shown and
            ' nothing is opened; that message text stays Nothing until GetDictionaryText has run.
            If m_Environment IsNot Nothing AndAlso Not m_Environment.PrivateDialogEnabled Then
                m_Environment.DisplayMessage(m_GuiMsgPrivateDialogNotYetEnable, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
                Return
            End If

            ' Uses And, so all four tests are evaluated; an empty name is not rewritten, fails
            ' File.Exists below and so throws.
            If (filename.IndexOf("/") = -1) And (filename.IndexOf("\") = -1) And _
                (filename.IndexOf("www.") = -1) And (filename.Length > 0) Then
                filename = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\" + filename
            End If

            If (System.IO.File.Exists(filename) Or (filename.IndexOf("://") >= 0) Or (filename.IndexOf("www.") >= 0)) Then
                Process.Start(filename)
            Else
                exp = New System.IO.FileNotFoundException(Nothing, filename)
                Throw exp
            End If

        End Sub
#End Region

#Region "label and control configuration and size"

        ''' <summary>
        ''' Keeps three lines of the current font inside pnlLines between the top and bottom
        ''' margins. With a 60 px client height and a 15 px font, three lines need 45 px; a margin
        ''' of 10 leaves only 40, so the margin becomes (60 - 45) / 2 = 7.5, rounded to 8. A panel
        ''' shorter than three lines clamps the margin to 0.
        ''' </summary>
        Private Sub ValidateMargin()
            Dim margin As Integer = Me.DeviceInformation.Margin
            Dim lHeightLinesPnl As Integer = Me.pnlLines.ClientSize.Height
            Dim a As Integer = Font.Height * 3

            If lHeightLinesPnl - margin * 2 < a Then
                margin = CType((lHeightLinesPnl - a) / 2, Integer)
            End If

            If margin < 0 Then
                margin = 0
            End If

            ' Writing Margin raises MarginChanged, whose handler calls this method again; this
            ' comparison ends that second pass without another write.
            If margin <> DeviceInformation.Margin Then
                DeviceInformation.Margin = margin
            End If
        End Sub


        ''' <summary>
        ''' Insets pnlLinesMargin by the margin on every side: a 300 x 60 pnlLines with margin 8
        ''' gives bounds (8, 8, 284, 44).
        ''' </summary>
        Private Sub UpdatePnlLines()
            Dim lMargin As Integer = Me.DeviceInformation.Margin
            Dim lMargin2 As Integer = lMargin * 2

            pnlLinesMargin.SetBounds(lMargin, lMargin, Me.pnlLines.Width - lMargin2, Me.pnlLines.Height - lMargin2)
        End Sub

#End Region


#Region "label diagnostic"

        ''' <summary>
        ''' Called from the Paint handler of every line label and text. CGUITrimming measures the
        ''' text and handles the tooltip for trimmed text. The widest width seen is kept, and each
        ''' time it grows the specific-area layout is recomputed.
        ''' </summary>
        Private Sub ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Label, ByVal aToolTipText As String)
            'Show tooltip on the label for the test code:
            Dim lSize As SizeF = CGUITrimming.ReqiuredMeasuredSize(e.Graphics, aLabel)
            Call CGUITrimming.ShowLabelStringTrimming(e, aLabel, lSize, ToolTip1, aToolTipText)

            If m_MaxTextlineWidth < lSize.Width Then
                m_MaxTextlineWidth = lSize.Width

                UpdateLayoutSpecificArea()
            End If

        End Sub

#End Region

#Region "GUI: UpdateData"
        ''' <summary>
        ''' Loads all dictionary texts in one request and assigns each one by the position of its
        ''' key in dictNames, so the returned array must be in the same order as the names. To add a
        ''' text, append its key to the array and read it with Array.IndexOf like the others. A
        ''' Nothing server returns at once; a Nothing result is reported through ChangedGUI, and all
        ''' texts stay as they were.
        ''' </summary>
        Private Sub GetDictionaryText(ByVal aGUIDataServer As IGUIDataServer)

            If aGUIDataServer Is Nothing Then
                Return
            End If

            Dim dictNames() As String

            dictNames = New String() {"GuiIdDevNameLabel", _
                                         "GuiIdDevDescLabel", _
                                         "GuiIdLine3Label", _
                                         "GuiIdLine3Text", _
                                         "GuiIdDevNameToolTip", _
                                         "GuiIdDevDescToolTip", _
                                         "GuiIdLine3ToolTip", _
                                         "GuiMsgPrivateDialogNotYetEnable"}

            Dim dictTXT() As String

            dictTXT = aGUIDataServer.GetDictionaryTexts("", dictNames)

            If dictTXT Is Nothing Then
                ChangedGUI(New CGUIControlEventData("No language text defined", System.Reflection.MethodBase.GetCurrentMethod), Me)
                Return
            End If

            Me.DeviceInformation.Line1.Label = dictTXT(Array.IndexOf(dictNames, "GuiIdDevNameLabel"))
            Me.DeviceInformation.Line2.Label = dictTXT(Array.IndexOf(dictNames, "GuiIdDevDescLabel"))
            Me.DeviceInformation.Line3.Label = dictTXT(Array.IndexOf(dictNames, "GuiIdLine3Label"))
            ' This default line-3 text can be replaced afterwards, first by the identification
            ' data and then by the additional-info parameter.
            Me.DeviceInformation.Line3.Text = dictTXT(Array.IndexOf(dictNames, "GuiIdLine3Text"))
            Me.DeviceInformation.Line1.ToolTipText = dictTXT(Array.IndexOf(dictNames, "GuiIdDevNameToolTip"))
            Me.DeviceInformation.Line2.ToolTipText = dictTXT(Array.IndexOf(dictNames, "GuiIdDevDescToolTip"))
            Me.DeviceInformation.Line3.ToolTipText = dictTXT(Array.IndexOf(dictNames, "GuiIdLine3ToolTip"))

            m_GuiMsgPrivateDialogNotYetEnable = dictTXT(Array.IndexOf(dictNames, "GuiMsgPrivateDialogNotYetEnable"))
        End Sub

#End Region

#Region "GUI: Configuration"

        ''' <summary>
        ''' Applies each configuration entry by its key. A known key whose value gives Color.Empty
        ''' is not applied and is reported as UnknownConfiguration; a key not handled here is
        ''' reported as WrongConfiguration with Error severity. For example, BACKCOLOR with an
        ''' unreadable color gives the first message, and any other key gives the second.
        ''' </summary>
        Private Sub SetConfiguration(ByVal aConfEntries As Hashtable, ByVal applPath As String)
            Dim lItem As String
            Dim lItemText As String
            For Each lItem In aConfEntries.Keys
                ' Values are trimmed before they are parsed, so surrounding blanks in the
                ' configuration do not matter.
                lItemText = aConfEntries(lItem).ToString().Trim()
                Dim ConfRecognised As Boolean = False
                Dim ConfError As Boolean = False
                Select Case lItem
                    Case "BACKCOLOR"
                        Dim backColor As Color
                        backColor = CGUIHelpers.ColorFromConfiguration(lItemText)
                        If Not backColor.IsEmpty Then
                            Me.BackColor = backColor
                            ConfRecognised = True
                        End If

                    Case "ADD_INFO_UPDATE_FLASH_FORECOLOR"
                        Dim forecolor As Color
                        forecolor = CGUIHelpers.ColorFromConfiguration(lItemText)
                        If Not forecolor.IsEmpty Then
                            Me.m_AddInfoUpdateFlashForecolor = forecolor
                            ConfRecognised = True
                        End If

                    Case Else
                        ConfError = True
                End Select
                If Not ConfRecognised Then
                    Dim source As String
                    ' The name of the CFG table member fills the first placeholder of both
                    ' messages, and the key fills the second.
                    source = System.Enum.GetName(GetType(TableNames), TableNames.CFG)
                    If ConfError Then
                        ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.WrongConfiguration), source, lItem), _
                            System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Error), Me)
                    Else
                        ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.UnknownConfiguration), source, lItem), _
                            System.Reflection.MethodBase.GetCurrentMethod), Me)
                    End If
                End If
            Next
        End Sub

#End Region

#Region "GUI: AdditionalInfo"

        Private Sub GetAdditionalInfo(ByVal aIdentAreaEventData As CIdentEventData)
            Dim lGUIDataServer As IGUIDataServer = aIdentAreaEventData.GUIDataServer

            If lGUIDataServer Is Nothing Then
                Exit Sub
            End If

            Dim lGUIMirror As IGUIMirror = lGUIDataServer.Mirror

            m_InfoLineParameter = Nothing

            Dim lParameter As IGUIParameter = lGUIMirror.GetParameter("_MAIN.ADDITIONAL_INFO_LINE")

            If lParameter Is Nothing Then
                Exit Sub
            End If

            If lParameter.Label <> "ADDITIONAL_INFO_LINE" Then
                m_InfoLineParameter = lParameter
            End If

        End Sub
#End Region

#Region "GUI: UpdateGUI"

        Private Sub UpdateAdditionalInfoLine()
            If m_InfoLineParameter Is Nothing Then
                Exit Sub
            End If

            Me.DeviceInformation.Line3.Label = m_InfoLineParameter.Label
            If m_InfoLineParameter.ShortName.Length > 0 Then
                Me.DeviceInformation.Line3.Label &= " (" & m_InfoLineParameter.ShortName & ")"
            End If

            Dim lComponents As New CComponents
            ' A new Bitmap is built from the source image on each update.
            Me.lblLine3Label.Image = New Bitmap(lComponents.GetSourceImage(m_InfoLineParameter.Source))
            Me.lblLine3Label.ImageAlign = ContentAlignment.MiddleRight

            Me.DeviceInformation.Line3.Text = m_InfoLineParameter.Value
            If m_InfoLineParameter.Unit.Length > 0 Then
                Me.DeviceInformation.Line3.Text &= " [" & m_InfoLineParameter.Unit & "]"
            End If

            Dim lneedForecolorUpdate As Boolean = Not m_AddInfoUpdateFlashForecolor.Equals(Color.Empty)
            If lneedForecolorUpdate Or m_AddInfoUpdateFlashShowImage Then
                ' No flash happens without a previous value, when the text is unchanged, or for a
                ' source other than ParameterSource.Drive.
                If (m_InfoLineLastValue IsNot Nothing) AndAlso _
                        (m_InfoLineLastValue <> Me.DeviceInformation.Line3.Text) AndAlso _
                        (m_InfoLineParameter.Source = ParameterSource.Drive) Then
                    If lneedForecolorUpdate Then
                        Me.lblLine3Label.ForeColor = m_AddInfoUpdateFlashForecolor
                        Me.lblLine3Text.ForeColor = m_AddInfoUpdateFlashForecolor
                    End If
                    m_AddInfoUpdateFlashTimer.Interval = 2000
                    m_AddInfoUpdateFlashTimer.Start()
                End If
                ' The value is recorded only while a flash mode is on, so a mode switched on later
                ' compares against the first value seen after that.
                m_InfoLineLastValue = Me.DeviceInformation.Line3.Text
            End If

            UpdateAdditionalInfoLineValueIcon()
        End Sub

        ''' <summary>
        ''' Shows the icon for the parameter's ValueIconIndex on the line-3 text. The key is the
        ''' index as a string, so index 3 looks up "3". A missing parameter, a missing icon list or
        ''' a negative index leaves the image unchanged, and a missing key or a non-Icon entry is
        ''' traced as an error. The method runs after each line update and after the icon list
        ''' arrives, so the icon appears whichever of the two comes last.
        ''' </summary>
        Private Sub UpdateAdditionalInfoLineValueIcon()
            If m_InfoLineParameter Is Nothing Then
                Exit Sub
            End If

            If m_ValueImageList Is Nothing Then
                Exit Sub
            End If

            If m_InfoLineParameter.ValueIconIndex < 0 Then
                Exit Sub
            End If

            Dim lKeyStr As String = m_InfoLineParameter.ValueIconIndex.ToString

            If Not m_ValueImageList.ContainsKey(lKeyStr) Then
                GUITrace("Value icon index does not exist: index = " & lKeyStr, System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Error)
                Exit Sub
            End If

            If Not m_ValueImageList(lKeyStr).GetType.Equals(GetType(Icon)) Then
                GUITrace("Wrong type of value icon: index= " & lKeyStr, System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Error)
                Exit Sub
            End If

            Dim lIcon As Icon = CType(m_ValueImageList(lKeyStr), Icon)
            Me.lblLine3Text.Image = lIcon.ToBitmap
        End Sub

#Region "GUI: SpecificArea"

        ''' <summary>
        ''' The hosted control of the specific area, Nothing when none is hosted; SetSpecificArea
        ''' sets it, and CloseSpecificArea removes, closes and clears it.
        ''' </summary>
        Dim m_ExternControl As IGUIDataControl

        ''' <summary>
        ''' Chooses between two layouts of pnlMiddle. If pnlMiddle is wider than the stored area
        ''' width, the specific panel docks right at the hosted control's width and the lines fill
        ''' the rest. Otherwise the lines shrink to zero width and the hosted control fills the
        ''' middle. With a 250 px area, a 600 px middle gives the first layout and a 200 px middle
        ''' the second; only the first branch updates the stored width.
        ''' </summary>
        Private Sub UpdateLayoutSpecificArea()
            ' A visible panel always has a hosted control, since SetSpecificArea shows the panel
            ' only after setting it and CloseSpecificArea hides it first; m_IsLoaded holds the
            ' layout back until Load.
            If Not Me.pnlSpecificArea.Visible OrElse Not m_IsLoaded Then
                Exit Sub
            End If

            If Me.pnlMiddle.Width > m_currSpecificAreaWidth Then
                Me.pnlSpecificArea.Dock = System.Windows.Forms.DockStyle.Right
                Me.pnlLines.Dock = System.Windows.Forms.DockStyle.Fill
                Me.pnlSpecificArea.ClientSize = New System.Drawing.Size(m_ExternControl.FormControl.Width, Me.pnlSpecificArea.ClientSize.Height)
                m_ExternControl.FormControl.Dock = System.Windows.Forms.DockStyle.None

                m_currSpecificAreaWidth = Me.pnlSpecificArea.Width
            Else
                Me.pnlLines.Dock = System.Windows.Forms.DockStyle.Left
                Me.pnlLines.Width = 0
                Me.pnlSpecificArea.Dock = System.Windows.Forms.DockStyle.Fill
                m_ExternControl.FormControl.Dock = System.Windows.Forms.DockStyle.Fill
            End If

        End Sub

        ''' <summary>
        ''' Widest measured line text so far; it only grows.
        ''' </summary>
        Private m_MaxTextlineWidth As Single = 0
        ''' <summary>
        ''' Width of the hosted area, taken from its control when it is hosted and refreshed by the
        ''' wide layout; it is compared against the width of pnlMiddle.
        ''' </summary>
        Private m_currSpecificAreaWidth As Integer = 0

        ''' <summary>
        ''' True while the hosted node's group is registered with the mirror; data, language and
        ''' revalidation calls reach the hosted control only while it is set.
        ''' </summary>
        Private m_SpecificAreaRegistered As Boolean

        ''' <summary>
        ''' Node of the last SelectGroup event; it serves as a fallback host candidate and must be
        ''' set before ShowBeforeSelectGroup acts.
        ''' </summary>
        Private m_NavigationRootNode As IGUINavigationNode
        ''' <summary>
        ''' Node whose control is hosted now; its key is compared so the same area is not rebuilt.
        ''' </summary>
        Private m_SpecificIdentAreaNode As IGUINavigationNode

        'nach m_ExternControl.close
        Private Sub SetSpecificArea(ByVal aNewNode As IGUINavigationNode)

            ' Picks the node to host in this order: the given node, then the last navigation root,
            ' then the mirror's root group for an empty function name if that is not the given
            ' node. Each candidate counts only if IsControl("ViewIdentAreaSpecific") is true for
            ' it. With no candidate the area is closed, and with the key already hosted nothing
            ' changes. Otherwise the old area is closed and the new control is created, hosted,
            ' registered and shown.
            Dim lFunctionRootNode As IGUINavigationNode = Nothing

            If aNewNode IsNot Nothing AndAlso aNewNode.IsControl("ViewIdentAreaSpecific") Then
                lFunctionRootNode = aNewNode
            Else
                If m_NavigationRootNode IsNot Nothing AndAlso m_NavigationRootNode.IsControl("ViewIdentAreaSpecific") Then
                    lFunctionRootNode = m_NavigationRootNode
                Else
                    ' Needs m_GuiDataServer, which only an identification event sets, so such an
                    ' event must come before this fallback is reached.
                    Dim lCurrentRootGroup As IGUINavigationNode = m_GuiDataServer.Mirror.GetRootGroupOfFunction("")
                    If lCurrentRootGroup IsNot Nothing AndAlso lCurrentRootGroup IsNot aNewNode AndAlso lCurrentRootGroup.IsControl("ViewIdentAreaSpecific") Then
                        lFunctionRootNode = lCurrentRootGroup
                    End If
                End If
            End If

            If lFunctionRootNode Is Nothing Then
                CloseSpecificArea()
                Exit Sub
            End If

            If m_SpecificIdentAreaNode IsNot Nothing AndAlso lFunctionRootNode.Key = m_SpecificIdentAreaNode.Key Then
                Exit Sub
            End If

            ' Closing first deregisters the old group under the old node's key, before the field
            ' is overwritten.
            CloseSpecificArea()

            m_SpecificIdentAreaNode = lFunctionRootNode

            m_ExternControl = GetExternGUIControl(m_SpecificIdentAreaNode, m_MessageLabel, "ViewIdentAreaSpecific")
            ' Only an external control is added and registered; otherwise the panel stays hidden.
            If m_ExternControl IsNot Nothing AndAlso m_ExternControl.IsExternal Then
                Me.pnlSpecificArea.Controls.Add(m_ExternControl.FormControl)
                ' The result is kept so CloseSpecificArea deregisters only a group that was
                ' registered.
                m_SpecificAreaRegistered = m_GuiDataServer.Mirror.RegisterGroup(m_SpecificIdentAreaNode.Key, m_SpecificIdentAreaNode.Key, Me, True)
                ' Assigning the WithEvents field hooks updateDataEvent; a control without
                ' IExternGUIControl gives Nothing and no hook.
                m_SpecificArea = TryCast(m_ExternControl.FormControl, MIDETRA.DTM.PrivateFunctions.IExternGUIControl)
                m_currSpecificAreaWidth = m_ExternControl.FormControl.Size.Width
                ' Shown last, so the layout handlers, which require a visible panel, find the
                ' control already set.
                Me.pnlSpecificArea.Visible = True
            End If

        End Sub

        ''' <summary>
        ''' Undoes SetSpecificArea and does nothing while no node is hosted. The panel is hidden
        ''' first so the layout handlers stop touching the control. The group is deregistered when
        ''' it was registered and a server exists, and the flag is cleared only when DeregisterGroup
        ''' returns True. The control is removed from the panel before Close disposes it.
        ''' </summary>
        Private Sub CloseSpecificArea()

            If m_SpecificIdentAreaNode Is Nothing Then
                Exit Sub
            End If

            Me.pnlSpecificArea.Visible = False

            If m_SpecificAreaRegistered AndAlso m_GuiDataServer IsNot Nothing AndAlso _
                m_GuiDataServer.Mirror.DeregisterGroup(m_SpecificIdentAreaNode.Key, m_SpecificIdentAreaNode.Key, CType(Me, IGUIObserver), True) Then
                m_SpecificAreaRegistered = False
            End If

            If m_ExternControl IsNot Nothing Then
                ' Clearing the WithEvents field unhooks updateDataEvent before the control is
                ' closed.
                m_SpecificArea = Nothing
                'Remove the control from this place
                Me.pnlSpecificArea.Controls.Remove(m_ExternControl.FormControl)
                'Dispose the control.
                m_ExternControl.Close()
                m_ExternControl = Nothing
            End If

            ' Cleared last, so the next SetSpecificArea rebuilds the area even for the same key.
            m_SpecificIdentAreaNode = Nothing
        End Sub

        ''' <summary>The hosted area, whose updates the ident bar answers.</summary>
        Private WithEvents m_SpecificArea As MIDETRA.DTM.PrivateFunctions.IExternGUIControl

        ''' <summary>
        ''' The area's data has gone to the DTM (its external control took it first, on the same
        ''' event): the area gets the DTM's values and flags back, the answer its refresh waits for.
        ''' </summary>
        Private Sub m_SpecificArea_updateDataEvent(ByVal sender As Object, ByVal e As EventArgs) Handles m_SpecificArea.updateDataEvent
            ' Does nothing once no control is hosted.
            If m_ExternControl IsNot Nothing Then m_ExternControl.UpdateData(UpdateDataAction.Update)
        End Sub

#End Region

        'Im IdentArea stehen Bilderpfad, Companyadr, Devicename, device type
        Public Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
            ' Dispatches every mediator event by its EventId and returns NoAction in every case.
            Dim lResult As CGUIEventData.eResult = CGUIEventData.eResult.NoAction


            Select Case aEventData.EventId

                Case CIdentEventData.eEventId.ReloadData, CIdentEventData.eEventId.IdentText
                    Dim identData As CIdentEventData = CType(aEventData, CIdentEventData)

                    If m_GuiDataServer Is Nothing Then
                        m_GuiDataServer = identData.GUIDataServer
                    End If

                    Call GetDictionaryText(m_GuiDataServer)

                    Me.DeviceInformation.Line1.Text = identData.Line1Text
                    Me.DeviceInformation.Line2.Text = identData.Line2Text

                    ' An empty Line3Text keeps the dictionary default.
                    If identData.Line3Text <> "" Then
                        Me.DeviceInformation.Line3.Text = identData.Line3Text
                    End If

                    Me.pictCompany.Visible = True
                    ' An empty path clears the image; otherwise the file is loaded, and setting
                    ' Image raises ImageChanged, which shows the image and resizes its panel.
                    If Not identData.CompanyImagePath.Equals(String.Empty) Then
                        Me.CompanyImage.Image = New Bitmap(identData.CompanyImagePath)
                    Else : Me.CompanyImage.Image = Nothing
                    End If

                    Me.pictDevice.Visible = True
                    If Not identData.DeviceImagePath.Equals(String.Empty) Then
                        Me.DeviceImage.Image = New Bitmap(identData.DeviceImagePath)
                    Else
                        Me.DeviceImage.Image = Nothing
                    End If

                    ' Setting a URL raises URLChanged, which updates the tooltip and sets the hand
                    ' cursor that marks the picture as clickable.
                    Me.CompanyImage.URL = identData.CompanyImageUrlPath
                    Me.DeviceImage.URL = identData.DeviceImageUrlPath

                    ' Configuration is applied only when entries exist.
                    If Not identData.ConfigurationEntries Is Nothing Then
                        If identData.ConfigurationEntries.Count > 0 Then
                            With m_GuiDataServer.Mirror
                                SetConfiguration(identData.ConfigurationEntries, m_GuiDataServer.Mirror.Environment.ApplicationPath)
                            End With
                        End If
                    End If

                    GetAdditionalInfo(identData)
                    UpdateAdditionalInfoLine()

                    ' Refreshed on each identification event and read by OpenDocument.
                    m_Environment = m_GuiDataServer.Mirror.Environment

                    ' Called directly to report the current visibility through ChangedGUI, even
                    ' when it did not change.
                    CIdentArea_VisibleChanged(Me, New System.EventArgs)

                    ' Only ReloadData passes the language to a hosted, registered control, as the
                    ' three-letter ISO name of the current language's culture (German gives
                    ' "deu").
                    If aEventData.EventId = CIdentEventData.eEventId.ReloadData Then
                        If Me.m_SpecificAreaRegistered AndAlso m_ExternControl IsNot Nothing Then
                            With New System.Globalization.CultureInfo(m_GuiDataServer.Mirror.CurrentLanguageId)
                                '3 letter ISO language names
                                m_ExternControl.SetLanguage(.ThreeLetterISOLanguageName)
                            End With
                        End If
                    End If

                    'Liste der zu updatenden Daten
                Case CIdentEventData.eEventId.SelectGroup

                    'Hole dir die spezische Control Gruppe
                    Dim groupData As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)

                    ' Remembers the node for later fallbacks and for ShowBeforeSelectGroup, then
                    ' switches the hosted area.
                    If Not groupData Is Nothing Then
                        m_NavigationRootNode = groupData.NavigationNode
                        SetSpecificArea(groupData.NavigationNode)
                    End If


                Case CIdentEventData.eEventId.ShowBeforeSelectGroup
                    Dim groupData As CNavigationAreaEventData = CType(aEventData, CNavigationAreaEventData)

                    'noch nie genutzt
                    If Not groupData Is Nothing Then
                        ' Acts only after a SelectGroup has set m_NavigationRootNode; the area is
                        ' then switched, refreshed and laid out.
                        If Not m_NavigationRootNode Is Nothing Then
                            SetSpecificArea(groupData.NavigationNode)

                            If Me.m_SpecificAreaRegistered AndAlso m_ExternControl IsNot Nothing Then
                                Call m_ExternControl.UpdateData(UpdateDataAction.Update)

                                UpdateLayoutSpecificArea()

                            End If
                        End If
                    End If


                    '------------------------------------------------------------------------
                    ' Toolbar-Command:
                    '------------------------------------------------------------------------
                Case CToolBarEventData.eEventId.StateChanged

                    ' A pushed ShowIdentArea button hides the bar; the Visible change then reports
                    ' itself through CIdentArea_VisibleChanged.
                    Dim tbData As CToolBarEventData = CType(aEventData, CToolBarEventData)
                    Select Case tbData.Button.Key
                        Case ToolBar.ToolBarButtons.ShowIdentArea.ToString
                            ' Commando: Ident.Area anzeigen/verstecken
                            Me.Visible = Not tbData.Button.Pushed
                    End Select

                Case CIdentEventData.eEventId.UpdateData
                    'Update aller Specific Area daten

                Case CIdentEventData.eEventId.UpdateParameters
                    ' Update AdditionalInfoLine
                    UpdateAdditionalInfoLine()
                    If Me.m_SpecificAreaRegistered AndAlso m_ExternControl IsNot Nothing Then
                        Call m_ExternControl.UpdateData(UpdateDataAction.Update)
                        UpdateLayoutSpecificArea()
                    End If

                ' The icon list is copied in, and then the line-3 icon is refreshed, since it may
                ' have been skipped while the list was missing.
                Case CApplAreaEventData.eEventId.SendingSpecificAreaDecoration
                    Dim lApplAreaEventData As CApplAreaEventData = CType(aEventData, CApplAreaEventData)
                    CGUIHelpers.CopyHashTable(lApplAreaEventData.ValueImageList, m_ValueImageList)
                    UpdateAdditionalInfoLineValueIcon()

                Case CLoginAreaEventData.eEventId.LoginPass, _
                     CLoginAreaEventData.eEventId.Logout
                    ' Login and logout drop the hosted area; the next navigation event rebuilds
                    ' it.
                    CloseSpecificArea()

                Case CGPIEventData.eEventId.GPICommTimeout
                    If Me.m_SpecificAreaRegistered AndAlso m_ExternControl IsNot Nothing Then
                        ' A communication timeout asks the hosted control to revalidate its data
                        ' instead of updating it.
                        Call m_ExternControl.UpdateData(UpdateDataAction.RevalidateData)

                        UpdateLayoutSpecificArea()
                    End If

                Case Else

            End Select

            Return lResult
        End Function

#End Region


#Region "Event handler"

        'Event handler: Form Properties Changed
#Region "Change control perperties"
        ''' <summary>
        ''' Dictionary text for the private-dialog message; Nothing until GetDictionaryText has
        ''' loaded it.
        ''' </summary>
        Private m_GuiMsgPrivateDialogNotYetEnable As String

        ''' <summary>
        ''' Set by Load; before that, the Layout handler and UpdateLayoutSpecificArea do nothing.
        ''' </summary>
        Private m_IsLoaded As Boolean

        ''' <summary>
        ''' Created in PostInitializeComponent, kept in pnlSpecificArea and passed to
        ''' GetExternGUIControl.
        ''' </summary>
        Private m_MessageLabel As CMsgLabel

        ''' <summary>
        ''' Taken from the first identification event; SetSpecificArea and the identification
        ''' handling read its Mirror.
        ''' </summary>
        Private m_GuiDataServer As IGUIDataServer

        'Änderung der Tool Tip Eigenschaft
        Private Sub CIdentArea_ShowToolTipsChanged(ByVal sender As Object, _
                                                   ByVal e As System.EventArgs) Handles Me.ShowToolTipsChanged
            ' Keeps the tooltip component in step with the ShowToolTips property.
            Dim t As CIdentArea = CType(sender, CIdentArea)
            ToolTip1.Active = t.ShowToolTips
        End Sub

        Private Sub CIdentArea_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
            ' The margin check depends on the font height, so a new font rechecks it.
            ValidateMargin()
        End Sub

        'Event handler: Form Visible Changed
        Private Sub CIdentArea_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
            ' Sends an IdentVisible event carrying the current visibility; the mediator's result
            ' is not used. UpdateGUI also calls this handler directly with Me as the sender, which
            ' the cast requires.
            Dim t As CIdentArea = CType(sender, CIdentArea)
            Dim lIdentEventData As New CIdentEventData(CIdentEventData.eEventId.IdentVisible)

            lIdentEventData.Visible = t.Visible
            If ChangedGUI(lIdentEventData, Me) = CGUIEventData.eResult.NoAction Then
            End If

        End Sub

        'Event handler: Dispose Form
        Private Sub CIdentArea_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

            ' Reports the disposal through ChangedGUI with Information severity and an empty
            ' message.
            ChangedGUI(New CGUIControlEventData("", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Information), Me)
        End Sub


        Private Sub CIdentArea_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout

            If Not m_IsLoaded Then
                Exit Sub
            End If

            ' Resizes both picture panels once the control is loaded, passing Me.Width as the
            ' container width.
            Call AdjustPanelWidthByImage(pictDevice.Image, Me.Width, pnlDevice)
            Call AdjustPanelWidthByImage(pictCompany.Image, Me.Width, pnlCompany)
        End Sub

        'Event handler: Load Form
        Private Sub CIdentArea_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            m_IsLoaded = True

        End Sub

#End Region

#Region "Open Document when clicked and the device is configured"

        ''' <summary>
        ''' Switching Active off and then on resets the tooltip after a click.
        ''' </summary>
        Private Sub ToolTipReactivateOnClick()
            ToolTip1.Active = False
            ToolTip1.Active = True
        End Sub

        ''' <summary>
        ''' Opens the device link when one is set. Any exception, such as the FileNotFoundException
        ''' from OpenDocument, is reported through ChangedGUI instead of propagating, and the
        ''' tooltip is reset in every case.
        ''' </summary>
        Private Sub pictDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pictDevice.Click
            Try
                If Me.m_DeviceImage.URL <> "" Then
                    OpenDocument(Me.m_DeviceImage.URL)
                End If
            Catch ex As System.Exception
                ChangedGUI(New CGUIControlEventData(ex, System.Reflection.MethodBase.GetCurrentMethod), Me)
            Finally
                ToolTipReactivateOnClick()
            End Try
        End Sub

        ''' <summary>
        ''' Same handling as the device picture, for the company link.
        ''' </summary>
        Private Sub pictCompany_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pictCompany.Click
            Try
                If Me.m_CompanyImage.URL <> "" Then
                    OpenDocument(Me.m_CompanyImage.URL)
                End If
            Catch ex As System.Exception
                ChangedGUI(New CGUIControlEventData(ex, System.Reflection.MethodBase.GetCurrentMethod), Me)
            Finally
                ToolTipReactivateOnClick()
            End Try
        End Sub

#End Region

        Private Sub pnlLines_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlLines.BackColorChanged
            ' The inner panel follows the background color of pnlLines.
            Me.pnlLinesMargin.BackColor = Me.pnlLines.BackColor
        End Sub

        Private Sub pnlLines_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles pnlLines.Layout
            ' Each relayout of pnlLines re-insets pnlLinesMargin by the current margin.
            UpdatePnlLines()
        End Sub

        Private Sub pnlLinesMargin_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles pnlLinesMargin.Layout
            Dim lLineHeight As Integer = CType(Me.pnlLinesMargin.Height / 3, Integer)
            Me.pnlLine1.Height = lLineHeight
            Me.pnlLine2.Height = lLineHeight
        End Sub

        Private Sub pnlMiddle_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles pnlMiddle.Layout
            ' Each relayout of the middle panel rechecks which specific-area layout fits its
            ' width.
            UpdateLayoutSpecificArea()
        End Sub

        Private Sub pnlSpecificArea_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles pnlSpecificArea.Layout
            If Me.pnlSpecificArea.Visible AndAlso m_ExternControl IsNot Nothing Then
                UpdateLayoutSpecificArea()
            End If
        End Sub

        Private Sub lblLine1Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine1Text.TextChanged
            ' Copies label text back into DeviceInformation; its setters raise events only on a
            ' real change, so the round trip from DeviceInformation to a label and back stops
            ' after one step (the same holds for the five handlers below).
            Me.DeviceInformation.Line1.Text = lblLine1Text.Text
        End Sub

        Private Sub lblLine2Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine2Text.TextChanged
            Me.DeviceInformation.Line2.Text = lblLine2Text.Text
        End Sub

        Private Sub lblLine3Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine3Text.TextChanged
            Me.DeviceInformation.Line3.Text = lblLine3Text.Text
        End Sub


        Private Sub lblLine1Label_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine1Label.TextChanged
            Me.DeviceInformation.Line1.Label = lblLine1Label.Text
        End Sub

        Private Sub lblLine2Label_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine2Label.TextChanged
            Me.DeviceInformation.Line2.Label = lblLine2Label.Text
        End Sub

        Private Sub lblLine3Label_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine3Label.TextChanged
            Me.DeviceInformation.Line3.Label = lblLine3Label.Text
        End Sub

        Private Sub lblLine1Label_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine1Label.Paint
            ' The label and the text of every line run the trimming check on Paint with that
            ' line's tooltip text.
            Call ShowLabelStringTrimming(e, lblLine1Label, Me.DeviceInformation.Line1.ToolTipText)
        End Sub

        Private Sub lblLine2Label_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine2Label.Paint
            Call ShowLabelStringTrimming(e, lblLine2Label, Me.DeviceInformation.Line2.ToolTipText)
        End Sub

        Private Sub lblLine3Label_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine3Label.Paint
            Call ShowLabelStringTrimming(e, lblLine3Label, Me.DeviceInformation.Line3.ToolTipText)
        End Sub


        Private Sub lblLine1Text_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine1Text.Paint
            Call ShowLabelStringTrimming(e, lblLine1Text, Me.DeviceInformation.Line1.ToolTipText)
        End Sub

        Private Sub lblLine2Text_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine2Text.Paint
            Call ShowLabelStringTrimming(e, lblLine2Text, Me.DeviceInformation.Line2.ToolTipText)
        End Sub

        Private Sub lblLine3Text_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblLine3Text.Paint
            Call ShowLabelStringTrimming(e, lblLine3Text, Me.DeviceInformation.Line3.ToolTipText)
        End Sub

        'EventHandler Device image
        Private Sub m_DeviceImage_ImageChanged() Handles m_DeviceImage.ImageChanged
            ' Shows the new image and resizes the device panel to fit it.
            Me.pictDevice.Image = Me.m_DeviceImage.Image
            AdjustPanelWidthByImage(pictDevice.Image, Me.Width, pnlDevice)
        End Sub

        Private Sub m_DeviceImage_URLChanged() Handles m_DeviceImage.URLChanged
            ' The link becomes the picture's tooltip and the hand cursor marks the picture as
            ' clickable; an empty link restores the default cursor.
            Me.ToolTip1.SetToolTip(Me.pictDevice, Me.m_DeviceImage.URL)
            If Me.m_DeviceImage.URL = "" Then
                Me.pictDevice.Cursor = Cursors.Default
            Else
                Me.pictDevice.Cursor = Cursors.Hand
            End If
        End Sub

        'EventHandler Company image
        Private Sub m_CompanyImage_ImageChanged() Handles m_CompanyImage.ImageChanged
            Me.pictCompany.Image = Me.m_CompanyImage.Image
            AdjustPanelWidthByImage(pictCompany.Image, Me.Width, pnlCompany)
        End Sub

        Private Sub m_CompanyImage_URLChanged() Handles m_CompanyImage.URLChanged
            Me.ToolTip1.SetToolTip(Me.pictCompany, Me.m_CompanyImage.URL)
            If Me.m_CompanyImage.URL = "" Then
                Me.pictCompany.Cursor = Cursors.Default
            Else
                Me.pictCompany.Cursor = Cursors.Hand
            End If
        End Sub

        Private Sub m_DeviceInformation_MarginChanged() Handles m_DeviceInformation.MarginChanged
            ' ValidateMargin may change Margin again, which re-enters this handler once before the
            ' inset is applied.
            ValidateMargin()
            UpdatePnlLines()
        End Sub

        Private Sub m_DeviceInformation_LabelChanged(ByVal lineIndex As Integer) Handles m_DeviceInformation.LabelChanged
            ' lineIndex comes from CIdentAreaInformation as 1, 2 or 3, and any other value is
            ' ignored; the same holds for the text and tooltip handlers below.
            Select Case lineIndex
                Case 1
                    Me.lblLine1Label.Text = Me.DeviceInformation.Line1.Label
                Case 2
                    Me.lblLine2Label.Text = Me.DeviceInformation.Line2.Label
                Case 3
                    Me.lblLine3Label.Text = Me.DeviceInformation.Line3.Label
            End Select
        End Sub

        Private Sub m_DeviceInformation_TextChanged(ByVal lineIndex As Integer) Handles m_DeviceInformation.TextChanged
            Select Case lineIndex
                Case 1
                    Me.lblLine1Text.Text = Me.DeviceInformation.Line1.Text
                Case 2
                    Me.lblLine2Text.Text = Me.DeviceInformation.Line2.Text
                Case 3
                    Me.lblLine3Text.Text = Me.DeviceInformation.Line3.Text
            End Select
        End Sub

        Private Sub m_DeviceInformation_ToolTipTextChanged(ByVal lineIndex As Integer) Handles m_DeviceInformation.ToolTipTextChanged
            ' The text and the label of a line get the same tooltip.
            Select Case lineIndex
                Case 1
                    'Must add tooltip
                    Me.ToolTip1.SetToolTip(Me.lblLine1Text, Me.DeviceInformation.Line1.ToolTipText)
                    Me.ToolTip1.SetToolTip(Me.lblLine1Label, Me.DeviceInformation.Line1.ToolTipText)
                Case 2
                    'Must add tooltip
                    Me.ToolTip1.SetToolTip(Me.lblLine2Text, Me.DeviceInformation.Line2.ToolTipText)
                    Me.ToolTip1.SetToolTip(Me.lblLine2Label, Me.DeviceInformation.Line2.ToolTipText)
                Case 3
                    'Must add tooltip
                    Me.ToolTip1.SetToolTip(Me.lblLine3Text, Me.DeviceInformation.Line3.ToolTipText)
                    Me.ToolTip1.SetToolTip(Me.lblLine3Label, Me.DeviceInformation.Line3.ToolTipText)
            End Select
        End Sub

        Private Sub m_DeviceInformation_ColumnTextAlignChanged(ByVal columnIndex As Integer) Handles m_DeviceInformation.ColumnTextAlignChanged
            ' Only column 1 exists, and its alignment applies to the label of every line.
            Dim lAlign As ContentAlignment = Me.DeviceInformation.Column1.TextAlign
            Select Case columnIndex
                Case 1
                    lblLine1Label.TextAlign = lAlign
                    lblLine2Label.TextAlign = lAlign
                    lblLine3Label.TextAlign = lAlign
            End Select
        End Sub

        Private Sub m_DeviceInformation_ColumnWidthChanged(ByVal columnIndex As Integer) Handles m_DeviceInformation.ColumnWidthChanged
            ' Column 1's width becomes the width of each line's label.
            Dim lwidth As Integer = Me.DeviceInformation.Column1.Width
            Select Case columnIndex
                Case 1
                    lblLine1Label.Width = lwidth
                    lblLine2Label.Width = lwidth
                    lblLine3Label.Width = lwidth
            End Select
        End Sub

        Private Sub m_AddInfoUpdateFlashTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_AddInfoUpdateFlashTimer.Tick
            ' Stops after the first tick, so each flash lasts one interval, and restores the
            ' control's own fore color.
            m_AddInfoUpdateFlashTimer.Stop()
            Me.lblLine3Label.ForeColor = Me.ForeColor
            Me.lblLine3Text.ForeColor = Me.ForeColor
        End Sub

#End Region
    End Class
End Namespace
