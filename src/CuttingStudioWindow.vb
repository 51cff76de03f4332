' Holds the state of a WPF cutting-design window: theme brushes, the design canvas with its rulers
' and boundary shapes, the property and text-editing inputs, selection, drag, rotate and marquee
' flags, an undo history of string snapshots with direct-action stacks, and constants relating
' canvas pixels to millimetres. The constructor sizes the window and centres it on its owner. It
' then installs whatever BuildUi returns as the content and hooks CuttingStudio_PreviewKeyDown so
' key presses reach the window before the focused control.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports PdfToSvg

Partial Public Class CuttingStudioWindow
    Inherits Window

    ''' <summary>
    ''' Theme brushes built from fixed RGB bytes, one set per window instance; navy becomes the
    ''' window background in the constructor.
    ''' </summary>
    Private ReadOnly navy As Brush = New SolidColorBrush(Color.FromRgb(&H6, &H11, &H1D))
    Private ReadOnly panel As Brush = New SolidColorBrush(Color.FromRgb(&HA, &H1F, &H31))
    Private ReadOnly panel2 As Brush = New SolidColorBrush(Color.FromRgb(&HC, &H28, &H3D))
    Private ReadOnly borderBlue As Brush = New SolidColorBrush(Color.FromRgb(&H1E, &H58, &H7E))
    Private ReadOnly blue As Brush = New SolidColorBrush(Color.FromRgb(&H18, &H8F, &HF7))
    Private ReadOnly cyan As Brush = New SolidColorBrush(Color.FromRgb(&H3D, &HBE, &HFF))
    Private ReadOnly orange As Brush = New SolidColorBrush(Color.FromRgb(&HFF, &H67, &H0))
    Private ReadOnly muted As Brush = New SolidColorBrush(Color.FromRgb(&H9B, &HB1, &HC7))
    Private ReadOnly designCanvas As New Canvas()
    ''' <summary>
    ''' Transparent with zero thickness, so it draws nothing by itself; SnapsToDevicePixels keeps
    ''' its edges on whole device pixels.
    ''' </summary>
    Private ReadOnly cutAreaBorder As New Border() With {
        .BorderBrush = Brushes.Transparent,
        .BorderThickness = New Thickness(0),
        .Background = Brushes.Transparent,
        .SnapsToDevicePixels = True
    }
    ''' <summary>
    ''' Starts collapsed and with hit testing off, so even when shown it never takes mouse input
    ''' from the shapes beneath it.
    ''' </summary>
    Private ReadOnly cutAreaBoundaryRect As New Rectangle() With {
        .Stroke = New SolidColorBrush(Color.FromRgb(&H4E, &H56, &H5E)),
        .StrokeThickness = 1.0R,
        .Fill = Brushes.Transparent,
        .Visibility = Visibility.Collapsed,
        .IsHitTestVisible = False,
        .SnapsToDevicePixels = True
    }
    Private machineBoundaryActivated As Boolean = False
    Private ReadOnly canvasScroll As New ScrollViewer()
    Private ReadOnly topRulerCanvas As New Canvas()
    Private ReadOnly leftRulerCanvas As New Canvas()
    Private ReadOnly rulerCorner As New Border()
    Private ReadOnly layersList As New ListBox()
    Private ReadOnly statusText As New TextBlock()
    Private ReadOnly machineBox As New ComboBox()
    Private ReadOnly unitBox As New ComboBox()
    Private ReadOnly materialWidthBox As New TextBox()
    Private ReadOnly materialUnitText As New TextBlock()
    ''' <summary>
    ''' Keyed by input box, so the unit caption beside any numeric field can be found from the field
    ''' itself.
    ''' </summary>
    Private ReadOnly propertyUnitLabels As New Dictionary(Of TextBox, TextBlock)()
    Private ReadOnly speedBox As New TextBox()
    Private ReadOnly forceBox As New TextBox()
    Private ReadOnly passesBox As New TextBox()
    Private ReadOnly depthBox As New TextBox()
    ''' <summary>
    ''' Both stay Nothing until they are assigned, so code reading them must allow for an unset
    ''' value.
    ''' </summary>
    Private machineCutButton As Button = Nothing
    Private machineSettingsRow As WrapPanel = Nothing
    Private cameoProfilePrepared As Boolean = False
    Private graphtecProfilePrepared As Boolean = False

    ''' <summary>
    ''' Machine limits in millimetres, for example a 300 by 600 mm area for the first profile.
    ''' </summary>
    Private Const CameoMaxWidthMm As Double = 300.0
    Private Const CameoMaxLengthMm As Double = 600.0
    Private Const GraphtecCe6000MaxCutWidthMm As Double = 1190.0
    Private ReadOnly xBox As New TextBox()
    Private ReadOnly yBox As New TextBox()
    Private ReadOnly widthBox As New TextBox()
    Private ReadOnly heightBox As New TextBox()
    Private ReadOnly rotationBox As New TextBox()
    Private ReadOnly textEditorPanel As New StackPanel()
    Private ReadOnly textContentBox As New TextBox()
    Private ReadOnly textFontBox As New ComboBox()
    Private ReadOnly textSizeBox As New ComboBox()
    Private ReadOnly textStyleBox As New ComboBox()
    Private ReadOnly textColorBox As New ComboBox()
    Private updatingTextEditor As Boolean = False
    ''' <summary>
    ''' The dash array is in multiples of stroke thickness: at 1.4 that gives about 5.6 units drawn,
    ''' then 4.2 units gap; it starts hidden and is not hit-testable.
    ''' </summary>
    Private ReadOnly textResizeBorder As New Rectangle() With {
        .Stroke = New SolidColorBrush(Color.FromRgb(&H0, &HBE, &HFF)),
        .StrokeThickness = 1.4,
        .StrokeDashArray = New DoubleCollection From {4, 3},
        .Fill = Brushes.Transparent,
        .Visibility = Visibility.Collapsed,
        .IsHitTestVisible = False
    }
    Private ReadOnly textResizeHandles As New List(Of Thumb)()
    Private isTextResizing As Boolean = False
    Private textResizeDirection As String = ""
    Private textResizeStartWidth As Double = 0.0
    Private textResizeStartHeight As Double = 0.0
    ''' <summary>
    ''' A start scale of 1.0 on both axes means unscaled.
    ''' </summary>
    Private textResizeStartScaleX As Double = 1.0
    Private textResizeStartScaleY As Double = 1.0
    Private rightLayersRow As RowDefinition = Nothing
    Private layersCardPanel As Border = Nothing
    Private ReadOnly toolButtons As New Dictionary(Of StudioTool, Button)()
    Private ReadOnly items As New List(Of FrameworkElement)()
    ''' <summary>
    ''' Associates an element with a Guid group id, keyed by the element itself.
    ''' </summary>
    Private ReadOnly itemGroupIds As New Dictionary(Of FrameworkElement, Guid)()
    Private groupButton As Button = Nothing
    ''' <summary>
    ''' Select is bracketed because it is a Visual Basic keyword; the values run 0 to 5 explicitly.
    ''' </summary>
    Private Enum StudioTool
        [Select] = 0
        Rectangle = 1
        Circle = 2
        Pencil = 3
        Line = 4
        Text = 5
    End Enum
    ''' <summary>
    ''' The window opens with the selection tool active.
    ''' </summary>
    Private currentTool As StudioTool = StudioTool.[Select]
    Private ReadOnly selectedItems As New List(Of FrameworkElement)()
    Private dragStart As Point
    Private itemStartLeft As Double
    Private itemStartTop As Double
    ''' <summary>
    ''' Per-element starting positions keyed by element, so several selected items can be moved
    ''' relative to their own origins.
    ''' </summary>
    Private ReadOnly groupStartPositions As New Dictionary(Of FrameworkElement, Point)()
    Private isDragging As Boolean = False
    Private isRotating As Boolean = False
    Private rotationStartMouseAngle As Double = 0.0
    Private groupRotationCenter As Point
    Private ReadOnly groupRotationStartCenters As New Dictionary(Of FrameworkElement, Point)()
    Private ReadOnly groupRotationStartAngles As New Dictionary(Of FrameworkElement, Double)()
    ''' <summary>
    ''' Stay Nothing until assigned, unlike the ReadOnly dictionaries above, which always exist.
    ''' </summary>
    Private rightRotateUndoPositions As Dictionary(Of FrameworkElement, Point) = Nothing
    Private rightRotateUndoAngles As Dictionary(Of FrameworkElement, Double) = Nothing
    Private isDrawing As Boolean = False
    Private isMarqueeSelecting As Boolean = False
    Private marqueeStart As Point
    ''' <summary>
    ''' Fill alpha 25 of 255 makes the marquee about 10 percent opaque; dashes are 5 on and 3 off in
    ''' stroke-thickness units.
    ''' </summary>
    Private ReadOnly selectionRect As New Rectangle() With {
        .Stroke = New SolidColorBrush(Color.FromRgb(&H1A, &H99, &HFF)),
        .StrokeThickness = 1.2,
        .StrokeDashArray = New DoubleCollection From {5, 3},
        .Fill = New SolidColorBrush(Color.FromArgb(25, &H1A, &H99, &HFF)),
        .Visibility = Visibility.Collapsed,
        .IsHitTestVisible = False
    }
    ''' <summary>
    ''' Each entry is one snapshot stored as a list of strings; an index of -1 matches the empty
    ''' list at start.
    ''' </summary>
    Private ReadOnly history As New List(Of List(Of String))()
    Private historyIndex As Integer = -1
    Private restoringHistory As Boolean = False
    ''' <summary>
    ''' Stacks, so the most recently pushed action is the first popped.
    ''' </summary>
    Private ReadOnly directUndoActions As New Stack(Of StudioDirectAction)()
    Private ReadOnly directRedoActions As New Stack(Of StudioDirectAction)()
    Private pendingBeforeState As List(Of String) = Nothing
    Private tempShape As Shape = Nothing
    Private pencilPoints As PointCollection = Nothing
    Private itemCounter As Integer = 0
    ''' <summary>
    ''' At 0.5 pixels per millimetre, a 100 mm width maps to 50 pixels.
    ''' </summary>
    Private Const PixelsPerMm As Double = 0.5
    ''' <summary>
    ''' Cut jobs start at the machine origin, so the Cameo job sends offsetMm 0.
    ''' </summary>
    Private Const CutOriginXmm As Double = 0.0
    ''' <summary>
    ''' The Y origin is likewise zero, so neither axis is shifted.
    ''' </summary>
    Private Const CutOriginYmm As Double = 0.0
    ''' <summary>
    ''' At 0.5 millimetres per pixel, a 100 pixel span maps to 50 mm.
    ''' </summary>
    Private Const CutMmPerPixel As Double = 0.5
    ''' <summary>
    ''' 0 means "panel setting": force and speed stay whatever is set on the Graphtec panel, and
    ''' nothing is sent for them.
    ''' </summary>
    Private Const GraphtecDefaultForce As Integer = 0
    Private Const GraphtecDefaultSpeed As Integer = 0
    Private currentViewZoom As Double = 1.0
    ''' <summary>
    ''' Identity scale to match the starting zoom of 1.0.
    ''' </summary>
    Private ReadOnly canvasZoomTransform As New ScaleTransform(1.0, 1.0)
    ''' <summary>
    ''' Both start at 0 mm.
    ''' </summary>
    Private importedDocumentWidthMm As Double = 0.0
    Private importedDocumentHeightMm As Double = 0.0
    ''' <summary>
    ''' Measurements start in millimetres.
    ''' </summary>
    Private currentUnit As String = "mm"

    Public Sub New()
        Title = "SyveLin - Cutting Studio"
        Width = 1540.0
        Height = 880.0
        ' Minimums stop the window from shrinking below 1160 by 700.
        MinWidth = 1160.0
        MinHeight = 700.0
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Background is set before the content is built.
        Background = navy
        Content = BuildUi()
        ' PreviewKeyDown is a tunnelling event, so the window handles keys before any focused text
        ' box gets them.
        AddHandler PreviewKeyDown, AddressOf CuttingStudio_PreviewKeyDown
    End Sub
End Class
