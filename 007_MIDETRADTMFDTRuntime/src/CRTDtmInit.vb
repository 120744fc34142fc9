''' <summary>
''' Holds the description of one device type handled by a DTM and converts it between a property
''' bag, the FDT DtmDeviceType XML element and another instance. WriteToPropBag and ReadFromPropBag
''' store the fields under keys prefixed "DTMDeviceInfo.". CreateXML fills the "DTMInit" form from
''' CRTXmlHelpers with the fields and cuts the parts the DTM's FDT version does not support, and
''' ReadFromDtmDeviceTypeElement parses such an element back. GetMatchingDeviceInformation looks for
''' the single element in the CRTDtmInformation XML with the same identification, and the two
''' Matches functions then grade a candidate as the same type, another version or another type. The
''' nested structures implement both the XML node reader and the property-bag interfaces, so the
''' array helpers read and write every list field the same way, and the XML-building and parsing
''' methods log an ApplicationException through RTContext before returning an empty string, False or
''' Nothing.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmInit
  Implements IRTPersist

  ''' <summary>
  ''' Zero marks an unset ID. CreateXML drops the manufacturerId and deviceTypeId attributes when
  ''' their value is 0, and GetMatchingDeviceInformation returns Nothing without searching when
  ''' either ID is 0.
  ''' </summary>
  Public ManufacturerId As Integer
  Public DeviceTypeId As Integer
  ''' <summary>
  ''' Nothing and an empty string count as the same subtype. GetMatchingDeviceInformation maps
  ''' Nothing to String.Empty before comparing, and the VB string operators used in the two Matches
  ''' functions treat Nothing as equal to an empty string.
  ''' </summary>
  Public SubDeviceType As String
  Public DeviceTypeInformation As String
  ''' <summary>
  ''' Used when DeviceTypeInformation is empty: CreateXML and TransformToFdt12DtmDeviceTypeElement
  ''' then load the content from this path through GetInstanceXMLForm. The path itself is emitted as
  ''' an attribute only for DTMs whose FDT version includes 1.2.1.
  ''' </summary>
  Public DeviceTypeInformationPath As String
  Public DtmDevTypeID As String
  ''' <summary>
  ''' Zero means no version. The Matches functions compare it only when both sides are nonzero, and
  ''' CreateXML omits the attribute when it is zero or when the DTM is below 1.2.1.
  ''' </summary>
  Public DtmDevTypeIDVersion As Long
  Public ClassificationId As String
  Public DeviceName As String
  Public DeviceVendor As String
  Public DeviceVersion As String
  ''' <summary>
  ''' Initialised to Nothing, which for a Date is the zero-tick value. CreateXML emits DevDate only
  ''' when Ticks &lt;&gt; 0, and WriteToPropBag passes the same midnight literal as its default.
  ''' </summary>
  Public DeviceDate As Date = Nothing
  Public DeviceDescriptor As String
  ''' <summary>
  ''' Each image array may be Nothing. For DTMs below FDT 1.2.1, CreateXML uses only the Path of
  ''' DeviceIcons(0) and does not write DeviceBitmaps at all.
  ''' </summary>
  Public DeviceIcons() As RTDeviceImage
  Public DtmDocuments() As RTDtmDocument
  Public DeviceBitmaps() As RTDeviceImage
  ''' <summary>
  ''' A structure, so it is never Nothing: assigning Nothing resets it to its default with ID
  ''' Nothing, which CreateXML treats like an empty ID, dropping the whole data set formats part.
  ''' ReadFromPropBag calls a method on this field directly, which updates it in place only because
  ''' it is a field and not a property.
  ''' </summary>
  Public CurrentDataSetFormat As RTDataSetFormat
  Public SupportedDataSetFormats() As RTDataSetFormat
  Public DeviceTypeVariants() As RTDeviceTypeVariant
  ''' <summary>
  ''' Plain integers have no element reader, so unlike the structure arrays this one goes through
  ''' ReadArrayFromPropBag, WriteArrayToPropBag and ConvertBoxedArrayToInt32Array.
  ''' </summary>
  Public LanguageIds() As Integer
  ''' <summary>
  ''' Source for the BusCategories property. ReadFromPropBag can also rebuild it from a list of bare
  ''' GUID strings when no structure array is stored.
  ''' </summary>
  Public BusCategoryObjects() As RTBusCategory

  ''' <summary>
  ''' Reads an array stored by WriteArrayToPropBag under aName.LBound, aName.UBound and one key per
  ''' element, and returns a zero-based Object array. Missing bounds default to 0 and -1, so an
  ''' absent array yields an empty array, never Nothing. Example: LBound 0 and UBound 2 give a
  ''' three-element array filled from aName.0, aName.1 and aName.2, and a missing element key leaves
  ''' Nothing in that slot. Any exception is swallowed and the array as built so far is returned.
  ''' </summary>
  Private Function ReadArrayFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aName As String) As Object()
    Dim myValues() As Object
    Dim lb As Integer
    Dim ub As Integer
    Dim i As Integer

    myValues = New Object() {}
    ' The dot separates the array name from the LBound, UBound and index suffixes, giving the same
    ' keys that WriteArrayToPropBag writes.
    aName = aName & "."
    Try
      lb = aPropBag.ReadProperty(aName & "LBound", 0)
      ub = aPropBag.ReadProperty(aName & "UBound", -1)
      If lb <= ub Then
        ReDim myValues(ub - lb)
        For i = 0 To ub - lb
          myValues(i) = aPropBag.ReadProperty(aName & CStr(i), Nothing)
        Next i
      End If
    Catch
    End Try
    ReadArrayFromPropBag = myValues
  End Function

  ''' <summary>
  ''' Stores an array as aName.LBound, aName.UBound and one entry per element keyed by its index.
  ''' Nothing and zero-length arrays are both written as LBound 0 and UBound -1, so
  ''' ReadArrayFromPropBag returns an empty array for both and the difference is lost. Example:
  ''' LanguageIds {1031, 1033} writes LBound 0, UBound 1, then the keys .0 and .1.
  ''' </summary>
  Private Sub WriteArrayToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aName As String, ByVal aValues As Array)
    Dim lb As Integer
    Dim ub As Integer
    Dim i As Integer

    aName = aName & "."
    If (Not aValues Is Nothing) AndAlso (aValues.Length > 0) Then
      lb = aValues.GetLowerBound(0)
      ub = aValues.GetUpperBound(0)
      aPropBag.WriteProperty(aName & "LBound", lb, Nothing)
      aPropBag.WriteProperty(aName & "UBound", ub, Nothing)
      For i = lb To ub
        aPropBag.WriteProperty(aName & CStr(i), aValues.GetValue(i), Nothing)
      Next i
    Else
      aPropBag.WriteProperty(aName & "LBound", 0, Nothing)
      aPropBag.WriteProperty(aName & "UBound", -1, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Copies boxed values into an Integer array by implicit conversion, keeping their indexes.
  ''' Nothing in gives Nothing out, and an empty array gives an empty Integer array, because ReDim
  ''' to upper bound -1 makes zero elements. If any element fails to convert, for example a
  ''' non-numeric string raising a SystemException, the whole result becomes Nothing rather than a
  ''' partial array.
  ''' </summary>
  Private Function ConvertBoxedArrayToInt32Array(ByVal aBoxedArray() As Object) As Integer()
    Dim myArray() As Integer
    Dim i As Integer

    myArray = Nothing
    If (Not aBoxedArray Is Nothing) Then
      Try
        ReDim myArray(aBoxedArray.GetUpperBound(0))
        For i = 0 To aBoxedArray.GetUpperBound(0)
          myArray(i) = aBoxedArray.GetValue(i)
        Next i
      Catch e As SystemException
        myArray = Nothing
      End Try
    End If
    ConvertBoxedArrayToInt32Array = myArray
  End Function

  ''' <summary>
  ''' Follows the same scheme as ConvertBoxedArrayToInt32Array but produces strings. Nothing stays
  ''' Nothing, an empty array stays empty, and any SystemException during conversion yields Nothing.
  ''' </summary>
  Private Function ConvertBoxedArrayToStringArray(ByVal aBoxedArray() As Object) As String()
    Dim myArray() As String
    Dim i As Integer

    myArray = Nothing
    If (Not aBoxedArray Is Nothing) Then
      Try
        ReDim myArray(aBoxedArray.GetUpperBound(0))
        For i = 0 To aBoxedArray.GetUpperBound(0)
          myArray(i) = aBoxedArray.GetValue(i)
        Next i
      Catch e As SystemException
        myArray = Nothing
      End Try
    End If
    ConvertBoxedArrayToStringArray = myArray
  End Function

  ''' <summary>
  ''' Copies every field from aDtmInit. Array fields get their own arrays through Array.Clone, which
  ''' copies the elements. All element types here are structures or integers, so later changes to
  ''' the entries of one instance's arrays do not show in the other. Nothing arrays stay Nothing
  ''' instead of being cloned, and CurrentDataSetFormat, being a structure, is already copied by
  ''' plain assignment.
  ''' </summary>
  Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
    With aDtmInit
      Me.ManufacturerId = .ManufacturerId
      Me.DeviceTypeId = .DeviceTypeId
      Me.SubDeviceType = .SubDeviceType
      Me.DeviceTypeInformation = .DeviceTypeInformation
      Me.DeviceTypeInformationPath = .DeviceTypeInformationPath
      Me.DtmDevTypeID = .DtmDevTypeID
      Me.DtmDevTypeIDVersion = .DtmDevTypeIDVersion
      Me.ClassificationId = .ClassificationId
      Me.DeviceName = .DeviceName
      Me.DeviceVendor = .DeviceVendor
      Me.DeviceVersion = .DeviceVersion
      Me.DeviceDate = .DeviceDate
      Me.DeviceDescriptor = .DeviceDescriptor
      If .DeviceIcons Is Nothing Then
        Me.DeviceIcons = Nothing
      Else
        Me.DeviceIcons = CType(.DeviceIcons.Clone(), RTDeviceImage())
      End If
      If .DtmDocuments Is Nothing Then
        Me.DtmDocuments = Nothing
      Else
        Me.DtmDocuments = CType(.DtmDocuments.Clone(), RTDtmDocument())
      End If
      If .DeviceBitmaps Is Nothing Then
        Me.DeviceBitmaps = Nothing
      Else
        Me.DeviceBitmaps = CType(.DeviceBitmaps.Clone(), RTDeviceImage())
      End If
      Me.CurrentDataSetFormat = .CurrentDataSetFormat
      If .SupportedDataSetFormats Is Nothing Then
        Me.SupportedDataSetFormats = Nothing
      Else
        Me.SupportedDataSetFormats = CType(.SupportedDataSetFormats.Clone(), RTDataSetFormat())
      End If
      If .DeviceTypeVariants Is Nothing Then
        Me.DeviceTypeVariants = Nothing
      Else
        Me.DeviceTypeVariants = CType(.DeviceTypeVariants.Clone(), RTDeviceTypeVariant())
      End If
      If .LanguageIds Is Nothing Then
        Me.LanguageIds = Nothing
      Else
        Me.LanguageIds = CType(.LanguageIds.Clone(), Integer())
      End If
      If .BusCategoryObjects Is Nothing Then
        Me.BusCategoryObjects = Nothing
      Else
        Me.BusCategoryObjects = CType(.BusCategoryObjects.Clone(), RTBusCategory())
      End If
    End With
  End Sub

  ''' <summary>
  ''' Restores the fields from the keys that WriteToPropBag writes, all prefixed "DTMDeviceInfo.".
  ''' Scalars get 0 or Nothing when a key is absent. Structure arrays go through the bag's
  ''' ReadArray, LanguageIds goes through the local boxed-array helpers, and CurrentDataSetFormat
  ''' reads its own sub-keys under its prefix.
  ''' </summary>
  Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
    With aPropBag
      Me.ManufacturerId = .ReadProperty("DTMDeviceInfo.ManufacturerId", 0)
      Me.DeviceTypeId = .ReadProperty("DTMDeviceInfo.DeviceTypeId", 0)
      Me.SubDeviceType = .ReadProperty("DTMDeviceInfo.SubDeviceType", Nothing)
      Me.DeviceTypeInformation = .ReadProperty("DTMDeviceInfo.DeviceTypeInformation", Nothing)
      Me.DeviceTypeInformationPath = .ReadProperty("DTMDeviceInfo.DeviceTypeInformationPath", Nothing)
      Me.DtmDevTypeID = .ReadProperty("DTMDeviceInfo.DtmDevTypeID", Nothing)
      Me.DtmDevTypeIDVersion = .ReadProperty("DTMDeviceInfo.DtmDevTypeIDVersion", 0)
      Me.ClassificationId = .ReadProperty("DTMDeviceInfo.ClassificationId", Nothing)
      Me.DeviceName = .ReadProperty("DTMDeviceInfo.DeviceName", Nothing)
      Me.DeviceVendor = .ReadProperty("DTMDeviceInfo.DeviceVendor", Nothing)
      Me.DeviceVersion = .ReadProperty("DTMDeviceInfo.DeviceVersion", Nothing)
      Me.DeviceDate = .ReadProperty("DTMDeviceInfo.DeviceDate", Nothing)
      Me.DeviceDescriptor = .ReadProperty("DTMDeviceInfo.DeviceDescriptor", Nothing)
      Me.DeviceIcons = CType(.ReadArray(GetType(RTDeviceImage), "DTMDeviceInfo.DeviceIcons"), RTDeviceImage())
      Me.DtmDocuments = CType(.ReadArray(GetType(RTDtmDocument), "DTMDeviceInfo.DtmDocuments"), RTDtmDocument())
      Me.DeviceBitmaps = CType(.ReadArray(GetType(RTDeviceImage), "DTMDeviceInfo.DeviceBitmaps"), RTDeviceImage())
      ' Called on the field itself, so the structure held in Me is updated. Copying it to a local
      ' variable first would lose the values read.
      Me.CurrentDataSetFormat.ReadFromPropBag(aPropBag, "DTMDeviceInfo.CurrentDataSetFormat")
      Me.SupportedDataSetFormats = CType(.ReadArray(GetType(RTDataSetFormat), "DTMDeviceInfo.SupportedDataSetFormats"), RTDataSetFormat())
      Me.DeviceTypeVariants = CType(.ReadArray(GetType(RTDeviceTypeVariant), "DTMDeviceInfo.DeviceTypeVariants"), RTDeviceTypeVariant())
      Me.LanguageIds = Me.ConvertBoxedArrayToInt32Array(Me.ReadArrayFromPropBag(aPropBag, "DTMDeviceInfo.LanguageIds"))
      Me.BusCategoryObjects = CType(.ReadArray(GetType(RTBusCategory), "DTMDeviceInfo.BusCategoryObjects"), RTBusCategory())
      ' When ReadArray gives no BusCategoryObjects, the bus categories are taken from the
      ' "DTMDeviceInfo.BusCategories" key as plain GUID strings. Example: LBound 0 and UBound 1
      ' with two GUIDs give two RTBusCategory entries with only BusCategoryGUID set, the name
      ' Nothing and CommunicationTypes dcmtNone. An absent key yields an empty list, which leaves
      ' BusCategoryObjects Nothing.
      If Me.BusCategoryObjects Is Nothing Then
        Dim myBusCategoryGuids() As String
        Dim myBusCategoryObject As RTBusCategory
        Dim i As Integer

        myBusCategoryGuids = Me.ConvertBoxedArrayToStringArray(Me.ReadArrayFromPropBag(aPropBag, "DTMDeviceInfo.BusCategories"))
        If myBusCategoryGuids.Length > 0 Then
          ' ReDim on the Nothing field creates an array of the needed length, and SetValue then
          ' stores each new structure at its index.
          ReDim Me.BusCategoryObjects(myBusCategoryGuids.Length - 1)
          For i = 0 To myBusCategoryGuids.Length - 1
            myBusCategoryObject = New RTBusCategory
            myBusCategoryObject.BusCategoryGUID = myBusCategoryGuids(i)
            Me.BusCategoryObjects.SetValue(myBusCategoryObject, i)
          Next i
        End If
      End If
    End With
  End Sub

  ''' <summary>
  ''' Writes each field under its "DTMDeviceInfo." key together with a default value for the bag.
  ''' String fields pass through NothingToEmptyString, so Nothing and an empty string are stored
  ''' alike. The key names and the choice of array helper must stay in step with ReadFromPropBag,
  ''' which reads the same keys.
  ''' </summary>
  Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
    With aPropBag
      .WriteProperty("DTMDeviceInfo.ManufacturerId", Me.ManufacturerId, 0)
      .WriteProperty("DTMDeviceInfo.DeviceTypeId", Me.DeviceTypeId, 0)
      .WriteProperty("DTMDeviceInfo.SubDeviceType", CRTConvStr.NothingToEmptyString(Me.SubDeviceType), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceTypeInformation", CRTConvStr.NothingToEmptyString(Me.DeviceTypeInformation), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceTypeInformationPath", CRTConvStr.NothingToEmptyString(Me.DeviceTypeInformationPath), String.Empty)
      .WriteProperty("DTMDeviceInfo.DtmDevTypeID", CRTConvStr.NothingToEmptyString(Me.DtmDevTypeID), String.Empty)
      .WriteProperty("DTMDeviceInfo.DtmDevTypeIDVersion", Me.DtmDevTypeIDVersion, 0)
      .WriteProperty("DTMDeviceInfo.ClassificationId", CRTConvStr.NothingToEmptyString(Me.ClassificationId), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceName", CRTConvStr.NothingToEmptyString(Me.DeviceName), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceVendor", CRTConvStr.NothingToEmptyString(Me.DeviceVendor), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceVersion", CRTConvStr.NothingToEmptyString(Me.DeviceVersion), String.Empty)
      .WriteProperty("DTMDeviceInfo.DeviceDate", Me.DeviceDate, #12:00:00 AM#)
      .WriteProperty("DTMDeviceInfo.DeviceDescriptor", CRTConvStr.NothingToEmptyString(Me.DeviceDescriptor), String.Empty)
      .WriteArray(Me.DeviceIcons, "DTMDeviceInfo.DeviceIcons")
      .WriteArray(Me.DtmDocuments, "DTMDeviceInfo.DtmDocuments")
      .WriteArray(Me.DeviceBitmaps, "DTMDeviceInfo.DeviceBitmaps")
      Me.CurrentDataSetFormat.WriteToPropBag(aPropBag, "DTMDeviceInfo.CurrentDataSetFormat")
      .WriteArray(Me.SupportedDataSetFormats, "DTMDeviceInfo.SupportedDataSetFormats")
      .WriteArray(Me.DeviceTypeVariants, "DTMDeviceInfo.DeviceTypeVariants")
      ' LanguageIds uses the local array format, so ReadFromPropBag must read it back with
      ' ReadArrayFromPropBag. Bus categories are written only as BusCategoryObjects, never under
      ' the GUID-only BusCategories key.
      Me.WriteArrayToPropBag(aPropBag, "DTMDeviceInfo.LanguageIds", Me.LanguageIds)
      .WriteArray(Me.BusCategoryObjects, "DTMDeviceInfo.BusCategoryObjects")
    End With
  End Sub

  ''' <summary>
  ''' Projects BusCategoryObjects onto their GUID strings in the same order. Returns Nothing when
  ''' the array is Nothing, and an empty array when it has no entries, because declaring an upper
  ''' bound of Length - 1 = -1 makes zero elements.
  ''' </summary>
  Public ReadOnly Property BusCategories() As String()
    Get
      If (Not Me.BusCategoryObjects Is Nothing) Then
        Dim i As Integer
        Dim myBusCategories(Me.BusCategoryObjects.Length - 1) As String

        For i = 0 To Me.BusCategoryObjects.Length - 1
          myBusCategories(i) = Me.BusCategoryObjects(i).BusCategoryGUID
        Next i
        Return myBusCategories
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns only the fdt:DtmDeviceType element of the document that CreateXML builds, as outer XML
  ''' text. It returns an empty string when CreateXML yields nothing, and it logs and returns an
  ''' empty string when parsing or selecting raises an ApplicationException.
  ''' </summary>
  Public Function CreateDtmDeviceTypeElementXML(
        ByVal RTContext As CRTContext
      ) As String
    Dim myXML As String
    Dim myDocument As System.Xml.XmlDocument
    Dim myElement As System.Xml.XmlNode
    Dim myHelpers As CRTXmlHelpers

    CreateDtmDeviceTypeElementXML = String.Empty
    myXML = Me.CreateXML(RTContext)
    If myXML.Length > 0 Then
      Try
        myHelpers = RTContext.XmlHelpers
        myDocument = myHelpers.CreateDocFromXML(myXML, False)
        ' The element is selected as a child of the document element, so the DTMInit form must
        ' keep DtmDeviceType directly under its root for this to find it.
        myElement = myHelpers.SelectSingleNode(myDocument.DocumentElement, "fdt:DtmDeviceType", True, Nothing)
        CreateDtmDeviceTypeElementXML = myElement.OuterXml
        myHelpers = Nothing
      Catch e As System.ApplicationException
        RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                                  RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)
      End Try
    End If
  End Function

  ''' <summary>
  ''' Builds the DTMInit XML by loading the "DTMInit" form and replacing its tags one by one with
  ''' field values. Which tags are filled and which parts are cut out depends on whether the DTM's
  ''' FDT version includes 1.2.1. For older versions only a single icon path is kept, and the
  ''' documents, bitmaps, data set formats and variants parts are removed. Returns an empty string
  ''' and logs on ApplicationException; other exceptions propagate to the caller.
  ''' </summary>
  Public Function CreateXML(
        ByVal RTContext As CRTContext
      ) As String
    Dim myResult As String
    Dim myXMLForm As String
    Dim myVersion As CRTFdtVersionInfo.FdtVersion
    Dim mySupports121, mySupportsAttrsInline As Boolean
    Dim myHelpers As CRTXmlHelpers
    Dim myDevTypeTypeInformation, myDevTypeTypeInformationPath As String
    Dim myDtmDevTypeID As String
    Dim myDtmDevTypeIDVersion As Object
    Dim myNodeId As Integer
    Dim myIconPath As String

    CreateXML = String.Empty
    Try
      myHelpers = RTContext.XmlHelpers
      myXMLForm = myHelpers.GetInstanceXMLForm("DTMInit", True, Nothing)

      'Determine which features may be supported by the version of the DTM
      '(FDT2.0.1 and up)
      myVersion = RTContext.DtmInterface.DtmFdtVersion
      ' The version comes from RTContext.DtmInterface, so that must be set before calling.
      ' mySupports121 steers every version-dependent branch below.
      mySupports121 = myVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
      mySupportsAttrsInline = myVersion.Includes(CRTFdtVersionInfo.FdtVersion203)

      'Mandatory parts are directly stored into the XML structure (empty strings may be used
      ' to delete (flag) attributes and elements)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "manufacturerId", IIf(Me.ManufacturerId <> 0, Me.ManufacturerId, Nothing))
      ' IIf turns a zero ID into Nothing so that the attribute is dropped. For example,
      ' DeviceTypeId 0 yields no deviceTypeId attribute, while 5 yields deviceTypeId with that
      ' value.
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "deviceTypeId", IIf(Me.DeviceTypeId <> 0, Me.DeviceTypeId, Nothing))
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "subDeviceType", Me.SubDeviceType)
      myDevTypeTypeInformation = Me.DeviceTypeInformation
      ' These three start as Nothing, so their attributes are removed unless the DTM supports
      ' 1.2.1 and the fields below are set.
      myDevTypeTypeInformationPath = Nothing
      myDtmDevTypeID = Nothing
      myDtmDevTypeIDVersion = Nothing
      If mySupports121 Then
        myDevTypeTypeInformationPath = Me.DeviceTypeInformationPath
        myDtmDevTypeID = Me.DtmDevTypeID
        ' A zero DtmDevTypeIDVersion leaves the value Nothing, which drops the attribute even for
        ' 1.2.1 DTMs.
        If Not Me.DtmDevTypeIDVersion = 0 Then
          myDtmDevTypeIDVersion = Me.DtmDevTypeIDVersion
        End If
      End If
      ' Runs for every FDT version: an empty DeviceTypeInformation is replaced by the file content
      ' at DeviceTypeInformationPath, read with the system default encoding. Example: with empty
      ' information and a path set, a 1.2.1 DTM gets both the inlined content and the path
      ' attribute, while an older DTM gets only the content.
      If myDevTypeTypeInformation = "" AndAlso Not Me.DeviceTypeInformationPath = "" Then
        myDevTypeTypeInformation = myHelpers.GetInstanceXMLForm(Me.DeviceTypeInformationPath, True, System.Text.Encoding.Default)
      End If
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "deviceTypeInformation", myDevTypeTypeInformation)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "deviceTypeInformationPath", myDevTypeTypeInformationPath)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "dtmDevTypeID", myDtmDevTypeID)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "dtmDevTypeIDVersion", myDtmDevTypeIDVersion)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "classificationId", Me.ClassificationId)
      myHelpers.ReplaceXMLFormTag(myXMLForm, "DevName", Me.DeviceName, True)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "DevVendor", Me.DeviceVendor)
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "DevVersion", Me.DeviceVersion)
      ' An unset Date has zero Ticks and becomes Nothing here, so DevDate is dropped instead of
      ' writing the minimum date.
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "DevDate", IIf(Me.DeviceDate.Ticks <> 0, Me.DeviceDate, Nothing))
      myHelpers.ProcessXMLFormTagAttribute(myXMLForm, "DevDescriptor", Me.DeviceDescriptor)
      If mySupports121 Then
        myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "DevIconPath", Me.DeviceIcons)
        ' Nothing and a zero-length array take the same branch. With no documents, the part tagged
        ' dtmDocumentsNodeId goes through ExtractXMLFormTaggedElement. Otherwise only
        ' ExtractXMLFormTaggedAttribute is applied to that tag, and each document fills its own
        ' copy of the dtmDocLabel fragment through its FillIntoXMLFrag.
        If Me.DtmDocuments Is Nothing OrElse Me.DtmDocuments.Length = 0 Then
          myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "dtmDocumentsNodeId", myNodeId)
        Else
          myHelpers.ExtractXMLFormTaggedAttribute(myXMLForm, "dtmDocumentsNodeId", myNodeId)
          myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "dtmDocLabel", Me.DtmDocuments)
        End If
        myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "DevBitmapPath", Me.DeviceBitmaps)
        ' The test ID = String.Empty also holds when ID is Nothing, so a default
        ' CurrentDataSetFormat takes the Else branch. Supported formats are written only when a
        ' current format exists; with no current ID they are left out even if
        ' SupportedDataSetFormats has entries.
        If Not Me.CurrentDataSetFormat.ID = String.Empty Then
          myHelpers.ExtractXMLFormTaggedAttribute(myXMLForm, "dataSetFormatsNodeId", myNodeId)
          myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "dataSetLevelOfSupport", Me.SupportedDataSetFormats)
          Me.CurrentDataSetFormat.FillIntoXMLFrag(myXMLForm, RTContext.XmlHelpers)
        Else
          myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "dataSetFormatsNodeId", myNodeId)
        End If
        ' Variants follow the same pattern as the documents above: a Nothing or empty array takes
        ' the element branch, and any entries are filled through
        ' RTDeviceTypeVariant.FillIntoXMLFrag.
        If Me.DeviceTypeVariants Is Nothing OrElse Me.DeviceTypeVariants.Length = 0 Then
          myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "deviceTypeVariantsNodeId", myNodeId)
        Else
          myHelpers.ExtractXMLFormTaggedAttribute(myXMLForm, "deviceTypeVariantsNodeId", myNodeId)
          myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "deviceTypeVariant", Me.DeviceTypeVariants)
        End If
      Else
        ' Branch for DTMs below 1.2.1. The deviceGraphicState tag is cut, and only
        ' DeviceIcons(0).Path is written as a plain DevIconPath list, or Nothing when there are no
        ' icons. The documents, bitmap, data set format and variant parts are cut whatever the
        ' fields contain.
        myHelpers.ExtractXMLFormTaggedAttribute(myXMLForm, "deviceGraphicState", myNodeId)
        myIconPath = Nothing
        If Not Me.DeviceIcons Is Nothing AndAlso Me.DeviceIcons.Length > 0 Then
          myIconPath = Me.DeviceIcons(0).Path
        End If
        myHelpers.ProcessXMLFormTagElementList(myXMLForm, "DevIconPath", myIconPath)
        myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "dtmDocumentsNodeId", myNodeId)
        myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "DevBitmapPath", myNodeId)
        myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "dataSetFormatsNodeId", myNodeId)
        myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "deviceTypeVariantsNodeId", myNodeId)
      End If
      ' Language IDs and bus categories are written for every FDT version. Bus categories use the
      ' same empty-or-filled pattern as the 1.2.1 parts.
      myHelpers.ProcessXMLFormTagElementList(myXMLForm, "languageId", Me.LanguageIds)
      If Me.BusCategoryObjects Is Nothing OrElse Me.BusCategoryObjects.Length = 0 Then
        myHelpers.ExtractXMLFormTaggedElement(myXMLForm, "busCategoriesNodeId", myNodeId)
      Else
        myHelpers.ExtractXMLFormTaggedAttribute(myXMLForm, "busCategoriesNodeId", myNodeId)
        myHelpers.ProcessXMLFormTagElementArray(myXMLForm, "busCategory", Me.BusCategoryObjects)
      End If
      myHelpers = Nothing
      myResult = myXMLForm
    Catch e As System.ApplicationException
      myResult = String.Empty
      RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                                RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)
    End Try
    CreateXML = myResult
  End Function

  'Attempts to find a DtmDeviceTypeElement matching the manufacturerId, deviceTypeId and subDeviceType
  ' This is not sufficient to deem it matching - otherwise separate device types could not be defined for matching
  ' subtypes. To check for a matching subtype you need to run the result of this into MatchesWithDtmDeviceTypeElement.
  ' PRE: RTContext.DtmInterface <> Nothing
  ' RESULT: Instance of CRTDtmInit of matching device, NULL otherwise
  Public Function GetMatchingDeviceInformation(
                    ByVal RTContext As CRTContext
                  ) As CRTDtmInit
    ' Builds a fresh CRTDtmInformation XML and scans its DtmInfo/DtmDeviceTypes/fdt:DtmDeviceType
    ' elements. A candidate must equal this instance in manufacturerId, deviceTypeId and subtype,
    ' and also in dtmDevTypeID when both sides have one. Exactly one candidate is needed: with
    ' none, or with two or more, the result is Nothing. The winner is parsed into a new CRTDtmInit
    ' by ReadFromDtmDeviceTypeElement, and a failed parse also gives Nothing, as do XML errors
    ' raising ApplicationException, which are logged.
    Dim myResultInit As CRTDtmInit
    Dim myDocument As System.Xml.XmlDocument
    Dim myNodeList As System.Xml.XmlNodeList
    Dim myNode, myResultNode As System.Xml.XmlNode
    Dim myDeviceTypeInit As CRTDtmInit
    Dim myManufacturerId, myDeviceTypeId As Integer
    Dim mySoureSubDeviceType, myTargetSubDeviceType, myDtmDevTypeID As String
    Dim mySearchBusInfo As CRTDtmInformation
    Dim myXML As String
    Dim myHelpers As CRTXmlHelpers

    myResultInit = Nothing
    ' Or is used here, not OrElse, so both comparisons are evaluated. Either ID being 0 skips the
    ' search and returns Nothing.
    If Not (Me.ManufacturerId = 0 Or Me.DeviceTypeId = 0) Then
      mySearchBusInfo = New CRTDtmInformation
      myXML = mySearchBusInfo.CreateXML(RTContext)
      If myXML.Length <> 0 Then
        Try
          myHelpers = RTContext.XmlHelpers
          myDocument = myHelpers.CreateDocFromXML(myXML, False)
          myNodeList = myHelpers.SelectNodes(myDocument.DocumentElement, "DtmInfo/DtmDeviceTypes/fdt:DtmDeviceType", False, Nothing)
          If Not myNodeList Is Nothing Then
            myResultNode = Nothing
            For Each myNode In myNodeList
              myManufacturerId = CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("manufacturerId", myNode, Nothing, False))
              myDeviceTypeId = CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("deviceTypeId", myNode, Nothing, False))
              If myManufacturerId = Me.ManufacturerId And myDeviceTypeId = Me.DeviceTypeId Then
                mySoureSubDeviceType = myHelpers.ReadAttribute("subDeviceType", myNode, Nothing, False)
                ' A missing subDeviceType attribute and a Nothing SubDeviceType both become
                ' String.Empty, so an element without a subtype matches an instance without one.
                If mySoureSubDeviceType Is Nothing Then
                  mySoureSubDeviceType = String.Empty
                End If
                myTargetSubDeviceType = Me.SubDeviceType
                If myTargetSubDeviceType Is Nothing Then
                  myTargetSubDeviceType = String.Empty
                End If
                If mySoureSubDeviceType = myTargetSubDeviceType Then
                  myDtmDevTypeID = myHelpers.ReadAttribute("dtmDevTypeID", myNode, Nothing, False)
                  ' A dtmDevTypeID narrows the match only when both sides have one; if either is
                  ' empty, the element passes this check. Example: this instance has no
                  ' dtmDevTypeID and two elements share its IDs and subtype, so both pass and the
                  ' second reaches the early return below.
                  If Me.DtmDevTypeID = "" OrElse myDtmDevTypeID = "" OrElse _
                      CRTContext.GuidStringsMatch(myDtmDevTypeID, Me.DtmDevTypeID) Then
                    'So far so good, also found a matching dtmDeviceTypeIdentification (which is very strong).
                    ' We extract the device information then, however we cannot
                    ' return the device information in case of multiple candidates,
                    ' so we set myResult to zero to avoid the Image/Version info (and subtype info) of other candidates be returned
                    If Not myResultNode Is Nothing Then
                      ' myResultInit is still Nothing at this point, so a second candidate returns
                      ' Nothing at once instead of picking one.
                      Return myResultInit
                    End If
                    myResultNode = myNode
                  End If
                End If
              End If
            Next
            'We have a winner, instantiate and return it's DTM Init data
            If Not myResultNode Is Nothing Then
              myDeviceTypeInit = New CRTDtmInit
              ' The match is read from its XML element into a fresh instance rather than copied
              ' from Me, so the result carries the element's own version, image and document data.
              If myDeviceTypeInit.ReadFromDtmDeviceTypeElement(RTContext, myResultNode) Then
                myResultInit = myDeviceTypeInit
              End If
            End If
          End If
          myHelpers = Nothing
        Catch e As System.ApplicationException
          RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                                    RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)
        End Try
      End If
    End If
    Return myResultInit
  End Function

  ''' <summary>
  ''' Result of the two Matches functions: ddmInvalidType when an identifying value differs,
  ''' ddmInvalidVersion when the type matches but the version ID or the device version differs, and
  ''' ddmOK otherwise. The type checks run before the version checks, so ddmInvalidVersion implies
  ''' that the type fields matched.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Enum DtmDeviceMatch
    ddmOK
    ddmInvalidType
    ddmInvalidVersion
  End Enum

  'Checks whether the DtmInit data matches with the specified DtmDeviceTypeElement
  Public Function MatchesWithDtmDeviceTypeElement(
                      ByVal aXMLHelpers As CRTXmlHelpers,
                      ByVal aElement As System.Xml.XmlNode
                    ) As DtmDeviceMatch
    ' Compares in a fixed order and returns at the first difference. The order is manufacturerId
    ' and deviceTypeId, then the subtype, then dtmDevTypeID when both are non-empty, then
    ' dtmDevTypeIDVersion when both are nonzero. Last, it checks the version attribute of the
    ' fdt:VersionInformation child against DeviceVersion. That test is an exact string comparison,
    ' so "1.0" against "1.00" gives ddmInvalidVersion.
    Dim myManufacturerId, myDeviceTypeId As Integer
    Dim mySubDeviceType, myDtmDevTypeID As String
    Dim myDtmDevTypeIDVersion As Long

    With aXMLHelpers
      myManufacturerId = .ReadAttribute("manufacturerId", aElement, Nothing, False)
      myDeviceTypeId = .ReadAttribute("deviceTypeId", aElement, Nothing, False)
      If myManufacturerId <> Me.ManufacturerId OrElse myDeviceTypeId <> Me.DeviceTypeId Then
        Return DtmDeviceMatch.ddmInvalidType
      End If
      mySubDeviceType = CRTConvStr.NothingToEmptyString(.ReadAttribute("subDeviceType", aElement, Nothing, False))
      ' VB string comparison treats Nothing as an empty string, so a Nothing SubDeviceType matches
      ' an element without the attribute.
      If mySubDeviceType <> Me.SubDeviceType Then
        Return DtmDeviceMatch.ddmInvalidType
      End If
      myDtmDevTypeID = .ReadAttribute("dtmDevTypeID", aElement, Nothing, False)
      If Me.DtmDevTypeID <> "" AndAlso myDtmDevTypeID <> "" AndAlso _
          Not (CRTContext.GuidStringsMatch(myDtmDevTypeID, Me.DtmDevTypeID)) Then
        Return DtmDeviceMatch.ddmInvalidType
      End If
      myDtmDevTypeIDVersion = CRTConvStr.EmptyStringToNothing(.ReadAttribute("dtmDevTypeIDVersion", aElement, Nothing, False))
      If Me.DtmDevTypeIDVersion <> 0 AndAlso myDtmDevTypeIDVersion <> 0 AndAlso _
          myDtmDevTypeIDVersion <> Me.DtmDevTypeIDVersion Then
        Return DtmDeviceMatch.ddmInvalidVersion
      End If
      'Compare the VersionInformation node now, here we want at least compatibility in terms of Name.
      aElement = .SelectSingleNode(aElement, "fdt:VersionInformation", True, Nothing)
      If CRTConvStr.NothingToEmptyString(.ReadAttribute("version", aElement, Nothing, False)) <> Me.DeviceVersion Then
        Return DtmDeviceMatch.ddmInvalidVersion
      End If
    End With
    Return DtmDeviceMatch.ddmOK
  End Function

  'Checks whether the DtmInit data matches with the specified DtmInit data to at least DeviceVersion compatibility
  Public Function MatchesWithDtmInit(
                      ByVal aDtmInit As CRTDtmInit
                    ) As DtmDeviceMatch
    ' Uses the same check order as MatchesWithDtmDeviceTypeElement, but against another
    ' CRTDtmInit. The IDs and subtype must be equal, dtmDevTypeID must match as a GUID when both
    ' are set, and dtmDevTypeIDVersion must be equal when both are nonzero. DeviceVersion must be
    ' equal as a string, and Nothing equals an empty string in each string test.
    With aDtmInit
      If .ManufacturerId <> Me.ManufacturerId OrElse _
        .DeviceTypeId <> Me.DeviceTypeId OrElse _
        .SubDeviceType <> Me.SubDeviceType Then
        Return DtmDeviceMatch.ddmInvalidType
      End If
      If Me.DtmDevTypeID <> "" AndAlso .DtmDevTypeID <> "" AndAlso _
          Not (CRTContext.GuidStringsMatch(.DtmDevTypeID, Me.DtmDevTypeID)) Then
        Return DtmDeviceMatch.ddmInvalidType
      End If
      If Me.DtmDevTypeIDVersion <> 0 AndAlso .DtmDevTypeIDVersion <> 0 AndAlso
          .DtmDevTypeIDVersion <> Me.DtmDevTypeIDVersion Then
        Return DtmDeviceMatch.ddmInvalidVersion
      End If
      If .DeviceVersion <> Me.DeviceVersion Then
        Return DtmDeviceMatch.ddmInvalidVersion
      End If
    End With
    Return DtmDeviceMatch.ddmOK
  End Function

  ''' <summary>
  ''' Fills every field from a DtmDeviceType element. Identification attributes come from the
  ''' element itself; name, vendor, version, date and descriptor come from its
  ''' fdt:VersionInformation child; arrays come from child element lists read through each
  ''' structure's ReadFromNode. Returns True only after all fields are read, and False for a Nothing
  ''' element or after a logged ApplicationException. On failure, fields assigned before the
  ''' exception keep their new values.
  ''' </summary>
  Public Function ReadFromDtmDeviceTypeElement(
                        ByVal RTContext As CRTContext,
                        ByVal anElement As System.Xml.XmlNode
                      ) As Boolean
    Dim myHelpers As CRTXmlHelpers
    Dim myNode As System.Xml.XmlNode

    ReadFromDtmDeviceTypeElement = False
    If Not anElement Is Nothing Then
      myHelpers = RTContext.XmlHelpers
      Try
        Me.ManufacturerId = CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("manufacturerId", anElement, Nothing, False))
        Me.DeviceTypeId = CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("deviceTypeId", anElement, Nothing, False))
        Me.SubDeviceType = myHelpers.ReadAttribute("subDeviceType", anElement, Nothing, False)
        Me.DeviceTypeInformation = myHelpers.ReadAttribute("deviceTypeInformation", anElement, Nothing, False)
        Me.DeviceTypeInformationPath = myHelpers.ReadAttribute("deviceTypeInformationPath", anElement, Nothing, False)
        Me.DtmDevTypeID = myHelpers.ReadAttribute("dtmDevTypeID", anElement, Nothing, False)
        Me.DtmDevTypeIDVersion = CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("dtmDevTypeIDVersion", anElement, Nothing, False))
        Me.ClassificationId = myHelpers.ReadAttribute("classificationId", anElement, Nothing, False)
        myNode = myHelpers.SelectSingleNode(anElement, "fdt:VersionInformation", False, Nothing)
        Me.DeviceName = myHelpers.ReadAttribute("name", myNode, Nothing, False)
        Me.DeviceVendor = myHelpers.ReadAttribute("vendor", myNode, Nothing, False)
        Me.DeviceVersion = myHelpers.ReadAttribute("version", myNode, Nothing, False)
        Me.DeviceDate = CDate(CObj(CRTConvStr.EmptyStringToNothing(myHelpers.ReadAttribute("date", myNode, Nothing, False))))
        Me.DeviceDescriptor = myHelpers.ReadAttribute("descriptor", myNode, Nothing, False)
        ' Language IDs come from the languageId attribute of each
        ' fdt:SupportedLanguages/fdt:LanguageId node. If any value fails integer conversion,
        ' LanguageIds becomes Nothing.
        Me.LanguageIds = Me.ConvertBoxedArrayToInt32Array(myHelpers.ReadAttributeArray("languageId", myHelpers.SelectNodes(anElement, "fdt:SupportedLanguages/fdt:LanguageId", False, Nothing), Nothing))
        Me.BusCategoryObjects = CType(myHelpers.ReadElementArray(GetType(RTBusCategory), myHelpers.SelectNodes(anElement, "fdt:BusCategories/fdt:BusCategory", False, Nothing)), RTBusCategory())
        Me.DeviceIcons = CType(myHelpers.ReadElementArray(GetType(RTDeviceImage), myHelpers.SelectNodes(anElement, "fdt:DeviceIcon", False, Nothing)), RTDeviceImage())
        Me.DtmDocuments = CType(myHelpers.ReadElementArray(GetType(RTDtmDocument), myHelpers.SelectNodes(anElement, "fdt:DtmDocuments/fdt:DtmDocument", False, Nothing)), RTDtmDocument())
        Me.DeviceBitmaps = CType(myHelpers.ReadElementArray(GetType(RTDeviceImage), myHelpers.SelectNodes(anElement, "fdt:DeviceBitmap", False, Nothing)), RTDeviceImage())
        myNode = myHelpers.SelectSingleNode(anElement, "fdt:DataSetFormats/fdt:Current", False, Nothing)
        ' Without an fdt:DataSetFormats/fdt:Current node, the structure is reset to its default,
        ' and its Nothing ID makes CreateXML leave out the data set formats. Otherwise
        ' ReadFromNode updates the field in place.
        If myNode Is Nothing Then
          Me.CurrentDataSetFormat = Nothing
        Else
          Me.CurrentDataSetFormat.ReadFromNode(myNode, RTContext.XmlHelpers)
        End If
        Me.SupportedDataSetFormats = CType(myHelpers.ReadElementArray(GetType(RTDataSetFormat), myHelpers.SelectNodes(anElement, "fdt:DataSetFormats/fdt:Supported", False, Nothing)), RTDataSetFormat())
        ' The .// path finds fdt:DeviceTypeVariant at any depth below the element, inside a
        ' wrapper element or not, unlike the direct child paths used above.
        Me.DeviceTypeVariants = CType(myHelpers.ReadElementArray(GetType(RTDeviceTypeVariant), myHelpers.SelectNodes(anElement, ".//fdt:DeviceTypeVariant", False, Nothing)), RTDeviceTypeVariant())
        ReadFromDtmDeviceTypeElement = True
      Catch e As System.ApplicationException
        RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)
      End Try
      myHelpers = Nothing
    End If
  End Function

  ''' <summary>
  ''' Edits anElement in place so that it keeps only content accepted by FDT 1.2, and returns True
  ''' on success. Returns False for a Nothing element or after a logged ApplicationException, and
  ''' any removals done before the exception stay applied. Being Shared, it touches no instance
  ''' fields and logs under the CRTDtmInit type name.
  ''' </summary>
  Public Shared Function TransformToFdt12DtmDeviceTypeElement(
                            ByVal aRTContext As CRTContext,
                            ByVal anElement As System.Xml.XmlNode
                          ) As Boolean
    Dim myHelpers As CRTXmlHelpers
    Dim myDeviceTypeInfo, myDeviceTypeInfoPath As String
    Dim myNodes(10) As String

    TransformToFdt12DtmDeviceTypeElement = False
    ' The removal order matters. Entry 0 drops icons whose deviceGraphicState is not "device"
    ' before entry 1 strips that attribute from the remaining icons; in reverse order the filter
    ' would find no attribute and the diagnosis and oem icons would stay. Entry 8 removes the path
    ' attribute only after it has been read below.
    myNodes(0) = "fdt:DeviceIcon[@deviceGraphicState != ""device""]"
    myNodes(1) = "fdt:DeviceIcon/@deviceGraphicState"
    myNodes(2) = "fdt:DtmDocuments"
    myNodes(3) = "fdt:DeviceBitmap"
    myNodes(4) = "fdt:ClassificationIds"
    myNodes(5) = "fdt:DataSetFormats"
    myNodes(6) = "fdt:DeviceTypeVariants"
    myNodes(7) = "fdt:DeviceTypeVariant"
    myNodes(8) = "@deviceTypeInformationPath"
    myNodes(9) = "@dtmDevTypeID"
    myNodes(10) = "@dtmDevTypeIDVersion"
    If Not anElement Is Nothing Then
      myHelpers = aRTContext.XmlHelpers
      Try
        'Strip the deviceTypeInformationPath and substitute by deviceTypeInformation
        myDeviceTypeInfo = myHelpers.ReadAttribute("deviceTypeInformation", anElement, Nothing, False)
        myDeviceTypeInfoPath = myHelpers.ReadAttribute("deviceTypeInformationPath", anElement, Nothing, False)
        ' The path's content is inlined only when deviceTypeInformation is absent or empty, so an
        ' element that carries both keeps its own information.
        If myDeviceTypeInfo = "" AndAlso myDeviceTypeInfoPath <> "" Then
          myDeviceTypeInfo = myHelpers.GetInstanceXMLForm(myDeviceTypeInfoPath, True, System.Text.Encoding.Default)
          myHelpers.AddAttribute("deviceTypeInformation", myDeviceTypeInfo, anElement, Nothing)
        End If
        'Strip top-level icon node not allowed in 1.0
        For Each myNode As String In myNodes
          myHelpers.RemoveNodes(myNode, anElement)
        Next

        TransformToFdt12DtmDeviceTypeElement = True
      Catch e As System.ApplicationException
        aRTContext.LogErrorMessage(GetType(CRTDtmInit).FullName & ": " & _
                                  aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)

      End Try
      myHelpers = Nothing
    End If
  End Function

  'Convenience method for the test procedure - should not be used by applications
  'Refer to the FDT specification to obtain the proper syntax of the XML string
  Public Function ReadXML(
                    ByVal xmlString As String,
                    ByVal RTContext As CRTContext
                  ) As Boolean
    ' Parses xmlString, takes the fdt:DtmDeviceType child of its document element and loads it
    ' through ReadFromDtmDeviceTypeElement. Returns False and logs when parsing or selection
    ' raises an ApplicationException.
    Dim myDocument As System.Xml.XmlDocument
    Dim myNode As System.Xml.XmlNode
    Dim myHelpers As CRTXmlHelpers

    ReadXML = False
    Try
      myHelpers = RTContext.XmlHelpers
      myDocument = myHelpers.CreateDocFromXML(xmlString, False)
      myNode = myHelpers.SelectSingleNode(myDocument.DocumentElement, "fdt:DtmDeviceType", True, Nothing)
      ReadXML = Me.ReadFromDtmDeviceTypeElement(RTContext, myNode)
      myHelpers = Nothing
    Catch e As System.ApplicationException
      ReadXML = False
      RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & e.Message)
    End Try
  End Function

  ''' <summary>
  ''' One bus category entry: its GUID, an optional name and the communication types it declares. It
  ''' is stored both as XML through the node reader interface and in a property bag under an
  ''' instance prefix.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Structure RTBusCategory
    Implements CRTXmlHelpers.IRTXmlNodeReader, CRTPropertyBag.IRTPropertyBagPersist

    Public BusCategoryGUID As String
    Public BusCategoryName As String
    Public CommunicationTypes As RTDTMCommunicationType

    ''' <summary>
    ''' The values 0, 1 and 2 are combined with Or when reading XML, so dcmtSupported Or
    ''' dcmtRequired gives 3. That value is not a named member, but EncodeDTMCommunicationTypes
    ''' still expands it to both strings.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Enum RTDTMCommunicationType
      dcmtNone
      dcmtSupported
      dcmtRequired
    End Enum

    ''' <summary>
    ''' CommunicationTypes starts at dcmtNone, and each fdt:CommunicationTypeEntry adds its decoded
    ''' flag. Example: entries "supported" and "required" give 1 Or 2 = 3, while an unknown string
    ''' decodes to 0 and adds nothing.
    ''' </summary>
    Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
      Dim myNodes As System.Xml.XmlNodeList
      Dim myNode As System.Xml.XmlNode

      Me.BusCategoryGUID = aXMLHelpers.ReadAttribute("busCategory", aNode, Nothing, True)
      Me.BusCategoryName = aXMLHelpers.ReadAttribute("busCategoryName", aNode, Nothing, False)
      Me.CommunicationTypes = RTDTMCommunicationType.dcmtNone
      myNodes = aXMLHelpers.SelectNodes(aNode, "fdt:CommunicationTypeEntry", False, Nothing)
      For Each myNode In myNodes
        Me.CommunicationTypes = Me.CommunicationTypes Or _
          RTBusCategory.DecodeDTMCommunicationType(aXMLHelpers.ReadAttribute("communicationType", myNode, Nothing, False))
      Next
    End Sub

    ''' <summary>
    ''' Writes the GUID into the busCategory tag, the optional name, and the communication types as
    ''' a list of "supported" and "required" strings derived from the flag value.
    ''' </summary>
    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, _
                               ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "busCategory", Me.BusCategoryGUID, True)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "busCategoryName", Me.BusCategoryName)
      aXMLHelpers.ProcessXMLFormTagElementList(aXmlFrag, "communicationType", RTBusCategory.EncodeDTMCommunicationTypes(Me.CommunicationTypes))
    End Sub

    ''' <summary>
    ''' Reads the keys written by WriteToPropBag under aInstanceName plus a dot. The name, written
    ''' through NothingToEmptyString, is passed back through EmptyStringToNothing here.
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, _
                               ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.ReadFromPropBag
      aInstanceName = aInstanceName & "."
      Me.BusCategoryGUID = aPropBag.ReadProperty(aInstanceName & "BusCategory", Nothing)
      Me.BusCategoryName = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "BusCategoryName", String.Empty))
      Me.CommunicationTypes = aPropBag.ReadProperty(aInstanceName & "CommunicationTypes", Nothing)
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, _
                              ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.WriteToPropBag
      aInstanceName = aInstanceName & "."
      aPropBag.WriteProperty(aInstanceName & "BusCategory", Me.BusCategoryGUID, Nothing)
      aPropBag.WriteProperty(aInstanceName & "BusCategoryName", CRTConvStr.NothingToEmptyString(Me.BusCategoryName), String.Empty)
      aPropBag.WriteProperty(aInstanceName & "CommunicationTypes", Me.CommunicationTypes, Nothing)
    End Sub

    'Non-interface methods
    Public Shared Function DecodeDTMCommunicationType(ByVal aType As String) As RTDTMCommunicationType
      ' Maps the communicationType attribute text to a flag. Any other text, including Nothing,
      ' gives dcmtNone.
      Select Case aType
        Case "supported"
          Return RTDTMCommunicationType.dcmtSupported
        Case "required"
          Return RTDTMCommunicationType.dcmtRequired
        Case Else
          Return RTDTMCommunicationType.dcmtNone
      End Select
    End Function

    ''' <summary>
    ''' Tests each flag bit separately. So 0 yields an empty array, 1 yields {"supported"}, 2 yields
    ''' {"required"} and 3 yields both, in that order.
    ''' </summary>
    Public Shared Function EncodeDTMCommunicationTypes(ByVal aTypes As RTDTMCommunicationType) As String()
      Dim myTypes As New ArrayList

      If (aTypes And RTDTMCommunicationType.dcmtSupported) = RTDTMCommunicationType.dcmtSupported Then
        myTypes.Add("supported")
      End If
      If (aTypes And RTDTMCommunicationType.dcmtRequired) = RTDTMCommunicationType.dcmtRequired Then
        myTypes.Add("required")
      End If
      Return CType(myTypes.ToArray(GetType(String)), String())
    End Function
  End Structure

  ''' <summary>
  ''' An image reference used for both DeviceIcons and DeviceBitmaps: a file path plus the graphic
  ''' state it shows.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Structure RTDeviceImage
    Implements CRTXmlHelpers.IRTXmlNodeReader, CRTPropertyBag.IRTPropertyBagPersist

    Public GraphicState As RTDeviceGraphicState
    Public Path As String

    <System.Runtime.InteropServices.ComVisible(False)> _
    Enum RTDeviceGraphicState
      dgsDevice    'Default
      dgsDiagnosis
      dgsOem
    End Enum

    Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
      ' A missing or unknown deviceGraphicState decodes to dgsDevice, the enum's default value 0.
      Me.GraphicState = RTDeviceImage.DecodeGraphicState(aXMLHelpers.ReadAttribute("deviceGraphicState", aNode, Nothing, False))
      Me.Path = aXMLHelpers.ReadAttribute("path", aNode, Nothing, True)
    End Sub

    ''' <summary>
    ''' Writes Path into both the DevIconPath and DevBitmapPath tags, so one implementation serves
    ''' both the icon and the bitmap fragments that CreateXML fills with
    ''' ProcessXMLFormTagElementArray.
    ''' </summary>
    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, _
                               ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "deviceGraphicState", RTDeviceImage.EncodeGraphicState(Me.GraphicState), True)
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "DevIconPath", Me.Path, True)
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "DevBitmapPath", Me.Path, True)
    End Sub

    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, _
                               ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.ReadFromPropBag
      aInstanceName = aInstanceName & "."
      ' GraphicState falls back to dgsDevice when the key is absent, the same default that
      ' WriteToPropBag passes.
      Me.GraphicState = DirectCast(aPropBag.ReadProperty(aInstanceName & "GraphicState", RTDeviceGraphicState.dgsDevice), RTDeviceGraphicState)
      Me.Path = aPropBag.ReadProperty(aInstanceName & "Path", Nothing)
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, _
                              ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.WriteToPropBag
      aInstanceName = aInstanceName & "."
      aPropBag.WriteProperty(aInstanceName & "GraphicState", Me.GraphicState, RTDeviceGraphicState.dgsDevice)
      aPropBag.WriteProperty(aInstanceName & "Path", Me.Path, Nothing)
    End Sub

    'Non-interface methods
    Public Shared Function DecodeGraphicState(ByVal aState As String) As RTDeviceGraphicState
      Select Case aState
        Case "diagnosis"
          Return RTDeviceGraphicState.dgsDiagnosis
        Case "oem"
          Return RTDeviceGraphicState.dgsOem
        Case Else
          Return RTDeviceGraphicState.dgsDevice
      End Select
    End Function

    ''' <summary>
    ''' Inverse of DecodeGraphicState. dgsDevice and any value outside the enum both become
    ''' "device".
    ''' </summary>
    Public Shared Function EncodeGraphicState(ByVal aState As RTDeviceGraphicState) As String
      Select Case aState
        Case RTDeviceGraphicState.dgsDiagnosis
          Return "diagnosis"
        Case RTDeviceGraphicState.dgsOem
          Return "oem"
        Case Else
          Return "device"
      End Select
    End Function
  End Structure

  ''' <summary>
  ''' A DTM document entry: a label, optional help, a classification, a language, and a target that
  ''' is a file, a URL or an executable with optional parameters. Type decides what FileOrUrl holds
  ''' and which form element FillIntoXMLFrag keeps.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Structure RTDtmDocument
    Implements CRTXmlHelpers.IRTXmlNodeReader, CRTPropertyBag.IRTPropertyBagPersist

    Public Label As String
    Public Help As String
    Public Classification As String
    Public LanguageId As Integer
    Public Type As RTDtmDocumentType
    Public FileOrUrl As String
    Public Parameters As String

    <System.Runtime.InteropServices.ComVisible(False)> _
    Enum RTDtmDocumentType
      docTypeFile
      docTypeUrl
      docTypeExe
    End Enum

    ''' <summary>
    ''' Type is chosen by which child exists, checked in the order fdt:DocumentExe, fdt:DocumentUrl,
    ''' fdt:DocumentFile, so an element with both Exe and Url children is read as Exe. Exe and File
    ''' targets come from a "file" attribute, and URLs from "url". Parameters are read only for Exe
    ''' and reset to Nothing otherwise.
    ''' </summary>
    Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
      Dim myParentElement As System.Xml.XmlNode
      Dim myFileOrUrlAttribute As String

      Me.Label = aXMLHelpers.ReadAttribute("label", aNode, Nothing, True)
      Me.Help = aXMLHelpers.ReadAttribute("help", aNode, Nothing, False)
      Me.Classification = aXMLHelpers.ReadAttribute("documentClassification", aNode, Nothing, True)
      Me.LanguageId = aXMLHelpers.ReadAttribute("documentLanguageId", aNode, Nothing, False)
      'Determine the type of the document. Note that FDT 1.2 does not allow multiple specialization elements, yet we're
      ' making sure that the code should read an element from any FDT version regardless.
      myFileOrUrlAttribute = "file"
      myParentElement = aXMLHelpers.SelectSingleNode(aNode, "fdt:DocumentExe", False, Nothing)
      If Not myParentElement Is Nothing Then
        Me.Parameters = aXMLHelpers.ReadAttribute("parameters", myParentElement, Nothing, False)
        Me.Type = RTDtmDocumentType.docTypeExe
      Else
        Me.Parameters = Nothing
        myParentElement = aXMLHelpers.SelectSingleNode(aNode, "fdt:DocumentUrl", False, Nothing)
        If Not myParentElement Is Nothing Then
          Me.Type = RTDtmDocumentType.docTypeUrl
          myFileOrUrlAttribute = "url"
        Else
          Me.Type = RTDtmDocumentType.docTypeFile
          myParentElement = aXMLHelpers.SelectSingleNode(aNode, "fdt:DocumentFile", True, Nothing)
        End If
      End If
      Me.FileOrUrl = aXMLHelpers.ReadAttribute(myFileOrUrlAttribute, myParentElement, Nothing, True)
    End Sub

    ''' <summary>
    ''' Fills the common tags, and drops the language attribute when LanguageId is 0 by passing
    ''' Nothing. It then keeps only the form element for the document's Type and cuts the other two;
    ''' any Type other than Exe or Url is written as a file.
    ''' </summary>
    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, _
                               ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
      Dim myDocTypeId As Integer
      Dim myLanguageId As Object

      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dtmDocLabel", Me.Label, True)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "dtmDocHelp", Me.Help)
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dtmDocClassification", Me.Classification, True)
      myLanguageId = Nothing
      If Me.LanguageId <> 0 Then
        myLanguageId = Me.LanguageId
      End If
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "dtmDocLanguageId", myLanguageId)
      'Type specifics - type-specific tag does not correspond to element name within the XML definition!
      Select Case Me.Type
        Case RTDtmDocumentType.docTypeExe
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocFile", myDocTypeId)
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocUrl", myDocTypeId)
          aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dtmDocExe", Me.FileOrUrl, True)
          aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "dtmDocParameter", Me.Parameters)
        Case RTDtmDocumentType.docTypeUrl
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocFile", myDocTypeId)
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocExe", myDocTypeId)
          aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dtmDocUrl", Me.FileOrUrl, True)
        Case Else
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocUrl", myDocTypeId)
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "dtmDocExe", myDocTypeId)
          aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dtmDocFile", Me.FileOrUrl, True)
      End Select
    End Sub

    ''' <summary>
    ''' Help and Parameters use the same pairing as WriteToPropBag: stored through
    ''' NothingToEmptyString and read back through EmptyStringToNothing. Label, Classification and
    ''' FileOrUrl are stored as they are.
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, _
                               ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.ReadFromPropBag
      aInstanceName = aInstanceName & "."
      Me.Label = aPropBag.ReadProperty(aInstanceName & "Label", Nothing)
      Me.Help = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "Help", String.Empty))
      Me.Classification = aPropBag.ReadProperty(aInstanceName & "Classification", Nothing)
      Me.LanguageId = aPropBag.ReadProperty(aInstanceName & "LanguageId", 0)
      Me.Type = aPropBag.ReadProperty(aInstanceName & "Type", Nothing)
      Me.FileOrUrl = aPropBag.ReadProperty(aInstanceName & "FileOrUrl", Nothing)
      Me.Parameters = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "Parameters", String.Empty))
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, _
                              ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.WriteToPropBag
      aInstanceName = aInstanceName & "."
      aPropBag.WriteProperty(aInstanceName & "Label", Me.Label, Nothing)
      aPropBag.WriteProperty(aInstanceName & "Help", CRTConvStr.NothingToEmptyString(Me.Help), String.Empty)
      aPropBag.WriteProperty(aInstanceName & "Classification", Me.Classification, Nothing)
      aPropBag.WriteProperty(aInstanceName & "LanguageId", Me.LanguageId, 0)
      aPropBag.WriteProperty(aInstanceName & "Type", Me.Type, Nothing)
      aPropBag.WriteProperty(aInstanceName & "FileOrUrl", Me.FileOrUrl, Nothing)
      aPropBag.WriteProperty(aInstanceName & "Parameters", CRTConvStr.NothingToEmptyString(Me.Parameters), String.Empty)
    End Sub
  End Structure

  ''' <summary>
  ''' A data set format: an ID with an optional description and level of support. CRTDtmInit uses it
  ''' both for the single current format and for the list of supported ones.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Structure RTDataSetFormat
    Implements CRTXmlHelpers.IRTXmlNodeReader, CRTPropertyBag.IRTPropertyBagPersist

    'Defines the data set Format to use
    Public ID As String
    Public Description As String
    Public LevelOfSupport As String

    ''' <summary>
    ''' Builds a format in one call. The level of support is optional and stays Nothing when
    ''' omitted.
    ''' </summary>
    Public Sub New(
                  ByVal aId As String,
                  ByVal aDescription As String,
                  Optional ByVal aLevelOfSupport As String = Nothing
                )
      Me.ID = aId
      Me.Description = aDescription
      Me.LevelOfSupport = aLevelOfSupport
    End Sub

    Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
      Me.ID = aXMLHelpers.ReadAttribute("dataSetID", aNode, Nothing, True)
      Me.Description = aXMLHelpers.ReadAttribute("description", aNode, Nothing, False)
      Me.LevelOfSupport = aXMLHelpers.ReadAttribute("levelOfSupport", aNode, Nothing, False)
    End Sub

    ''' <summary>
    ''' ID always goes through ReplaceXMLFormTag. Description and level of support use
    ''' ProcessXMLFormTagAttribute, the call CreateXML also uses for values that may be Nothing.
    ''' </summary>
    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, _
                               ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "dataSetID", Me.ID, True)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "dataSetDescription", Me.Description)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "dataSetLevelOfSupport", Me.LevelOfSupport)
    End Sub

    ''' <summary>
    ''' Description and LevelOfSupport are read back through EmptyStringToNothing, pairing with
    ''' NothingToEmptyString in WriteToPropBag, while ID is stored as it is.
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, _
                               ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.ReadFromPropBag
      aInstanceName = aInstanceName & "."
      Me.ID = aPropBag.ReadProperty(aInstanceName & "ID", Nothing)
      Me.Description = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "Description", String.Empty))
      Me.LevelOfSupport = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "LevelOfSupport", String.Empty))
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, _
                              ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.WriteToPropBag
      aInstanceName = aInstanceName & "."
      aPropBag.WriteProperty(aInstanceName & "ID", Me.ID, Nothing)
      aPropBag.WriteProperty(aInstanceName & "Description", CRTConvStr.NothingToEmptyString(Me.Description), String.Empty)
      aPropBag.WriteProperty(aInstanceName & "LevelOfSupport", CRTConvStr.NothingToEmptyString(Me.LevelOfSupport), String.Empty)
    End Sub
  End Structure

  ''' <summary>
  ''' A named variant of the device type, with optional info text and order code. Its name fills the
  ''' deviceTypeVariant tag, the same tag CreateXML passes when it fills the variants array.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Structure RTDeviceTypeVariant
    Implements CRTXmlHelpers.IRTXmlNodeReader, CRTPropertyBag.IRTPropertyBagPersist

    Public Name As String
    Public Info As String
    Public OrderCode As String

    Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
      Me.Name = aXMLHelpers.ReadAttribute("deviceTypeVariant", aNode, Nothing, True)
      Me.Info = aXMLHelpers.ReadAttribute("deviceTypeVariantInfo", aNode, Nothing, False)
      Me.OrderCode = aXMLHelpers.ReadAttribute("orderCode", aNode, Nothing, False)
    End Sub

    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, _
                               ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
      aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "deviceTypeVariant", Me.Name, True)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "deviceTypeVariantInfo", Me.Info)
      aXMLHelpers.ProcessXMLFormTagAttribute(aXmlFrag, "orderCode", Me.OrderCode)
    End Sub

    ''' <summary>
    ''' Info and OrderCode are read back through EmptyStringToNothing, pairing with
    ''' NothingToEmptyString in WriteToPropBag, while Name is stored as it is.
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, _
                               ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.ReadFromPropBag
      aInstanceName = aInstanceName & "."
      Me.Name = aPropBag.ReadProperty(aInstanceName & "Name", Nothing)
      Me.Info = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "Info", String.Empty))
      Me.OrderCode = CRTConvStr.EmptyStringToNothing(aPropBag.ReadProperty(aInstanceName & "OrderCode", String.Empty))
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, _
                              ByVal aInstanceName As String) Implements CRTPropertyBag.IRTPropertyBagPersist.WriteToPropBag
      aInstanceName = aInstanceName & "."
      aPropBag.WriteProperty(aInstanceName & "Name", Me.Name, Nothing)
      aPropBag.WriteProperty(aInstanceName & "Info", CRTConvStr.NothingToEmptyString(Me.Info), String.Empty)
      aPropBag.WriteProperty(aInstanceName & "OrderCode", CRTConvStr.NothingToEmptyString(Me.OrderCode), String.Empty)
    End Sub
  End Structure

End Class
