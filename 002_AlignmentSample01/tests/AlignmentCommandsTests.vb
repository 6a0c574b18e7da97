Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.Land.DatabaseServices
Imports Autodesk.Civil.Land.DatabaseServices.Styles
Imports CadHost
Imports Xunit

''' <summary>Each test types commands into the stand-in host's command line with the plug-in loaded,
''' and closes each message box that a command opens, keeping its text.</summary>
Public Class AlignmentCommandsTests

    ''' <summary>
    ''' Draws a polyline through (0,0), (100,0), (100,100) and (200,100), so three straight legs
    ''' meet at two right-angle corners; the empty line ends point input.
    ''' </summary>
    Const Pline As String = "PLINE" & vbLf & "0,0" & vbLf & "100,0" & vbLf & "100,100" & vbLf & "200,100" & vbLf & vbLf

    ''' <summary>
    ''' Collects message box texts in the order the boxes open; xUnit makes a new class instance for
    ''' each test, so the list starts empty per test.
    ''' </summary>
    Private ReadOnly boxes As New List(Of String)

    Private Function Run(input As String) As String
        Dim output As New StringWriter()
        ' The WinForms timer ticks on the UI thread's message loop, which a modal box keeps
        ' pumping, so it fires while a command waits on a box.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' Reads the box's private text field before closing it;
                                       ' closing lets the waiting command go on.
                                       boxes.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        CommandLine.Run(GetType(AlignmentCommands).Assembly.Location, New StringReader(input), output)
        ' Disposing stops the timer, so no tick fires after the run.
        timer.Dispose()
        Return output.ToString()
    End Function

    Private Shared Function Drawing() As DBObject()
        Return HostApplicationServices.WorkingDatabase.Objects.Values.ToArray()
    End Function

    ''' <summary>The kind and length that each AlignEntityProp box shows, checking its number.</summary>
    Private Function Listed() As Tuple(Of String, Double)()
        Dim result As New List(Of Tuple(Of String, Double))
        For i As Integer = 0 To boxes.Count - 1
            ' Requires the boxes to be numbered 1, 2, 3 in order, so any other box makes the test
            ' fail here.
            Assert.StartsWith(vbCrLf & " Entity No. : " & (i + 1), boxes(i))
            Dim words As String() = boxes(i).Split(" "c)
            ' The kind is the word just before "Length" and the length is the last word of the
            ' text.
            result.Add(Tuple.Create(words(Array.IndexOf(words, "Length") - 1), Double.Parse(words.Last())))
        Next
        Return result.ToArray()
    End Function

    Private Shared Function Rgb(color As Color) As String
        Return color.Red & "," & color.Green & "," & color.Blue
    End Function

    <Fact>
    Public Sub CrAlignmentStyleAddsTheStyleOnceAndSaysSoTheSecondTime()
        Run("CrAlignmentStyle" & vbLf & "CrAlignmentStyle" & vbLf)

        ' Assert.Single also proves the second run added nothing.
        Dim style As AlignmentStyle = Assert.Single(Drawing())
        Assert.Equal("Demo_Alignment_Style", style.Name)
        For Each view In {style.Model, style.Plan}
            Assert.False(view(AlignmentDisplayStyleType.Text).Visible)
            Assert.True(view(AlignmentDisplayStyleType.Rail).Visible)
            Assert.Equal("58,191,13", Rgb(view(AlignmentDisplayStyleType.Rail).Color))
            Assert.True(view(AlignmentDisplayStyleType.Geometry).Visible)
            Assert.Equal("0,0,255", Rgb(view(AlignmentDisplayStyleType.Geometry).Color))
        Next
        Assert.True(style.EnableRadiusSnap)
        Assert.Equal(0.05, style.RadiusSnapValue)
        Assert.Equal({"Style : Demo_Alignment_Style Already exists in thsi Dwg !"}, boxes)
    End Sub

    <Fact>
    Public Sub CrAlignTurnsThePickedPolylineIntoAnAlignment()
        Assert.Contains("Added 2 Alignment Test_Alignment", Run(Pline & "CrAlign" & vbLf & "1" & vbLf))

        ' Only the alignment is left, so the picked polyline was removed; its five entities are
        ' three lines and two curves.
        Dim alignment As Alignment = Assert.IsType(Of Alignment)(Assert.Single(Drawing()))
        Assert.Equal(5, alignment.Entities.Count())
    End Sub

    <Fact>
    Public Sub CancelledPicksAndRefusalsEndTheCommands()
        Dim output As String = Run(Pline & "CrAlign" & vbLf & "1" & vbLf & "CrAlign" & vbLf & vbLf & "AlignEntityProp" & vbLf & vbLf &
                                   "CrAlign" & vbLf & "2" & vbLf & Pline & "CrAlign" & vbLf & "3" & vbLf & "AlignEntityProp" & vbLf & "3" & vbLf)

        Dim lines As String() = output.Split(CChar(vbLf))
        ' The three exits come from the blank CrAlign pick, the blank AlignEntityProp pick and
        ' AlignEntityProp picking "3", which is not an alignment.
        Assert.Equal(3, lines.Count(Function(l) l = "Exiting! Try Again !"))
        Assert.Contains("Exception Message is  : PlineId names no polyline", lines)
        Assert.Contains("Exception Message is  : An alignment named Test_Alignment already exists", lines)
        ' The first polyline was used up; the alignment and the second polyline remain, in that
        ' order.
        Assert.Equal({"Alignment", "Polyline"}, Drawing().Select(Function(o) o.GetType().Name))
        Assert.Empty(boxes)
    End Sub

    <Fact>
    Public Sub AlignEntityPropShowsEachEntityWithItsLength()
        Run(Pline & "CrAlign" & vbLf & "1" & vbLf & "AlignEntityProp" & vbLf & "2" & vbLf)

        ' Each right-angle corner becomes a quarter circle of length r·π/2, and each curve cuts r
        ' from both legs it joins. With r = 10, the lengths are 90, 15.708, 80, 15.708 and 90.
        Dim r As Double = Alignment.DefaultCurveRadius, arc As Double = r * Math.PI / 2
        Dim entities = Listed()
        Assert.Equal({"Line", "ARC", "Line", "ARC", "Line"}, entities.Select(Function(e) e.Item1))
        ' Rounding both sides to 6 places keeps floating-point noise out of the comparison.
        Assert.Equal({100 - r, arc, 100 - 2 * r, arc, 100 - r}.Select(Function(l) Math.Round(l, 6)), entities.Select(Function(e) Math.Round(e.Item2, 6)))
    End Sub

    <Fact>
    Public Sub CreateAlignmentByLayoutBuildsFiveEntitiesOnceAndAbortsTheSecondRun()
        Run("CreateAlignmentByLayout" & vbLf & "CreateAlignmentByLayout" & vbLf & "AlignEntityProp" & vbLf & "1" & vbLf)

        Assert.Equal("Alignment_ByLayout", Assert.Single(Drawing()).Name)
        Dim entities = Listed()
        Assert.Equal({"Line", "ARC", "Line", "ARC", "Spiral"}, entities.Select(Function(e) e.Item1))
        ' Each straight entity's length must equal the distance between its two end points, to 9
        ' decimal places.
        Assert.Equal(Math.Sqrt((1662.3295 - 1649.0112) ^ 2 + (1370.5427 - 1373.0668) ^ 2), entities(0).Item2, 9)
        Assert.Equal(Math.Sqrt((1686.6663 - 1673.2168) ^ 2 + (1323.4611 - 1361.2231) ^ 2), entities(2).Item2, 9)
        ' The arcs and the spiral are only checked for a positive length.
        Assert.All(entities, Sub(e) Assert.True(e.Item2 > 0))
    End Sub

End Class
