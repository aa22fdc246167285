' The main window: one sector's fields, the four defaults with their "all" flags, and the outline that
' the solver gives for them.
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' A single solver lives as long as the window, so each click must rewrite all four defaults
    ''' and flags before asking for the outline.
    ''' </summary>
    Private ReadOnly solver As New CoordinateSolver
    Private ReadOnly result As New TextBox With {.Name = "Result", .Multiline = True, .ReadOnly = True,
        .ScrollBars = ScrollBars.Vertical, .Location = New Point(10, 215), .Size = New Size(560, 200)}

    Public Sub New()
        Text = "Sector outline"
        ClientSize = New Size(580, 425)
        ' Each label text doubles as its text box's Name, the key that Value and the tests look
        ' up; the boxes sit 25 pixels apart, from y = 10 to 185.
        Dim fields = {"Longitude", "Latitude", "Height", "Radius", "Azimuth", "Beamwidth", "Downtilt", "End height"}
        For i = 0 To 7
            AddBox(fields(i), 10, 10 + 25 * i)
        Next
        For i = 0 To 3
            ' These names must match what ComputeClick passes to Value and Checked, as they build
            ' the "Default …" and "All …" Names.
            Dim name = {"height", "radius", "beamwidth", "end height"}(i)
            AddBox("Default " & name, 290, 10 + 25 * i)
            Controls.Add(New CheckBox With {.Name = "All " & name, .Text = "all", .Location = New Point(510, 10 + 25 * i), .AutoSize = True})
        Next
        Dim compute As New Button With {.Name = "Compute", .Text = "Compute", .Location = New Point(400, 110)}
        AddHandler compute.Click, AddressOf ComputeClick
        Controls.Add(compute)
        Controls.Add(result)
    End Sub

    Private Sub AddBox(label As String, x As Integer, y As Integer)
        Controls.Add(New Label With {.Text = label, .Location = New Point(x, y + 3), .AutoSize = True})
        Controls.Add(New TextBox With {.Name = label, .Location = New Point(x + 110, y), .Width = 100})
    End Sub

    Private Function Value(name As String) As Double
        ' Val reads a leading number, so a blank or non-numeric box gives 0 instead of an error.
        Return Val(Controls(name).Text)
    End Function

    Private Function Checked(name As String) As Boolean
        ' The cast fails unless the named control is a CheckBox.
        Return CType(Controls("All " & name), CheckBox).Checked
    End Function

    Private Sub ComputeClick(sender As Object, e As EventArgs)
        solver.hh0 = Value("Default height")
        solver.rr0 = Value("Default radius")
        solver.bb0 = Value("Default beamwidth")
        solver.hhee0 = Value("Default end height")
        solver.flag_a = Checked("height")
        solver.flag_r = Checked("radius")
        solver.flag_b = Checked("beamwidth")
        solver.flag_endhigh = Checked("end height")
        ' Longitude precedes latitude here, unlike Computation's argument order.
        result.Text = solver.getcoordslist(Value("Longitude"), Value("Latitude"), Value("Height"), Value("Radius"),
                                           Value("Azimuth"), Value("Beamwidth"), Value("Downtilt"), Value("End height"))
    End Sub
End Class
