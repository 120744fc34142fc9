// Stand-in for the ComponentOne FlexGrid control, written from the project's calls: the
// enumerations the project names. A None or default member is present where a property needs a
// value before the code sets one.

using System;

namespace C1.Win.C1FlexGrid
{
    public enum AllowDraggingEnum { None, Rows }
    public enum AllowMergingEnum { None, Free }
    public enum AllowResizingEnum { None, Columns }
    public enum AllowSortingEnum { None }
    public enum AutoSearchEnum { None, FromCursor }
    public enum DragModeEnum { Manual }
    public enum DropModeEnum { None, Manual }
    public enum DrawModeEnum { Normal, OwnerDraw }
    public enum FocusRectEnum { None, Inset }
    public enum HighLightEnum { Always, Never }
    public enum KeyActionEnum { None, MoveDown }
    public enum SelectionModeEnum { Default, Cell }
    public enum HitTestTypeEnum { None, Cell, ColumnHeader, RowHeader }
    public enum AggregateEnum { Clear }
    public enum CellStyleEnum { Normal, Fixed, Highlight, Focus, Editor, EmptyArea }
    public enum DisplayEnum { None, TextOnly, ImageOnly, Stack }
    public enum BorderStyleEnum { None, Flat }
    public enum BorderDirEnum { Both, Horizontal, Vertical }

    public enum TextAlignEnum
    {
        LeftTop, LeftCenter, LeftBottom,
        CenterTop, CenterCenter, CenterBottom,
        RightTop, RightCenter, RightBottom,
        GeneralTop, GeneralCenter, GeneralBottom
    }

    public enum ImageAlignEnum
    {
        LeftTop, LeftCenter, LeftBottom,
        CenterTop, CenterCenter, CenterBottom,
        RightTop, RightCenter, RightBottom
    }

    [Flags]
    public enum DrawCellFlags { Background = 1, Border = 2, Content = 4, All = 7 }

    [Flags]
    public enum SortFlags { None = 0, Ascending = 1, IgnoreCase = 2 }
}

namespace C1.Win.C1FlexGrid.Util.BaseControls
{
    /// <summary>The frame around the whole grid; FixedSingle and XpThemes draw a one pixel line.</summary>
    public enum BorderStyleEnum { None, FixedSingle, XpThemes }
}
