using Autodesk.DesignScript.Geometry;
using System;

namespace JGeometry
{
    
    public class Point
    {
        /// <summary>
        /// Private constructor, so only the static members are used.
        /// </summary>
        private Point() { }


        /// <summary>
        /// Check if a point is inside a geometry
        /// </summary>
        /// <param name="point">Point to check</param>
        /// <param name="geometry">geometry</param>
        /// <param name="tolerance">Distance treshold to check</param>
        /// <returns>isInside</returns>
        public static bool IsInsideGeometry(Autodesk.DesignScript.Geometry.Point point, Autodesk.DesignScript.Geometry.Geometry geometry, double tolerance = 0.0)
        {
    
            // Math.Abs makes a negative tolerance act like its positive value. With the default
            // 0.0, only points at distance zero, exactly inside or on the geometry, count.
            return geometry.DistanceTo(point) <= Math.Abs(tolerance);
        }

    }
}
