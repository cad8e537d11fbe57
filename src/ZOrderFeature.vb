' A dialog that lets the user reorder a caller's list of Feature objects by swapping the selected
' entry with a neighbour. ShowForm keeps a reference to the caller's ArrayList, fills the list box
' from it in order and shows the form modally. Each move swaps the two entries in that same
' ArrayList, so the caller sees the new order, then rebuilds the list box and reselects the moved
' item. OK hides the form rather than closing it.
Option Strict On

Public Class ZOrderFeature

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Methods "

    Private ptrFeatures As ArrayList

    Public Sub ShowForm(ByRef feats As ArrayList)
        ptrFeatures = feats
        ' An empty list returns before the dialog shows, so the move handlers never run against
        ' it.
        If ptrFeatures.Count = 0 Then Exit Sub
        PopulateList()
        Me.ShowDialog()
    End Sub

    Private Sub PopulateList()
        Dim i As Int16

        lstFeatures.Items.Clear()

        For i = 0 To CShort(ptrFeatures.Count - 1)
            Try
                lstFeatures.Items.Add(ptrFeatures(i))
            Catch ex As Exception
            End Try
        Next
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        If lstFeatures.SelectedItem Is Nothing Then Exit Sub
        If lstFeatures.SelectedIndex = 0 Then Exit Sub

        Dim si As Int16 = CType(lstFeatures.SelectedIndex, Int16)
        Dim si2 As Int16 = CType((si - 1), Int16)
        ' The selected item is the same object as ptrFeatures(si), since the list box was filled
        ' in list order; for example, selecting index 3 writes it to index 2 and moves the old
        ' index 2 entry to index 3.
        Dim f As Feature = CType(lstFeatures.SelectedItem, Feature)
        Dim f2 As Feature = CType(ptrFeatures(si2), Feature)

        ptrFeatures(si2) = f
        ptrFeatures(si) = f2
        ' Rebuilding clears the selection, so the moved item is reselected at its new index and
        ' repeated clicks keep moving it.
        PopulateList()
        lstFeatures.SelectedIndex = si2
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        If lstFeatures.SelectedItem Is Nothing Then Exit Sub
        ' The last row cannot move down, which keeps si2 inside the list just as the index 0 check
        ' does for move up.
        If lstFeatures.SelectedIndex = lstFeatures.Items.Count - 1 Then Exit Sub


        Dim si As Int16 = CType(lstFeatures.SelectedIndex, Int16)
        Dim si2 As Int16 = CType((si + 1), Int16)
        Dim f As Feature = CType(lstFeatures.SelectedItem, Feature)
        Dim f2 As Feature = CType(ptrFeatures(si2), Feature)

        ptrFeatures(si2) = f
        ptrFeatures(si) = f2

        PopulateList()
        lstFeatures.SelectedIndex = si2
    End Sub

#End Region

End Class
