/*
 * The native records that tinner_class and Module1 reach through pointers. A point record is 32
 * bytes; a line is 12 bytes, as line_create allocates it.
 */
namespace tinlib
{
    /// <summary>
    /// One point: x, y, z and a reference mark that plist_blankrefs clears.
    /// </summary>
    public struct XYZType
    {
        public double x, y, z;
        public int refl;
    }

    /// <summary>
    /// A list of max points held in the array pt.
    /// </summary>
    public unsafe struct plist_class
    {
        public int max;
        public XYZType* pt;
    }

    /// <summary>
    /// A vector of sz point indexes.
    /// </summary>
    public unsafe struct VectT
    {
        public int sz;
        public int* Vect;
    }

    /// <summary>
    /// A node of the 4-level, 256-way tree keyed by the bytes of a uint. kids points to the
    /// next level's 256 nodes, or in the last level to the leaf; sz is nonzero while the tree
    /// below a top node holds anything.
    /// </summary>
    public struct flexelT
    {
        public byte sz;
        public nint kids;
    }

    /// <summary>
    /// A state of a directed line: open while the side on its left awaits a triangle.
    /// </summary>
    public enum lstateT
    {
        open = 1,
        closed = 2
    }

    /// <summary>
    /// A line from point mate to point address.
    /// </summary>
    public struct lineT
    {
        public uint address;
        public uint mate;
        public lstateT state;
    }

    /// <summary>
    /// A brick of the ring of open lines.
    /// </summary>
    public unsafe struct brickT
    {
        public lineT* line;
        public brickT* next;
        public brickT* prev;
    }

    /// <summary>
    /// The max lines that start at one point.
    /// </summary>
    public unsafe struct linelistT
    {
        public int max;
        public lineT** array;
    }

    /// <summary>
    /// A triangle: three point indexes in counterclockwise order.
    /// </summary>
    public unsafe struct triT
    {
        public fixed int tri_points[3];
    }

    /// <summary>
    /// A triangle's three corners as x, y, z each.
    /// </summary>
    public unsafe struct full_triT
    {
        public fixed double xyz[9];
    }

    public struct xyT
    {
        public double x, y;
    }

    public unsafe struct polyT
    {
        public int sizeactual;
        public xyT* points;
        public sbyte sizetimes16;
    }

    /// <summary>
    /// The C runtime's FILE, only ever held by pointer.
    /// </summary>
    public struct _iobuf
    {
    }
}
