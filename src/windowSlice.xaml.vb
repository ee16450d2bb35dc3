Imports System.Windows.Media.Media3D

Partial Public Class windowSlice

    Public Sub New(Group3D As Model3DGroup, DataMax As Point3D, DataMin As Point3D)
        InitializeComponent()

        Model3D.Content = Group3D

        ' Looks straight down -Z over the middle of the box, from just above its top.
        With Camera3D
            .Position = New Point3D((DataMax.X + DataMin.X) / 2, (DataMax.Y + DataMin.Y) / 2, DataMax.Z + 1)
            .Width = 1.25 * Math.Max(DataMax.X - DataMin.X, DataMax.Y - DataMin.Y)
        End With

        With SliceHeight
            .Minimum = DataMin.Z
            .Maximum = DataMax.Z
            .Value = DataMax.Z
        End With

        SetSlice()
    End Sub

#Region "Controls"
    Private Sub SetSlice() Handles SliceHeight.ValueChanged
        ' The near plane sits at the slider's height, so all above it is not drawn.
        Camera3D.NearPlaneDistance = Camera3D.Position.Z - SliceHeight.Value
    End Sub
#End Region

End Class
