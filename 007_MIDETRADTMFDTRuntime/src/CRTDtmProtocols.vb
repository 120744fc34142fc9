Imports System
Imports System.Xml
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' This class stores the BusCategories supported by a DTM. It reads the BusCategories from the DTM Initialization File.
''' It provides a property "BusCategories" to all functional areas in the project. This class does not attempt to filter the 
''' information for the caller.
''' </summary>
<ComVisible(False)> _
Public Class CRTDtmProtocols

    ''' <summary>
    ''' Read the XML file for category "BusCategories" and store the values, at which are also validated in the
    ''' development system. In case of an error the function returns a failed result.
    ''' </summary>
    ''' <param name="xmlString">String containing the XML file contents.</param>
    ''' <param name="RTContext">The runtime context.</param>
    ''' <returns>Success status.</returns>
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        ' Only ApplicationException is caught, so any other exception reaches the caller. If
        ' reading fails before the assignment, BusCategoryObjects keeps whatever it held before.
        Dim XmlDoc As XmlDocument = Nothing

        Dim RetVal As Boolean = False
        Try
            With RTContext.XmlHelpers
                XmlDoc = .CreateDocFromXML(xmlString, False)

                '*** Go to category "BusCategories".
                BusCategoryObjects = CType(.ReadElementArray(GetType(CRTDtmInit.RTBusCategory), _
                    .SelectNodes(XmlDoc.DocumentElement, "fdt:BusCategories/fdt:BusCategory", False, Nothing)), _
                    CRTDtmInit.RTBusCategory())

                ' Success only means the XML was read. A document with no matching BusCategory
                ' nodes is passed to ReadElementArray like any other result.
                RetVal = True
            End With
        Catch ex As ApplicationException
            RetVal = False
            ' The failure is logged here, so the caller only needs to check the returned value.
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Array with information on the supported Fieldbuses.
    ''' </summary>
    Public BusCategoryObjects() As CRTDtmInit.RTBusCategory

    ''' <summary>
    ''' This property returns only the supported bus protocols.
    ''' </summary>
    Public ReadOnly Property BusCategories() As String()
        Get
            ' BusCategoryObjects stays Nothing until ReadXML succeeds. Callers still get an array,
            ' never Nothing.
            If Not BusCategoryObjects Is Nothing Then
                ' VB arrays are declared by upper bound, so Length - 1 gives exactly one slot per
                ' object.
                Dim RetValues(BusCategoryObjects.Length - 1) As String
                Dim Index As Integer

                For Index = 0 To BusCategoryObjects.Length - 1
                    ' The result keeps the order of BusCategoryObjects.
                    RetValues.SetValue(BusCategoryObjects(Index).BusCategoryGUID, Index)
                Next Index

                Return RetValues
            End If
            Return New String() {}
        End Get
    End Property
End Class
