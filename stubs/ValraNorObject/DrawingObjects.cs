// Stand-in for the chart designer's drawing tools (the designer is a renderer, not to be had
// here): the tool descriptor and the object types the client names, members it calls only.
// Objects carry no geometry: nothing is drawn.
namespace ValraNor.Finance.Objects
{
    using System;

    /// <summary>
    /// A drawing tool: the object type it makes, the method that sets it up, its toolbar group,
    /// icon name and, for the first of a group, the group's start number.
    /// </summary>
    public class ObjectInit
    {
        public string Name;
        public Type ObjectType;
        public string InitMethod;
        public string Group;
        public string Icon;
        public int GroupStart;

        public ObjectInit(string name, Type objectType, string initMethod, string group, string icon)
            : this(name, objectType, initMethod, group, icon, 0)
        {
        }

        public ObjectInit(string name, Type objectType, string initMethod, string group, string icon, int groupStart)
        {
            this.Name = name;
            this.ObjectType = objectType;
            this.InitMethod = initMethod;
            this.Group = group;
            this.Icon = icon;
            this.GroupStart = groupStart;
        }
    }

    public class BaseObject
    {
        public SkinPen LinePen = new SkinPen { Color = FormulaSkin.DefaultDrawingObjectsColor };
        public string InitMethod = "";
    }

    public class LineGroupTextObject : BaseObject
    {
        public SkinFont ObjectFont = new SkinFont { TextBrush = { Color = FormulaSkin.DefaultDrawingObjectsColor } };
    }

    public class SingleLineObject : BaseObject { }
    public class LineObject : BaseObject { }
    public class LinearRegressionObject : BaseObject { }
    public class PriceLineObject : LineGroupTextObject { }
    public class FibonacciLineObject : LineGroupTextObject { }
    public class FanObject : BaseObject { }
    public class CycleCounterObject : BaseObject { }
    public class CycleObject : BaseObject { }
    public class ChannelObject : BaseObject { }
    public class GridObject : BaseObject { }
    public class CrossObject : BaseObject { }
    public class RectangleObject : BaseObject { }
    public class TriangleObject : BaseObject { }
    public class LabelObject : BaseObject { }
    public class ImageObject : BaseObject { }
    public class SinObject : BaseObject { }
    public class FibonacciCircleObject : BaseObject { }
    public class MultiArcObject : BaseObject { }
    public class CircleObject : BaseObject { }
    public class SpiralObject : BaseObject { }
    public class ArcObject : BaseObject { }
}
