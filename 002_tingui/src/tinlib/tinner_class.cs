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
                    XYZType* base_point = ((XYZType*)(this.points->XYZ_holder.doubles_list));/* this is just an alias for efficiency*/
                    for(jj = 0; (jj<3); jj++)
                    {
                        cur_point = ((XYZType*)base_point + pHolder->__overloading.i[jj]);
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
                    v0 = (uint)((uint)(pHolder->__overloading.i[0]));
                    v1 = (uint)((uint)(pHolder->__overloading.i[1]));
                    v2 = (uint)((uint)(pHolder->__overloading.i[2]));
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
        /// Has no bounds check: pdex must be below the number of allocated points.
        /// </summary>
        public unsafe void set_point(uint pdex, double xval, double yval, double zval) {
            XYZType * result;
            { result = (XYZType *)(this.points->XYZ_holder.doubles_list) + pdex;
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
            { result = (XYZType *)(this.points->XYZ_holder.doubles_list) + pdex;
               xval = result->x;
               yval = result->y;
               zval = result->z;
            }
        }
        public unsafe uint get_num_points() {
            {
                uint count;
                // A null point list counts as empty, so this works before allocation and after
                // clear.
                if((this.points!=null))
                {
                    count = (uint)((uint)(this.points->XYZ_holder.count));
                }
                else
                {
                    count = 0;
                }
                return (uint)count;
            }
        }
        /// <summary>
        /// Passes each triangle's three point indexes and a fixed 4 to draw_triangle, expecting
        /// every number below num_triangles to resolve in tri_tree.
        /// </summary>
        public unsafe void draw_triangles() {
            for(uint ii = (uint )0; ii<this.num_triangles; ii++)
            {
                triT* pHolder = ((triT*)(Module1.flexray_lookup(this.tri_tree, ii)));
                Module1.draw_triangle(this.points, pHolder->__overloading.i[0], pHolder->__overloading.i[1], pHolder->__overloading.i[2], 4);
            }
        }
        /// <summary>
        /// Frees the sort vectors, the point list, the brick stack and both trees, each tree with
        /// its own item destroy callback, then zeroes num_triangles so triangle loops see nothing.
        /// </summary>
        public unsafe void clear() {
            { sort = Module1.FreeSortVect(sort);
               paramv = Module1.FreeSortVect(paramv);
               if((points!=null)) { Module1.delete_plist(points, 1u); points = null;}
               loop_wall = Module1.free_stack(loop_wall);
               if((line_tree!=null)) { Module1.flexray_destroy(line_tree, (delegate*<void*, void>)(&Module1.destroy_line_item)); line_tree = null;};
               if((tri_tree!=null)) { Module1.flexray_destroy(tri_tree, (delegate*<void*, void>)(&Module1.destroy_tri_item)); tri_tree = null;};
               num_triangles = (uint )0;
            }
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
                brickT * vox;
                brickT * newbrick;
                { newbrick = (brickT *)(Module1.@new((uint)sizeof(brickT)));
                   newbrick->line = newline;
                }
                vox = this.loop_wall;
                { brickT* vbox; brickT* tbox;
                   tbox = vox->next;
                   vbox = vox;
                   tbox->prev = newbrick;
                   vbox->next = newbrick;
                   newbrick->next = tbox;
                   newbrick->prev = vbox;
                }
                this.loop_wall = vox;
                return;
            }
        }
        /// <summary>
        /// Joins the neighbours of the brick at loop_wall, deletes that brick's line from line_tree
        /// and makes the previous brick the new loop_wall.
        /// </summary>
        private unsafe void PopLine() {
            {
               brickT * wall;
               lineT * tran;
               wall = this.loop_wall;
               tran = wall->line;
               { brickT* cell; brickT* coix;
                  cell = wall->next;
                  coix = wall->prev;
                  cell->prev = coix;
                  coix->next = cell;
                  wall = coix;
               }
               Module1.flexray_delete(this.line_tree, tran);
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
