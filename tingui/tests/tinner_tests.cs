/*
 * Builds TINs from small point sets and checks them against triangle counts, orientation and the
 * empty-circle rule. Each point's z is set to its index, so copied corners can be traced back.
 * tin_of runs every build on a background thread with a time limit, and the helpers read triangles
 * and points back through the public readers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using tinlib;
using Xunit;

/// <summary>
/// tinner_class as the windows drive it: allocate_points, set_point, generate_tin, then the
/// triangle readers.
/// </summary>
public unsafe class tinner_tests
{
    static tinner_class tin_of(double[,] xy, double max = 1e6)
    {
        tinner_class tinner = new tinner_class();
        tinner.allocate_points(xy.GetLength(0));
        for (int ii = 0; ii < xy.GetLength(0); ii++) tinner.set_point((uint)ii, xy[ii, 0], xy[ii, 1], ii);
        // A build that never returns fails the join after ten seconds instead of stalling the run,
        // and IsBackground keeps that thread from holding the process open.
        System.Threading.Thread build = new System.Threading.Thread(() => tinner.generate_tin(max)) { IsBackground = true };
        build.Start();
        Assert.True(build.Join(10000), "generate_tin runs on");
        return tinner;
    }

    public static List<uint[]> triangles(tinner_class tinner)
    {
        List<uint[]> tris = new List<uint[]>();
        uint v0 = 0, v1 = 0, v2 = 0;
        for (uint ii = 0; ii < tinner.num_triangles; ii++)
        {
            // Every number below num_triangles must resolve, so a gap in tri_tree fails here.
            Assert.Equal(1, tinner.get_triangle_indexes(ii, ref v0, ref v1, ref v2));
            tris.Add(new[] { v0, v1, v2 });
        }
        return tris;
    }

    public static List<double[]> points(tinner_class tinner)
    {
        List<double[]> xyz = new List<double[]>();
        for (uint ii = 0; ii < tinner.num_points; ii++)
        {
            double x = 0, y = 0, z = 0;
            tinner.get_point(ii, ref x, ref y, ref z);
            xyz.Add(new[] { x, y, z });
        }
        return xyz;
    }

    /// <summary>
    /// 2n-h-2: the triangles of a TIN over the n distinct x/y of xyz, h of them on the hull.
    /// </summary>
    public static int expected_triangles(List<double[]> xyz)
    {
        List<double[]> distinct = xyz.GroupBy(p => (p[0], p[1])).Select(g => g.First()).ToList();
        Func<double[], double[], double[], double> orient = (a, b, c) => (b[0] - a[0]) * (c[1] - a[1]) - (b[1] - a[1]) * (c[0] - a[0]);
        // A point p counts when some q has every point to the left of or on the line from p to q.
        // Points lying along a hull edge therefore count as well as the corners.
        int hull = distinct.Count(p => distinct.Any(q => q != p && distinct.All(r => orient(p, q, r) >= 0)));
        return 2 * distinct.Count - hull - 2;
    }

    static double orient(double[,] xy, uint a, uint b, uint c)
    {
        return (xy[b, 0] - xy[a, 0]) * (xy[c, 1] - xy[a, 1]) - (xy[b, 1] - xy[a, 1]) * (xy[c, 0] - xy[a, 0]);
    }

    static double[,] grid(int side, double offset)
    {
        double[,] xy = new double[side * side, 2];
        // The grid is row-major: for side 3, index 4 lands at (1,1) plus offset.
        for (int ii = 0; ii < side * side; ii++) { xy[ii, 0] = offset + ii % side; xy[ii, 1] = offset + ii / side; }
        return xy;
    }

    [Fact]
    public void four_points_take_the_short_diagonal_with_z()
    {
        tinner_class tinner = tin_of(new double[,] { { 0, 0 }, { 5, -1 }, { 10, 0 }, { 5, 1 } });
        full_triT full;

        Assert.Equal(2u, tinner.num_triangles);
        foreach (uint[] tri in triangles(tinner)) Assert.Contains(1u, tri);
        foreach (uint[] tri in triangles(tinner)) Assert.Contains(3u, tri);
        Assert.Equal(1, tinner.get_triangle_full(&full, 0));
        // An x of 0 or 10 picks point 0 or 2; otherwise a y below 0 picks point 1. So each copied
        // z must equal that point's index.
        for (int jj = 0; jj < 3; jj++) Assert.Equal(full.xyz[3 * jj] == 0 ? 0 : full.xyz[3 * jj] == 10 ? 2 : full.xyz[3 * jj + 1] < 0 ? 1 : 3, full.xyz[3 * jj + 2]);
    }

    [Fact]
    public void grid_of_3x3_gives_8_unit_triangles()
    {
        double[,] xy = grid(3, 0);
        List<uint[]> tris = triangles(tin_of(xy));

        Assert.Equal(8, tris.Count);
        // An orient of exactly 1 is a counterclockwise triangle of area one half. The 3x3 grid has
        // 8 hull points, so 2*9-8-2 = 8 such triangles fill it.
        foreach (uint[] tri in tris) Assert.Equal(1, orient(xy, tri[0], tri[1], tri[2]));
    }

    [Fact]
    public void random_points_with_a_duplicate_give_the_delaunay_tin_again_and_again()
    {
        Random rand = new Random(7);
        double[,] xy = new double[100, 2];
        // Integer coordinates on a 16 by 10 lattice give many collinear and cocircular points.
        for (int ii = 0; ii < 100; ii++) { xy[ii, 0] = rand.Next(0, 16); xy[ii, 1] = rand.Next(0, 10); }
        xy[99, 0] = xy[3, 0]; xy[99, 1] = xy[3, 1];
        tinner_class tinner = tin_of(xy);
        List<uint[]> tris = triangles(tinner);
        List<uint> distinct = Enumerable.Range(0, 100).Select(ii => (uint)ii)
            .GroupBy(ii => (xy[ii, 0], xy[ii, 1])).Select(g => g.First()).ToList();

        Assert.Equal(expected_triangles(points(tinner)), tris.Count);
        foreach (uint[] tri in tris)
        {
            Assert.True(orient(xy, tri[0], tri[1], tri[2]) > 0);
            foreach (uint d in distinct)
            {
                double adx = xy[tri[0], 0] - xy[d, 0], ady = xy[tri[0], 1] - xy[d, 1];
                double bdx = xy[tri[1], 0] - xy[d, 0], bdy = xy[tri[1], 1] - xy[d, 1];
                double cdx = xy[tri[2], 0] - xy[d, 0], cdy = xy[tri[2], 1] - xy[d, 1];
                // For a counterclockwise triangle this determinant is positive only when d lies
                // strictly inside the circumcircle, so requiring at most 0 is the Delaunay rule.
                // The corners themselves give 0.
                Assert.True((adx * adx + ady * ady) * (bdx * cdy - cdx * bdy) + (bdx * bdx + bdy * bdy) * (cdx * ady - adx * cdy) + (cdx * cdx + cdy * cdy) * (adx * bdy - bdx * ady) <= 0);
            }
        }
        // A second build on the same points must give the same triangles in the same order.
        tinner.generate_tin(1e6);
        Assert.Equal(tris, triangles(tinner));
    }

    [Fact]
    public void fewer_than_three_distinct_or_collinear_points_give_no_triangle()
    {
        Assert.Equal(0u, tin_of(new double[,] { }).num_triangles);
        // Two places each given twice, and then four collinear points, leave no point off the seed
        // line, so no triangle forms.
        Assert.Equal(0u, tin_of(new double[,] { { 1, 1 }, { 2, 2 }, { 1, 1 }, { 2, 2 } }).num_triangles);
        Assert.Equal(0u, tin_of(new double[,] { { 0, 0 }, { 3, 3 }, { 1, 1 }, { 2, 2 } }).num_triangles);
    }

    [Fact]
    public void a_small_max_leaves_a_far_point_out()
    {
        double[,] xy = new double[10, 2];
        xy[0, 0] = 100; xy[0, 1] = 100;
        for (int ii = 1; ii < 10; ii++) { xy[ii, 0] = (ii - 1) % 3; xy[ii, 1] = (ii - 1) / 3; }
        List<uint[]> tris = triangles(tin_of(xy, 3));

        // With max 3, the point at (100,100) is left out, which leaves the grid's 8 triangles.
        // With the default max, the hull has four corners plus (1,0) and (0,1) on its edges, so
        // there are 2*10-6-2 = 12 triangles.
        Assert.Equal(8, tris.Count);
        Assert.DoesNotContain(tris, tri => tri.Contains(0u));
        Assert.Equal(12u, tin_of(xy).num_triangles);
    }

    [Fact]
    public void clear_then_a_second_tin_on_new_points()
    {
        tinner_class tinner = tin_of(grid(3, 0));
        double[,] xy = grid(20, 5);
        double x = 0, y = 0, z = 0;

        tinner.clear();
        Assert.Equal(0u, tinner.num_triangles);
        Assert.Equal(0u, tinner.num_points);
        tinner.allocate_points(400);
        for (int ii = 0; ii < 400; ii++) tinner.set_point((uint)ii, xy[ii, 0], xy[ii, 1], -ii);
        tinner.generate_tin(1e6);
        // A 20 by 20 grid has 4*19 = 76 hull points, so 2*400-76-2 = 722.
        Assert.Equal(2u * 400 - 76 - 2, tinner.num_triangles);
        tinner.get_point(399, ref x, ref y, ref z);
        // Index 399 is the last grid point, at 5+19 = 24 in both x and y, with a z of -399.
        Assert.Equal(new[] { 24.0, 24, -399 }, new[] { x, y, z });
        foreach (uint[] tri in triangles(tinner)) Assert.Equal(1, orient(xy, tri[0], tri[1], tri[2]));
    }

    [Fact]
    public void no_triangle_past_the_last()
    {
        tinner_class tinner = tin_of(grid(3, 0));
        uint v0 = 7, v1 = 7, v2 = 7;

        // The 3x3 grid has triangles 0 to 7, so 8 misses and the ref values stay 7.
        Assert.Equal(0, tinner.get_triangle_indexes(8, ref v0, ref v1, ref v2));
        Assert.Equal(new uint[] { 7, 7, 7 }, new[] { v0, v1, v2 });
    }
}
