' A WPF panel for editing text-layer settings: it holds font, color, outline and shadow controls
' and fills them from a LayerState2D through UpdateControlsFromState. User edits made with the
' sliders, color swatches or WinForms font and color dialogs refresh the readouts and raise
' SettingsChanged for the host. The host is expected to read the new values back from the controls
' and the Selected* properties. Clicking the text preview raises EditRequest instead, and a
' right-click raises SettingsChanged carrying SaveDefaultsEvent. The IsUpdatingFromHost flag stops
' a programmatic reload from echoing back as a user change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Huntthumbnailn.Wpf3DImageEditor

Namespace Wpf3DImageEditor


Public Class TextToolPanel
    Inherits UserControl


    ''' <summary>
    ''' True only while UpdateControlsFromState is writing slider values, so OnControlValueChanged
    ''' ignores the ValueChanged events that this writing fires.
    ''' </summary>
    Public IsUpdatingFromHost As Boolean = False


    Public Event SettingsChanged As EventHandler

    Public Shared ReadOnly SaveDefaultsEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SaveDefaults", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(TextToolPanel))

    Public Property SelectedFontName As String
    Public Property SelectedWeight As FontWeight
    Public Property SelectedStyle As FontStyle


    ''' <summary>
    ''' Raised when the preview text is clicked; the panel itself has no text editor.
    ''' </summary>
    Public Event EditRequest As EventHandler
    Public Sub New()
        Me.InitializeComponent()
        AddHandler FontSizeSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler OutlineSizeSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler FontButton.Click, AddressOf FontButton_Click
        AddHandler ShadowBlurSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShadowOpacitySlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShadowDepthSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ShadowDirectionSlider.ValueChanged, AddressOf OnControlValueChanged
        AddHandler ContentTextBlock.MouseLeftButtonDown, AddressOf ContentTextBlock_MouseLeftButtonDown
    End Sub
    Private Sub ContentTextBlock_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        RaiseEvent EditRequest(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Sets the flag before touching any slider and clears it only after the readouts are
    ''' refreshed, so loading a state raises no SettingsChanged.
    ''' </summary>
    Public Sub UpdateControlsFromState(state As LayerState2D)

        IsUpdatingFromHost = True


        SelectedFontName = state.FontName
        SelectedWeight = state.FontWeight
        SelectedStyle = state.FontStyle


        If String.IsNullOrEmpty(state.Text) Then

            ContentTextBlock.Text = "(クリックして編集)"

        Else

            ' Only the first line is previewed, e.g. "Title" & vbCrLf & "Sub" shows "Title";
            ' vbCrLf is listed first so a CRLF pair is not split as two breaks.
            ContentTextBlock.Text = state.Text.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)(0)

        End If


        FontSizeSlider.Value = state.FontSize
        FontColorRect.Fill = New SolidColorBrush(state.FontColor)
        OutlineColorRect.Fill = New SolidColorBrush(state.OutlineColor)
        ShadowColorRect.Fill = New SolidColorBrush(state.ShadowColor)
        ' Ratios are shown as percentages, e.g. 0.05 gives a slider value of 5.
        OutlineSizeSlider.Value = state.OutlineThicknessRatio * 100
        ShadowDepthSlider.Value = state.ShadowDepthRatio * 100
        ShadowBlurSlider.Value = state.ShadowBlurRadius
        ShadowOpacitySlider.Value = state.ShadowOpacity
        ShadowDirectionSlider.Value = state.ShadowDirection

        UpdateAllTextDisplays()
        IsUpdatingFromHost = False
    End Sub


    Public Sub UpdateAllTextDisplays()
        FontSizeText.Text = FontSizeSlider.Value.ToString("F0")
        OutlineSizeText.Text = OutlineSizeSlider.Value.ToString("F0")
        ShadowBlurText.Text = ShadowBlurSlider.Value.ToString("F0")
        ' P0 multiplies by 100, so an opacity of 0.5 reads as 50 with a percent sign.
        ShadowOpacityText.Text = ShadowOpacitySlider.Value.ToString("P0")
        ShadowDepthText.Text = ShadowDepthSlider.Value.ToString("F0")
        ShadowDirectionText.Text = ShadowDirectionSlider.Value.ToString("F0") & "°"

        CurrentFontNameTextBlock.Text = $"{SelectedFontName} {SelectedWeight} {SelectedStyle}"
    End Sub

    Private Sub TextToolPanel_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        ' Listeners can tell this request apart from ordinary edits by checking whether the args
        ' are RoutedEventArgs whose RoutedEvent is SaveDefaultsEvent.
        RaiseEvent SettingsChanged(Me, New RoutedEventArgs(SaveDefaultsEvent))

    End Sub
    Private Sub OnControlValueChanged(sender As Object, e As EventArgs)
        If IsUpdatingFromHost Then Return

        UpdateAllTextDisplays()

        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub ColorBorder_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Expects the sender to be a Border whose Child is a Rectangle; the new color is kept only
        ' in that rectangle's Fill.
        Dim colorRect As Rectangle = CType(CType(sender, Border).Child, Rectangle)
        Dim dialog As New System.Windows.Forms.ColorDialog()
        If TypeOf colorRect.Fill Is SolidColorBrush Then
            dialog.Color = CType(colorRect.Fill, SolidColorBrush).Color.ToDrawingColor()
        End If

        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            colorRect.Fill = New SolidColorBrush(dialog.Color.ToMediaColor())

            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub
    Private Sub FontButton_Click(sender As Object, e As RoutedEventArgs)
        Dim fontDialog As New System.Windows.Forms.FontDialog()
        ' Only Bold and Italic carry over into the dialog, so other weights open as regular. If
        ' building the font throws, the dialog opens with its own default font.
        Try
            Dim drawingStyle As New System.Drawing.FontStyle()
            If SelectedWeight = FontWeights.Bold Then drawingStyle = drawingStyle Or System.Drawing.FontStyle.Bold
            If SelectedStyle = FontStyles.Italic Then drawingStyle = drawingStyle Or System.Drawing.FontStyle.Italic
            fontDialog.Font = New System.Drawing.Font(SelectedFontName, CSng(FontSizeSlider.Value), drawingStyle)

        Catch
        End Try
        If fontDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            SelectedFontName = fontDialog.Font.Name
            ' After OK the weight and style collapse to Bold or Normal and Italic or Normal.
            SelectedWeight = If(fontDialog.Font.Bold, FontWeights.Bold, FontWeights.Normal)
            SelectedStyle = If(fontDialog.Font.Italic, FontStyles.Italic, FontStyles.Normal)


            UpdateAllTextDisplays() ' 見た目更新

            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub
End Class

Public Module ColorExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function ToDrawingColor(ByVal c As System.Windows.Media.Color) As System.Drawing.Color
        ' Copies each channel, including alpha, unchanged.
        Return System.Drawing.Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ToMediaColor(ByVal c As System.Drawing.Color) As System.Windows.Media.Color
        Return System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function
End Module


End Namespace
