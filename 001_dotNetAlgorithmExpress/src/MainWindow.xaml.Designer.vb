Imports dotNetAlgorithmExpress.Utils

Partial Public Class MainDlg
    Inherits System.Windows.Window

    ''' <summary>
    ''' Init resource
    ''' </summary>
    Private Sub initRes()
        ' Tab Block
        Me.block.Header = FromZRX.LoadRes(339, "Block")
        Me.block_browse.Content = FromZRX.LoadRes(340, "Browse...")
        Me.xref_browse.Content = FromZRX.LoadRes(340, "Browse...")
        Me.image_browse.Content = FromZRX.LoadRes(340, "Browse...")
        Me.block_path.Content = FromZRX.LoadRes(341, "Path:")
        Me.block_options.Header = FromZRX.LoadRes(342, "Options")
        Me.Block_Parameters_value.Content = FromZRX.LoadRes(343, "Specify Parameters on Screen")
        Me.block_insertion_point.Header = FromZRX.LoadRes(344, "Insertion Point")
        Me.xref_insertion_point.Header = FromZRX.LoadRes(344, "Insertion Point")
        Me.image_insertion_point.Header = FromZRX.LoadRes(344, "Insertion Point")
        Me.block_scale.Header = FromZRX.LoadRes(345, "Scale")
        Me.xref_scale.Header = FromZRX.LoadRes(345, "Scale")
        Me.image_scale.Header = FromZRX.LoadRes(345, "Scale")
        Me.image_rotation.Header = FromZRX.LoadRes(346, "Rotation")
        Me.block_rotation.Header = FromZRX.LoadRes(346, "Rotation")
        Me.xref_rotation.Header = FromZRX.LoadRes(346, "Rotation")
        Me.block_angle.Content = FromZRX.LoadRes(347, "Angle:")
        Me.xref_angle.Content = FromZRX.LoadRes(347, "Angle:")
        Me.image_angle.Content = FromZRX.LoadRes(347, "Angle:")
        Me.xRef.Header = FromZRX.LoadRes(348, "Xref")
        Me.xref_name.Content = FromZRX.LoadRes(349, "Name:")
        Me.image_name.Content = FromZRX.LoadRes(349, "Name:")
        Me.block_name.Content = FromZRX.LoadRes(349, "Name:")
        Me.xref_reference_type.Header = FromZRX.LoadRes(350, "Reference type")
        Me.attachement.Content = FromZRX.LoadRes(351, "Attachement")
        Me.overlay.Content = FromZRX.LoadRes(352, "Overlay")
        Me.xref_angle_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.xref_point_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.xref_scale_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.image_point_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.image_angle_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.image_scale_onScreen.Content = FromZRX.LoadRes(354, "Specify on Screen")
        Me.xref_path_type.Header = FromZRX.LoadRes(355, "Path type")
        Me.image_path_type.Header = FromZRX.LoadRes(355, "Path type")
        Me.iMage.Header = FromZRX.LoadRes(356, "Image")
        Me.preview.Header = FromZRX.LoadRes(357, "Preview")

        'Help
        help.Content = FromZRX.LoadRes(360, "Help")

        cancelBtn.Content = FromZRX.LoadRes(143, "Cancel")
        ok.Content = FromZRX.LoadRes(142, "OK")

        'Title
        Title = FromZRX.LoadRes(370, "Super Hatch")

        'combobox value tree
        ' Tab Xref
        DirectCast(Me.xref_path_value.Items.Item(0), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(365, "Full path")
        DirectCast(Me.xref_path_value.Items.Item(1), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(366, "Relative path")
        DirectCast(Me.xref_path_value.Items.Item(2), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(367, "No path")

        ' Tab Image
        DirectCast(Me.image_path_value.Items.Item(0), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(365, "Full path")
        DirectCast(Me.image_path_value.Items.Item(1), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(366, "Relative path")
        DirectCast(Me.image_path_value.Items.Item(2), System.Windows.Controls.ComboBoxItem).Content = FromZRX.LoadRes(367, "No path")

    End Sub

End Class
