using Grasshopper.Kernel;
using Rhino.Display;
using Rhino.Geometry;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// 标注对象的接口，用于实现不同类型标注对象的统一管理
    /// </summary>
    public interface IDimension : IGH_BakeAwareData
    {
        /// <summary>
        /// 边界盒
        /// </summary>
        BoundingBox BoundingBox { get; }

        /// <summary>
        /// 对标注对象进行坐标重制
        /// </summary>
        void Remap(Plane fromPlane, Plane toPlane);

        /// <summary>
        /// 绘制标注对象
        /// </summary>
        void Draw(DisplayPipeline display, RhinoViewport viewport, Color color);
    }
}
