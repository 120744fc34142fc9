''' <summary>
''' Resolves the extension references of a form: a form variable $(Ext:Name) stands for the text
''' of the form Name (its XML declaration dropped), which may itself hold references.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CRTExtResolver

    Private Const EXT_PREFIX As String = "Ext:"
    ''' <summary>
    ''' Caps the passes made by ResolveReferences, so references nested deeper than eight levels, or
    ''' a form that refers to itself, stay in the text unexpanded as $(Ext:...) variables.
    ''' </summary>
    Private Const MAX_NESTING As Integer = 8

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each pass replaces every Ext: variable in aXmlFrag with the named form's text. Scanning then
    ''' resumes after the inserted text, so any references inside it are left for the next pass.
    ''' Passes repeat until one replaces nothing or MAX_NESTING passes have run; aDocName serves
    ''' only to label the error.
    ''' </summary>
    Public Shared Sub ResolveReferences(ByVal aRTContext As CRTContext, ByRef aXmlFrag As String, ByVal aDocName As String)
        Dim Nesting As Integer = 0
        Dim Resolved As Boolean
        Do
            Resolved = False
            Dim Search As Integer = 0
            Dim Name As String = Nothing, StartIdx As Integer, EndIdx As Integer
            While CRTXmlHelpers.GetNextFormVariable(aXmlFrag, Search, Name, StartIdx, EndIdx)
                If Name.StartsWith(EXT_PREFIX, StringComparison.Ordinal) Then
                    Dim FormName As String = Name.Substring(EXT_PREFIX.Length)
                    Dim FormText As String = aRTContext.XmlHelpers.GetInstanceXMLForm(FormName, False, Nothing)
                    If FormText Is Nothing Then
                        Throw New CRTXmlHelpers.CRTXmlException(String.Format("{0}: extension reference '{1}' not found.", aDocName, FormName))
                    End If
                    FormText = StripXmlDeclaration(FormText)
                    ' The variable's span from StartIdx up to EndIdx is cut out and the form text
                    ' put in its place, shifting all later positions.
                    aXmlFrag = aXmlFrag.Remove(StartIdx, EndIdx - StartIdx).Insert(StartIdx, FormText)
                    Search = StartIdx + FormText.Length
                    Resolved = True
                Else
                    ' Variables without the Ext: prefix stay unchanged; the scan just moves past
                    ' them.
                    Search = EndIdx
                End If
            End While
            Nesting += 1
        Loop While Resolved AndAlso Nesting < MAX_NESTING
    End Sub

    Private Shared Function StripXmlDeclaration(ByVal aText As String) As String
        ' The byte order mark and leading whitespace go first, so a declaration behind them is
        ' still found; a "<?xml" without "?>" is kept.
        Dim Text As String = aText.TrimStart(ChrW(&HFEFF)).TrimStart()
        If Text.StartsWith("<?xml", StringComparison.Ordinal) Then
            Dim DeclEnd As Integer = Text.IndexOf("?>", StringComparison.Ordinal)
            If DeclEnd >= 0 Then Text = Text.Substring(DeclEnd + 2)
        End If
        Return Text.Trim()
    End Function

End Class
