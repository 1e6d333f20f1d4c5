/*
 * Holds a point list, a triangle index and a ring of line records, all in native memory reached
 * through raw pointers. Points are stored as consecutive XYZType records addressed by index.
 * Triangles live in tri_tree as triT entries holding three point indexes, so the triangle
 * accessors look up a triT and then index into points->points. allocate_points must run before
 * set_point or get_point, since those dereference points without a null check. clear releases the
 * point list and resets the trees and counters, and Dispose(true) calls it.
 */
using System;


namespace tinlib;
public class tinner_class : IDisposable
{
    unsafe public plist_class* points;
    unsafe public VectT* sort;
    unsafe public VectT* paramv;
    unsafe public flexelT* line_tree;
    /// <summary>
    /// Entry node of a circular doubly linked list of brickT nodes; PushLine inserts before it and
    /// PopLine removes it, so it must be non-null before either runs.
    /// </summary>
    unsafe public brickT *loop_wall;

    /// <summary>
    /// Triangle count that the per-index loops walk, from 0 to num_triangles - 1; clear resets it
    /// to zero.
    /// </summary>
    public uint num_triangles;

    unsafe public flexelT* tri_tree;
    public double border_segment_max;


    /// <summary>
    /// Copies the coordinates of triangle tri_num's three corners into tri, which is treated as
    /// three consecutive pointT records, so the caller's buffer must hold all three. Returns 1 on
    /// success, or 0 with tri untouched when the lookup in tri_tree yields null.
    /// </summary>
    unsafe public byte
    get_triangle_full(
        full_triT* tri,
        uint tri_num)
    {
        const int INDEXES_PER_TRIANGLE = 3;
        byte success;

        XYZType* one_point;
        XYZType* points_list;

        triT* indexes = (triT*)Module1.flexray_lookup(tri_tree, tri_num);
        if (indexes != null)
        {
            int icounter;
            full_triT* this_point;

            points_list = points->points;

            icounter = 0;
            this_point = tri;
            do
            {
                // Byte offset is the corner's point index times sizeof(XYZType); for example,
                // index 5 lands five records past the start of the point array.
                one_point = (XYZType*)((indexes->tri_points[icounter]) * sizeof(XYZType) + (byte*)points_list);

                ((pointT*)this_point)->pxval = one_point->xval;
                ((pointT*)this_point)->pyval = one_point->yval;
                ((pointT*)this_point)->pzval = one_point->zval;

                icounter++;
                // Advances the write cursor by one pointT, so corners 0, 1 and 2 fill the buffer
                // in order.
                this_point = (full_triT*)((byte*)this_point + sizeof(pointT));

            } while (icounter < INDEXES_PER_TRIANGLE);

            success = 1;
        }
        else
        {
            success = 0;
        }

        return (success);
    }


    /// <summary>
    /// Returns triangle tdex's three point indexes through v0, v1 and v2 and yields 1, or yields 0
    /// and leaves the ref arguments unchanged when tri_tree has no entry for tdex.
    /// </summary>
    unsafe public byte
    get_triangle_indexes(
        uint tdex,
        ref uint v0,
        ref uint v1,
        ref uint v2)
    {
        triT* tri_ptr;

        byte retval;

        tri_ptr = (triT *)Module1.flexray_lookup(tri_tree, tdex);

        if (tri_ptr != null)
        {
            v0 = (uint)(&(tri_ptr->tri_points[0]))[0];
            v1 = (uint)(&(tri_ptr->tri_points[1]))[0];
            v2 = (uint)(&(tri_ptr->tri_points[2]))[0];

            retval = 1;
        }
        else
        {
            retval = 0;
        }

        return (retval);
    }



    /// <summary>
    /// Overwrites the coordinates of point pdex in place, stepping 32 bytes per point; pdex must be
    /// below the count given to allocate_points, as nothing checks it.
    /// </summary>
    unsafe public void
    set_point(
        uint pdex,
        double xval,
        double yval,
        double zval)
    {
        XYZType* dest;

        dest = (XYZType *)((int)pdex * 32 + (byte*)points->points);

        dest->xval = xval;
        dest->yval = yval;
        dest->zval = zval;
    }

    /// <summary>
    /// Reads point pdex back into the ref arguments; the same unchecked index range as set_point
    /// applies.
    /// </summary>
    unsafe public void
    get_point(
        uint pdex,
        ref double xval,
        ref double yval,
        ref double zval)
    {
        XYZType* src_point;

        src_point = (XYZType *)(pdex * sizeof(XYZType) + (byte*)points->points);

        xval = src_point->xval;
        yval = src_point->yval;
        zval = src_point->zval;
    }


    unsafe public void
    draw_triangles()
    {
        uint
            dex;


        for (dex = 0; dex < (num_triangles); dex++)
        {
            var
                subkid = tri_tree;

            for (var branch = 0; branch < 4; branch++)
            {
                if
                    (subkid->kids == null)
                    break;

                subkid =
                    subkid->kids + (int)(dex >> (3 - branch) * 8 & 0xff);
            }
        }
    }


    /// <summary>
    /// Drops the sort and paramv pointers, releases the point list, and resets line_tree, tri_tree,
    /// loop_wall and num_triangles, leaving the object ready for a new allocate_points call. Each
    /// pointer is nulled after it is handled, so a second call finds nothing left to do.
    /// </summary>
    unsafe public void
    clear()
    {

        plist_class* root;
        flexelT* line_root;
        brickT* circle_node;
        brickT* anchor;

        sort = null;
        paramv = null;

        root = points;

        if (root != null)
        {
            root->numpoints = 0;
            Module1.delete((void*)root->points);
            root->points = (XYZType*)((void*)0);

            Module1.delete((void*)root);

            points = (plist_class*)(void*)0;
        }

        anchor = loop_wall;
        circle_node = anchor;

        if (anchor != null)
        {
            do
            {
                brickT* freed = circle_node;
                circle_node = circle_node->next;
                Module1.delete((void*)freed);
            }
            while ((circle_node == anchor) is not true);
        }

        loop_wall = (brickT*)(void*)0;

        line_root = line_tree;

        if (line_root != null)
        {
            // Only when the root's first byte is nonzero are its kids handed to
            // Module1.flexray_free_nodes, after which both kids and that byte are cleared.
            if (*(byte*)line_root > 0)
            {
                Module1.flexray_free_nodes(line_root->kids, 0, &Module1.lines_kill);
                line_root->kids = null;
                *(byte*)line_root = 0;
            }

            line_tree = (flexelT*)(void*)0;
        }

        {
            var tri_root = tri_tree;

            if (tri_root != null)
            {
                if (*(byte*)tri_root > 0)
                {
                    Module1.flexray_free_nodes(tri_root->kids, 0, &Module1.FreeTriangle);
                    tri_root->kids = (flexelT*)((void*)0);
                    *(byte*)tri_root = 0;
                }

                tri_tree = (flexelT*)(void*)0;
            }

            num_triangles = (uint)(0);

            return;
        }

    }

    unsafe public
        tinner_class()
    {
        points = null;
        sort = null;
        paramv = null;
        line_tree = null;
        loop_wall = null;
    }


    /// <summary>
    /// Releases the native structures only on an explicit Dispose call; with disposing false
    /// nothing happens.
    /// </summary>
    protected virtual void
    Dispose(
        bool disposing)
    {
        if (disposing)
            this.clear();

        return;
    }


    public void
    Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }


    /// <summary>
    /// Passes newline to Module1.shovel_line with line_tree, then wraps it in a new brickT and links
    /// that node just before loop_wall, at the tail of the ring; loop_wall itself stays the head.
    /// </summary>
    unsafe void PushLine(lineT* newline)
    {
        Module1.shovel_line(this.line_tree, newline);

        var newbrick = (brickT*)Module1.OperatorNew( (uint)sizeof(brickT));
        newbrick->line = newline;

        var head = this.loop_wall;
        var tail = head->prev;
        tail->next = newbrick;

        head->prev = newbrick;
        newbrick->prev = tail;
        newbrick->next = head;
        this.loop_wall = head;

        return;
    }


    /// <summary>
    /// Unlinks the head node loop_wall from the ring, passes its line to Module1.flexray_delete with
    /// line_tree, frees the node and makes the following node the new head, or null if it was the
    /// only one.
    /// </summary>
    unsafe void PopLine()
    {
        brickT*
            next_brick;
        brickT*
            prev_brick;

        var
            brick_wall = this.loop_wall;
        var
            line = brick_wall->line;

        prev_brick = brick_wall->prev;
        next_brick = brick_wall->next;

        prev_brick->next = next_brick;
        next_brick->prev = prev_brick;
        Module1.flexray_delete(this.line_tree, line);
        Module1.delete((void*)brick_wall);
        this.loop_wall = (next_brick == brick_wall) ? null : next_brick;

        return;
    }
}
