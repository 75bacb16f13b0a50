Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Media
Namespace Wpf3DImageEditor
''' <summary>
''' Holds one layer's settings. The Calculated values are worked out on every read, so they follow
''' any later change to size, font size or image.
''' </summary>
Public Class LayerState2D
    ' デフォルト値を設定するコンストラクタ
    Public Sub New()
        ' プロパティの既定値をここで設定する
        Me.TextAlign = TextAlignment.Left
        Me.LineHeightRatio = 1.2 ' デフォルトの行高さ (フォントサイズの120%)

        Me.Opacity = 1.0
        Me.IsCanvas = False
        Me.CanvasColor = Colors.Transparent
        Me.IsFixed = False
        Me.Type = LayerType.Image ' 型推論に任せず、ここでデフォルト値を明示的に代入
        Me.ImageWidth = 0
        Me.ImageHeight = 0
        Me.Center = New Point(0, 0)
        Me.Scale = 1.0
        Me.Angle = 0.0
        Me.ZIndex = 0
        ' Relative sizing is on by default, so the absolute outline, shadow depth and corner
        ' radius below stay unused until it is turned off.
        Me.IsRelativeSizing = True
        Me.OutlineThicknessRatio = 0.02
        Me.Text = "新しいテキスト"
        Me.FontName = "メイリオ"
        Me.FontWeight = FontWeights.Normal
        Me.FontStyle = FontStyles.Normal
        Me.FontSize = 150.0 ' デフォルトのフォントサイズ
        Me.FontColor = Colors.White
        Me.OutlineColor = Colors.Black
        Me.OutlineThickness = 0.0
        Me.ShadowColor = Colors.Black
        Me.ShadowDepth = 0.0
        Me.ShadowDirection = 315.0
        Me.ShadowBlurRadius = 0.0
        Me.ShadowOpacity = 1.0
        Me.ShadowDepthRatio = 0.05

        Me.ShapeType = ShapeObjectType.Square
        Me.ShapeWidth = 400.0
        Me.ShapeHeight = 300.0
        Me.FillColor = Colors.White
        Me.StrokeColor = Colors.Black
        Me.StrokeThickness = 2.0
        Me.CornerRadius = 20.0
        Me.CornerRadiusRatio = 0.1
        Me.ArrowHeadSize = 0.3
        Me.ArrowBodySize = 0.4
        Me.IsCalloutEnabled = False
        Me.CalloutPosition = CalloutLocation.Left ' ここで初期値を Left に設定
    End Sub


    Public Property TextAlign As TextAlignment
    ''' <summary>
    ''' フォントサイズに対する行の高さの比率
    ''' </summary>
    Public Property LineHeightRatio As Double
    ''' <summary>
    ''' 不透明度 (0.0から1.0の範囲)
    ''' </summary>
    Public Property Opacity As Double
    ''' <summary>
    ''' キャンバスを表すレイヤーかどうか
    ''' </summary>
    Public Property IsCanvas As Boolean
    ''' <summary>
    ''' キャンバスの色 (IsCanvasがTrueの場合に有効)
    ''' </summary>
    Public Property CanvasColor As Color
    ''' <summary>
    ''' Z Fighting対策としてこのレイヤーをキャンバスより前面に固定する場合はtrue
    ''' </summary>
    Public Property IsFixed As Boolean
    ''' <summary>
    ''' レイヤーの種類 (画像、テキスト、図形など)
    ''' </summary>
    Public Property Type As LayerType
    ''' <summary>
    ''' 画像の場合の元のファイルパス (表示用など)
    ''' </summary>
    Public Property ImagePath As String
    ''' <summary>
    ''' レイヤーに表示する画像データ (BitmapSourceへの参照)
    ''' キャンバスレイヤーは色で塗りつぶすため、通常は空白の画像データ参照を持つ
    ''' </summary>
    Public Property ImageSource As BitmapSource
    Public Property OriginalImageSource As System.Windows.Media.Imaging.BitmapSource
    ' 画像の元の幅
    Public Property ImageWidth As Double
    ' 画像の元の高さ
    Public Property ImageHeight As Double
    ''' <summary>
    ''' キャンバス上でのレイヤーの中心座標 (キャンバスの左上が原点、ピクセル単位)
    ''' </summary>
    Public Property Center As Point
    ''' <summary>
    ''' レイヤーの拡大率 (ImageSourceのピクセルサイズに対する比率)
    ''' </summary>
    Public Property Scale As Double
    ''' <summary>
    ''' キャンバスの中心を軸としてレイヤーを時計回りに回転させた角度 (度単位)
    ''' </summary>
    Public Property Angle As Double
    ''' <summary>
    ''' カメラからの距離（Z-値）に基づいて決定される重なりの順序
    ''' </summary>
    Public Property ZIndex As Integer

    ''' 対象が画像の場合、この値を設定する。画像が空の場合、空のファイル名を設定する。
    Public Property FileName As String

    Public Overrides Function ToString() As String
        ' The canvas check comes first, so a canvas gets the same label whatever its Type or
        ' IsFixed say.
        If Me.IsCanvas Then
            Return "【キャンバス】"
        Else
            Dim prefix As String = ""
            If Me.IsFixed = True Then
                prefix = "＜固定＞"
            End If
            Select Case Me.Type
                Case LayerType.Image
                    ' A FileName of Nothing shows as an empty name after the label.
                    Return $"{prefix}【画像】{Me.FileName}"
                Case LayerType.Text
                    If String.IsNullOrWhiteSpace(Me.Text) Then
                        Return $"{prefix}【テキスト】(未入力)"
                    Else
                        ' Only the text before the first line break of any kind is shown.
                        Dim firstLine As String = Me.Text.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)(0)
                        ' Text longer than ten characters is cut to the first ten plus "...". Ten
                        ' or fewer are shown whole.
                        Dim displayText As String = If(firstLine.Length > 10, firstLine.Substring(0, 10) & "...", firstLine)
                        Return $"{prefix}【テキスト】{displayText}"
                    End If
                Case LayerType.Shape
                    Dim shapeDescription As String
                    Select Case Me.ShapeType
                        Case ShapeObjectType.Square
                            shapeDescription = "四角"
                        Case ShapeObjectType.Ellipse
                            shapeDescription = "楕円"
                        Case ShapeObjectType.Arrow
                            shapeDescription = "矢印"
                        Case Else
                            shapeDescription = "不明な図形"
                    End Select
                    Return $"{prefix}【図形】{shapeDescription}"
                Case Else
                    Return $"{prefix}【不明なレイヤー】"
            End Select
        End If
    End Function

    ''' <summary>
    ''' 輪郭の太さをフォントサイズの比率で指定するかを示す値
    ''' </summary>
    Public Property IsRelativeSizing As Boolean
    ''' <summary>
    ''' 輪郭の太さをフォントサイズに対する相対比率で保持 (例: 0.02 はフォントサイズの2%)
    ''' </summary>
    Public Property OutlineThicknessRatio As Double
    ''' <summary>
    ''' テキストレイヤーなら文字サイズか、図形レイヤーなら、幅か高さのよわいほう、それ以外は画像の短い辺を返す
    ''' </summary>
    Public ReadOnly Property BaseSize As Double
        Get
            Select Case Me.Type
                Case LayerType.Text
                    Return Me.FontSize
                Case LayerType.Shape
                    ' Shapes use their shorter side. The default 400 by 300 gives 300, so a corner
                    ' ratio of 0.1 gives a radius of 30.
                    Return Math.Min(Me.ShapeWidth, Me.ShapeHeight)
                Case Else ' Image or Canvas
                    If Me.ImageSource IsNot Nothing Then
                        ' Images use their shorter pixel side. For example, 1920 by 1080 gives
                        ' 1080.
                        Return Math.Min(Me.ImageSource.PixelWidth, Me.ImageSource.PixelHeight)
                    Else
                        ' With no image the base is 1, so every relative value equals its ratio.
                        ' For example, an outline ratio of 0.02 gives 0.02.
                        Return 1
                    End If
            End Select
        End Get
    End Property

    ''' <summary>
    ''' 実際にレンダリングされる輪郭の厚さを計算 (IsRelativeSizingに基づき内部状態から導出)
    ''' </summary>
    Public ReadOnly Property CalculatedOutlineThickness As Double
        Get
            ' Relative mode ignores OutlineThickness. The default font size 150 times the ratio
            ' 0.02 gives 3.
            If Me.IsRelativeSizing Then
                Return Me.BaseSize * Me.OutlineThicknessRatio
            Else
                ' Switching modes never converts between the ratio and the absolute value. Each
                ' mode keeps its own stored number.
                Return Me.OutlineThickness ' この値を設定した後IsRelativeSizingをtrueにしてたまま動かすと値が元に戻ってしまう
            End If
        End Get
    End Property
    ''' <summary>
    ''' レイヤーの状態を複製する
    ''' </summary>
    Public Function Clone() As LayerState2D
        ' MemberwiseClone copies every field. Reference members such as OriginalImageSource are
        ' shared by both copies unless they are replaced below.
        Dim newClone As LayerState2D = CType(Me.MemberwiseClone(), LayerState2D)
        ' Point is a structure, so the copy holds its own value and never aliases the source.
        newClone.Center = New Point(Me.Center.X, Me.Center.Y)
        ' A layer without an image keeps Nothing in the copy.
        If Me.ImageSource IsNot Nothing Then
            ' BitmapSource.Clone makes a separate, modifiable copy, so later changes to one
            ' layer's image do not reach the other.
            newClone.ImageSource = Me.ImageSource.Clone()
        End If
        Return newClone
    End Function
    ''' <summary>
    ''' Text layer properties
    ''' テキストで置き換えたい文字が含まれる場合に参照するプロパティ
    ''' </summary>
    Public Property Text As String ' テキストの内容
    Public Property FontName As String ' フォント名
    Public Property FontWeight As FontWeight ' 文字の太さ
    Public Property FontStyle As FontStyle ' 文字の斜体
    Public Property FontSize As Double ' 文字の大きさ
    ''' <summary>
    ''' 文字の色（Brushクラスのオブジェクトに直接色を設定することによって、透過にもできる）
    ''' </summary>
    Public Property FontColor As Color
    ''' <summary>
    ''' アウトライン（縁取り）の色。 透過にした場合でもこの色を設定する。
    ''' </summary>
    Public Property OutlineColor As Color
    ''' <summary>
    ''' アウトライン（縁取り）の太さ
    ''' 0の場合はアウトライン無し
    ''' </summary>
    Public Property OutlineThickness As Double
    ''' <summary>
    ''' 影の色
    ''' </summary>
    Public Property ShadowColor As Color
    ''' <summary>
    ''' 影の太さ（移動量）
    ''' </summary>
    Public Property ShadowDepth As Double
    ''' <summary>
    ''' 影の角度
    ''' </summary>
    Public Property ShadowDirection As Double
    ''' <summary>
    ''' 影のぼかし
    ''' </summary>
    Public Property ShadowBlurRadius As Double
    ''' <summary>
    ''' 影の透明度
    ''' </summary>
    Public Property ShadowOpacity As Double
    ''' <summary>
    ''' フォントサイズに対する影の深さの比率
    ''' </summary>
    Public Property ShadowDepthRatio As Double
    ''' <summary>
    ''' フォントサイズを基準とした影の深さ (IsRelativeSizingに基づき内部状態とここから導出)
    ''' </summary>
    Public ReadOnly Property CalculatedShadowDepth As Double
        Get
            If Me.IsRelativeSizing Then
                ' For example, a text layer at size 150 with a ratio of 0.05 gets a shadow depth
                ' of 7.5.
                Return Me.BaseSize * Me.ShadowDepthRatio
            Else
                Return Me.ShadowDepth ' 絶対値モードの場合
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the FontFamily object based on the FontName property.
    ''' Handles embedded fonts and falls back to a system font if the specified font is not found.
    ''' </summary>
    Public ReadOnly Property FontFamily As FontFamily
        Get
            ' Embedded font (substitute "Delasuko Gothic One" to default font)
            If Me.FontName.Equals("Delasuko Gothic One", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' The pack URI loads the font bundled with the application from its Fonts
                    ' folder, not an installed font.
                    Return New FontFamily(New Uri("pack://application:,,,/"), "./Fonts/#Delasuko Gothic One")
                Catch ex As Exception
                    ' Font file not found or invalid format
                    Return New FontFamily("メイリオ")
                End Try
            Else
                ' Typeface (system font)
                Try
                    ' If building the family fails, it falls back to メイリオ, the same default font
                    ' the constructor sets.
                    Return New FontFamily(Me.FontName)
                Catch ex As Exception
                    ' Specified font not found, fall back to a default font
                    Return New FontFamily("メイリオ")
                End Try
            End If
        End Get
    End Property


    ''' <summary>
    ''' Shape layer properties
    ''' 図形の作成に必要なプロパティ
    ''' </summary>
    Public Property ShapeType As ShapeObjectType ' 図形の種類
    Public Property ShapeWidth As Double ' 図形の幅
    Public Property ShapeHeight As Double ' 図形の高さ
    Public Property FillColor As Color ' 内部を塗りつぶす色
    Public Property StrokeColor As Color ' 図形の縁取り色 （Fillが透明でも、Strokeが透明とはならない）
    Public Property StrokeThickness As Double ' 図形の枠線の厚み ( 0ps なら枠線を描かない）
    ''' <summary>
    ''' 絶対値としての角丸の半径
    ''' 相対評価の場合は無視される
    ''' 図形で参照される
    ''' </summary>
    Public Property CornerRadius As Double ' 図形の四隅の角の丸めの半径 (0dpsで角丸なし）
    ''' <summary>
    ''' 相対的な値としての角丸の割合
    ''' UI上で設定された数値をそのまま保持する
    ''' </summary>
    Public Property CornerRadiusRatio As Double ' 図形の四隅の角の丸め。小数で、0 から 0.5 (0%-50%)
    ''' <summary>
    ''' 角丸の半径 (ShapeObjectType.Squareの場合のみ、IsRelativeSizingに基づき内部状態とここから導出)
    ''' </summary>
    Public ReadOnly Property CalculatedCornerRadius As Double
        Get
            ' Relative mode leaves CornerRadius unused, and the radius grows with BaseSize.
            If Me.IsRelativeSizing Then
                Return Me.BaseSize * Me.CornerRadiusRatio
            Else
                Return Me.CornerRadius ' 絶対値モードの場合
            End If
        End Get
    End Property

    ''' <summary>
    ''' 矢印の矢じり部分の幅(ShapeObjectType.Arrow) の時に相対評価される
    ''' </summary>
    Public Property ArrowHeadSize As Double ' 矢印の矢じり、図形の高さの何割か
    ''' <summary>
    ''' 矢印の矢印の尾部分の幅(ShapeObjectType.Arrow) の時に相対評価される
    ''' </summary>
    Public Property ArrowBodySize As Double ' 矢印の尾、図形の高さの何割か

    ''' <summary>
    ''' 吹き出しのしっぽを表示するかどうか
    ''' </summary>
    Public Property IsCalloutEnabled As Boolean ' 図形の吹き出しを表示するかどうか
    ''' <summary>
    ''' 吹き出し位置の列挙
    ''' </summary>
    Public Property CalloutPosition As CalloutLocation

End Class
End Namespace
