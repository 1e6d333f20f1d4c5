/*
 * Unmanaged geometry and storage helpers for a Windows Forms program whose entry point runs
 * tin_form. One group is a 256-way, four-level trie that maps 32-bit keys to leaf pointers;
 * shovel_line and flexray_delete use it to group lines under their start point index. Another
 * group handles boxes and frames: it fixes extents, sorts and flips axes, and maps world
 * coordinates to view coordinates and back. There are also angle, orientation and in-circle tests,
 * a kd ordering of point indices with a rectangle query, and brick rings plus resizable line and
 * polygon arrays. All unmanaged memory goes through the imported C runtime routines, and each Min
 * field is reset from its Lowest partner.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;
using tingui;
using tinlib;


unsafe partial class Module1
{
    const double PI = 3.1415926536;
    /// <summary>
    /// Width threshold below which ResetFrame and SetFrame treat a world extent as zero.
    /// </summary>
    const double TINY_64 = 1e-07;
    const double SMALLEST_FLOAT = 1e-200;
    /// <summary>
    /// DIM_X and DIM_W bound the per-axis loops to indices 0, 1 and 2.
    /// </summary>
    const int DIM_X = 0;
    const int DIM_W = 3;

    internal static uint leaframcnt;
    internal static uint ramcnt;
    internal static double FlexMin;
    internal static double FlexLowest;
    internal static int workCount;
    internal static uint workSize;
    internal static double GeomMin;
    internal static double GeomLowest;
    internal static int workFlag;
    internal static sbyte* vertexpnt;
    internal static long randseed;
    internal static double PolyMin;
    internal static double PolyLowest;
    internal static double MinX;
    internal static double LowestX;
    internal static double LowestY;
    internal static double MinY;

    /// <summary>
    /// C runtime routines imported with the C calling convention. The trie, list, point and polygon
    /// code below allocates and frees its memory only through these, so the garbage collector
    /// neither tracks nor moves any of it.
    /// </summary>
    [DllImport("MSVCR80D.dll", EntryPoint = "memset", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void* memset(void* dest, int value, uint count);

    /// <summary>
    /// Returns uninitialized memory; flexray_insert passes the result through memset because empty
    /// trie slots must read as zero.
    /// </summary>
    [DllImport("MSVCR80D.dll", EntryPoint = "??2@YAPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void* operator_new(uint size);

    [DllImport("MSVCR80D.dll", EntryPoint = "realloc", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void* realloc(void* block, uint size);

    [DllImport("MSVCR80D.dll", EntryPoint = "memcpy", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void* memcpy(void* dest, void* src, uint count);

    [DllImport("MSVCR80D.dll", EntryPoint = "getchar", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int getchar();

    [DllImport("MSVCR80D.dll", EntryPoint = "sqrt", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern double sqrt(double x);

    [DllImport("MSVCR80D.dll", EntryPoint = "sin", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern double sin(double x);

    [DllImport("MSVCR80D.dll", EntryPoint = "fabs", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern double fabs(double x);

    [DllImport("MSVCR80D.dll", EntryPoint = "cos", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern double cos(double x);

    [DllImport("MSVCR80D.dll", EntryPoint = "atan", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern double atan(double x);

    [DllImport("MSVCR80D.dll", EntryPoint = "fgets", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern sbyte* fgets(sbyte* buffer, int count, _iobuf* stream);

    [DllImport("MSVCR80D.dll", EntryPoint = "??3@YAXPAX@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void delete(void* block);

    [DllImport("MSVCR80D.dll", EntryPoint = "rand", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int rand();

    [DllImport("MSVCR80D.dll", EntryPoint = "srand", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void srand(uint seed);

    [DllImport("MSVCR80D.dll", EntryPoint = "fclose", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int fclose(_iobuf* stream);

    [DllImport("MSVCR80D.dll", EntryPoint = "fopen", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern _iobuf* fopen(sbyte* filename, sbyte* mode);

    [DllImport("MSVCR80D.dll", EntryPoint = "_time64", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern long _time64(long* time);

    [DllImport("MSVCR80D.dll", EntryPoint = "strstr", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern sbyte* crt_strstr(sbyte* str, sbyte* substr);

    [DllImport("MSVCR80D.dll", EntryPoint = "strcpy", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern sbyte* strcpy(sbyte* dest, sbyte* src);

    [DllImport("MSVCR80D.dll", EntryPoint = "clock", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int clock();

    /// <summary>
    /// Sets FlexLowest to positive infinity; InitFlexMin copies FlexLowest, so call this one first
    /// or FlexMin picks up a stale value.
    /// </summary>
    internal static void InitFlexLowest()
    {
        FlexLowest = double.PositiveInfinity;
    }

    internal static void InitFlexMin()
    {
        FlexMin = FlexLowest;
    }

    internal static void InitRamCount()
    {
        ramcnt = 0;
    }

    internal static void InitLeafRamCount()
    {
        leaframcnt = 0;
    }

    internal static void flexray_leaf_free(void* leaf)
    {
        return;
    }
    
    /// <summary>
    /// Frees every node array below topnode and hands each leaf to leafkill, then marks the root
    /// empty. A root whose sz is 0 is left untouched, and the root itself is not freed.
    /// </summary>
    internal static void flexray_destroy(flexelT *topnode, delegate*<void*, void> leafkill)
    {
	    if(topnode != null && topnode->sz>0)
	    {
		    flexray_free_nodes(topnode->kids, 0, leafkill);
		    topnode->sz=0;
		    topnode->kids=0;
	    }

	return;
}


/// <summary>
/// Follows the key one byte per level, high byte first. For a key whose bytes are 1, 2, 3, 4, it
/// visits slot 1 of the root's array, then slot 2, 3 and 4 of the arrays below. It stops early at
/// any empty slot, so a missing path yields null.
/// </summary>
internal static void *flexray_lookup(flexelT *topnode, uint key)
{
  uint level = 0;
  flexelT *lookloc = topnode;
  while (true)
    {
      nint children = lookloc->kids;
      if (children == 0)
        {
          break;
        }
      // (3 - level) << 3 gives a shift of 24, 16, 8 and then 0, which picks the key's bytes from
      // high to low.
      lookloc = (flexelT *)children + ((key >> ((3 - (int)level) << 3)) & 255);
      level = level + 1;
      if (level >= 4)
        {
          break;
        }
    }
  // After four steps lookloc->kids holds the leaf pointer. After an early stop it is 0, which
  // comes back as null.
  return (void *)lookloc->kids;
}


/* Frees the 256 nodes at node and all below them; at level 4 node is a leaf, handed to leafkill. */
internal static void flexray_free_nodes(nint node, int level, delegate*<void*, void> leafkill)
{
  flexelT *nodes = (flexelT *)node;
  int i;

  if(level == 4)
    {
      leafkill((void *)node);
      return;
    }
  for(i=0; i<256; i++)
    {
      if(nodes[i].kids != 0) flexray_free_nodes(nodes[i].kids, level+1, leafkill);
    }
  delete(nodes);
}


/// <summary>
/// Creates any missing 256-slot arrays along the key's path, zeroed, and stores newleaf in the
/// fourth-level slot. Storing null, as flexray_remove does, clears the slot but leaves the arrays
/// in place.
/// </summary>
internal static void flexray_insert(flexelT *topnode, uint key, void *newleaf)
{
  flexelT *node = topnode;
  uint bytes = (uint)(256*sizeof(flexelT));
  int level;

  for(level=0; level<4; level++)
    {
      if(node->kids == 0)
        {
          node->kids = (nint)memset(operator_new(bytes), 0, bytes);
        }
      node = (flexelT *)node->kids + ((key >> ((3 - level) << 3)) & 255);
    }
  node->kids = (nint)newleaf;
  // sz acts as a non-empty flag; flexray_destroy frees nothing while it is 0.
  topnode->sz = 1;
}


/// <summary>
/// Returns the leaf that was stored under key, or null if there was none, and clears that slot.
/// </summary>
internal static void *flexray_remove(flexelT *topnode, uint key)
{
  void *res = flexray_lookup(topnode, key);

  if(res != null) flexray_insert(topnode, key, null);
  return(res);
}


/// <summary>
/// Removes and returns an existing leaf. If the key was empty it stores newleaf and returns null,
/// so a null result means the key is now set.
/// </summary>
internal static void *flexray_toggle(flexelT *topnode, uint key, void *newleaf)
{
  void *res = null;

  res=flexray_remove(topnode, key);

  if(res == null)
    {
      flexray_insert(topnode, key, newleaf);
    }
  return(res);
}


internal static void flexray_init2(flexelT *topnode)
{
  topnode->sz=0;
  topnode->kids=0;
}


/// <summary>
/// The root is a single flexelT whose kids field points to the first 256-slot array once something
/// is inserted.
/// </summary>
internal static flexelT *flexray_create()
{
  flexelT *topnode;

  topnode = ((flexelT *)operator_new((uint)sizeof(flexelT)));
  topnode->sz=0;
  topnode->kids=0;
  return(topnode);
}


internal static void InitGeomLowest()
{
    GeomLowest = double.PositiveInfinity;
}

internal static void InitGeomMin()
{
    GeomMin = GeomLowest;
}


internal static double Hypot(double Xdif, double Ydif)
{
	 return sqrt(Xdif*Xdif+Ydif*Ydif);
}


/// <summary>
/// Gives the direction of (Xv, Yv) in radians within [0, 2π). Examples: (-1, 1) gives atan(-1)+π =
/// 3π/4, and (1, -1) gives atan(-1)+2π = 7π/4. The zero vector falls into the 3π/2 branch.
/// </summary>
internal static double AngleOf(double Xv, double Yv)
{
	 double ret;

	 if (Xv<0.0)
		{
		 ret=atan(Yv/Xv)+PI;
		}
	 else if (Xv==0.0)
		{
		 if (Yv>0.0) ret=PI/2.0;
		 else ret=3*PI/2.0;
		}
	 else if (Yv<0.0)
		{
		 ret=atan(Yv/Xv)+2*PI;
		}
	 else ret=atan(Yv/Xv);

	 return(ret);
}

/// <summary>
/// Counterclockwise sweep from the ray to (X1,Y1) round to the ray to (X2,Y2), both taken about the
/// vertex, in [0, 2π). For example, Ang1 = 3π/2 and Ang2 = π/2 becomes -π/2 and π/2, giving π.
/// </summary>
internal static double AngleSpread(double X1, double Y1, double XVert, double YVert, double X2, double Y2)
{
	 double  Diff;
	 double Ang1, Ang2;

	 Ang1=AngleOf(X1-XVert, Y1-YVert);
	 Ang2=AngleOf(X2-XVert, Y2-YVert);
	 if (Ang1>Ang2)
		{
		 // The literal is 2π; subtracting it makes Ang1 ≤ Ang2, so the difference is never
		 // negative.
		 Ang1=Ang1-6.283185307178;
		}
	 Diff=Ang2-Ang1;

	 return(Diff);
}

/* Twice the signed area of a, b, c: above 0 when c lies left of the line from a to b. */
internal static double orient(XYZType *a, XYZType *b, XYZType *c)
{
	 return (b->x-a->x)*(c->y-a->y)-(b->y-a->y)*(c->x-a->x);
}

/* Above 0 when d lies inside the circle through a, b, c (counterclockwise), 0 when on it. */
internal static double incircle(XYZType *a, XYZType *b, XYZType *c, XYZType *d)
{
	 double adx=a->x-d->x, ady=a->y-d->y;
	 double bdx=b->x-d->x, bdy=b->y-d->y;
	 double cdx=c->x-d->x, cdy=c->y-d->y;

	 return (adx*adx+ady*ady)*(bdx*cdy-cdx*bdy)+(bdx*bdx+bdy*bdy)*(cdx*ady-adx*cdy)+(cdx*cdx+cdy*cdy)*(adx*bdy-bdx*ady);
}



/// <summary>
/// OriginPt and EndPt are opposite corners, and whd holds EndPt minus OriginPt per axis. whd may be
/// negative unless SortCube has run.
/// </summary>
public struct CubeT
{
	  public fixed double OriginPt[3];
	  public fixed double EndPt[3];
	  public fixed double whd[3];
};





internal static void SetCubeSz(CubeT *Z)
{
	 int Ind;

	 for(Ind=DIM_X; Ind<DIM_W; Ind++)
		{
		 Z->whd[Ind]=Z->EndPt[Ind]-Z->OriginPt[Ind];
		}
}




internal static void SetCube(double x1, double y1, double z1, double x2, double y2, double z2, CubeT *Z)
{
	 Z->OriginPt[0] = x1;
	 Z->OriginPt[1] = y1;
	 Z->OriginPt[2] = z1;
	 Z->EndPt[0] = x2;
	 Z->EndPt[1] = y2;
	 Z->EndPt[2] = z2;
	 SetCubeSz(Z);
}


/// <summary>
/// The loop relies on EndPt directly following OriginPt in the struct. OriginPt+3 is therefore
/// EndPt, and both corners move by the same offset.
/// </summary>
internal static void MoveCube(double movex, double movey, double movez, CubeT *Z)
{
	 int Ind;
	 double *pt;

	 for(Ind=0; Ind<2; Ind++)
		{
		 pt=Z->OriginPt+Ind*3;
		 pt[0]+=movex;
		 pt[1]+=movey;
		 pt[2]+=movez;
		}

	 SetCubeSz(Z);
}




/// <summary>
/// Scales each extent about the box centre. For example, origin 0, end 10 and factor 2 give a
/// centre of 5 and a half-width of 10, so the new span is -5 to 15.
/// </summary>
internal static void ExpandCube(double factor, CubeT *Z)
{
	 int Ind;
	 double Ctr, Half;

	 for(Ind=DIM_X; Ind<DIM_W; Ind++)
		{
		 Ctr=((Z->EndPt[Ind])+(Z->OriginPt[Ind]))/2.0;
		 Half=((Z->whd[Ind])*factor)/2.0;
		 Z->OriginPt[Ind]=Ctr-Half;
		 Z->EndPt[Ind]=Ctr+Half;
		}
	 SetCubeSz(Z);
}


/// <summary>
/// Grows each axis by border on both sides, so each extent gains 2*border; a negative border
/// shrinks it.
/// </summary>
internal static void BorderCube(CubeT *Z, double border)
{
	int Ind;

	for(Ind=DIM_X; Ind<DIM_W; Ind++)
	{
		 Z->OriginPt[Ind]-=border;
		 Z->EndPt[Ind]+=border;
	}
	SetCubeSz(Z);
}

/// <summary>
/// Swaps corners per axis so that OriginPt ≤ EndPt, which leaves every whd value non-negative.
/// </summary>
internal static void SortCube(CubeT *Cube)
{
   double swap;
   int i;

   for(i=0;i<DIM_W; i++)
     {
	  if(Cube->OriginPt[i]>Cube->EndPt[i])
	    {
	     swap=Cube->OriginPt[i];
	     Cube->OriginPt[i]=Cube->EndPt[i];
	     Cube->EndPt[i]=swap;
	    }
	  Cube->whd[i]=Cube->EndPt[i]-Cube->OriginPt[i];
     }
}



/// <summary>
/// Only the x and y extents are refreshed; whd[2] keeps its earlier value.
/// </summary>
internal static void SetBoxWH(CubeT *bx)
{
	 bx->whd[0]=bx->EndPt[0]-bx->OriginPt[0];
	 bx->whd[1]=bx->EndPt[1]-bx->OriginPt[1];
}

internal static void SetBox(double x1, double y1, double x2, double y2, CubeT *bx)
{
	 bx->OriginPt[0] = x1;
	 bx->OriginPt[1] = y1;
	 bx->EndPt[0] = x2;
	 bx->EndPt[1] = y2;
	 SetBoxWH(bx);
}




internal static void FlipCubeDim(CubeT *bx, int dimension)
{
	 double swap;

	 swap=bx->OriginPt[dimension];
	 bx->OriginPt[dimension]=bx->EndPt[dimension];
	 bx->EndPt[dimension]=swap;
	 SetCubeSz(bx);
}


/// <summary>
/// For the first `dimension` axes, flips BBox wherever its extent has the opposite sign to ABox's.
/// Axes where either extent is zero stay as they are, and all three extents are recomputed
/// afterwards.
/// </summary>
internal static void PolarizeND(CubeT *ABox, CubeT *BBox, int dimension)
{
	 int ind;
	 double swap;

	 for(ind=DIM_X; ind<dimension; ind++)
		{
		 swap=(ABox->whd[ind])*(BBox->whd[ind]);
		 if(swap<0)
			{
			 swap=BBox->OriginPt[ind];
			 BBox->OriginPt[ind]=BBox->EndPt[ind];
			 BBox->EndPt[ind]=swap;
			}
		}
	 SetCubeSz(BBox);
}


/// <summary>
/// Reshapes the box to width/height ratio newWdivH while keeping its area, anchored at OriginPt.
/// Example: a 4×4 box with ratio 4 gets newY = sqrt(16/4) = 2 and newX = 8.
/// </summary>
internal static void AreaFit2d(CubeT *Z, double newWdivH)
{
	 double newY, newX;
	 double  oldxydif;

	 oldxydif=Z->whd[0]*Z->whd[1];
	 newY=sqrt(oldxydif/newWdivH);
	 if(newY==0)
		{
		 newY=SMALLEST_FLOAT;
		}
	 newX=oldxydif/newY;

	 Z->EndPt[0]=Z->OriginPt[0]+newX;
	 Z->EndPt[1]=Z->OriginPt[1]+newY;

	 SetCubeSz(Z);
}


/// <summary>
/// The first three arrays have CubeT's layout, holding the world box. offset, EndPt and whd have it
/// again, holding the view box, which is why SetFrame can memcpy a CubeT into each half.
/// </summary>
public struct FrameT
{
	 public fixed double OriginPtCube[3];
	 public fixed double EndPtCube[3];
	 public fixed double whdCube[3];
	 public fixed double offset[3];
	 public fixed double EndPt[3];
	 public fixed double whd[3];
	 public fixed double spread[3];
	 public fixed double OriginPt[3];
};




/// <summary>
/// Maps world x,y into the view. With a world origin of 0 and width 100, and a view offset of 10
/// and width 200, x = 50 becomes 0.5*200+10 = 110; DePrj turns 110 back into 50.
/// </summary>
internal static void Prj(double xloc, double yloc, FrameT *F, double *Outx, double *Outy)
{
     *Outx=((xloc-(F->OriginPtCube[0]))/(F->whdCube[0]))*(F->whd[0])+(F->offset[0]);
     *Outy=((yloc-(F->OriginPtCube[1]))/(F->whdCube[1]))*(F->whd[1])+(F->offset[1]);
}



internal static void DePrj(double xloc, double yloc, FrameT *F, double *Inx, double *Iny)
{
     *Inx=((xloc-(F->offset[0]))/(F->whd[0]))*(F->whdCube[0])+(F->OriginPtCube[0]);
     *Iny=((yloc-(F->offset[1]))/(F->whd[1]))*(F->whdCube[1])+(F->OriginPtCube[1]);
}


/// <summary>
/// Recomputes spread (view size over world size) and OriginPt, so that a view coordinate equals
/// OriginPt + spread*world. With the numbers from Prj, spread is 2 and OriginPt is 10, so 50 maps
/// to 110.
/// </summary>
internal static void ResetFrame(FrameT *Fr)
{
     int Cn; 
     double Wdth;

     for(Cn=DIM_X; Cn<DIM_W; Cn++)
	{
	 Wdth=Fr->whdCube[Cn];
	 // A near-zero world extent is replaced by 1e-200 to avoid dividing by zero; spread then
	 // becomes enormous instead of infinite.
	 if(fabs(Wdth)<=TINY_64)
		{
		 Wdth=SMALLEST_FLOAT;
		}
	 Fr->spread[Cn]=Fr->whd[Cn]/Wdth;
	 Fr->OriginPt[Cn]=(-1.0)*(Fr->spread[Cn])*Fr->OriginPtCube[Cn]+Fr->offset[Cn];
	}
}





internal static void SetFrame(CubeT *Wn, CubeT *Vw, FrameT *Fr)
{
     int Cn;
     double Wdth;

     // The world box fills the first CubeT-sized block of the frame, and the view box fills the
     // block starting at offset.
     memcpy(Fr, Wn, (uint)sizeof(CubeT));
     memcpy(Fr->offset, Vw, (uint)sizeof(CubeT));

     for(Cn=DIM_X; Cn<DIM_W; Cn++)
	{
	 Wdth=Wn->whd[Cn];
	 if(fabs(Wdth)<=TINY_64)
		{
		 Wdth=SMALLEST_FLOAT;
		}
	 Fr->spread[Cn]=Vw->whd[Cn]/Wdth;
	 Fr->OriginPt[Cn]=(-1.0)*(Fr->spread[Cn])*Wn->OriginPt[Cn]+Vw->OriginPt[Cn];
	}
}



/// <summary>
/// Rotates counterclockwise by Angle radians; for example, (1, 0) rotated by π/2 becomes (0, 1).
/// </summary>
internal static void Rotate(double OldX, double OldY, double Angle, double *NewX, double *NewY)
{
	 double XC, YC, S;

	 S=sin(Angle);
	 XC=cos(Angle);
	 *NewX=OldX*XC-OldY*S;
	 *NewY=OldY*XC+OldX*S;
}


/// <summary>
/// Sets refl to zero for all max entries of the point array.
/// </summary>
internal static void plist_blankrefs(plist_class *points)
{
	int i;
	XYZType *array;
    int sz;


	sz = points->max;
	array = points->pt;
	
	for(i=0; i<sz; i++)
	{
      array[i].refl=0;
	}
}


/// <summary>
/// Only clears the count and the pointer, exactly like ResetPList.
/// </summary>
internal static void FreePList(plist_class *Space)
{
	 Space->max=0;
	 Space->pt=(XYZType *)0;
}



/// <summary>
/// Deletes the index array before the struct that points to it, then returns null so the caller can
/// overwrite its pointer.
/// </summary>
internal static VectT *FreeSortVect(VectT *Vec)
{
   if(Vec != null)
   {
      delete(Vec->Vect);
      delete(Vec);
   }
   return (VectT *)0;
}

/// <summary>
/// The sz index slots are left uninitialized.
/// </summary>
internal static VectT *CreateSortVect(int sz)
{
   VectT *Vec = (VectT *)operator_new((uint)sizeof(VectT));

   Vec->sz = sz;
   Vec->Vect = (int *)operator_new((uint)(sz*sizeof(int)));
   return Vec;
}





/// <summary>
/// Reverses the indices in place. For sz 5, it swaps slots 0 and 4 and then 1 and 3, and slot 2
/// stays.
/// </summary>
internal static void FlipSortVect(VectT *Vec)
{
	 int  n;
	 int *indexV;
	 int end, count;
	 int swap;

	 n=Vec->sz/2;
	 indexV=Vec->Vect;
	 end=Vec->sz-1;
	 count=0;
	 while (count<n)
		{
		 swap=indexV[count];
		 indexV[count]=indexV[end];
		 indexV[end]=swap;
		 end--;
		 count++;
		}
}



internal static void QSwapI(int *V, int FirstLoc, int SecondLoc)
{
 int temp;

 temp=V[FirstLoc];
 V[FirstLoc]=V[SecondLoc];
 V[SecondLoc]=temp;
}


/// <summary>
/// SVect must already be ordered by Treesort. outray must have room for up to SVect-&gt;sz indices,
/// and an empty SVect just empties outray.
/// </summary>
internal static void TraverseZone(VectT *SVect, plist_class *PList, CubeT *Zone, VectT *outray)
{
	int SVsz = SVect->sz;
	
	if (SVsz>0)
	{
		Treeverse(SVect, PList, Zone, 0, SVsz-1, 0, outray);
	}
	else outray->sz=0;
}

/* Orders SVect->Vect[lo..hi] as a kd tree: the middle entry splits the rest by x at even depths
   and by y at odd ones, lower values before it and higher after. */
internal static void Treesort(VectT *SVect, plist_class *PList, int lo, int hi, uint depth)
{
	int *V = SVect->Vect;
	int mid = (lo+hi)/2;
	int first = lo, last = hi, store, i;
	double pivot;

	// Each pass moves the middle entry of first..last to last as the pivot, partitions so that
	// smaller coordinates come before it, and keeps only the side holding mid. It repeats until
	// the pivot lands exactly at mid. Entries equal to the pivot end up after it.
	while(first < last)
	{
		QSwapI(V, (first+last)/2, last);
		// Indexing the point as doubles reads x at even depths and y at odd ones, which relies on
		// x and y being the first two doubles in XYZType.
		pivot = ((double *)(PList->pt + V[last]))[depth%2];
		store = first;
		for(i=first; i<last; i++)
		{
			if(((double *)(PList->pt + V[i]))[depth%2] < pivot) QSwapI(V, i, store++);
		}
		QSwapI(V, store, last);
		if(store < mid) first = store+1;
		else if(store > mid) last = store-1;
		else break;
	}
	// Each half is ordered on the other axis. For example, lo 0 and hi 6 split at 3, and the
	// halves 0..2 and 4..6 then split at 1 and 5.
	if(lo < mid) Treesort(SVect, PList, lo, mid-1, depth+1);
	if(mid < hi) Treesort(SVect, PList, mid+1, hi, depth+1);
}

/* Walks the kd tree of Treesort, putting in outray the points inside Zone by x and y; the call
   at depth 0 empties outray first. */
internal static void Treeverse(VectT *SVect, plist_class *PList, CubeT *Zone, int lo, int hi, uint depth, VectT *outray)
{
	int mid = (lo+hi)/2;
	XYZType *pt = PList->pt + SVect->Vect[mid];
	double split = ((double *)pt)[depth%2];

	if(depth == 0) outray->sz = 0;
	// The test is inclusive on every edge and ignores z.
	if(Zone->OriginPt[0]<=pt->x && pt->x<=Zone->EndPt[0] && Zone->OriginPt[1]<=pt->y && pt->y<=Zone->EndPt[1])
	{
		outray->Vect[outray->sz++] = SVect->Vect[mid];
	}
	// The lower half is searched only if Zone reaches down to split on this axis, and the upper
	// half only if it reaches up to it, so subtrees lying wholly outside Zone are skipped.
	if(lo < mid && Zone->OriginPt[depth%2] <= split) Treeverse(SVect, PList, Zone, lo, mid-1, depth+1, outray);
	if(mid < hi && split <= Zone->EndPt[depth%2]) Treeverse(SVect, PList, Zone, mid+1, hi, depth+1, outray);
}

/// <summary>
/// Allocates room for numofsides points without initializing them, and starts both counts at 0.
/// </summary>
internal static void create_blank_poly(polyT *p, int numofsides)
{
    uint sz;

    uint os;

    sz = (uint)numofsides;

    // 268435456 times 16 equals 2^32, so the product fits in uint while xyT is no larger than 16
    // bytes. Larger counts, including negative ones cast to uint, request uint.MaxValue bytes.
    if(sz<268435456)
      os = sz*(uint)sizeof(xyT);
    else
      os = uint.MaxValue;

    p->points = ((xyT *)operator_new(os));
    p->sizeactual = 0;
    p->sizetimes16=0;
}

internal static void realloc_poly(polyT *p, int numofsides)
{
   p->points=((xyT *)realloc(p->points, (uint)(numofsides*sizeof(xyT))));
}


/// <summary>
/// Nulling the pointer means a second call deletes nothing.
/// </summary>
internal static void freepoly(polyT *p)
{
     if(p->points != null)
     {
	     delete(p->points);
	     p->points = null;
     }
     p->sizeactual=0;
     p->sizetimes16=0;
}


internal static void InitPolyLowest()
{
    PolyLowest = double.PositiveInfinity;
}

internal static void InitPolyMin()
{
    PolyMin = PolyLowest;
}


internal static sbyte * strstr(sbyte * _Str,sbyte * _SubStr)
{
    return crt_strstr(_Str,_SubStr);
}


internal static long time(long* _Time)
{
    return _time64(_Time);
}


internal static void ResetPList(plist_class *Space)
{
	Space->max=0;
	Space->pt = (XYZType *)null;
}



/// <summary>
/// Returns 1 for every point; Pt is not read.
/// </summary>
internal static byte PointRegion(XYZType *Pt)
{
   byte result;
   result = 1;
   return(result);
}



/// <summary>
/// mate holds the first point index, which shovel_line and flexray_delete use as the trie key;
/// address holds the second.
/// </summary>
internal static lineT *line_create(uint pdex1, uint pdex2, lstateT state)
{
   lineT *linestruct;
   
   linestruct=((lineT *)operator_new((uint)sizeof(lineT)));
   
   linestruct->address = pdex2;
   linestruct->mate = pdex1;
   linestruct->state = state;
   
   return linestruct;
}

internal static void line_free(lineT *line)
{
   delete(line);
}

/* Adds line to the list of lines that start at its point mate, the leaf of line_tree at that key. */
internal static void shovel_line(flexelT *line_tree, lineT *line)
{
	linelistT *lines = (linelistT *)flexray_lookup(line_tree, line->mate);

	if(lines == null)
	{
		lines = (linelistT *)operator_new((uint)sizeof(linelistT));
		lines->max = 0;
		lines->array = null;
		flexray_insert(line_tree, line->mate, lines);
	}
	// The array grows by one slot, and the new line goes into the last slot.
	linelist_realloc(lines, lines->max+1);
	lines->array[lines->max-1] = line;
}

/* Takes line out of its list in line_tree, if it is there. */
internal static void flexray_delete(flexelT *line_tree, lineT *line)
{
	linelistT *lines = (linelistT *)flexray_lookup(line_tree, line->mate);
	int i;

	for(i=0; lines != null && i<lines->max; i++)
	{
		if(lines->array[i] == line)
		{
			// The last entry takes the removed slot, so list order is not kept; an emptied list
			// stays in the trie.
			lines->array[i] = lines->array[lines->max-1];
			linelist_realloc(lines, lines->max-1);
			return;
		}
	}
}


/// <summary>
/// Walks the brick ring once, starting and ending at loop_wall, so loop_wall must not be null. For
/// each line it takes the endpoints by mate and address and sets color to 1 for closed lines and 2
/// for all others.
/// </summary>
internal static void wall_draw(brickT *loop_wall, plist_class *points, int color)
{
	brickT *vertex;
	lineT *br;
	XYZType *ps, pt1, pt2;
	int i;

	ps = points->pt;
	i = 0;
	vertex = loop_wall;
	do
	{
		br = vertex->line;
		pt1 = ps + br->mate;
		pt2 = ps + br->address;
		if(br->state == lstateT.closed)
		{
			color = 1;
		}
		else
		{
			color = 2;
		}
		vertex = vertex->next;
		i++;
	} while(vertex != loop_wall);
	return;

}

internal static void triangle_draw(plist_class *points, int pdex1, int pdex2, int pdex3, int color)
{
	XYZType *pt1 = points->pt + pdex1;
	XYZType *pt2 = points->pt + pdex2;
	XYZType *pt3 = points->pt + pdex3;

	return;
}


/// <summary>
/// Counts the bricks in the ring by following next back to loop_wall; the result is at least 1.
/// </summary>
internal static uint wall_count(brickT *loop_wall)
{
	int cnt = 0;
	brickT *vertex = loop_wall;

	do
	{
		vertex = vertex->next;
		cnt++;
	} while(vertex != loop_wall);

	return (uint)cnt;
}

/// <summary>
/// Matches the void* signature of flexray_destroy's leafkill, so a tree of line lists can be torn
/// down with it.
/// </summary>
internal static void lines_kill(void *lines)
{
	linelist_free((linelistT *)lines);
	return;
}

internal static void linelist_free(linelistT *lines)
{
	delete(lines->array);
	delete(lines);
}





/// <summary>
/// Resizes the array to exactly nlines slots and records that as max; a newly added slot is
/// uninitialized until the caller fills it.
/// </summary>
internal static void linelist_realloc(linelistT *lines, int nlines)
{
	lines->array = (lineT **)realloc((void *)lines->array, (uint)(nlines*sizeof(lineT *)));
	lines->max = nlines;
}

/// <summary>
/// Has the void* signature of a leafkill and does nothing.
/// </summary>
internal static void triangle_free(void *triangle)
{
}

/// <summary>
/// Returns 1 when the target lies within radius of either endpoint or of the segment between them.
/// For the segment (0,0)-(10,0), target (5,1) and radius 2, both endpoints are about 5.1 away, perp
/// is -1 and along is 0.5, so the result is 1.
/// </summary>
internal static byte line_near_point(double x0, double y0, double x1, double y1, double radius, double xtarg, double ytarg)
{
	byte inside;
	double dx, dy, dist, len, perp, along;

	dx = x0 - xtarg;
	dy = y0 - ytarg;
	dist = sqrt(dx*dx + dy*dy);
	if(dist <= radius)
	{
		inside = 1;
	}
	else
	{
		dx = x1 - xtarg;
		dy = y1 - ytarg;
		dist = sqrt(dx*dx + dy*dy);
		if(dist <= radius)
		{
			inside = 1;
		}
		else
		{
			dx = x1 - x0;
			dy = y1 - y0;
			len = sqrt(dx*dx + dy*dy);
			// Signed perpendicular distance from the target to the infinite line: the cross
			// product of the direction with the offset, divided by the length.
			perp = ((y0 - ytarg)*dx - (x0 - xtarg)*dy)/len;
			if(fabs(perp) <= radius)
			{
				// Equals the dot product of (target - p0) and (p1 - p0), divided by the squared
				// length. Values from 0 to 1 place the foot of the perpendicular on the segment
				// itself.
				along = ((y0 - ytarg)*(y0 - y1) - (x0 - xtarg)*(x1 - x0))/(len*len);
				if(0.0 <= along && along <= 1.0) inside = 1;
				else inside = 0;
			}
			else inside = 0;
		}
	}
	return inside;
}

internal static brickT *wall_free(brickT *loop_wall)
{
	brickT *vertex = loop_wall;
	brickT *ret;

	if(vertex!=null)
	{
	   do
	   {
		   // next is read before the delete, because the brick's memory is gone afterwards.
		   ret=vertex->next;
		   delete(vertex);
		   vertex=ret;
	   } while(vertex != loop_wall);
	}

   ret = (brickT *)null;
   return ret;
}

/// <summary>
/// Frees the point array and clears Space; bit 0 of flag also deletes the Space struct.
/// </summary>
internal static void *plist_destroy(plist_class *Space, uint flag)
{
    delete(Space->pt);
    ResetPList(Space);
    if((flag & 1) != 0) delete(Space);
	return (void *)Space;
}

/// <summary>
/// The caller supplies Space; only the numpoints point slots are allocated, and they are left
/// uninitialized.
/// </summary>
internal static plist_class *plist_create(plist_class *Space, int numpoints)
{
	Space->max = numpoints;
	Space->pt = (XYZType *)operator_new((uint)(numpoints*sizeof(XYZType)));
	return Space;
}

internal static void InitLowestX()
{
   LowestX = double.PositiveInfinity;
}

internal static void InitMinX()
{
   MinX = LowestX;
}

internal static long time64(long* _Time)
{
    return _time64(_Time);
}



/// <summary>
/// Windows Forms needs a single-threaded apartment on the UI thread.
/// </summary>
[STAThreadAttribute]
internal static int Main(string[] args)
{
	Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
        // Blocks in the message loop until the form closes; the process then exits with 0.
        Application.Run(new tin_form());

	return 0;
}



internal static void InitLowestY()
{
   LowestY = double.PositiveInfinity;
}

internal static void InitMinY()
{
   MinY = LowestY;
}

}
