/*
 * Windows Forms window with a button that opens a file dialog and a multiline text box that shows
 * triangle output. print_triangles walks a tinner_class's triangle tree directly and writes each
 * triangle's corner coordinates into the text box. generate_random_points fills a freshly
 * allocated point list with pseudo-random test data. convert_string copies a managed string into a
 * caller-supplied ANSI byte buffer, and the dialog's FileOk event is wired to
 * openfile_dialog_FileOk in InitializeComponent.
 */
using System;

using System.ComponentModel;
using System.Drawing;

using tinlib;


namespace tingui;

public partial class tin_form : System.Windows.Forms.Form
{
    private System.Windows.Forms.Button launch_button;
    private System.Windows.Forms.TextBox output_textbox;
    private System.Windows.Forms.OpenFileDialog openfile_dialog;

    /// <summary>
    /// Stays null unless components are added; Dispose only disposes it when non-null.
    /// </summary>
    private System.ComponentModel.Container components = null;


    /// <summary>
    /// If InitializeComponent throws, the partly built form is disposed before the exception is
    /// rethrown.
    /// </summary>
    public tin_form()
    {
        try
        {
            this.InitializeComponent();
        }
        catch
        {
            base.Dispose(true);
            throw;
        }

        return;
    }

    /// <summary>
    /// Converts managed_string to a temporary ANSI copy in unmanaged memory, copies it byte by
    /// byte, including the terminating zero, into unmanaged_string, then frees the temporary copy.
    /// The destination must have room for the string's ANSI length plus one byte.
    /// </summary>
    unsafe public void
    convert_string(
        string managed_string,
        sbyte* unmanaged_string)
    {
        sbyte* source_ptr;
        sbyte* local_pointer;

        sbyte current;

        nint
            pointer_index;

        var ansi_handle = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(managed_string);

        local_pointer = (sbyte*)(void*)(nint)ansi_handle;

        source_ptr = local_pointer;
        // Keeping the distance between the two buffers lets one cursor serve both: each byte read
        // at source_ptr is written at source_ptr + pointer_index, the same offset in the
        // destination.
        pointer_index = (nint)unmanaged_string - (nint)local_pointer;
        do
        {
            current = *source_ptr;

            *((byte*)source_ptr + pointer_index) = (byte)current;

            source_ptr = (sbyte *)((byte*)source_ptr + 1);

        } while (current != 0);

        var y = new IntPtr(local_pointer);
        System.Runtime.InteropServices.Marshal.FreeHGlobal(y);

        return;
    }


    /// <summary>
    /// Builds one line per triangle index from 0 to num_triangles - 1 and replaces the text box
    /// contents with the result. Indexes whose leaf holds no triangle are reported on the console
    /// and skipped.
    /// </summary>
    unsafe public void
    print_triangles(
        tinner_class
            tinner
    )
    {
        var tribuf =
            string.Empty;

        Console.WriteLine("tinner->num_triangles:{0}.", tinner.num_triangles);

        for (uint tdex = 0, tinner_numtris = tinner.num_triangles; tdex < tinner_numtris; tdex++)
        {
            flexelT* layer = tinner.tri_tree;

            // tri_tree is descended through up to four levels of 256-way branching, taking one
            // byte of tdex per level from the most significant down. For example, tdex 258
            // (0x00000102) selects child 0, then 0, 1 and 2. The descent stops early at a node
            // whose kids is null.
            for (int fr = 0; fr < 4; ++fr)
            {
                if (layer->kids == null)
                    break;

                layer = layer->kids + (int)(tdex >> ((3 - fr) * 8) & 255);
            }

            // At the leaf, the kids pointer is reinterpreted as the triT record itself.
            triT* tri = (triT*)(layer->kids);

            if (tri != null)
            {
                int
                    v0 = tri->tri_points[0];

                uint
                    v1 = (uint)tri->tri_points[1];

                uint
                    v2 = (uint)tri->tri_points[2];

                byte*
                    point_bytes;

                XYZType* tri_point;

                double
                    tvert0xval = 0.0,
                    tvert0yval = 0.0,
                    tvert0zval = 0.0;

                double
                    tvert1xval = 0.0,
                    tvert1yval = 0.0,
                    tvert1zval = 0.0;

                double
                    tvert2xval = 0.0,
                    tvert2yval = 0.0,
                    tvert2zval = 0.0;

                // Point records are 32 bytes apart, so vertex index v lies v * 32 bytes into the
                // point array.
                point_bytes = (byte*)tinner.points->points;

                tri_point = (XYZType*)((v0) * 32 + point_bytes);

                tvert0xval = (tri_point->xval);
                tvert0yval = (tri_point->yval);
                tvert0zval = (tri_point->zval);

                tri_point = (XYZType*)((v1) * 32 + point_bytes);

                tvert1xval = (tri_point->xval);
                tvert1yval = (tri_point->yval);
                tvert1zval = (tri_point->zval);

                tri_point = (XYZType*)((v2) * 32 + point_bytes);

                tvert2xval = (tri_point->xval);
                tvert2yval = (tri_point->yval);
                tvert2zval = (tri_point->zval);


                tribuf += string.Format("triangle {0}: ", tdex);
                tribuf += string.Format("(x:{0} y:{1} z:{2}) ", tvert0xval, tvert0yval, tvert0zval);
                tribuf += string.Format("(x:{0} y:{1} z:{2}) ", tvert1xval, tvert1yval, tvert1zval);
                tribuf += string.Format("(x:{0} y:{1} z:{2}) ", tvert2xval, tvert2yval, tvert2zval);
                tribuf += System.Environment.NewLine;

            }
            else
            {
                Console.WriteLine("Error, no triangle at index:%{0}.", tdex);
            }
        }


        output_textbox.Text = tribuf;

        return;
    }


    /// <summary>
    /// Seeds the generator from the current time, allocates numpoints points in tinner and fills
    /// each with random coordinates. x and y fall in 0 to just under 100, and z in 0 to just under
    /// 1.
    /// </summary>
    unsafe public void
    generate_random_points(
        tinner_class
            tinner,
        int numpoints)
    {

        int my_index;

        Module1.srand((uint)Module1._time64(null));

        tinner.allocate_points(numpoints);

        // The loop counts numpoints down to zero while my_index advances by one 32-byte record per
        // point.
        for (my_index = 0; 0 < numpoints; my_index += 32)
        {
            XYZType
                *point;

            double
                tempy,
                tempx,
                tempz;

            int
                randomx,
                randomy,
                randomz;


            randomx = Module1.rand();
            // The remainder caps the value at 12344 for non-negative input, so x tops out at
            // 1234400 / 12345.6, about 99.99; a draw of 6172 gives about 49.99.
            tempx = (randomx % 12345) * 100 / 12345.6;
            randomy = Module1.rand();
            tempy = (randomy % 12345) * 100 / 12345.6;

            randomz = Module1.rand();
            // z omits the factor 100, so it stays below 1.
            tempz = ((randomz % 12345) / 12345.6);


            point = (XYZType*)((byte*)tinner.points->points + my_index);
            point->xval = tempx;
            point->yval = tempy;
            point->zval = tempz;

            numpoints--;
        }
    }

    /// <summary>
    /// base.Dispose runs in finally so the form is torn down even if disposing components throws.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        try
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
        }
        finally
        {
            base.Dispose(disposing);
        }

        return;
    }

    private void InitializeComponent()
    {
        this.launch_button = new System.Windows.Forms.Button();
        this.output_textbox = new System.Windows.Forms.TextBox();
        this.openfile_dialog = new System.Windows.Forms.OpenFileDialog();
        this.SuspendLayout();

        this.launch_button.Dock = System.Windows.Forms.DockStyle.Top;
        this.launch_button.Font = new System.Drawing.Font("Microsoft Sans Serif", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.launch_button.Location = new System.Drawing.Point(0, 0);
        this.launch_button.Name = "launch_button";
        this.launch_button.Size = new System.Drawing.Size(491, 62);
        this.launch_button.TabIndex = 0;
        this.launch_button.Text = "Click here to load your xyz.txt file.";
        this.launch_button.UseVisualStyleBackColor = true;
        this.launch_button.Click += new System.EventHandler(this.launch_button_Click);

        this.output_textbox.Dock = System.Windows.Forms.DockStyle.Fill;
        this.output_textbox.Location = new System.Drawing.Point(0, 62);
        this.output_textbox.Multiline = true;
        this.output_textbox.Name = "output_textbox";
        this.output_textbox.Size = new System.Drawing.Size(491, 447);
        this.output_textbox.TabIndex = 1;

        this.openfile_dialog.FileName = "XYZ.txt";
        this.openfile_dialog.FileOk += new System.ComponentModel.CancelEventHandler(this.openfile_dialog_FileOk);

        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(491, 509);

        this.Controls.Add(this.output_textbox);
        this.Controls.Add(this.launch_button);
        this.Name = "tin_form";
        this.Text = "TIN form";
        this.ResumeLayout(false);
        this.PerformLayout();

        return;
    }

    /// <summary>
    /// Only opens the dialog; a confirmed choice is handled through the FileOk event wired in
    /// InitializeComponent.
    /// </summary>
    private void launch_button_Click(object sender, EventArgs args)
    {
        this.openfile_dialog.ShowDialog(this);

        return;
    }

}
