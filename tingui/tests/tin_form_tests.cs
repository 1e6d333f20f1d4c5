/*
 * Drives tin_form through reflection: a private field reader reaches the dialog and the text box,
 * and the FileOk handler is invoked directly, so no dialog is shown. Each test splits the box's
 * text into lines and checks them against triangle counts that follow from the points.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using tingui;
using tinlib;
using Xunit;

/// <summary>
/// tin_form's own paths: the file dialog's FileOk, and random points listed by print_triangles.
/// These make a window, so they run under Xvfb.
/// </summary>
public class tin_form_tests
{
    static object field(tin_form form, string name)
    {
        return typeof(tin_form).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
    }

    [Fact]
    public void file_ok_lists_the_tin_of_the_file_passing_over_its_header()
    {
        string path = Path.GetTempFileName();
        // The header splits into three words that fail to parse, so it is passed over. The five
        // points mix spaces, tabs, commas and a CRLF ending, and (2,1) is the only one inside the
        // hull.
        File.WriteAllText(path, "x,y,z\n0 0 1.5\n4\t0\t2\n4,3,2.5\n0 3 3\r\n2 1 4\n");
        using (tin_form form = new tin_form())
        {
            ((OpenFileDialog)field(form, "openfile_dialog")).FileName = path;
            typeof(tin_form).GetMethod("openfile_dialog_FileOk", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { form, new CancelEventArgs() });
            string[] lines = ((TextBox)field(form, "output_textbox")).Text.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);

            // Five points with four on the hull give 2*5-4-2 = 4 triangles, and each one must use
            // the interior point (2,1).
            Assert.Equal(4, lines.Length);
            Assert.All(lines, line => Assert.Contains("(x:2 y:1 z:4)", line));
            Assert.Contains(lines, line => line.Contains("(x:0 y:0 z:1.5)") && line.Contains("(x:4 y:0 z:2)"));
        }
        File.Delete(path);
    }

    [Fact]
    public void random_points_make_a_tin_that_print_triangles_lists()
    {
        using (tin_form form = new tin_form())
        using (tinner_class tinner = new tinner_class())
        {
            form.generate_random_points(tinner, 50);
            tinner.generate_tin(1e6);
            form.print_triangles(tinner);
            string[] lines = ((TextBox)field(form, "output_textbox")).Text.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);

            Assert.Equal(50u, tinner.num_points);
            Assert.True(tinner.num_triangles > 0);
            // print_triangles drops any triangle whose lookup fails, so equal counts show that
            // every number below num_triangles resolved.
            Assert.Equal((int)tinner.num_triangles, lines.Length);
            Assert.StartsWith("triangle 0: (x:", lines[0]);
        }
    }
}
