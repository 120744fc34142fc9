' Application area settings: two image tables typed as Hashtable, and whether hidden parameters
' are shown.
Imports System.Collections

Namespace Remoting

    Public Interface IGUIApplicationArea

        ReadOnly Property ParameterImageList() As Hashtable
        ReadOnly Property ValueImageList() As Hashtable
        ReadOnly Property ShowInvisibleParameter() As Boolean

    End Interface 'IGUIApplicationArea

End Namespace
