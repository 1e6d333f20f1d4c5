<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class tinner_form
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    REM NOTE: The following procedure is required by the Windows Form Designer
    REM It can be modified using the Windows Form Designer.  
    REM Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    REM Required by the Windows Form Designer
    REM Do not modify the contents with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.getpoints_button = New System.Windows.Forms.Button()
        Me.plot_box = New System.Windows.Forms.PictureBox()
        Me.maketin_button = New System.Windows.Forms.Button()
        Me.main_splitcontainer = New System.Windows.Forms.SplitContainer()
        Me.print_triangles_button = New System.Windows.Forms.Button()
        CType(Me.plot_box, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.main_splitcontainer.Panel1.SuspendLayout()
        Me.main_splitcontainer.Panel2.SuspendLayout()
        Me.main_splitcontainer.SuspendLayout()
        Me.SuspendLayout()
        '
        'getpoints_button
        '
        Me.getpoints_button.Location = New System.Drawing.Point(0, 12)
        Me.getpoints_button.Name = "getpoints_button"
        Me.getpoints_button.Size = New System.Drawing.Size(95, 33)
        Me.getpoints_button.TabIndex = 0
        Me.getpoints_button.Text = "Generate Points"
        Me.getpoints_button.UseVisualStyleBackColor = True
        '
        'plot_box
        '
        Me.plot_box.Dock = System.Windows.Forms.DockStyle.Fill
        Me.plot_box.Location = New System.Drawing.Point(0, 0)
        Me.plot_box.Name = "plot_box"
        Me.plot_box.Size = New System.Drawing.Size(463, 298)
        Me.plot_box.TabIndex = 0
        Me.plot_box.TabStop = False
        '
        'maketin_button
        '
        Me.maketin_button.Location = New System.Drawing.Point(169, 14)
        Me.maketin_button.Name = "maketin_button"
        Me.maketin_button.Size = New System.Drawing.Size(108, 29)
        Me.maketin_button.TabIndex = 1
        Me.maketin_button.Text = "Make TIN"
        Me.maketin_button.UseVisualStyleBackColor = True
        '
        'main_splitcontainer
        '
        Me.main_splitcontainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.main_splitcontainer.Location = New System.Drawing.Point(0, 0)
        Me.main_splitcontainer.Name = "main_splitcontainer"
        Me.main_splitcontainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'main_splitcontainer.Panel1
        '
        Me.main_splitcontainer.Panel1.Controls.Add(Me.print_triangles_button)
        Me.main_splitcontainer.Panel1.Controls.Add(Me.maketin_button)
        Me.main_splitcontainer.Panel1.Controls.Add(Me.getpoints_button)
        '
        'main_splitcontainer.Panel2
        '
        Me.main_splitcontainer.Panel2.Controls.Add(Me.plot_box)
        Me.main_splitcontainer.Size = New System.Drawing.Size(463, 354)
        Me.main_splitcontainer.SplitterDistance = 52
        Me.main_splitcontainer.TabIndex = 1
        '
        'print_triangles_button
        '
        Me.print_triangles_button.Location = New System.Drawing.Point(352, 12)
        Me.print_triangles_button.Name = "print_triangles_button"
        Me.print_triangles_button.Size = New System.Drawing.Size(108, 29)
        Me.print_triangles_button.TabIndex = 2
        Me.print_triangles_button.Text = "Print TIN as text"
        Me.print_triangles_button.UseVisualStyleBackColor = True
        '
        'tinner_form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(463, 354)
        Me.Controls.Add(Me.main_splitcontainer)
        Me.Name = "tinner_form"
        Me.Text = "Tinner.vb"
        CType(Me.plot_box, System.ComponentModel.ISupportInitialize).EndInit()
        Me.main_splitcontainer.Panel1.ResumeLayout(False)
        Me.main_splitcontainer.Panel2.ResumeLayout(False)
        Me.main_splitcontainer.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents getpoints_button As System.Windows.Forms.Button
    Private WithEvents plot_box As System.Windows.Forms.PictureBox
    Private WithEvents maketin_button As System.Windows.Forms.Button
    Private WithEvents main_splitcontainer As System.Windows.Forms.SplitContainer
    Private WithEvents print_triangles_button As System.Windows.Forms.Button

End Class
