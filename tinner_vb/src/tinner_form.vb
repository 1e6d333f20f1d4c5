Partial Public Class tinner_form
    REM Form that presents the TIN building functionality.
    REM 
    REM The form has two requirements.
    REM 1. Provide a way to get input data, either entered manually or from a data set,
    REM    or randomly generated.
    REM 2. Communicate the input data to tinlib and receive a TIN in response.
    REM
    REM Requirement 1 is solved by pressing a button to create random points contained
    REM within the dimensions of the PictureBox.  Only this method of data input is supported
    REM in this initial version of tinner_form.
    REM 
    REM Requirement 2 is solved by calling provided functions from tinlib.dll. To this end,
    REM the tinner_form creates a tinlib.tinner_class object.  Before using the Class, the
    REM program should consider that it will need to run for a long time when triangulating
    REM large data sets.  To remain responsive, the Form must provide some means of either
    REM running the tinlib.tinner_class in a worker thread, or re-installing the Windows
    REM message loop so that the application can receive events and trigger the tinlib.dll
    REM to incrementally execute TIN building.  This effect may be realized in tinlib.dll
    REM in a future release.
    REM 

    REM Instance of tinlib.tinner_class
    Dim tinner As tinlib.tinner_class

    REM Random generator to assist input value generators for tinner class testing
    Dim rand As New Random()

#Region "Utility Procedures"
    REM Utility Procedures

    Public Sub New()
        REM Initializes the form
        REM Disable the TIN-building button, until a set of samples is generated
        REM Instantiate a tinlib.tinner_class to be able to communicate
        REM with the tinlib.dll

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        print_triangles_button.Enabled = False
        ' Make TIN stays off until Generate Points has filled the tinner with samples.
        maketin_button.Enabled = False
        tinner = New tinlib.tinner_class()

    End Sub

    Private Sub create_random_points(ByVal num_points As Integer)
        REM Remove any previous set of triangulation samples
        REM Generate a new set of triagnulation samples randomly
        tinner.clear()
        ' Storage must be allocated for all points before set_point fills indexes 0 to num_points
        ' - 1.
        tinner.allocate_points(num_points)
        For i As Integer = 0 To num_points - 1 Step 1
            ' Random.Next excludes its upper bound, so a 463-pixel-wide box gives x from 0 to 462
            ' and every point lands inside the visible area; z comes from NextDouble and lies in
            ' [0, 1).
            Dim rand_x As Double = rand.Next(0, plot_box.ClientRectangle.Width)
            Dim rand_y As Double = rand.Next(0, plot_box.ClientRectangle.Height)
            Dim rand_z As Double = rand.NextDouble()
            tinner.set_point(i, rand_x, rand_y, rand_z)
        Next

    End Sub

#End Region

#Region "Form Procedures"
    REM Form Procedures

    Private Sub getpoints_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles getpoints_button.Click
        REM A button that when clicked randomly populates a set of sample inputs to the TIN
        REM as well as presenting the sample points in the user interface
        REM Enable the TIN-building button

        print_triangles_button.Enabled = False
        ' New points make any earlier TIN stale, so printing stays off until Make TIN runs again.
        maketin_button.Enabled = True
        create_random_points(100)
        plot_box.Refresh()
    End Sub

    Private Sub maketin_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles maketin_button.Click
        ' This runs on the UI thread, so the form does not respond until the call returns.
        tinner.generate_tin(1000000)
        plot_box.Refresh()
        ' Printing is enabled only after a TIN exists to print.
        print_triangles_button.Enabled = True
    End Sub

#End Region

#Region "Plotting"
    REM Procedures to plot the triangulated data

    Private Sub plot_box_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles plot_box.Paint
        REM The user interface sample point samples can be displayed together with the triangles
        REM between the triangulated points.

        Dim grx As Graphics = e.Graphics
        ' Points are drawn first so the triangle edges paint over them.
        plot_points(grx)
        plot_triangles(grx)

    End Sub

    Private Sub plot_points(ByVal grx As Graphics)
        REM Plot point samples from the information stored in the tinner class

        Dim w As Integer = 2
        Dim h As Integer = 2
        ' With w = 2 the half width is 1, so each 2x2 square starts one pixel up and left of its
        ' point and is centred on it.
        Dim hw As Integer = w / 2.0
        Dim hh As Integer = h / 2.0
        Dim blue As Brush = Brushes.Blue
        For i As Integer = 0 To tinner.num_points - 1 Step 1
            Dim x As Double = 0.0
            Dim y As Double = 0.0
            Dim z As Double = 0.0
            tinner.get_point(i, x, y, z)
            grx.FillRectangle(blue, CSng(x - hw), CSng(y - hh), w, h)
        Next

    End Sub

    Private Sub plot_triangles(ByVal grx As Graphics)
        REM Plot triangles from the information stored in the tinner class

        Dim a As UInteger = 0, b As UInteger = 0, c As UInteger = 0
        Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
        Dim bx As Double = 0.0, by As Double = 0.0, bz As Double = 0.0
        Dim cx As Double = 0.0, cy As Double = 0.0, cz As Double = 0.0
        Dim sb As New System.Text.StringBuilder()
        Console.WriteLine("tinner.num_triangles:{0}.", tinner.num_triangles)
        Dim red_pen As Pen = Pens.Red
        For i As Integer = 0 To tinner.num_triangles - 1 Step 1
            ' A return code above zero marks a valid triangle; on zero the triangle is skipped and
            ' only its index is logged, so drawing continues with the rest.
            Dim rcode As Byte = tinner.get_triangle_indexes(i, a, b, c)
            If (rcode > 0) Then
                tinner.get_point(a, ax, ay, az)
                tinner.get_point(b, bx, by, bz)
                tinner.get_point(c, cx, cy, cz)
                grx.DrawLine(red_pen, CSng(ax), CSng(ay), CSng(bx), CSng(by))
                grx.DrawLine(red_pen, CSng(bx), CSng(by), CSng(cx), CSng(cy))
                grx.DrawLine(red_pen, CSng(cx), CSng(cy), CSng(ax), CSng(ay))
            Else
                Console.WriteLine("Error, no triangle at index:{0}.", i)
            End If

        Next
        Console.WriteLine(sb.ToString())
    End Sub

#End Region

#Region "Text Printing"
    REM Procedure to present a TIN as text

    Private Sub print_triangles_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles print_triangles_button.Click
        REM Add the resulting TIN to the text box
        Dim tex As New textform(print_triangles(tinner))
        ' ShowDialog keeps the main form blocked until the text window closes.
        tex.ShowDialog(Me)
        tex.Dispose()

    End Sub

    ''' <summary>
    ''' This works on the instance passed in, not the form's field of the same name; with no valid
    ''' triangles it returns an empty string.
    ''' </summary>
    Private Function print_triangles(ByVal tinner As tinlib.tinner_class) As String
        REM Output the contents of the tinner class, specifically the
        REM description of each given triangle, in a textform that looks
        REM like a standalone window.

        Dim a As UInteger = 0, b As UInteger = 0, c As UInteger = 0
        Dim ax As Double = 0.0, ay As Double = 0.0, az As Double = 0.0
        Dim bx As Double = 0.0, by As Double = 0.0, bz As Double = 0.0
        Dim cx As Double = 0.0, cy As Double = 0.0, cz As Double = 0.0
        Dim sb As New System.Text.StringBuilder()
        Console.WriteLine("tinner.num_triangles:{0}.", tinner.num_triangles)
        For i As Integer = 0 To tinner.num_triangles - 1 Step 1
            ' A return code of zero leaves that triangle out of the text, so the numbering in the
            ' output can have gaps.
            Dim rcode As Byte = tinner.get_triangle_indexes(i, a, b, c)
            If (rcode > 0) Then
                tinner.get_point(a, ax, ay, az)
                tinner.get_point(b, bx, by, bz)
                tinner.get_point(c, cx, cy, cz)
                sb.Append(String.Format("triangle {0}: ", i))
                sb.Append(String.Format("(x:{0} y:{1} z:{2}) ", ax, ay, az))
                sb.Append(String.Format("(x:{0} y:{1} z:{2}) ", bx, by, bz))
                sb.Append(String.Format("(x:{0} y:{1} z:{2}) ", cx, cy, cz))
                sb.Append(Environment.NewLine)
            Else
                Console.WriteLine("Error, no triangle at index:{0}.", i)
            End If

        Next

        print_triangles = sb.ToString()

    End Function

#End Region

    ''' <summary>
    ''' The tinner lives as long as the form and is released here, after which it must not be used.
    ''' </summary>
    Private Sub tinner_form_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        REM Always call Dispose for safety
        tinner.Dispose()

    End Sub

    Public Class textform
        Inherits Form

        Public tex As New TextBox

        Public Sub New(ByVal contents As String)
            REM Quick and dirty way to present a string to the user
            REM until I construct a formal textform.vb

            MyBase.New()
            Me.Width = 1000
            Me.Height = 1000
            tex = New TextBox()
            ' Multiline lets the Environment.NewLine breaks show one triangle per line.
            tex.Multiline = True
            tex.Dock = DockStyle.Fill
            Me.Controls.Add(tex)
            tex.Text = contents
            tex.Show()
            Return

        End Sub

    End Class

End Class
