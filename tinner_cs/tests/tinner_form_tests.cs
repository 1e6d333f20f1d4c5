/*
 * xUnit tests that build and show a real tinner_form, click its buttons with PerformClick in the
 * order the form requires, and read its private fields through reflection. They check button
 * enabling, the range of the generated points, the triangle count, that a repeated triangulation
 * is the same, and the printed text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using tinlib;
using tinner_cs;
using Xunit;

/// <summary>
/// tinner_form's three buttons, clicked in their order on a shown window; they run under Xvfb.
/// </summary>
public class tinner_form_tests
{
    /// <summary>
    /// Reads a private instance field by name; a wrong name makes GetField return null and GetValue
    /// throw.
    /// </summary>
    static T field<T>(tinner_form form, string name)
    {
        return (T)typeof(tinner_form).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
    }

    static tinner_form shown_form()
    {
        tinner_form form = new tinner_form();
        // Show and DoEvents create the window and lay it out, so the picture box's client size,
        // which bounds the random points, is set before any click.
        form.Show();
        Application.DoEvents();
        return form;
    }

    [Fact]
    public void generate_points_puts_a_hundred_in_the_picture_box_and_turns_make_tin_on()
    {
        using (tinner_form form = shown_form())
        {
            Button maketin = field<Button>(form, "maketin_button"), print = field<Button>(form, "print_triangles_button");
            Assert.False(maketin.Enabled);
            Assert.False(print.Enabled);

            field<Button>(form, "getpoints_button").PerformClick();
            Rectangle box = field<PictureBox>(form, "plot_box").ClientRectangle;
            List<double[]> xyz = tinner_tests.points(field<tinner_class>(form, "tinner"));

            Assert.True(maketin.Enabled);
            Assert.False(print.Enabled);
            Assert.Equal(100, xyz.Count);
            // x and y must lie inside the box, and z in [0, 1).
            Assert.All(xyz, p => Assert.True(box.Contains((int)p[0], (int)p[1]) && p[2] >= 0 && p[2] < 1));
        }
    }

    [Fact]
    public void make_tin_gives_2n_h_2_triangles_over_the_distinct_points_and_the_same_tin_again()
    {
        using (tinner_form form = shown_form())
        {
            Button maketin = field<Button>(form, "maketin_button"), print = field<Button>(form, "print_triangles_button");
            tinner_class tinner = field<tinner_class>(form, "tinner");
            field<Button>(form, "getpoints_button").PerformClick();
            maketin.PerformClick();
            List<uint[]> tris = tinner_tests.triangles(tinner);

            Assert.True(print.Enabled);
            // The count is compared with what tinner_tests.expected_triangles gives for the stored
            // points.
            Assert.Equal(tinner_tests.expected_triangles(tinner_tests.points(tinner)), tris.Count);
            // A second Make TIN on the same points must give an identical triangle list.
            maketin.PerformClick();
            Assert.Equal(tris, tinner_tests.triangles(tinner));
            field<Button>(form, "getpoints_button").PerformClick();
            Assert.False(print.Enabled);
        }
    }

    [Fact]
    public void print_shows_a_window_of_one_line_per_triangle()
    {
        using (tinner_form form = shown_form())
        {
            string text = null;
            // The Print click blocks in ShowDialog, so this timer ticks inside the dialog's
            // message loop. It copies the text and closes the dialog, and returns early until the
            // dialog is open.
            Timer close = new Timer { Interval = 100 };
            close.Tick += (sender, e) =>
            {
                tinner_form.textform shown = Application.OpenForms.OfType<tinner_form.textform>().FirstOrDefault();
                if (shown == null) return;
                text = shown.tex.Text;
                shown.Close();
            };
            field<Button>(form, "getpoints_button").PerformClick();
            field<Button>(form, "maketin_button").PerformClick();
            close.Start();
            field<Button>(form, "print_triangles_button").PerformClick();
            close.Stop();
            // RemoveEmptyEntries drops the empty piece after the final newline.
            string[] lines = text.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);

            // This holds only if every triangle lookup succeeded, since a failed lookup prints no
            // line.
            Assert.Equal((int)field<tinner_class>(form, "tinner").num_triangles, lines.Length);
            // Three "(x:" groups split a line into four pieces.
            Assert.All(lines, line => Assert.Equal(3, line.Split(new[] { "(x:" }, StringSplitOptions.None).Length - 1));
            Assert.StartsWith("triangle 0: (x:", lines[0]);
        }
    }
}
