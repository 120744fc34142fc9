' Builds the DTMDeviceTypeIdent XML for one device type and protocol, and a nested class reads a
' device type back from request XML. CreateXML takes the instance form, picks the tagged section
' keyed by protocol and device identity, strips selector elements, and resolves form variables and
' external references. It repeats that pass once if variables remain, then copies a default
' namespace onto the root when it has none. Failures are logged and produce an empty string.
Imports System.Xml

''' <exclude />
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTDtmDeviceTypeIdent

	' Instance Data
	Public DtmDeviceType As CRTDtmInit = Nothing
	Public ProtocolId As String = Nothing

	Function CreateXML(ByVal RTContext As CRTContext) As String

		CreateXML = String.Empty

		Try

			' Both fields must be set before calling. Throwing ApplicationException routes these
			' cases to the Catch below, which logs them and returns String.Empty.
			If DtmDeviceType Is Nothing Then
				Throw New ApplicationException((New ArgumentNullException("DtmDeviceType")).Message)
			End If

			' In VB, comparison with "" is also true for Nothing, so a missing ProtocolId is
			' rejected here as well.
			If ProtocolId = "" Then
				Throw New ApplicationException((New ArgumentNullException("ProtocolId")).Message)
			End If

			Dim XmlString As String

			With RTContext.XmlHelpers

				XmlString = .GetInstanceXMLForm("DTMDeviceTypeIdent", True, Nothing)

				' First try to extract the device type id specified as variable
				Dim VariableLevel As Integer = 2
				Dim Id As String
				Dim nKeyExist As Integer

				' The loop runs at most twice. VariableLevel starts at 2, and leftover form
				' variables drop it to 1 for a second pass over the partly resolved text.
				' Remaining variables after that, or none at all, end the loop.
				Do
					' For example, protocol "hart", manufacturer 38, device type 5 and subtype 0
					' give the key "HART_38_5_0".
					Id = String.Format("{0}_{1}_{2}_{3}", ProtocolId.ToUpper(), DtmDeviceType.ManufacturerId, DtmDeviceType.DeviceTypeId, DtmDeviceType.SubDeviceType)
					nKeyExist = (-1)

					.ExtractXMLFormTaggedAttribute(XmlString, Id, nKeyExist)

					' nKeyExist is still -1 when no tagged section matches the key.
					If nKeyExist < 0 Then
						Throw New ApplicationException(String.Format(RTContext.GetRuntimeDictionaryMessage("devtype_x_y_z_not_supported"), DtmDeviceType.ManufacturerId, DtmDeviceType.DeviceTypeId, DtmDeviceType.SubDeviceType))
					End If

					' Clear tagged elements for next parsing.
					Do
						' Extraction repeats until it reports no selector element left.
						.ExtractXMLFormTaggedElement(XmlString, "selector", nKeyExist)
					Loop Until nKeyExist < 0

					CRTDtmInformation.SupplyPathFormVariables(XmlString, RTContext)
					CRTExtResolver.ResolveReferences(RTContext, XmlString, "DeviceTypeIdent")

					Dim sName As String = Nothing
					Dim iVariable As Integer
					Dim iNumber As Integer
					If CRTXmlHelpers.GetNextFormVariable(XmlString, 0, sName, iVariable, iNumber) Then
						VariableLevel -= 1
					Else
						VariableLevel = 0
					End If

				Loop Until VariableLevel <= 0

				' Add default namespace if not found.

				Dim doc As XmlDocument = .CreateDocFromXML(XmlString, False)

				' The namespace URI of the first element child becomes the root's xmlns. If the
				' root has no element child, the string stays unchanged.
				If doc.DocumentElement.NamespaceURI = "" Then
					Dim ElementNode As XmlNode = doc.DocumentElement.FirstChild
					' Select first element
					Do While ElementNode IsNot Nothing AndAlso ElementNode.NodeType <> XmlNodeType.Element
						ElementNode = ElementNode.NextSibling
					Loop

					If ElementNode IsNot Nothing Then
						' Add namespace attribute
						.AddAttribute("xmlns", ElementNode.NamespaceURI, doc.DocumentElement, Nothing)
						XmlString = doc.OuterXml
					End If
				End If

			End With

			CreateXML = XmlString

		Catch ex As ApplicationException
			' Only ApplicationException is caught here, so other exception types reach the caller.
			CreateXML = String.Empty
			RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
				Environment.NewLine & Environment.NewLine & ex.Message)
		End Try

	End Function

	<System.Runtime.InteropServices.ComVisible(False)>
	Public Class CRTTypeRequest

		Public DtmDeviceType As CRTDtmInit

		Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean

			ReadXML = False

			Try
				With RTContext.XmlHelpers

					' Create new document.
					Dim doc As XmlDocument = .CreateDocFromXML(xmlString, False)

					DtmDeviceType = New CRTDtmInit
					' The result is whatever ReadFromDtmDeviceTypeElement returns for the
					' fdt:DtmDeviceType child of the root element.
					ReadXML = DtmDeviceType.ReadFromDtmDeviceTypeElement(RTContext, .SelectSingleNode(doc.DocumentElement, "fdt:DtmDeviceType", True, Nothing))

				End With

			Catch ex As ApplicationException
				ReadXML = False
				' Clearing the field on failure keeps callers from seeing a partly read device
				' type.
				DtmDeviceType = Nothing
				RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
					Environment.NewLine & Environment.NewLine & ex.Message)
			End Try

		End Function

	End Class

End Class
