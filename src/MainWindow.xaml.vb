Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Huntthumbnailn.Wpf3DImageEditor

''' <summary>
''' Keeps a list of layer states and lets two tool panels edit whichever layer is selected in that
''' list. Selecting a layer shows only the panel for its type and loads that layer's values into the
''' panel's controls. Each panel's SettingsChanged then copies all of its controls back into the
''' selected layer and refreshes the list so the entry's text follows. Text layers start from one
''' shared defaults object, which a save request from the text panel overwrites with the current
''' layer's values. Because only the matching panel is visible, each change handler reads
''' SelectedLayer as a layer of that panel's type.
''' </summary>
Class MainWindow

    ''' <summary>
    ''' The list's items; each shows LayerState2D.ToString.
    ''' </summary>
    Private ReadOnly _layers As New ObservableCollection(Of LayerState2D)
    ''' <summary>
    ''' New text layers start from these; a right-click on the text panel saves into them (kept in memory only).
    ''' </summary>
    Private ReadOnly _textDefaults As New TextDefaultSettings

    ''' <summary>
    ''' Binding _layers as ItemsSource means adding to the collection is enough to make a new entry
    ''' appear. The handlers are wired here rather than in markup.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Title = CType(Application.Current, Application).Info.Title
        LayerListBox.ItemsSource = _layers

        AddHandler AddTextLayerButton.Click, AddressOf AddTextLayerButton_Click
        AddHandler AddShapeLayerButton.Click, AddressOf AddShapeLayerButton_Click
        AddHandler LayerListBox.SelectionChanged, AddressOf LayerListBox_SelectionChanged
        AddHandler TextPanel.SettingsChanged, AddressOf TextPanel_SettingsChanged
        AddHandler TextPanel.EditRequest, AddressOf TextPanel_EditRequest
        AddHandler ShapePanel.SettingsChanged, AddressOf ShapePanel_SettingsChanged
    End Sub

    ''' <summary>
    ''' Nothing when the list has no selection. The cast holds because the list's source collection
    ''' only ever contains LayerState2D items.
    ''' </summary>
    Private ReadOnly Property SelectedLayer As LayerState2D
        Get
            Return CType(LayerListBox.SelectedItem, LayerState2D)
        End Get
    End Property

    ''' <summary>
    ''' Adding must come before selecting, since SelectedItem has to be in the list. Selecting then
    ''' raises SelectionChanged, which shows the matching panel and loads it, so the new layer is
    ''' ready to edit at once.
    ''' </summary>
    Private Sub AddLayer(layer As LayerState2D)
        _layers.Add(layer)
        LayerListBox.SelectedItem = layer
    End Sub

    ''' <summary>
    ''' Copies each default field by field and leaves Text unset. A new TextDefaultSettings property
    ''' only takes effect once it is copied here and in the save branch of
    ''' TextPanel_SettingsChanged.
    ''' </summary>
    Private Sub AddTextLayerButton_Click(sender As Object, e As RoutedEventArgs)
        AddLayer(New LayerState2D With {
            .Type = LayerType.Text,
            .FontName = _textDefaults.FontName,
            .FontWeight = _textDefaults.FontWeight,
            .FontStyle = _textDefaults.FontStyle,
            .FontSize = _textDefaults.FontSize,
            .FontColor = _textDefaults.FontColor,
            .OutlineColor = _textDefaults.OutlineColor,
            .OutlineThicknessRatio = _textDefaults.OutlineThicknessRatio,
            .ShadowColor = _textDefaults.ShadowColor,
            .ShadowDirection = _textDefaults.ShadowDirection,
            .ShadowBlurRadius = _textDefaults.ShadowBlurRadius,
            .ShadowOpacity = _textDefaults.ShadowOpacity,
            .ShadowDepth = _textDefaults.ShadowDepth,
            .ShadowDepthRatio = _textDefaults.ShadowDepthRatio,
            .IsRelativeSizing = _textDefaults.IsRelativeSizing,
            .TextAlign = _textDefaults.TextAlign})
    End Sub

    ''' <summary>
    ''' A shape layer takes every other value from LayerState2D's own initial values.
    ''' </summary>
    Private Sub AddShapeLayerButton_Click(sender As Object, e As RoutedEventArgs)
        AddLayer(New LayerState2D With {.Type = LayerType.Shape})
    End Sub

    Private Sub LayerListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim layer = SelectedLayer
        ' With nothing selected, Image stands in, so both panels hide.
        Dim selectedType = If(layer Is Nothing, LayerType.Image, layer.Type)
        TextPanel.Visibility = If(selectedType = LayerType.Text, Visibility.Visible, Visibility.Collapsed)
        ShapePanel.Visibility = If(selectedType = LayerType.Shape, Visibility.Visible, Visibility.Collapsed)

        ' The text panel loads itself from the layer, while for shapes this window sets each
        ' control directly.
        If selectedType = LayerType.Text Then
            TextPanel.UpdateControlsFromState(layer)
        ElseIf selectedType = LayerType.Shape Then
            ' The panel's host contract: set every control with IsUpdatingFromHost on, then RefreshDisplay.
            ShapePanel.IsUpdatingFromHost = True
            With ShapePanel
                ' ShapeType goes in as an index, matching the order ShapePanel_SettingsChanged
                ' casts back from.
                .ShapeTypeComboBox.SelectedIndex = layer.ShapeType
                .ShapeWidthSlider.Value = layer.ShapeWidth
                .ShapeHeightSlider.Value = layer.ShapeHeight
                .StrokeThicknessSlider.Value = layer.StrokeThickness
                ' Colors travel through Border backgrounds. ShapePanel_SettingsChanged reads them
                ' back by casting to SolidColorBrush, so these must stay solid brushes.
                .FillColorBorder.Background = New SolidColorBrush(layer.FillColor)
                .StrokeColorBorder.Background = New SolidColorBrush(layer.StrokeColor)
                .ShapeShadowColorBorder.Background = New SolidColorBrush(layer.ShadowColor)
                ' Ratios are stored as fractions and shown as percentages. A CornerRadiusRatio of
                ' 0.25 puts the slider at 25, and ShapePanel_SettingsChanged divides by 100 to get
                ' 0.25 back.
                .CornerRadiusSlider.Value = layer.CornerRadiusRatio * 100
                .ArrowHeadSizeSlider.Value = layer.ArrowHeadSize
                .ArrowBodySizeSlider.Value = layer.ArrowBodySize
                .EnableCalloutCheckBox.IsChecked = layer.IsCalloutEnabled
                ' Matched by item, not index, so the combo box must hold CalloutLocation values.
                .CalloutLocationComboBox.SelectedItem = layer.CalloutPosition
                .ShapeShadowBlurSlider.Value = layer.ShadowBlurRadius
                .ShapeShadowOpacitySlider.Value = layer.ShadowOpacity
                .ShapeShadowDepthSlider.Value = layer.ShadowDepthRatio * 100
                .ShapeShadowDirectionSlider.Value = layer.ShadowDirection
            End With
            ShapePanel.IsUpdatingFromHost = False
            ShapePanel.RefreshDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Writes every text control into the selected layer in one pass, whichever control changed, so
    ''' the layer mirrors the whole panel. Text itself changes only through TextPanel_EditRequest.
    ''' </summary>
    Private Sub TextPanel_SettingsChanged(sender As Object, e As EventArgs)
        Dim layer = SelectedLayer
        ' The same scale as UpdateControlsFromState: the two ratio sliders show the ratio times 100.
        layer.FontName = TextPanel.SelectedFontName
        layer.FontWeight = TextPanel.SelectedWeight
        layer.FontStyle = TextPanel.SelectedStyle
        layer.FontSize = TextPanel.FontSizeSlider.Value
        layer.FontColor = CType(TextPanel.FontColorRect.Fill, SolidColorBrush).Color
        layer.OutlineColor = CType(TextPanel.OutlineColorRect.Fill, SolidColorBrush).Color
        layer.ShadowColor = CType(TextPanel.ShadowColorRect.Fill, SolidColorBrush).Color
        ' An OutlineSizeSlider value of 5 stores a ratio of 0.05.
        layer.OutlineThicknessRatio = TextPanel.OutlineSizeSlider.Value / 100
        layer.ShadowDepthRatio = TextPanel.ShadowDepthSlider.Value / 100
        layer.ShadowBlurRadius = TextPanel.ShadowBlurSlider.Value
        layer.ShadowOpacity = TextPanel.ShadowOpacitySlider.Value
        layer.ShadowDirection = TextPanel.ShadowDirectionSlider.Value

        ' A right-click on the panel also saves the layer's text settings as the defaults.
        Dim routedArgs = TryCast(e, RoutedEventArgs)
        ' One handler serves both plain changes and save requests. Only routed args carrying
        ' TextToolPanel.SaveDefaultsEvent take this branch. ShadowDepth, IsRelativeSizing and
        ' TextAlign are not read from the panel above, so the layer's existing values for them are
        ' what get saved.
        If routedArgs IsNot Nothing AndAlso routedArgs.RoutedEvent Is TextToolPanel.SaveDefaultsEvent Then
            _textDefaults.FontName = layer.FontName
            _textDefaults.FontWeight = layer.FontWeight
            _textDefaults.FontStyle = layer.FontStyle
            _textDefaults.FontSize = layer.FontSize
            _textDefaults.FontColor = layer.FontColor
            _textDefaults.OutlineColor = layer.OutlineColor
            _textDefaults.OutlineThicknessRatio = layer.OutlineThicknessRatio
            _textDefaults.ShadowColor = layer.ShadowColor
            _textDefaults.ShadowDirection = layer.ShadowDirection
            _textDefaults.ShadowBlurRadius = layer.ShadowBlurRadius
            _textDefaults.ShadowOpacity = layer.ShadowOpacity
            _textDefaults.ShadowDepth = layer.ShadowDepth
            _textDefaults.ShadowDepthRatio = layer.ShadowDepthRatio
            _textDefaults.IsRelativeSizing = layer.IsRelativeSizing
            _textDefaults.TextAlign = layer.TextAlign
        End If
        ' Edits change the layer's properties, not the collection, so the list needs an explicit
        ' refresh to redraw each entry's ToString.
        LayerListBox.Items.Refresh()
    End Sub

    ''' <summary>
    ''' Prompts with the current text prefilled. On a non-empty answer it reloads the text panel so
    ''' the panel shows the new text, then refreshes the list entry. An emptied box is treated the
    ''' same as Cancel.
    ''' </summary>
    Private Sub TextPanel_EditRequest(sender As Object, e As EventArgs)
        Dim layer = SelectedLayer
        ' Cancel returns an empty string, which leaves the text as it was.
        Dim answer = InputBox("テキストを入力してください", Title, layer.Text)
        If answer = "" Then Return
        layer.Text = answer
        TextPanel.UpdateControlsFromState(layer)
        LayerListBox.Items.Refresh()
    End Sub

    ''' <summary>
    ''' The reverse of the shape branch of LayerListBox_SelectionChanged. Each control set there is
    ''' read here, with the same times-100 scale for CornerRadiusRatio and ShadowDepthRatio.
    ''' </summary>
    Private Sub ShapePanel_SettingsChanged(sender As Object, e As EventArgs)
        Dim layer = SelectedLayer
        ' ShapeTypeComboBox's items follow ShapeObjectType's order.
        layer.ShapeType = CType(ShapePanel.ShapeTypeComboBox.SelectedIndex, ShapeObjectType)
        layer.ShapeWidth = ShapePanel.ShapeWidthSlider.Value
        layer.ShapeHeight = ShapePanel.ShapeHeightSlider.Value
        layer.StrokeThickness = ShapePanel.StrokeThicknessSlider.Value
        layer.FillColor = CType(ShapePanel.FillColorBorder.Background, SolidColorBrush).Color
        layer.StrokeColor = CType(ShapePanel.StrokeColorBorder.Background, SolidColorBrush).Color
        ' Text and shape layers store their shadow in the same LayerState2D properties.
        layer.ShadowColor = CType(ShapePanel.ShapeShadowColorBorder.Background, SolidColorBrush).Color
        layer.CornerRadiusRatio = ShapePanel.CornerRadiusSlider.Value / 100
        layer.ArrowHeadSize = ShapePanel.ArrowHeadSizeSlider.Value
        layer.ArrowBodySize = ShapePanel.ArrowBodySizeSlider.Value
        ' IsChecked is a nullable Boolean, and an unset value counts as False.
        layer.IsCalloutEnabled = ShapePanel.EnableCalloutCheckBox.IsChecked.GetValueOrDefault()
        ' With no selection, converting Nothing yields the enum's default value.
        layer.CalloutPosition = CType(ShapePanel.CalloutLocationComboBox.SelectedItem, CalloutLocation)
        layer.ShadowBlurRadius = ShapePanel.ShapeShadowBlurSlider.Value
        layer.ShadowOpacity = ShapePanel.ShapeShadowOpacitySlider.Value
        layer.ShadowDepthRatio = ShapePanel.ShapeShadowDepthSlider.Value / 100
        ' The list is refreshed only after every property has been written, so the entry redraws
        ' once per change.
        layer.ShadowDirection = ShapePanel.ShapeShadowDirectionSlider.Value
        LayerListBox.Items.Refresh()
    End Sub

End Class
