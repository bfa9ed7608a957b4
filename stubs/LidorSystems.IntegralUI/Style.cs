// Stand-in for the LidorSystems.IntegralUI control library, which no registry serves. The settings
// windows and wizards are built from its tab control, lists, progress bars and check boxes. Each
// control here is a standard WinForms control or a Panel that implements ISupportInitialize (the
// Designer files cast every one of them) and has only the members the programs use. This file
// holds the event arguments, the enums and the style objects: plain value holders that the
// controls read when they paint. A control's style objects are never null.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace LidorSystems.IntegralUI
{
    public class ObjectEventArgs : EventArgs
    {
        public ObjectEventArgs(object obj) { Object = obj; }
        public object Object { get; }
    }

    public class ObjectCancelEventArgs : CancelEventArgs
    {
        public ObjectCancelEventArgs(object obj) { Object = obj; }
        public object Object { get; }
    }

    public enum FadingSpeed { Medium, High, Faster }

    // What the collections of the controls share: the parts in order and the control (or item)
    // that holds them.
    public abstract class OwnedCollection<TOwner, T> : IEnumerable<T>
    {
        protected readonly TOwner Owner;
        protected readonly List<T> List = new List<T>();

        internal OwnedCollection(TOwner owner) { Owner = owner; }

        public int Count => List.Count;
        public T this[int index] => List[index];
        public IEnumerator<T> GetEnumerator() => List.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => List.GetEnumerator();
    }
}

namespace LidorSystems.IntegralUI.Style
{
    public enum CornerShape { Rectangle, Sharp, Linear }
    public enum LineStyle { None, Solid }
    public enum FillStyle { Default, Solid, LinearGradient, Transparent }
    public enum VisualStyle { Default, Glass }

    public class ControlColorStyle
    {
        public Color BorderColor { get; set; } = Color.Gray;
    }

    public class BorderCornerShape
    {
        public CornerShape BottomLeft { get; set; }
        public CornerShape BottomRight { get; set; }
        public CornerShape TopLeft { get; set; }
        public CornerShape TopRight { get; set; }
    }

    public class ControlFormatStyle
    {
        public int BorderCornerRadius { get; set; }
        public BorderCornerShape BorderCornerShape { get; set; } = new BorderCornerShape();
        public LineStyle BorderLineStyle { get; set; } = LineStyle.Solid;
    }
}

namespace LidorSystems.IntegralUI.Controls.Style
{
    public class CheckBoxButtonStyle
    {
        public Size ButtonSize { get; set; } = new Size(13, 13);
    }

    public class CommandButtonFormatStyle
    {
        public Size ContentSize { get; set; }
        public int Spacing { get; set; }
        public CommandButtonVisibility Visibility { get; set; }
    }

    public class ToolTipStyle
    {
        public Color BackFadeColor { get; set; } = SystemColors.Info;
        public int InitialDelay { get; set; } = 500;
    }

    public class ProgressBarColorStyle
    {
        public Color BorderColor { get; set; } = Color.Gray;
        public Color ProgressColor { get; set; } = Color.SteelBlue;
        public Color ProgressFadeColor { get; set; } = Color.LightSteelBlue;
    }
}

namespace LidorSystems.IntegralUI.Containers.Style
{
    using LidorSystems.IntegralUI.Style;

    public class TabPageColorStyle
    {
        public Color BackColor { get; set; } = Color.Transparent;
        public Color BackFadeColor { get; set; } = Color.LightSteelBlue;
        public FillStyle FillStyle { get; set; }
    }

    public class TabStripStyle
    {
        public Color BackColor { get; set; } = SystemColors.Control;
        public Color BorderColor { get; set; } = Color.Transparent;
        public FillStyle FillStyle { get; set; }
        public Padding Padding { get; set; }
    }
}

namespace LidorSystems.IntegralUI.Lists.Style
{
    public class ListViewColorStyle
    {
        public Color BorderColor { get; set; } = Color.Gray;
        public Color FixedBorderColor { get; set; } = Color.Gray;
    }

    public class ListColumnColorStyle
    {
        public Color HeaderColor { get; set; } = SystemColors.Control;
        public Color HeaderFadeColor { get; set; } = SystemColors.Control;
        public Color HeaderTextColor { get; set; } = SystemColors.ControlText;
    }

    public class ListItemColorStyle
    {
        public Color BackColor { get; set; } = Color.LightSteelBlue;
        public Color BackFadeColor { get; set; } = Color.LightSteelBlue;
        public Color BorderColor { get; set; } = Color.SteelBlue;
    }

    // The list box's own colours; the programs grey it out through BackColor.
    public class ListBoxColorStyle
    {
        public Color BackColor { get; set; } = Color.Transparent;
    }

    // A sub-item's text colour, normal or selected.
    public class ListSubItemStyle
    {
        public Color TextColor { get; set; } = SystemColors.ControlText;
    }
}
