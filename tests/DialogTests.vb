' J9: the Z Order dialog driven through its own controls.
Public Class DialogTests

    <Fact>
    Sub ZOrderDialogMovesTheSelectedLayer()
        Dim map As FlexMapData = SampleMap()
        Dim arrows As New List(Of Image)
        Dim shown As New List(Of String)
        ' Each timer tick that finds the dialog visible dequeues the next step. The first step
        ' leaves the dialog open, so a later tick hands the same form the second step.
        Dim steps As New Queue(Of Action(Of Form))
        steps.Enqueue(Sub(f)
                          arrows.Add(CType(ControlNamed(f, "btnMoveUp"), Button).Image)
                          arrows.Add(CType(ControlNamed(f, "btnMoveDown"), Button).Image)
                          Dim list As ListBox = CType(ControlNamed(f, "lstFeatures"), ListBox)
                          shown.AddRange(list.Items.Cast(Of Object).Select(Function(o) o.ToString()))
                          ' The list starts as Open, Lake, Forest, and index 2 is Forest. Two Move
                          ' Up clicks give Forest, Open, Lake. The third click, made at the top,
                          ' is expected to change nothing.
                          list.SelectedIndex = 2
                          CType(ControlNamed(f, "btnMoveUp"), Button).PerformClick()
                          CType(ControlNamed(f, "btnMoveUp"), Button).PerformClick()
                          CType(ControlNamed(f, "btnMoveUp"), Button).PerformClick()
                      End Sub)
        steps.Enqueue(Sub(f)
                          Dim list As ListBox = CType(ControlNamed(f, "lstFeatures"), ListBox)
                          list.SelectedIndex = 1
                          ' Open sits at index 1. One Move Down gives Forest, Lake, Open, and the
                          ' second click at the bottom must leave that order.
                          CType(ControlNamed(f, "btnMoveDown"), Button).PerformClick()
                          CType(ControlNamed(f, "btnMoveDown"), Button).PerformClick()
                          CType(ControlNamed(f, "btnOK"), Button).PerformClick()
                      End Sub)

        ' One dialog is seen on two ticks, which gives two "Z Order" titles.
        Dim titles As List(Of String) = WithDialogs(AddressOf map.ZOrderFeatures, Sub(f) steps.Dequeue()(f))

        Assert.Equal({"Z Order", "Z Order"}, titles)
        Assert.Equal({"Open", "Lake", "Forest"}, shown)
        Assert.All(arrows, Sub(img) Assert.Equal(New Size(16, 16), img.Size))
        ' Only the order left in Features after OK is checked.
        Assert.Equal({"Forest", "Lake", "Open"}, map.Features.Cast(Of Feature).Select(Function(f) f.featureName))
    End Sub

End Class
