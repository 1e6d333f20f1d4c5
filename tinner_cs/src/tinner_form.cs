/*
 * Windows form that fills a tinner_class with 100 random points spread over the picture box, asks
 * it to triangulate them, draws the points and triangle edges, and can show the triangles as text
 * in a dialog. The buttons are enabled in a fixed order: Generate Points turns Make TIN on and
 * Print off, and Make TIN turns Print on. Every repaint reads points and triangles back from
 * tinner through get_point and get_triangle_indexes, so the form keeps no copy of them. tinner
 * lives as long as the form and is disposed when the form's Disposed event fires.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using tinlib;


namespace tinner_cs
{
	public class tinner_form : Form
	{
		#region "base :  Windows Form Designer generated code "

		private System.Windows.Forms.SplitContainer main_splitcontainer;
		private System.Windows.Forms.PictureBox plot_box;
		private System.Windows.Forms.Button getpoints_button;
		private System.Windows.Forms.Button maketin_button;
		private System.Windows.Forms.Button print_triangles_button;
		private tinner_class tinner;

		public tinner_form()
		{
			//This call is required by the Windows Form Designer.
			InitializeComponent();
			// Make TIN needs points and Print needs triangles, so both stay off until Generate
			// Points has been clicked.
			print_triangles_button.Enabled=false;
			maketin_button.Enabled=false;
			
			//initialize the tinner object
			tinner = new tinner_class();
			
			// The handler ties the release of tinner to the disposal of this form.
			this.Disposed+=new EventHandler(tinner_form_Disposed);
		}
		
		
		
		private void tinner_form_Disposed(object sender, System.EventArgs e)
		{
			tinner.Dispose();
		}


		
		
		//Form overrides dispose to clean up the component list.
		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		//NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.  
		//Do not modify it using the code editor.
		private void InitializeComponent()
		{
			this.main_splitcontainer = new System.Windows.Forms.SplitContainer();
			this.maketin_button = new System.Windows.Forms.Button();
			this.getpoints_button = new System.Windows.Forms.Button();
			this.plot_box = new System.Windows.Forms.PictureBox();
			this.print_triangles_button = new System.Windows.Forms.Button();
			this.main_splitcontainer.Panel1.SuspendLayout();
			this.main_splitcontainer.Panel2.SuspendLayout();
			this.main_splitcontainer.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.plot_box)).BeginInit();
			this.SuspendLayout();
			// 
			// main_splitcontainer
			// 
			this.main_splitcontainer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.main_splitcontainer.Location = new System.Drawing.Point(0, 0);
			this.main_splitcontainer.Name = "main_splitcontainer";
			this.main_splitcontainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
			// 
			// main_splitcontainer.Panel1
			// 
			this.main_splitcontainer.Panel1.Controls.Add(this.print_triangles_button);
			this.main_splitcontainer.Panel1.Controls.Add(this.maketin_button);
			this.main_splitcontainer.Panel1.Controls.Add(this.getpoints_button);
			// 
			// main_splitcontainer.Panel2
			// 
			this.main_splitcontainer.Panel2.Controls.Add(this.plot_box);
			this.main_splitcontainer.Size = new System.Drawing.Size(463, 354);
			this.main_splitcontainer.SplitterDistance = 52;
			this.main_splitcontainer.TabIndex = 0;
			// 
			// maketin_button
			// 
			this.maketin_button.Location = new System.Drawing.Point(169, 14);
			this.maketin_button.Name = "maketin_button";
			this.maketin_button.Size = new System.Drawing.Size(108, 29);
			this.maketin_button.TabIndex = 1;
			this.maketin_button.Text = "Make TIN";
			this.maketin_button.UseVisualStyleBackColor = true;
			this.maketin_button.Click += new System.EventHandler(this.maketin_button_Click);
			// 
			// getpoints_button
			// 
			this.getpoints_button.Location = new System.Drawing.Point(0, 12);
			this.getpoints_button.Name = "getpoints_button";
			this.getpoints_button.Size = new System.Drawing.Size(95, 33);
			this.getpoints_button.TabIndex = 0;
			this.getpoints_button.Text = "Generate Points";
			this.getpoints_button.UseVisualStyleBackColor = true;
			this.getpoints_button.Click += new System.EventHandler(this.getpoints_button_Click);
			// 
			// plot_box
			// 
			this.plot_box.Dock = System.Windows.Forms.DockStyle.Fill;
			this.plot_box.Location = new System.Drawing.Point(0, 0);
			this.plot_box.Name = "plot_box";
			this.plot_box.Size = new System.Drawing.Size(463, 298);
			this.plot_box.TabIndex = 0;
			this.plot_box.TabStop = false;
			this.plot_box.Paint += new System.Windows.Forms.PaintEventHandler(this.plot_box_Paint);
			// 
			// print_triangles_button
			// 
			this.print_triangles_button.Location = new System.Drawing.Point(352, 12);
			this.print_triangles_button.Name = "print_triangles_button";
			this.print_triangles_button.Size = new System.Drawing.Size(108, 29);
			this.print_triangles_button.TabIndex = 2;
			this.print_triangles_button.Text = "Print TIN as text";
			this.print_triangles_button.UseVisualStyleBackColor = true;
			this.print_triangles_button.Click += new System.EventHandler(this.print_triangles_button_Click);
			// 
			// tinner_form
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(463, 354);
			this.Controls.Add(this.main_splitcontainer);
			this.Name = "tinner_form";
			this.Text = "Tinner.cs";
			this.main_splitcontainer.Panel1.ResumeLayout(false);
			this.main_splitcontainer.Panel2.ResumeLayout(false);
			this.main_splitcontainer.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.plot_box)).EndInit();
			this.ResumeLayout(false);
		}

		private System.ComponentModel.IContainer components = null;

		#endregion

		private void getpoints_button_Click(object sender, System.EventArgs e)
		{
			// New points leave no triangles to print, so Print stays off until Make TIN is clicked
			// again.
			print_triangles_button.Enabled=false;
			maketin_button.Enabled=true;
			
			create_random_points(100);
			
			// Refresh repaints at once through plot_box_Paint, so the new points appear.
			plot_box.Refresh();

		}


		/// <summary>
		/// A single Random serves the form's whole life, so successive clicks continue one sequence
		/// instead of reseeding.
		/// </summary>
		private Random rand = new Random();
		private void create_random_points(int num_points)
		{
			// clear and allocate_points come before set_point, which fills indexes 0 to
			// num_points-1.
			tinner.clear();
			
			tinner.allocate_points(num_points);
			
			for (uint i = 0; i < num_points; i++)
			{
				// Next's upper bound is exclusive, so x and y are whole pixels inside the box: a
				// 463-wide box gives x from 0 to 462. z lies in [0, 1).
				double x = rand.Next(0,plot_box.ClientRectangle.Width);
				double y = rand.Next(0,plot_box.ClientRectangle.Height);
				double z = rand.NextDouble();
				
				tinner.set_point(i,x,y,z);
			}
			
		}

		private void maketin_button_Click(object sender, System.EventArgs e)
		{
			tinner.generate_tin(1e6);
			plot_box.Refresh();
			print_triangles_button.Enabled=true;
		}


		/// <summary>
		/// This also runs before any points exist. Edges are drawn after the points, so they lie on
		/// top.
		/// </summary>
		private void plot_box_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			Graphics grx = e.Graphics;
			plot_points(grx);
			
			plot_triangles(grx);
		}


		
		/// <summary>
		/// Plots all points on the tinner object in the Plot picturebox on this form
		/// </summary>
		/// <param name="grx"></param>
		/// <remarks></remarks>
		private void plot_points(Graphics grx)
		{
			// Each point becomes a 2x2 square shifted by half its size: the point (10,20) fills x
			// 9 to 11 and y 19 to 21.
			int width  = 2;
			int height = 2;
			int half_width  = width / 2;
			int half_height = height / 2;
			Brush blue = System.Drawing.Brushes.Blue;
			
			// get_point fills x, y and z through its ref arguments.
			uint num_points= tinner.num_points;
			for (uint i = 0; i < num_points; i++)
			{
				double x=0;
				double y=0;
				double z=0;
				tinner.get_point(i,ref x, ref y, ref z);
				grx.FillRectangle(blue,(float)(x-half_width),(float)(y-half_height),width,height);
			}
		}



		/// <summary>
		/// Plots triangles in tinner object to the Plot picturebox on this Form
		/// </summary>
		/// <param name="grx"></param>
		/// <remarks></remarks>
		private void plot_triangles(Graphics grx)
		{
			// These locals are reused across loop passes and overwritten by each ref call.
			uint tv1 = 0;
			uint tv2 = 0;
			uint tv3 = 0;

			
			double x1 = 0;
			double y1 = 0;
			double z1 = 0;

			double x2 = 0;
			double y2 = 0;
			double z2 = 0;

			double x3 = 0;
			double y3 = 0;
			double z3 = 0;
			
			

			
			StringBuilder sb = new StringBuilder();
			
			Console.WriteLine("tinner.num_triangles:{0}.",tinner.num_triangles);
			
			Pen pen = System.Drawing.Pens.Red;
			for (uint ti=0;ti<tinner.num_triangles;ti++)
			{
				// A result of zero means there is no triangle at ti; the index is logged and
				// skipped, and the loop goes on.
				if (tinner.get_triangle_indexes(ti,ref tv1,ref tv2,ref tv3)>0)
				{
					
					tinner.get_point(tv1,ref x1, ref y1, ref z1);
					tinner.get_point(tv2,ref x2, ref y2, ref z2);
					tinner.get_point(tv3,ref x3, ref y3, ref z3);

					// The third line runs from the last vertex back to the first, closing the
					// outline.
					grx.DrawLine(pen,(float)x1, (float)y1, (float)x2, (float)y2);
					grx.DrawLine(pen,(float)x2, (float)y2, (float)x3, (float)y3);
					grx.DrawLine(pen,(float)x3, (float)y3, (float)x1, (float)y1);
					
				}else{
					Console.WriteLine("Error, no triangle at index:{0}.",ti);
				}
			}


			Console.WriteLine(sb.ToString());
		}


		
		/// <summary>
		/// Dialog with one multiline box that fills a 1000x1000 window. tex is public so that
		/// callers can read the text shown.
		/// </summary>
		public class textform : Form
		{
			public TextBox tex = new TextBox();

			public textform(string contents)
			{
				this.Width = 1000;
				this.Height = 1000;
				tex = new TextBox();
				tex.Multiline = true;
				tex.Dock = DockStyle.Fill;
				this.Controls.Add(tex);
				tex.Text = contents;
				tex.Show();
			}
		}



		private void print_triangles_button_Click(object sender, System.EventArgs e)
		{
			

			
			textform t = new textform(print_triangles(tinner));
			
			// ShowDialog blocks until the window closes. A form shown modally is not disposed on
			// close, so Dispose is called here.
			t.ShowDialog(this);
			t.Dispose();
			
			
		}
		
		
		
		/// <summary>
		/// Builds one line per triangle, such as "triangle 0: (x:3 y:7 z:0.5) (x:…) (x:…) ". A
		/// triangle whose lookup fails adds no line, so the line count can fall below
		/// num_triangles.
		/// </summary>
		private string print_triangles(tinner_class tinner)
		{
			uint tv1 = 0;
			uint tv2 = 0;
			uint tv3 = 0;
			
			
			double x1 = 0;
			double y1 = 0;
			double z1 = 0;
			
			double x2 = 0;
			double y2 = 0;
			double z2 = 0;
			
			double x3 = 0;
			double y3 = 0;
			double z3 = 0;
			
			
			
			
			StringBuilder sb = new StringBuilder();
			
			Console.WriteLine("tinner.num_triangles:{0}.",tinner.num_triangles);
			
			
			// num_triangles is read again on every pass.
			for (uint ti=0;ti<tinner.num_triangles;ti++)
			{
				if (tinner.get_triangle_indexes(ti,ref tv1,ref tv2,ref tv3)>0)
				{
					
					tinner.get_point(tv1,ref x1, ref y1, ref z1);
					tinner.get_point(tv2,ref x2, ref y2, ref z2);
					tinner.get_point(tv3,ref x3, ref y3, ref z3);
					
					sb.Append(string.Format("triangle {0}: ",ti));
					sb.Append(string.Format("(x:{0} y:{1} z:{2}) ",x1,y1,z1));
					sb.Append(string.Format("(x:{0} y:{1} z:{2}) ",x2,y2,z2));
					sb.Append(string.Format("(x:{0} y:{1} z:{2}) ",x3,y3,z3));
					sb.Append(Environment.NewLine);
					
				}else{
					Console.WriteLine("Error, no triangle at index:{0}.",ti);
				}
			}
			
			
			return sb.ToString();
		}
		
		
		
		
		
		
		
		
		

	}
}
