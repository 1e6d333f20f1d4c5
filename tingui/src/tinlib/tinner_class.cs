/*
 * Wraps a triangulation held in unmanaged memory in a managed class. The data is a packed array of
 * XYZ points, a tree of triangles whose entries hold three point indexes, and a tree of lines tied
 * to a circular list of bricks. Triangles are read either as index triples or as nine copied
 * coordinates, reached through the same point array that set_point and get_point index directly.
 * The line helpers add or remove an entry in both the line tree and the brick ring together. clear
 * releases every structure, and Dispose reaches it through managed_destructor.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace tinlib
{
    /// <summary>
    /// I need this one to hold traditional member functions!
    /// It should eventually contain all of the memory, recursion and
    /// triangulutioning stuff! While I will code all of it to be ugslily
    /// unsafe, I will also try to package it up in a way that is intuitive
    /// for coders using C#!
    /// </summary>
    public class tinner_class : System.IDisposable {
        public unsafe tinlib.plist_class* points;  /* A list of points. */
        public unsafe tinlib.VectT* sort;
        public unsafe tinlib.VectT* paramv;
        public unsafe tinlib.flexelT* line_tree;
        public unsafe tinlib.brickT* loop_wall;
        /// <summary>
        /// Triangle loops run from 0 to this count minus one, looking each number up in tri_tree.
        /// </summary>
        public uint num_triangles;
        public unsafe tinlib.flexelT* tri_tree;
        public double border_segment_max;
        /// <summary>
        /// Copies the three corner points of triangle "tri_num" into "tri".
        /// </summary>
        public unsafe byte get_triangle_full(full_triT* tri, uint tri_num) {
            int ii, jj;
            byte moveon;
            {
                triT* pHolder = ((triT*)(Module1.flexray_lookup(this.tri_tree, tri_num)));

                if((pHolder!=null))
                {
                    XYZType* cur_point;
                    // Each stored index is an offset in XYZType records, not in doubles, and each
                    // record is copied as three contiguous doubles in x, y, z order.
                    XYZType* base_point = this.points->pt;/* this is just an alias for efficiency*/
                    for(jj = 0; (jj<3); jj++)
                    {
                        cur_point = base_point + pHolder->tri_points[jj];
                        for(ii = 0; ii<3; ii++)
                        {
                            ((double*)(tri))[(jj*3)+ii] = ((double *)(cur_point))[ii];
                        }
                    }
                    moveon = 1;
                }
                else
                {
                    /* users gotta check this for themselves...*/
                    moveon = 0;
                }
            }
            return moveon;
        }
        /// <summary>
        /// Uses the same lookup as get_triangle_full but returns only the point indexes. On 0 the
        /// ref arguments keep their old values, which is why print_triangles checks the result
        /// first.
        /// </summary>
        public unsafe byte get_triangle_indexes(uint tdex, ref uint v0, ref uint v1, ref uint v2) {
            /* retrieves the indecies where the points for triangle "tdex." Now, we can get down to displaying realtime information*/
            {
                byte moveon;
                triT* pHolder = ((triT*)(Module1.flexray_lookup(this.tri_tree, tdex)));
                if((pHolder!=null))
                {
                    v0 = (uint)pHolder->tri_points[0];
                    v1 = (uint)pHolder->tri_points[1];
                    v2 = (uint)pHolder->tri_points[2];
                    moveon = 1;
                }
                else
                {
                    moveon = 0;
                }
                return moveon;
            }
        }
        /// <summary>
        /// Reserves a block the size of plist_class, passes it with new_numpoints to
        /// Module1.plist_create and keeps that call's result as points. If the call throws,
        /// constructed stays false and the finally block hands the block to Module1.delete before
        /// the exception propagates; a null allocation leaves points null.
        /// </summary>
        public unsafe void allocate_points(int new_numpoints) {
            plist_class* new_points;
            plist_class* result;
            bool constructed = false;

            new_points = (plist_class *)Module1.operator_new( (uint)sizeof(plist_class));

            try
            {

                if (new_points != null)
                    result = Module1.plist_create(new_points, new_numpoints);
                else
                    result = null;

                constructed = true;
            }
            finally
            {
                if (!constructed)
                    Module1.delete((void*)new_points);
            }

            points = result;

            return;
        }
        /// <summary>
        /// Has no bounds check: pdex must be below the number of allocated points.
        /// </summary>
        public unsafe void set_point(uint pdex, double xval, double yval, double zval) {
            XYZType * result;
            { result = this.points->pt + pdex;
               (result->x) = xval;
               (result->y) = yval;
               (result->z) = zval;
            }
        }
        /// <summary>
        /// Uses the same record arithmetic and index precondition as set_point.
        /// </summary>
        public unsafe void get_point(uint pdex, ref double xval, ref double yval, ref double zval) {
            XYZType * result;
            { result = this.points->pt + pdex;
               xval = result->x;
               yval = result->y;
               zval = result->z;
            }
        }
        public unsafe uint num_points { get {
            {
                uint count;
                // A null point list counts as empty, so this works before allocation and after
                // clear.
                if((this.points!=null))
                {
                    count = (uint)this.points->max;
                }
                else
                {
                    count = 0;
                }
                return count;
            }
        } }
        /// <summary>
        /// Passes each triangle's three point indexes and a fixed 4 to triangle_draw, expecting
        /// every number below num_triangles to resolve in tri_tree.
        /// </summary>
        public unsafe void draw_triangles() {
            for(uint ii = 0; ii<this.num_triangles; ii++)
            {
                triT* pHolder = ((triT*)(Module1.flexray_lookup(this.tri_tree, ii)));
                Module1.triangle_draw(this.points, pHolder->tri_points[0], pHolder->tri_points[1], pHolder->tri_points[2], 4);
            }
        }
        /// <summary>
        /// Frees the sort vectors, the point list, the brick stack and both trees, each tree with
        /// its own item destroy callback, then zeroes num_triangles so triangle loops see nothing.
        /// </summary>
        public unsafe void clear() {
            { sort = Module1.FreeSortVect(sort);
               paramv = Module1.FreeSortVect(paramv);
               if((points!=null)) { Module1.plist_destroy(points, 1u); points = null;}
               loop_wall = Module1.wall_free(loop_wall);
               if((line_tree!=null)) { Module1.flexray_destroy(line_tree, &Module1.lines_kill); line_tree = null;};
               if((tri_tree!=null)) { Module1.flexray_destroy(tri_tree, &Module1.triangle_free); tri_tree = null;};
               num_triangles = 0;
            }
        }
        /// <summary>
        /// Makes the Delaunay TIN of the points by x and y in place of any earlier one. Open lines
        /// wait in line_tree and the loop_wall ring, each open on its left; each is closed by the
        /// point on that side that subtends the largest angle and lies within max of it. A point at
        /// the place of a lower-numbered one is left out.
        /// </summary>
        public unsafe void generate_tin(double max) {
            uint n = num_points;
            uint ii, jj, seed = 0, mate = 0;
            double best = -1, dist;
            border_segment_max = max;
            if((tri_tree==null)) tri_tree = Module1.flexray_create(); else Module1.flexray_destroy(tri_tree, &Module1.triangle_free);
            if((line_tree==null)) line_tree = Module1.flexray_create(); else Module1.flexray_destroy(line_tree, &Module1.lines_kill);
            if((loop_wall==null))
            { loop_wall = (brickT *)(Module1.operator_new((uint)sizeof(brickT)));
               loop_wall->line = null;
               loop_wall->next = loop_wall;
               loop_wall->prev = loop_wall;
            }
            num_triangles = 0;
            if(n==0) return;
            sort = Module1.CreateSortVect((int)n);
            paramv = Module1.CreateSortVect((int)n);
            for(ii = 0; ii<n; ii++) sort->Vect[ii] = (int)ii;
            Module1.Treesort(sort, points, 0, (int)n-1, 0);
            Module1.plist_blankrefs(points);
            for(ii = 0; ii<n; ii++)
            {
                XYZType* pnt = points->pt + ii;
                Module1.CubeT zone;
                Module1.SetCube(pnt->x, pnt->y, 0, pnt->x, pnt->y, 0, &zone);
                Module1.TraverseZone(sort, points, &zone, paramv);
                for(jj = 0; jj<paramv->sz; jj++) if(paramv->Vect[jj]<ii) pnt->refl = 1;
            }
            /* the first point with another within max, and its nearest: an edge of the TIN, open on both sides */
            for(ii = 0; ii<n && best<0; ii++)
            {
                if(points->pt[ii].refl!=0) continue;
                for(jj = 0; jj<n; jj++)
                {
                    if(jj==ii || points->pt[jj].refl!=0) continue;
                    dist = Module1.Hypot(points->pt[jj].x-points->pt[ii].x, points->pt[jj].y-points->pt[ii].y);
                    if(dist<=max && (best<0 || dist<best)) { best = dist; seed = ii; mate = jj; }
                }
            }
            if(best<0) return;
            PushLine(Module1.line_create(seed, mate, lstateT.open));
            PushLine(Module1.line_create(mate, seed, lstateT.open));
            while(loop_wall->next!=loop_wall)
            {
                lineT* edge;
                triT* tri;
                int apex;
                edge = loop_wall->line;
                PopLine();
                if(edge->state!=lstateT.open) continue;
                apex = find_apex(edge->mate, edge->address);
                if(apex<0) continue;
                tri = (triT*)(Module1.operator_new((uint)sizeof(triT)));
                tri->tri_points[0] = (int)edge->mate;
                tri->tri_points[1] = (int)edge->address;
                tri->tri_points[2] = apex;
                Module1.flexray_insert(tri_tree, num_triangles, tri);
                num_triangles++;
                close_or_push(edge->address, (uint)apex);
                close_or_push((uint)apex, edge->mate);
            }
        }
        /// <summary>
        /// The point left of the line from a to b, within border_segment_max of it, that subtends
        /// the largest angle, or -1. Of points on one circle with a and b, it is the one that fans
        /// the circle's polygon from its lowest-numbered point, so each polygon is split once.
        /// </summary>
        private unsafe int find_apex(uint a, uint b) {
            XYZType* pa = points->pt + a;
            XYZType* pb = points->pt + b;
            XYZType* pc;
            Module1.CubeT zone;
            int ii, cc, nn = 0, apex = -1, low, next_b, next_a;
            double spread, best = 0;
            Module1.SetBox(pa->x, pa->y, pb->x, pb->y, &zone);
            Module1.SortCube(&zone);
            Module1.BorderCube(&zone, border_segment_max);
            Module1.TraverseZone(sort, points, &zone, paramv);
            for(ii = 0; ii<paramv->sz; ii++)
            {
                cc = paramv->Vect[ii];
                pc = points->pt + cc;
                if(pc->refl!=0 || Module1.orient(pa, pb, pc)<=0 || Module1.line_near_point(pa->x, pa->y, pb->x, pb->y, border_segment_max, pc->x, pc->y)==0) continue;
                paramv->Vect[nn++] = cc;
                spread = Module1.AngleSpread(pa->x, pa->y, pc->x, pc->y, pb->x, pb->y);
                /* angles closer than 1e-7 are told apart exactly */
                if(apex<0 || spread>best+1e-7 || (spread>best-1e-7 && Module1.incircle(pa, pb, points->pt+apex, pc)>0)) { apex = cc; best = spread; }
            }
            low = next_b = next_a = apex;
            for(ii = 0; ii<nn; ii++)
            {
                cc = paramv->Vect[ii];
                pc = points->pt + cc;
                if(cc==apex || Module1.incircle(pa, pb, points->pt+apex, pc)!=0) continue;
                if(cc<low) low = cc;
                if(Module1.orient(pa, pc, points->pt+next_b)>0) next_b = cc;
                if(Module1.orient(pb, pc, points->pt+next_a)<0) next_a = cc;
            }
            if(apex<0 || (low<a && low<b)) return low;
            return (a<b) ? next_b : next_a;
        }
        /// <summary>
        /// A new triangle's side from p to q: closes the open line from p to q that waited for this
        /// triangle, or else pushes the line from q to p, open on the other side.
        /// </summary>
        private unsafe void close_or_push(uint p, uint q) {
            linelistT* lines = (linelistT*)(Module1.flexray_lookup(this.line_tree, p));
            for(int ii = 0; lines!=null && ii<lines->max; ii++)
            {
                if(lines->array[ii]->address==q)
                {
                    lines->array[ii]->state = lstateT.closed;
                    Module1.flexray_delete(this.line_tree, lines->array[ii]);
                    return;
                }
            }
            PushLine(Module1.line_create(q, p, lstateT.open));
        }
        /// <summary>
        /// class initer!
        /// </summary>
        public unsafe tinner_class() {
            // tri_tree, num_triangles and border_segment_max are not set here and start at null
            // and zero by default.
            points          = null;
            sort            = null;
            paramv          = null;
            line_tree       = null;
            loop_wall       = null;
        }
        void managed_destructor()
        {
            this.clear();
        }
        /// <summary>
        /// managed wrappers!
        /// </summary>
        private unsafe void PushLine(lineT* newline) {
            Module1.shovel_line(this.line_tree, newline);
            {
                brickT * newbrick;
                { newbrick = (brickT *)Module1.operator_new((uint)sizeof(brickT));
                   newbrick->line = newline;
                }
                { brickT* prev_brick; brickT* next_brick;
                   next_brick = this.loop_wall->next;
                   prev_brick = this.loop_wall;
                   next_brick->prev = newbrick;
                   prev_brick->next = newbrick;
                   newbrick->next = next_brick;
                   newbrick->prev = prev_brick;
                }
                this.loop_wall = newbrick;
                return;
            }
        }
        /// <summary>
        /// Joins the neighbours of the brick at loop_wall, deletes that brick's line from line_tree,
        /// frees the brick and makes the previous brick the new loop_wall.
        /// </summary>
        private unsafe void PopLine() {
            {
               brickT * wall;
               lineT * line;
               wall = this.loop_wall;
               line = wall->line;
               { brickT* next_brick; brickT* prev_brick;
                  next_brick = wall->next;
                  prev_brick = wall->prev;
                  next_brick->prev = prev_brick;
                  prev_brick->next = next_brick;
                  Module1.delete(wall);
                  wall = prev_brick;
               }
               Module1.flexray_delete(this.line_tree, line);
               {
                  this.loop_wall = wall;
               }
            }
        }
        /// <summary>
        /// hide the default destructor
        /// </summary>
        protected virtual void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
            // Unmanaged memory is released only on this path, through clear.
            if(disposing)
            { /* Release all managed resources here*/
               managed_destructor();
            }
        }
        public void Dispose() {
            this.Dispose(true);
            /* Be nice, and let the Garbage Collector know that you don't need your Finalized anymore.*/
            System.GC.SuppressFinalize(this);
        }
    }
}
