<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Maps and dialog helpers shared by the tests.
Module TestMaps

    Function Area(name As String, moveClass As Short, los As Short, covering As Boolean, c As Color, r As Rectangle) As Feature
        Dim tex As New Bitmap(4, 4)
        Using g As Graphics = Graphics.FromImage(tex)
            g.Clear(c)
        End Using
        Dim f As New Feature(tex)
        f.featureName = name
        f.moveClass = moveClass
        f.LOS = los
        f.isCoveringTerrain = covering
        Dim pth As New Drawing2D.GraphicsPath
        pth.AddRectangle(r)
        f.graphPaths.Add(pth)
        Return f
    End Function

    ' A 600x600 map: open ground (class 0, LOS 5, defence 1), a lake (class 9, LOS 2) on 100..200
    ' and a covering forest (class 4, LOS 20) on 300..400.
    Function SampleMap(Optional map As FlexMapData = Nothing) As FlexMapData
        If map Is Nothing Then map = New FlexMapData
        map.BuildBaseTerrain()
        Dim open As Feature = CType(map.Features(0), Feature)
        open.featureName = "Open"
        open.LOS = 5
        open.defensive = 1
        Using g As Graphics = Graphics.FromImage(open.texture)
            g.Clear(Color.OliveDrab)
        End Using
        map.Features.Add(Area("Lake", 9, 2, False, Color.Blue, New Rectangle(100, 100, 100, 100)))
        map.Features.Add(Area("Forest", 4, 20, True, Color.DarkGreen, New Rectangle(300, 300, 100, 100)))
        Return map
    End Function

    ' Runs action while a timer hands each dialog that opens to onDialog, which closes it through
    ' its own controls; returns the titles of the dialogs seen. A failing onDialog closes the
    ' dialog and its exception is thrown once action returns.
    Function WithDialogs(action As Action, onDialog As Action(Of Form)) As List(Of String)
        Dim seen As New List(Of String)
        Dim failure As Exception = Nothing
        Using t As New Timer()
            t.Interval = 100
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If Not f.Visible Then Continue For
                                       seen.Add(f.Text)
                                       Try
                                           onDialog(f)
                                       Catch ex As Exception
                                           failure = ex
                                           f.Close()
                                       End Try
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        If failure IsNot Nothing Then Throw failure
        Return seen
    End Function

    Function ControlNamed(f As Form, name As String) As Control
        Return f.Controls.Cast(Of Control).First(Function(c) c.Name = name)
    End Function

    ' Presses the first button of a message box.
    Sub PressButton(f As Form)
        f.Controls.OfType(Of Button).First().PerformClick()
    End Sub

End Module
