''' <summary>
''' tinner_form's three buttons, clicked in their order on a shown window; they run under Xvfb.
''' </summary>
Public Class tinner_form_tests

    ''' <summary>
    ''' Shows the form and pumps pending messages so its controls exist and are laid out before any
    ''' button is clicked.
    ''' </summary>
    Private Shared Function shown_form() As tinner_form
        Dim form As New tinner_form()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Searches child controls recursively and takes the first match, so a missing name throws
    ''' rather than returning Nothing.
    ''' </summary>
    Private Shared Function control(ByVal form As tinner_form, ByVal name As String) As Control
        Return form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>
    ''' Reads the form's private tinner field by reflection, letting the tests inspect the points
    ''' and triangles the buttons produced.
    ''' </summary>
    Private Shared Function tinner(ByVal form As tinner_form) As tinner_class
        Return GetType(tinner_form).GetField("tinner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    <Fact>
    Public Sub generate_points_puts_a_hundred_in_the_picture_box_and_turns_make_tin_on()
        Using form As tinner_form = shown_form()
            Dim maketin As Control = control(form, "maketin_button"), print As Control = control(form, "print_triangles_button")
            Assert.False(maketin.Enabled)
            Assert.False(print.Enabled)

            ' The picture box's client rectangle is read only after the click, and every generated
            ' x, y must fall inside it with z in [0, 1).
            CType(control(form, "getpoints_button"), Button).PerformClick()
            Dim box As Rectangle = control(form, "plot_box").ClientRectangle
            Dim xyz As List(Of Double()) = tinner_tests.points(tinner(form))

            Assert.True(maketin.Enabled)
            Assert.False(print.Enabled)
            Assert.Equal(100, xyz.Count)
            Assert.All(xyz, Sub(p) Assert.True(box.Contains(p(0), p(1)) AndAlso p(2) >= 0 AndAlso p(2) < 1))
        End Using
    End Sub

    <Fact>
    Public Sub make_tin_paints_2n_h_2_red_triangles_over_the_distinct_points_and_the_same_tin_again()
        Using form As tinner_form = shown_form(), plot As New Bitmap(600, 400)
            Dim maketin As Button = control(form, "maketin_button"), print As Control = control(form, "print_triangles_button")
            Dim tin As tinner_class = tinner(form)
            CType(control(form, "getpoints_button"), Button).PerformClick()
            maketin.PerformClick()
            ' The expected count comes from tinner_tests, as the test name says 2n - h - 2 over
            ' the distinct points.
            Dim tris As List(Of UInteger()) = tinner_tests.triangles(tin)

            Assert.True(print.Enabled)
            Assert.Equal(tinner_tests.expected_triangles(tinner_tests.points(tin)), tris.Count)
            Using grx As Graphics = Graphics.FromImage(plot)
                ' Calls the private Paint handler directly on a 600 by 400 bitmap, so the drawing
                ' can be checked without capturing the screen.
                GetType(tinner_form).GetMethod("plot_box_Paint", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {form, New PaintEventArgs(grx, New Rectangle(0, 0, 600, 400))})
            End Using
            ' Index i maps to pixel (i Mod 600, i \ 600), so i = 601 is (1, 1); one red pixel
            ' anywhere is enough.
            Assert.Contains(Color.Red.ToArgb(), Enumerable.Range(0, 600 * 400).Select(Function(i) plot.GetPixel(i Mod 600, i \ 600).ToArgb()))
            ' A second click must give an element-for-element equal triangle list.
            maketin.PerformClick()
            Assert.Equal(tris, tinner_tests.triangles(tin))
            ' New points turn the print button off again.
            CType(control(form, "getpoints_button"), Button).PerformClick()
            Assert.False(print.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub print_shows_a_window_of_one_line_per_triangle()
        Using form As tinner_form = shown_form()
            Dim text As String = Nothing
            ' Started before the print click, the timer's ticks run on the UI thread while the
            ' click waits, copying the text window's contents and closing it so the click can
            ' return.
            Dim close As New Timer() With {.Interval = 100}
            AddHandler close.Tick, Sub(sender, e)
                                       Dim shown As tinner_form.textform = Application.OpenForms.OfType(Of tinner_form.textform)().FirstOrDefault()
                                       ' No text window yet, so wait for the next tick.
                                       If shown Is Nothing Then Return
                                       text = shown.tex.Text
                                       shown.Close()
                                   End Sub
            CType(control(form, "getpoints_button"), Button).PerformClick()
            CType(control(form, "maketin_button"), Button).PerformClick()
            close.Start()
            CType(control(form, "print_triangles_button"), Button).PerformClick()
            close.Stop()
            ' Dropping empty entries keeps a trailing newline from adding a line.
            Dim lines As String() = text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

            Assert.Equal(CInt(tinner(form).num_triangles), lines.Length)
            ' Splitting on "(x:" gives four pieces when a line holds exactly three vertices.
            Assert.All(lines, Sub(line) Assert.Equal(3, line.Split(New String() {"(x:"}, StringSplitOptions.None).Length - 1))
            Assert.StartsWith("triangle 0: (x:", lines(0))
        End Using
    End Sub

End Class
