using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    /// <summary>
    /// Explicit values 0 to 21 follow alphabetical order; a new style added in the middle would
    /// shift nothing only if its number is assigned at the end. Each member name is also the suffix
    /// of a resource key, such as enmChartStyle_Area, so renaming a member requires renaming its
    /// resource entry too. There is no resource entry for a value outside 0 to 21.
    /// </summary>
    public enum enmChartStyle
    {
        /// <summary>
        /// Restituisce lo Style Area
        /// </summary>
        Area = 0,

        /// <summary>
        /// Restituisce lo Style Bar
        /// </summary>
        Bar = 1,

        /// <summary>
        /// Restituisce lo Style Bullet
        /// </summary>
        Bullet = 2,

        /// <summary>
        /// Restituisce lo Style Column
        /// </summary>
        Column = 3,

        /// <summary>
        /// Restituisce lo Style Donut
        /// </summary>
        Donut = 4,

        /// <summary>
        /// Restituisce lo Style Funnel
        /// </summary>
        Funnel = 5,

        /// <summary>
        /// Restituisce lo Style Line
        /// </summary>
        Line = 6,

        /// <summary>
        /// Restituisce lo Style Ohlc
        /// </summary>
        OHLC = 7,

        /// <summary>
        /// Restituisce lo Style Pie
        /// </summary>
        Pie = 8,

        /// <summary>
        /// Restituisce lo Style PolarArea
        /// </summary>
        PolarArea = 9,

        /// <summary>
        /// Restituisce lo Style PolarLine
        /// </summary>
        PolarLine = 10,

        /// <summary>
        /// Restituisce lo Style PolarScatter
        /// </summary>
        PolarScatter = 11,

        /// <summary>
        /// Restituisce lo Style RadarArea
        /// </summary>
        RadarArea = 12,

        /// <summary>
        /// Restituisce lo Style RadarColumn
        /// </summary>
        RadarColumn = 13,

        /// <summary>
        /// Restituisce lo Style RadarLine
        /// </summary>
        RadarLine = 14,

        /// <summary>
        /// Restituisce lo Style RangeBar
        /// </summary>
        RangeBar = 15,

        /// <summary>
        /// Restituisce lo Style RangeColumn
        /// </summary>
        RangeColumn = 16,

        /// <summary>
        /// Restituisce lo Style Scatter
        /// </summary>
        Scatter = 17,

        /// <summary>
        /// Restituisce lo Style ScatterLine
        /// </summary>
        ScatterLine = 18,

        /// <summary>
        /// Restituisce lo Style VerticalArea
        /// </summary>
        VerticalArea = 19,

        /// <summary>
        /// Restituisce lo Style VerticalBullet
        /// </summary>
        VerticalBullet = 20,

        /// <summary>
        /// Restituisce lo Style VerticalLine
        /// </summary>
        VerticalLine = 21

    }
}
