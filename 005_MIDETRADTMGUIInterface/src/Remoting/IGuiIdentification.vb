' Two views of the identification area. IGUIIdentification is read-write, with a label and a text
' for each of three lines. IGUIIdentificationData is read-only. Images are given both as file
' paths and as URL paths.
Namespace Remoting

    Public Interface IGUIIdentification

        Property Line1Label() As String
        Property Line1Text() As String
        Property Line2Label() As String
        Property Line2Text() As String
        Property Line3Label() As String
        Property Line3Text() As String
        Property DeviceImagePath() As String
        Property CompanyImagePath() As String
        Property DeviceImageUrlPath() As String
        Property CompanyImageUrlPath() As String

    End Interface 'IGUIIdentification

    ''' <summary>
    ''' The read-only view carries the line texts but no line labels.
    ''' </summary>
    Public Interface IGUIIdentificationData

        ReadOnly Property Line1Text() As String
        ReadOnly Property Line2Text() As String
        ReadOnly Property Line3Text() As String
        ReadOnly Property DeviceImagePath() As String
        ReadOnly Property CompanyImagePath() As String
        ReadOnly Property DeviceImageUrlPath() As String
        ReadOnly Property CompanyImageUrlPath() As String

    End Interface 'IGUIIdentificationData

End Namespace
