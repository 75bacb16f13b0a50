' Holds default text styling (font, fill, outline, shadow, alignment) as settable auto-properties
' whose initial values are fixed defaults.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Namespace Wpf3DImageEditor
''' <summary>
''' Each new instance starts with these initializer values; setters do no validation, so any Double,
''' including zero or negative, is stored as given.
''' </summary>
Public Class TextDefaultSettings
    Public Property FontName As String = "メイリオ"
    Public Property FontWeight As FontWeight = FontWeights.Normal
    Public Property FontStyle As System.Windows.FontStyle = FontStyles.Normal
    Public Property FontSize As Double = 150

    Public Property FontColor As Color = Colors.White

    Public Property OutlineColor As Color = Colors.Black
    Public Property OutlineThicknessRatio As Double = 0


    '影
    Public Property ShadowColor As Color = Colors.Black
    Public Property ShadowDirection As Double = 315
    Public Property ShadowBlurRadius As Double = 0
    Public Property ShadowOpacity As Double = 0.7
    Public Property ShadowDepth As Double = 5
    ''' <summary>
    ''' Both a fixed ShadowDepth and this ratio exist; this ratio starts at zero.
    ''' </summary>
    Public Property ShadowDepthRatio As Double = 0


    Public Property IsRelativeSizing As Boolean = True

    Public Property TextAlign As TextAlignment = TextAlignment.Left
End Class


End Namespace
