// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: the contract
// between the grid and an editor control. The grid calls C1EditorInitialize and
// C1EditorUpdateBounds when an edit starts, C1EditorUpdateBounds again when the cell moves,
// C1EditorSetValue when the code writes the edited cell, C1EditorKeyDownFinishEdit for each key
// the editor receives, and C1EditorValueIsValid and C1EditorGetValue when the edit ends.

using System.Collections;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;

namespace C1.Win
{
    public interface IC1EmbeddedEditor
    {
        void C1EditorInitialize(object value, IDictionary editorAttributes);
        bool C1EditorValueIsValid();
        object C1EditorGetValue();
        void C1EditorSetValue(object value);
        string C1EditorFormat(object value, string mask);
        UITypeEditorEditStyle C1EditorGetStyle();
        bool C1EditorKeyDownFinishEdit(KeyEventArgs e);
        void C1EditorUpdateBounds(Rectangle rc);
    }
}
