/*
 * Shows a window with a button that opens a point-file picker and a multiline box that lists
 * triangles. Each triangle's text is built by asking tinner_class for its point indexes, then for
 * each point's coordinates. Random test points come from the C runtime generator seeded from the
 * clock and are written straight into the points tinner_class allocates.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using tinlib;

namespace tingui
{
    public partial class tin_form : System.Windows.Forms.Form {
      private System.Windows.Forms.Button launch_button;
      private System.Windows.Forms.TextBox output_textbox;
      private System.Windows.Forms.OpenFileDialog openfile_dialog;
      private System.ComponentModel.Container components = null;
      public tin_form() {
      InitializeComponent();
      }
      /// <summary>
      /// Copies through a temporary unmanaged ANSI string that is freed after strcpy, so
      /// unmanaged_string must have room for the whole string plus its terminator.
      /// </summary>
      public unsafe void convert_string(string managed_string, sbyte* unmanaged_string) {
      { IntPtr ptr;
          ptr = Marshal.StringToHGlobalAnsi(managed_string);
          Module1.strcpy(unmanaged_string, (sbyte *)ptr);
          Marshal.FreeHGlobal(ptr);
         }
      }
      public void print_triangles(tinner_class tinner) {
      { 
         Double x1 = 0, y1 = 0, z1 = 0, x2 = 0, y2 = 0, z2 = 0, x3 = 0, y3 = 0, z3 = 0;
         uint v0 = 0, v1 = 0, v2 = 0; string s = string.Empty;
         Console.WriteLine("tinner->num_triangles:{0}.", tinner.num_triangles);
         // A triangle whose lookup fails is reported on the console and left out of the text, so
         // the box can list fewer lines than num_triangles.
         for(uint ii = 0; ii<tinner.num_triangles; ii++){
            if(tinner.get_triangle_indexes(ii, ref v0, ref v1, ref v2) != 0){
               tinner.get_point(v0, ref x1, ref y1, ref z1);
               tinner.get_point(v1, ref x2, ref y2, ref z2);
               tinner.get_point(v2, ref x3, ref y3, ref z3);
               s = s+string.Format("triangle {0}: ", ii);
               s = s+string.Format("(x:{0} y:{1} z:{2}) ", x1, y1, z1);
               s = s+string.Format("(x:{0} y:{1} z:{2}) ", x2, y2, z2);
               s = s+string.Format("(x:{0} y:{1} z:{2}) ", x3, y3, z3);
               s = s + Environment.NewLine;
         }
            else{
               Console.WriteLine("Error, no triangle at index:%{0}.", ii);
            }
         }
         // Replaces the box's whole contents in one assignment.
         this.output_textbox.Text = s;
         return;
         }
      }
      public unsafe void generate_random_points(tinner_class tinner, int numpoints) {
      { 
         long seed = Module1.time(null);
         int ii; double zk;double yk;double xk;
         // Seeding from the clock gives each run a different point set.
         Module1.srand((uint)seed);
         // The list must hold numpoints entries before set_point writes indexes 0 to numpoints-1.
         tinner.allocate_points(numpoints);
         // rand()%12345 gives 0 to 12344, and dividing by 12345.6 gives a fraction below 1. x and
         // y are scaled by 100, so a draw of 6172 gives about 49.99, while z stays between 0 and
         // just under 1.
         for(ii = 0; ii<numpoints; ii++){xk = (100*(Module1.rand()%12345)/12345.6 );
          yk = (100*(Module1.rand()%12345)/12345.6 );
          zk = (0+(Module1.rand()%12345)/12345.6 );
          tinner.set_point((uint)ii, xk, yk, zk);
         }
         return;}
      }
      protected override void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
         if(disposing){
         try {
         if((this.components!=null)){
            if((components is IDisposable)) components.Dispose();
         }
         }
         finally {
         base.Dispose(true);
         }
         }
         else {
         base.Dispose(false);
         }
      }
      void InitializeComponent() {
      { 
         this.launch_button = new System.Windows.Forms.Button();
         this.output_textbox = new System.Windows.Forms.TextBox();
         this.openfile_dialog = new System.Windows.Forms.OpenFileDialog();
         this.SuspendLayout();
         this.launch_button.Dock = System.Windows.Forms.DockStyle.Top;
         this.launch_button.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.0f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((Byte)(0)));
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
         this.AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.ClientSize = new System.Drawing.Size(491, 509);
         this.Controls.Add(this.output_textbox);
         this.Controls.Add(this.launch_button);
         this.Name = "tin_form";
         this.Text = "TIN form";
         this.ResumeLayout(false);
         this.PerformLayout();
      }
      }

      /// <summary>
      /// Only shows the dialog; the chosen file goes to the FileOk handler wired up in
      /// InitializeComponent.
      /// </summary>
      private void launch_button_Click(System.Object sender, System.EventArgs e) {
      { 
         this.openfile_dialog.ShowDialog(this);
      }
      }

      /// <summary>
      /// Reads the chosen file through the C runtime, a point x y z a line with spaces, tabs or
      /// commas between; a line that holds no three numbers, such as a header, is passed over.
      /// The TIN of those points is listed in the box.
      /// </summary>
      private unsafe void openfile_dialog_FileOk(System.Object sender, System.ComponentModel.CancelEventArgs e) {
      { 
         sbyte* filename = stackalloc sbyte[this.openfile_dialog.FileName.Length*4+1];
         sbyte* mode = stackalloc sbyte[2];
         sbyte* line = stackalloc sbyte[1024];
         _iobuf* file;
         double x, y, z;
         System.Globalization.CultureInfo invariant = System.Globalization.CultureInfo.InvariantCulture;
         System.Collections.Generic.List<double> xyz = new System.Collections.Generic.List<double>();
         tinner_class tinner = new tinner_class();
         convert_string(this.openfile_dialog.FileName, filename);
         convert_string("r", mode);
         file = Module1.fopen(filename, mode);
         if(file==null) return;
         while(Module1.fgets(line, 1024, file)!=null){
            string[] words = new string(line).Split(new char[] {' ', '\t', ',', '\r', '\n'}, StringSplitOptions.RemoveEmptyEntries);
            if(words.Length>=3 && double.TryParse(words[0], System.Globalization.NumberStyles.Float, invariant, out x)
               && double.TryParse(words[1], System.Globalization.NumberStyles.Float, invariant, out y)
               && double.TryParse(words[2], System.Globalization.NumberStyles.Float, invariant, out z)){
               xyz.Add(x); xyz.Add(y); xyz.Add(z);
            }
         }
         Module1.fclose(file);
         tinner.allocate_points(xyz.Count/3);
         for(int ii = 0; ii<xyz.Count/3; ii++) tinner.set_point((uint)ii, xyz[3*ii], xyz[3*ii+1], xyz[3*ii+2]);
         tinner.generate_tin(1e6);
         print_triangles(tinner);
         tinner.Dispose();
      }
      }
   }
}
