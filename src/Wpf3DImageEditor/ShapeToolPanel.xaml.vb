' Collects shape settings from the user (shape type, size, stroke, corner radius, arrow
' proportions, callout and shadow) and tells its host through SettingsChanged. Every slider, combo
' box and checkbox change goes to one shared handler, which refreshes the value labels and panel
' visibility and then raises the event. Clicking a colour swatch opens a WinForms colour dialog
' and raises the event only when the user picks a colour. While IsUpdatingFromHost is True, both
' handlers ignore input, so values can be written into the controls without echoing events.
' RefreshDisplay then syncs the labels and visibility.
Imports Huntthumbnailn.Wpf3DImageEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Namespace Wpf3DImageEditor
Partial Public Class ShapeToolPanel

    ''' <summary>
    ''' Carries no data, so listeners read the current control values themselves.
    ''' </summary>
    Public Event SettingsChanged As EventHandler
    ''' <summary>
    ''' RefreshDisplay does not check this flag, so it still works while the flag is set.
    ''' </summary>
    Public IsUpdatingFromHost As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Each item is the enum value itself, so SelectedItem can be cast straight to
        ' CalloutLocation.
        CalloutLocationComboBox.ItemsSource = [Enum].GetValues(GetType(CalloutLocation))

        ' 绑定所有控件的事件到同一个处理器
        AddHandler ShapeTypeComboBox.SelectionChanged, AddressOf OnControlValueChanged
        AddHandler ShapeWidthSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShapeHeightSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler StrokeThicknessSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler CornerRadiusSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ArrowHeadSizeSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ArrowBodySizeSlider.ValueChanged, AddressOf OnControlValueChanged
        ' CheckBox raises separate Checked and Unchecked events, so both must be wired to catch
        ' every toggle.
        AddHandler EnableCalloutCheckBox.Checked, AddressOf OnControlValueChanged
        AddHandler EnableCalloutCheckBox.Unchecked, AddressOf OnControlValueChanged
        AddHandler CalloutLocationComboBox.SelectionChanged, AddressOf OnControlValueChanged
        AddHandler ShapeShadowBlurSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShapeShadowOpacitySlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShapeShadowDepthSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShapeShadowDirectionSlider.ValueChanged, AddressOf OnControlValueChanged

        ' Each swatch stores its colour as its Background brush, and sender tells the shared
        ' handler which swatch was clicked.
        AddHandler FillColorBorder.MouseLeftButtonDown, AddressOf OnColorBorderClicked
        AddHandler StrokeColorBorder.MouseLeftButtonDown, AddressOf OnColorBorderClicked
        AddHandler ShapeShadowColorBorder.MouseLeftButtonDown, AddressOf OnColorBorderClicked
    End Sub

    Public Sub RefreshDisplay()
        UpdateAllTextDisplays()
        UpdateAllVisibilities()
    End Sub

    ''' <summary>
    ''' A single dialog is created once and reused for all three swatches.
    ''' </summary>
    Private ReadOnly _colorDialog As New System.Windows.Forms.ColorDialog

    ' --- 事件处理器 ---

    Private Sub OnControlValueChanged(sender As Object, e As RoutedEventArgs)
        If IsUpdatingFromHost Then Return

        CornerRadiusText.Text = CornerRadiusSlider.Value.ToString("F0")

        ' Then the general UI update.
        UpdateAllTextDisplays()
        UpdateAllVisibilities()
        ' The event is raised after the visibility update, so listeners see the callout already
        ' cleared when Arrow is selected.
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnColorBorderClicked(sender As Object, e As MouseButtonEventArgs)
        If IsUpdatingFromHost Then Return
        Dim border = CType(sender, Border)

        ' The dialog is seeded only from a solid brush; otherwise it opens on whatever colour it
        ' last held.
        If TypeOf border.Background Is SolidColorBrush Then
            Dim mediaColor = CType(border.Background, SolidColorBrush).Color
            _colorDialog.Color = System.Drawing.Color.FromArgb(mediaColor.A, mediaColor.R, mediaColor.G, mediaColor.B)
        End If

        ' On Cancel the swatch stays unchanged and no event is raised.
        If _colorDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim netColor = _colorDialog.Color
            Dim mediaColor = System.Windows.Media.Color.FromArgb(netColor.A, netColor.R, netColor.G, netColor.B)
            border.Background = New SolidColorBrush(mediaColor)
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub
    ' --- UI辅助方法 ---

    Private Sub UpdateAllTextDisplays()
        ShapeWidthText.Text = ShapeWidthSlider.Value.ToString("F0")
        ShapeHeightText.Text = ShapeHeightSlider.Value.ToString("F0")
        StrokeThicknessText.Text = StrokeThicknessSlider.Value.ToString("F0")
        CornerRadiusText.Text = CornerRadiusSlider.Value.ToString("F0")
        ' P0 multiplies by 100, so a slider value of 0.35 shows as 35 with a percent sign,
        ' formatted for the current culture.
        ArrowHeadSizeText.Text = ArrowHeadSizeSlider.Value.ToString("P0")
        ArrowBodySizeText.Text = ArrowBodySizeSlider.Value.ToString("P0")

        ShapeShadowBlurText.Text = ShapeShadowBlurSlider.Value.ToString("F0")
        ShapeShadowOpacityText.Text = ShapeShadowOpacitySlider.Value.ToString("P0") ' Opacity as Percentage
        ShapeShadowDepthText.Text = ShapeShadowDepthSlider.Value.ToString("F0")
        ' The value is rounded to whole degrees; for example, 315.4 shows as 315°.
        ShapeShadowDirectionText.Text = $"{ShapeShadowDirectionSlider.Value:F0}°" ' Angle with degree symbol
    End Sub

    Private Sub UpdateAllVisibilities()
        ' The selected index is compared with ShapeObjectType values, so the combo item order must
        ' match the enum's numbers. An index of -1, meaning nothing is selected, falls to Case
        ' Else.
        Select Case ShapeTypeComboBox.SelectedIndex
            Case ShapeObjectType.Square ' 矩形
                CornerRadiusPanel.Visibility = Visibility.Visible
                ArrowDetailPanel.Visibility = Visibility.Collapsed
            Case ShapeObjectType.Ellipse ' 椭圆
                CornerRadiusPanel.Visibility = Visibility.Collapsed
                ArrowDetailPanel.Visibility = Visibility.Collapsed
            Case ShapeObjectType.Arrow ' 箭头
                CornerRadiusPanel.Visibility = Visibility.Collapsed
                ArrowDetailPanel.Visibility = Visibility.Visible
            Case Else
                CornerRadiusPanel.Visibility = Visibility.Collapsed
                ArrowDetailPanel.Visibility = Visibility.Collapsed
        End Select


        If ShapeTypeComboBox.SelectedIndex = ShapeObjectType.Arrow Then ' 如果选中的是Arrow
            ' Setting this to False raises Unchecked, which re-enters OnControlValueChanged if the
            ' box was checked.
            EnableCalloutCheckBox.IsChecked = False      ' 强制不选中
            EnableCalloutCheckBox.Visibility = Visibility.Collapsed ' 强制隐藏
        Else
            EnableCalloutCheckBox.Visibility = Visibility.Visible ' 其他形状显示它
        End If

        ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) state counts as
        ' unchecked.
        CalloutLocationComboBox.Visibility = If(EnableCalloutCheckBox.IsChecked = True, Visibility.Visible, Visibility.Collapsed)
    End Sub
End Class
End Namespace
