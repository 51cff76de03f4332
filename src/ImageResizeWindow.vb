' Builds a WPF window in code that lets a user pick image files and re-encode each one as a lossy
' WebP no larger than a chosen size in kilobytes, written into a reduced_pic folder. The
' constructor builds the whole visual tree once. The select handler fills a shared list of paths,
' and the reduce handler reads that list together with the combo box selection. Each file is
' compressed on a thread-pool task by CompressFile, which tries shrinking scales with a binary
' search over quality and calls EncodeWebp for every trial. Between files, the handler updates the
' result list, progress bar and animated loading card back on the UI thread.
Imports System.IO
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports SixLabors.ImageSharp.Formats.Webp
Imports SixLabors.ImageSharp.Processing

Public Class ImageResizeWindow
    Inherits Window

    ''' <summary>
    ''' Shared palette brushes reused by BuildUi and the helper builders, so panels and buttons
    ''' share the same colours; as field initializers they are assigned before the constructor body
    ''' calls BuildUi.
    ''' </summary>
    Private ReadOnly navy As Brush = New SolidColorBrush(Color.FromRgb(6, 17, 29))
    Private ReadOnly panelBackground As Brush = New SolidColorBrush(Color.FromRgb(12, 31, 49))
    Private ReadOnly panelBorderBrush As Brush = New SolidColorBrush(Color.FromRgb(31, 88, 126))
    Private ReadOnly blue As Brush = New SolidColorBrush(Color.FromRgb(26, 153, 255))
    Private ReadOnly orange As Brush = New SolidColorBrush(Color.FromRgb(255, 103, 0))
    Private ReadOnly cyan As Brush = New SolidColorBrush(Color.FromRgb(61, 190, 255))
    Private ReadOnly muted As Brush = New SolidColorBrush(Color.FromRgb(155, 177, 199))

    ''' <summary>
    ''' These controls are fields so that the event handlers can update them after BuildUi has set
    ''' their properties and placed them in the layout.
    ''' </summary>
    Private ReadOnly txtFolder As New TextBlock()
    Private ReadOnly cmbTargetKb As New ComboBox()
    Private ReadOnly txtStatus As New TextBlock()
    Private ReadOnly txtStats As New TextBlock()
    Private ReadOnly progress As New ProgressBar()
    Private ReadOnly resizeLoadingCard As New Border()
    Private ReadOnly resizeLoadingDetail As New TextBlock()
    Private ReadOnly resizeLoadingBarTransform As New TranslateTransform()
    Private ReadOnly filesList As New ListBox()
    Private ReadOnly btnReduce As New Button()
    Private ReadOnly btnOpenOutput As New Button()

    ''' <summary>
    ''' Set by ReduceImagesAsync to the reduced_pic folder beside the first processed file and read
    ''' by OpenOutputFolder; it stays empty until a batch has run.
    ''' </summary>
    Private currentOutputFolder As String = ""
    ''' <summary>
    ''' Paths from the last accepted dialog; replaced as a whole on each selection and read by
    ''' LoadImagePreview and ReduceImagesAsync.
    ''' </summary>
    Private ReadOnly selectedImages As New List(Of String)()

    ''' <summary>
    ''' Extensions accepted from the dialog, matched case-insensitively so "photo.JPG" is kept as
    ''' well as "photo.jpg"; the set lists the same extensions as the dialog filter.
    ''' </summary>
    Private Shared ReadOnly SupportedExts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".jpg", ".jpeg", ".png", ".webp", ".bmp", ".tif", ".tiff"
    }

    Public Sub New()
        Title = "TELVITIA Tools - Image Resize"
        Width = 1180
        Height = 760
        MinWidth = 980
        MinHeight = 650
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = navy

        ' The whole tree is built here, so every field control is laid out before the window is
        ' shown.
        Content = BuildUi()
    End Sub

    Private Function BuildUi() As UIElement
        ' Four rows: header, control bar, a star-sized content row that takes all remaining
        ' height, and the legend line.
        Dim root As New Grid() With {.Margin = New Thickness(22)}
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim header As New Grid() With {.Margin = New Thickness(0, 0, 0, 18)}
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim titlePanel As New StackPanel()
        titlePanel.Children.Add(New TextBlock() With {
            .Text = "Image Reduce / Resize",
            .Foreground = Brushes.White,
            .FontSize = 32,
            .FontWeight = FontWeights.Bold
        })
        titlePanel.Children.Add(New TextBlock() With {
            .Text = "Select one or multiple images and reduce them to your chosen target KB",
            .Foreground = muted,
            .FontSize = 14,
            .Margin = New Thickness(0, 4, 0, 0)
        })
        header.Children.Add(titlePanel)
        ' The loading card starts collapsed, so the header's auto column takes no width until
        ' StartResizeLoading shows it.
        BuildResizeLoadingCard()
        Grid.SetColumn(resizeLoadingCard, 1)
        header.Children.Add(resizeLoadingCard)
        root.Children.Add(header)

        Dim controls As New Border() With {
            .Background = panelBackground,
            .BorderBrush = panelBorderBrush,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(14),
            .Margin = New Thickness(0, 0, 0, 15)
        }
        Grid.SetRow(controls, 1)

        Dim controlsGrid As New Grid()
        ' Columns are label, stretching selection text, select button, target panel and reduce
        ' button; only the text column stretches, so long text trims with an ellipsis instead of
        ' pushing the buttons off.
        controlsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        controlsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        controlsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        controlsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        controlsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        controls.Child = controlsGrid

        Dim folderLabel As New TextBlock() With {
            .Text = "Images",
            .Foreground = muted,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 8, 0)
        }
        controlsGrid.Children.Add(folderLabel)

        txtFolder.MinHeight = 38
        txtFolder.Margin = New Thickness(0, 0, 10, 0)
        txtFolder.VerticalAlignment = VerticalAlignment.Center
        txtFolder.Foreground = cyan
        txtFolder.FontSize = 15
        txtFolder.FontWeight = FontWeights.SemiBold
        txtFolder.Text = "No images selected"
        txtFolder.TextTrimming = TextTrimming.CharacterEllipsis
        Grid.SetColumn(txtFolder, 1)
        controlsGrid.Children.Add(txtFolder)

        Dim btnSelect = MakeButton("SELECT IMAGES", blue)
        AddHandler btnSelect.Click, AddressOf SelectImages
        Grid.SetColumn(btnSelect, 2)
        controlsGrid.Children.Add(btnSelect)

        Dim targetPanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(12, 0, 12, 0)
        }
        targetPanel.Children.Add(New TextBlock() With {
            .Text = "Target KB",
            .Foreground = muted,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 7, 0)
        })
        cmbTargetKb.Width = 125
        cmbTargetKb.Style = CreateLuxuryComboStyle()
        cmbTargetKb.ItemContainerStyle = CreateLuxuryItemStyle()
        cmbTargetKb.Height = 38
        cmbTargetKb.FontSize = 14
        cmbTargetKb.IsEditable = False
        ' Adds 15 boxed Integer items from 100 down to 30 in steps of 5, which lets
        ' ReduceImagesAsync convert SelectedItem back with CInt; setting SelectedItem to 100 picks
        ' the first item by value equality.
        For kb As Integer = 100 To 30 Step -5
            cmbTargetKb.Items.Add(kb)
        Next
        cmbTargetKb.SelectedItem = 100
        targetPanel.Children.Add(cmbTargetKb)
        Grid.SetColumn(targetPanel, 3)
        controlsGrid.Children.Add(targetPanel)

        btnReduce.Content = "REDUCE IMAGES"
        btnReduce.Width = 190
        StyleButton(btnReduce, orange)
        ' ReduceImagesAsync is an Async Sub, so the Click event returns at its first Await while
        ' the batch keeps running.
        AddHandler btnReduce.Click, AddressOf ReduceImagesAsync
        Grid.SetColumn(btnReduce, 4)
        controlsGrid.Children.Add(btnReduce)

        root.Children.Add(controls)

        Dim contentGrid As New Grid()
        ' Files take 1.35 of the 2 star shares and the summary 0.65, roughly a two-to-one split.
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.35, GridUnitType.Star)})
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.65, GridUnitType.Star)})
        Grid.SetRow(contentGrid, 2)
        root.Children.Add(contentGrid)

        Dim filesPanel = PanelBox("FILES / RESULTS")
        filesPanel.Margin = New Thickness(0, 0, 8, 0)
        filesList.Background = New SolidColorBrush(Color.FromRgb(7, 23, 38))
        filesList.Foreground = Brushes.White
        filesList.BorderThickness = New Thickness(0)
        filesList.FontFamily = New FontFamily("Consolas")
        filesList.FontSize = 13
        filesList.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
        ScrollViewer.SetHorizontalScrollBarVisibility(filesList, ScrollBarVisibility.Auto)
        ScrollViewer.SetVerticalScrollBarVisibility(filesList, ScrollBarVisibility.Auto)
        ' PanelBox returns a Border whose Child is a StackPanel; this cast and the one for the
        ' summary depend on that shape.
        CType(filesPanel.Child, StackPanel).Children.Add(filesList)
        Grid.SetColumn(filesPanel, 0)
        contentGrid.Children.Add(filesPanel)

        Dim summary = PanelBox("BATCH SUMMARY")
        summary.Margin = New Thickness(8, 0, 0, 0)
        Dim summaryPanel = CType(summary.Child, StackPanel)

        txtStatus.Text = "Select images to begin."
        txtStatus.Foreground = cyan
        txtStatus.FontSize = 14
        txtStatus.TextWrapping = TextWrapping.Wrap
        txtStatus.Margin = New Thickness(3, 5, 3, 14)
        summaryPanel.Children.Add(txtStatus)

        progress.Height = 9
        progress.Minimum = 0
        progress.Maximum = 100
        progress.Value = 0
        progress.Margin = New Thickness(3, 0, 3, 16)
        summaryPanel.Children.Add(progress)

        ' Placeholder text shown before any selection; LoadImagePreview and ReduceImagesAsync
        ' later overwrite the whole block rather than single lines.
        txtStats.Text =
            "Input: -" & vbCrLf &
            "Output: reduced_pic" & vbCrLf &
            "Processed: 0" & vbCrLf &
            "Failed: 0"
        txtStats.Foreground = muted
        txtStats.FontSize = 14
        txtStats.LineHeight = 25
        txtStats.TextWrapping = TextWrapping.Wrap
        txtStats.Margin = New Thickness(3, 0, 3, 16)
        summaryPanel.Children.Add(txtStats)

        Dim qualityNote As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(9, 28, 44)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(26, 83, 117)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(12),
            .Margin = New Thickness(3, 0, 3, 15)
        }
        qualityNote.Child = New TextBlock() With {
            .Text = "QUALITY METHOD" & vbCrLf & vbCrLf &
                    "1. Keep original dimensions first" & vbCrLf &
                    "2. Find highest WEBP quality under Target KB" & vbCrLf &
                    "3. Only reduce dimensions when required" & vbCrLf &
                    "4. LANCZOS resize for high quality",
            .Foreground = New SolidColorBrush(Color.FromRgb(190, 210, 226)),
            .FontSize = 12,
            .TextWrapping = TextWrapping.Wrap
        }
        summaryPanel.Children.Add(qualityNote)

        btnOpenOutput.Content = "OPEN OUTPUT FOLDER"
        StyleButton(btnOpenOutput, blue)
        ' Stays disabled until a batch finishes and the output folder exists.
        btnOpenOutput.IsEnabled = False
        AddHandler btnOpenOutput.Click, AddressOf OpenOutputFolder
        summaryPanel.Children.Add(btnOpenOutput)

        Grid.SetColumn(summary, 1)
        contentGrid.Children.Add(summary)

        Dim legend As New TextBlock() With {
            .Text = "Supported: JPG • JPEG • PNG • WEBP • BMP • TIF • TIFF     Output: WEBP     Folder: reduced_pic",
            .Foreground = muted,
            .FontSize = 12,
            .Margin = New Thickness(0, 14, 0, 0)
        }
        Grid.SetRow(legend, 3)
        root.Children.Add(legend)

        Return root
    End Function

    ''' <summary>
    ''' Builds the header card once: a title row with a badge, a detail line that the batch loop
    ''' rewrites for each file, and a 272-pixel track holding a 78-pixel bar whose horizontal offset
    ''' is driven by resizeLoadingBarTransform.
    ''' </summary>
    Private Sub BuildResizeLoadingCard()
        resizeLoadingCard.Width = 300
        resizeLoadingCard.Background = New SolidColorBrush(Color.FromRgb(9, 28, 44))
        resizeLoadingCard.BorderBrush = New SolidColorBrush(Color.FromRgb(31, 102, 145))
        resizeLoadingCard.BorderThickness = New Thickness(1)
        resizeLoadingCard.CornerRadius = New CornerRadius(9)
        resizeLoadingCard.Padding = New Thickness(13, 9, 13, 10)
        resizeLoadingCard.Margin = New Thickness(15, 0, 0, 0)
        resizeLoadingCard.VerticalAlignment = VerticalAlignment.Center
        resizeLoadingCard.Visibility = Visibility.Collapsed

        Dim root As New StackPanel()
        resizeLoadingCard.Child = root

        Dim topRow As New Grid()
        topRow.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        topRow.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        topRow.Children.Add(New TextBlock() With {
            .Text = "REDUCING IMAGES",
            .Foreground = Brushes.White,
            .FontSize = 12,
            .FontWeight = FontWeights.Bold
        })

        Dim badge As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(19, 67, 94)),
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(8, 2, 8, 2)
        }
        badge.Child = New TextBlock() With {
            .Text = "WORKING",
            .Foreground = cyan,
            .FontSize = 9,
            .FontWeight = FontWeights.Bold
        }
        Grid.SetColumn(badge, 1)
        topRow.Children.Add(badge)
        root.Children.Add(topRow)

        resizeLoadingDetail.Text = "Preparing images..."
        resizeLoadingDetail.Foreground = muted
        resizeLoadingDetail.FontSize = 11
        resizeLoadingDetail.Margin = New Thickness(0, 4, 0, 8)
        root.Children.Add(resizeLoadingDetail)

        ' ClipToBounds hides whatever part of the bar the animation moves outside the track.
        Dim progressTrack As New Border() With {
            .Width = 272,
            .Height = 5,
            .Background = New SolidColorBrush(Color.FromRgb(22, 52, 72)),
            .CornerRadius = New CornerRadius(3),
            .ClipToBounds = True
        }
        Dim progressCanvas As New Canvas() With {.Width = 272, .Height = 5}
        Dim loadingBar As New Border() With {
            .Width = 78,
            .Height = 5,
            .CornerRadius = New CornerRadius(3),
            .Background = New LinearGradientBrush(Color.FromRgb(25, 154, 255), Color.FromRgb(255, 112, 18), 0),
            .RenderTransform = resizeLoadingBarTransform
        }
        progressCanvas.Children.Add(loadingBar)
        progressTrack.Child = progressCanvas
        root.Children.Add(progressTrack)
    End Sub

    ''' <summary>
    ''' Shows the card and starts an endless sweep. At -82, the bar's 78-pixel width ends 4 pixels
    ''' left of the track. At 276, it starts 4 pixels past the track's 272-pixel right edge, so each
    ''' 1.15-second pass moves the bar fully in and out with sine easing.
    ''' </summary>
    Private Sub StartResizeLoading(ByVal total As Integer, ByVal targetKb As Integer)
        resizeLoadingDetail.Text = $"0 / {total} images  •  target {targetKb} KB"
        resizeLoadingCard.Visibility = Visibility.Visible
        ' Removing the running animation first lets the local X assignment take effect, because an
        ' active animation masks the local value.
        resizeLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, Nothing)
        resizeLoadingBarTransform.X = -82
        Dim loadingAnimation As New DoubleAnimation() With {
            .From = -82,
            .To = 276,
            .Duration = New Duration(TimeSpan.FromSeconds(1.15)),
            .RepeatBehavior = RepeatBehavior.Forever,
            .EasingFunction = New SineEase() With {.EasingMode = EasingMode.EaseInOut}
        }
        resizeLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, loadingAnimation)
    End Sub

    ''' <summary>
    ''' Called from the Finally block of ReduceImagesAsync, so the card is hidden and the animation
    ''' stopped even when the batch throws.
    ''' </summary>
    Private Sub StopResizeLoading()
        resizeLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, Nothing)
        resizeLoadingBarTransform.X = -82
        resizeLoadingCard.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Builds the ComboBox style by parsing XAML text at run time: the VB XML literal wraps the
    ''' markup in CDATA, and xaml.Value yields it as a plain string for XamlReader.Parse.
    ''' </summary>
    Private Shared Function CreateLuxuryComboStyle() As Style
        ' In this template, the drop button's ContentPresenter binds to SelectedItem, so the
        ' closed box shows the chosen integer. The toggle is bound two-way to IsDropDownOpen, and
        ' the popup carries the part name PART_Popup that ComboBox looks for.
        Dim xaml As XElement = <xaml><![CDATA[
<Style xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation"
       xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml"
       TargetType="{x:Type ComboBox}">
  <Setter Property="Foreground" Value="#38BDF8"/>
  <Setter Property="FontSize" Value="15"/>
  <Setter Property="FontWeight" Value="SemiBold"/>
  <Setter Property="Background" Value="#10263E"/>
  <Setter Property="BorderBrush" Value="#08B8FF"/>
  <Setter Property="BorderThickness" Value="2"/>
  <Setter Property="Template">
    <Setter.Value>
      <ControlTemplate TargetType="{x:Type ComboBox}">
        <Grid>
          <Border x:Name="Outer" Background="#10263E" BorderBrush="#08B8FF"
                  BorderThickness="2" CornerRadius="9"/>
          <ToggleButton x:Name="DropButton" Focusable="False" ClickMode="Press"
                        IsChecked="{Binding IsDropDownOpen, Mode=TwoWay, RelativeSource={RelativeSource TemplatedParent}}"
                        Background="Transparent" BorderThickness="0" Cursor="Hand">
            <ToggleButton.Template>
              <ControlTemplate TargetType="ToggleButton">
                <Border Background="Transparent" Padding="12,0,11,0">
                  <Grid>
                    <Grid.ColumnDefinitions>
                      <ColumnDefinition Width="*"/>
                      <ColumnDefinition Width="Auto"/>
                    </Grid.ColumnDefinitions>
                    <ContentPresenter VerticalAlignment="Center" HorizontalAlignment="Left"
                                      Content="{Binding SelectedItem, RelativeSource={RelativeSource AncestorType=ComboBox}}"
                                       TextElement.Foreground="#38BDF8"/>
                    <Path Grid.Column="1" Data="M 0 0 L 5 5 L 10 0"
                          Stroke="#6FDCFF" StrokeThickness="2" StrokeStartLineCap="Round"
                          StrokeEndLineCap="Round" VerticalAlignment="Center"/>
                  </Grid>
                </Border>
              </ControlTemplate>
            </ToggleButton.Template>
          </ToggleButton>
          <Popup x:Name="PART_Popup" Placement="Bottom" AllowsTransparency="True"
                 Focusable="False" IsOpen="{TemplateBinding IsDropDownOpen}" PopupAnimation="Fade">
            <Border Background="#0B1C30" BorderBrush="#08B8FF" BorderThickness="1.5"
                    CornerRadius="9" MinWidth="125" Margin="0,4,0,0">
              <ScrollViewer MaxHeight="410" VerticalScrollBarVisibility="Auto"
                            HorizontalScrollBarVisibility="Disabled" CanContentScroll="True">
                <ItemsPresenter KeyboardNavigation.DirectionalNavigation="Contained"/>
              </ScrollViewer>
            </Border>
          </Popup>
        </Grid>
        <ControlTemplate.Triggers>
          <Trigger Property="IsMouseOver" Value="True">
            <Setter TargetName="Outer" Property="BorderBrush" Value="#55DFFF"/>
            <Setter TargetName="Outer" Property="Background" Value="#173451"/>
          </Trigger>
          <Trigger Property="IsEnabled" Value="False">
            <Setter TargetName="Outer" Property="Opacity" Value="0.5"/>
          </Trigger>
        </ControlTemplate.Triggers>
      </ControlTemplate>
    </Setter.Value>
  </Setter>
</Style>
]]></xaml>
        Return CType(System.Windows.Markup.XamlReader.Parse(xaml.Value), Style)
    End Function

    ''' <summary>
    ''' The item style is parsed the same way; IsSelected comes after IsHighlighted, so for an item
    ''' that is both, the later trigger's blue background and tick win.
    ''' </summary>
    Private Shared Function CreateLuxuryItemStyle() As Style
        Dim xaml As XElement = <xaml><![CDATA[
<Style xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation"
       xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml"
       TargetType="{x:Type ComboBoxItem}">
  <Setter Property="Foreground" Value="#F4FAFF"/>
  <Setter Property="FontSize" Value="14"/>
  <Setter Property="Padding" Value="14,7"/>
  <Setter Property="HorizontalContentAlignment" Value="Stretch"/>
  <Setter Property="Template">
    <Setter.Value>
      <ControlTemplate TargetType="{x:Type ComboBoxItem}">
        <Border x:Name="ItemBorder" Background="Transparent" CornerRadius="5" Margin="4,1">
          <Grid>
            <ContentPresenter Margin="10,0,24,0" VerticalAlignment="Center"/>
            <Path x:Name="Tick" Data="M 0 4 L 3 7 L 9 0" Stroke="White"
                  StrokeThickness="2" Visibility="Collapsed" HorizontalAlignment="Right"
                  VerticalAlignment="Center" Margin="0,0,10,0"/>
          </Grid>
        </Border>
        <ControlTemplate.Triggers>
          <Trigger Property="IsHighlighted" Value="True">
            <Setter TargetName="ItemBorder" Property="Background" Value="#174A75"/>
          </Trigger>
          <Trigger Property="IsSelected" Value="True">
            <Setter TargetName="ItemBorder" Property="Background" Value="#087DE0"/>
            <Setter TargetName="Tick" Property="Visibility" Value="Visible"/>
          </Trigger>
        </ControlTemplate.Triggers>
      </ControlTemplate>
    </Setter.Value>
  </Setter>
</Style>
]]></xaml>
        Return CType(System.Windows.Markup.XamlReader.Parse(xaml.Value), Style)
    End Function

    ''' <summary>
    ''' Returns a rounded panel whose inner StackPanel holds a bold caption first; callers append
    ''' their own content after the caption.
    ''' </summary>
    Private Function PanelBox(caption As String) As Border
        Dim b As New Border() With {
            .Background = panelBackground,
            .BorderBrush = panelBorderBrush,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(12)
        }

        Dim stack As New StackPanel()
        stack.Children.Add(New TextBlock() With {
            .Text = caption,
            .Foreground = Brushes.White,
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(2, 0, 0, 10)
        })
        b.Child = stack

        Return b
    End Function

    ''' <summary>
    ''' Creates a text button with the shared look; StyleButton is also applied directly to the two
    ''' field buttons.
    ''' </summary>
    Private Function MakeButton(text As String, bg As Brush) As Button
        Dim b As New Button() With {.Content = text}
        StyleButton(b, bg)
        Return b
    End Function

    Private Sub StyleButton(b As Button, bg As Brush)
        b.Background = bg
        b.Foreground = Brushes.White
        b.BorderThickness = New Thickness(0)
        b.Padding = New Thickness(15, 10, 15, 10)
        b.FontWeight = FontWeights.SemiBold
        b.Cursor = Input.Cursors.Hand
    End Sub

    ''' <summary>
    ''' Cancelling the dialog leaves the previous selection and list untouched; otherwise the
    ''' selection is replaced, not appended to.
    ''' </summary>
    Private Sub SelectImages(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Title = "Select images to reduce",
            .Filter = "Image files|*.jpg;*.jpeg;*.png;*.webp;*.bmp;*.tif;*.tiff",
            .Multiselect = True
        }

        If dialog.ShowDialog() <> True Then Exit Sub

        selectedImages.Clear()
        ' Keeps only paths that exist and carry a supported extension, so the count shown can be
        ' lower than the number picked, and may be zero.
        selectedImages.AddRange(dialog.FileNames.Where(
            Function(f) File.Exists(f) AndAlso SupportedExts.Contains(Path.GetExtension(f))))

        ' Uses singular wording for exactly one image; zero and larger counts use the plural form.
        txtFolder.Text = If(selectedImages.Count = 1, "1 image selected", $"{selectedImages.Count} images selected")
        LoadImagePreview()
    End Sub

    ''' <summary>
    ''' Rebuilds the file list and summary from selectedImages. Each row pads the file name to 42
    ''' characters left-aligned and the size to 10 characters right-aligned, so the Consolas list
    ''' lines up in columns.
    ''' </summary>
    Private Sub LoadImagePreview()
        filesList.Items.Clear()
        For Each imagePath In selectedImages
            Dim info As New FileInfo(imagePath)
            filesList.Items.Add($"READY   {Path.GetFileName(imagePath),-42} {HumanKb(info.Length),10}")
        Next
        txtStatus.Text = $"{selectedImages.Count} image(s) selected."
        txtStats.Text =
            $"Selected: {selectedImages.Count}" & vbCrLf &
            "Output: reduced_pic" & vbCrLf &
            "Processed: 0" & vbCrLf &
            "Failed: 0"
    End Sub

    ''' <summary>
    ''' Returns WebP bytes within targetBytes, along with the final size and quality, or throws.
    ''' Scales run from 1.0 down to 0.5, and at each one a binary search covers quality 45 to 100.
    ''' The first scale where any quality fits is returned, so larger dimensions win over higher
    ''' quality. Only when none fit are smaller scales tried, with quality allowed down to 20.
    ''' </summary>
    Private Shared Function CompressFile(filePath As String, targetBytes As Long) As CompressResult
        Using original As SixLabors.ImageSharp.Image = SixLabors.ImageSharp.Image.Load(filePath)
            ' AutoOrient must run before the width and height are read and before encoding.
            ' EncodeWebp clears the EXIF and XMP profiles, so any orientation tag is dropped from
            ' the output, and pixels that were not rotated here would show sideways. It also means
            ' a rotated portrait yields swapped dimensions, for example 4000x3000 stored becomes
            ' 3000x4000.
            original.Mutate(Sub(x) x.AutoOrient())

            ' These oriented dimensions are the basis for every scale below.
            Dim originalWidth As Integer = original.Width
            Dim originalHeight As Integer = original.Height

            ' Scale 1.0 clones without resizing, so the first attempt keeps the original pixels;
            ' for example, a 4000x3000 image at 0.5 becomes 2000x1500.
            Dim scales As Double() = {1.0, 0.95, 0.9, 0.85, 0.8, 0.75, 0.7, 0.65, 0.6, 0.55, 0.5}

            Dim bestSmallBytes As Byte() = Nothing
            Dim bestSmallWidth As Integer = originalWidth
            Dim bestSmallHeight As Integer = originalHeight
            Dim bestSmallQuality As Integer = 80

            For Each scale In scales
                ' Floor followed by Math.Max keeps each side at least one pixel, so a 1x1 image at
                ' 0.5 stays 1x1 instead of 0x0.
                Dim w = Math.Max(1, CInt(Math.Floor(originalWidth * scale)))
                Dim h = Math.Max(1, CInt(Math.Floor(originalHeight * scale)))

                ' Each trial works on a clone disposed by Using, so original is never resized and
                ' every scale starts from full resolution rather than compounding. Stretch to w
                ' and h keeps the aspect ratio close to the original because both sides use the
                ' same factor.
                Using sized As SixLabors.ImageSharp.Image = original.Clone(Sub(ctx)
                                                                               If scale < 1.0 Then
                                                                                   ctx.Resize(New ResizeOptions With {
                                                                                       .Size = New SixLabors.ImageSharp.Size(w, h),
                                                                                       .Mode = SixLabors.ImageSharp.Processing.ResizeMode.Stretch,
                                                                                       .Sampler = KnownResamplers.Lanczos3
                                                                                   })
                                                                               End If
                                                                           End Sub)

                    ' Binary search for the highest quality whose encoding fits, treating encoded
                    ' size as rising with quality. For example, starting at 45 to 100, mid is 72;
                    ' if it fits, lo becomes 73 and the next mid is 86; if 86 is too big, hi
                    ' becomes 85. The loop ends when lo passes hi, leaving the last fitting
                    ' quality in foundQuality.
                    Dim lo As Integer = 45
                    Dim hi As Integer = 100
                    Dim foundBytes As Byte() = Nothing
                    Dim foundQuality As Integer = 0

                    While lo <= hi
                        Dim mid As Integer = (lo + hi) \ 2
                        Dim encodedTry As Byte() = EncodeWebp(sized, mid)

                        ' An encoding exactly equal to targetBytes counts as fitting.
                        If encodedTry.Length <= targetBytes Then
                            foundBytes = encodedTry
                            foundQuality = mid
                            lo = mid + 1
                        Else
                            hi = mid - 1
                        End If
                    End While

                    ' Returning from inside the Using blocks still disposes both the clone and
                    ' original.
                    If foundBytes IsNot Nothing Then
                        Return New CompressResult() With {.Bytes = foundBytes, .Width = sized.Width, .Height = sized.Height, .Quality = foundQuality}
                    End If

                    ' Keep the best fallback if target is not reached at all.
                    Dim fallback As Byte() = EncodeWebp(sized, 80)
                    ' A fallback replaces the stored one only when it is smaller, so
                    ' bestSmallBytes ends up as the smallest quality-80 encoding over the tried
                    ' scales, and bestSmallQuality is only ever 80.
                    If bestSmallBytes Is Nothing OrElse fallback.Length < bestSmallBytes.Length Then
                        bestSmallBytes = fallback
                        bestSmallWidth = sized.Width
                        bestSmallHeight = sized.Height
                        bestSmallQuality = 80
                    End If
                End Using
            Next

            ' Last resort only: shrink dimensions.
            For smallScale As Double = 0.45 To 0.1 Step -0.05
                Dim w = Math.Max(1, CInt(Math.Floor(originalWidth * smallScale)))
                Dim h = Math.Max(1, CInt(Math.Floor(originalHeight * smallScale)))

                ' Every clone here is resized, since all of these scales are below 1.
                Using resized As SixLabors.ImageSharp.Image = original.Clone(Sub(ctx)
                                                                                 ctx.Resize(New ResizeOptions With {
                                                                                     .Size = New SixLabors.ImageSharp.Size(w, h),
                                                                                     .Mode = SixLabors.ImageSharp.Processing.ResizeMode.Stretch,
                                                                                     .Sampler = KnownResamplers.Lanczos3
                                                                                 })
                                                                             End Sub)

                    ' Same search as above with the lower bound at 20; the first probe is quality
                    ' (20 + 100) \ 2 = 60.
                    Dim lo As Integer = 20
                    Dim hi As Integer = 100
                    Dim foundBytes As Byte() = Nothing
                    Dim foundQuality As Integer = 0

                    While lo <= hi
                        Dim mid As Integer = (lo + hi) \ 2
                        Dim encodedTry As Byte() = EncodeWebp(resized, mid)

                        If encodedTry.Length <= targetBytes Then
                            foundBytes = encodedTry
                            foundQuality = mid
                            lo = mid + 1
                        Else
                            hi = mid - 1
                        End If
                    End While

                    If foundBytes IsNot Nothing Then
                        Return New CompressResult() With {.Bytes = foundBytes, .Width = resized.Width, .Height = resized.Height, .Quality = foundQuality}
                    End If
                End Using
            Next

            If bestSmallBytes Is Nothing Then
                Throw New InvalidOperationException("Could not encode image.")
            End If

            ' The message gives the smallest quality-80 size in KB to one decimal, for example
            ' 131072 bytes shows as 128.0 KB; ReduceImagesAsync catches this per file and shows it
            ' on a FAILED row.
            If bestSmallBytes.Length > targetBytes Then
                Throw New InvalidOperationException($"Could not reach target size. Smallest result was {CDbl(bestSmallBytes.Length) / 1024:0.0} KB.")
            End If

            Return New CompressResult() With {.Bytes = bestSmallBytes, .Width = bestSmallWidth, .Height = bestSmallHeight, .Quality = bestSmallQuality}
        End Using
    End Function

    ''' <summary>
    ''' Encodes one image to lossy WebP in memory at the given quality and returns the bytes. Level6
    ''' is ImageSharp's slowest and most thorough method, so every search trial costs more time in
    ''' exchange for smaller output. Clearing the profiles changes the passed image's metadata; in
    ''' CompressFile that image is a clone.
    ''' </summary>
    Private Shared Function EncodeWebp(source As SixLabors.ImageSharp.Image, quality As Integer) As Byte()
        Using ms As New MemoryStream()
            Dim encoder As New WebpEncoder() With {
                .Quality = quality,
                .Method = WebpEncodingMethod.Level6,
                .FileFormat = WebpFileFormatType.Lossy,
                .UseAlphaCompression = True
            }
            ' Clearing the EXIF and XMP profiles keeps metadata out of the encoded file.
            source.Metadata.ExifProfile = Nothing
            source.Metadata.XmpProfile = Nothing
            source.Save(ms, encoder)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Carries CompressFile's result back across the Task.Run boundary: the encoded bytes, the
    ''' final pixel size, and the WebP quality used, which is 80 on the fallback path.
    ''' </summary>
    Private Class CompressResult
        Public Property Bytes As Byte()
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Quality As Integer
    End Class

    ''' <summary>
    ''' Divides by 1024 and keeps one decimal, for example 1536 bytes gives "1.5 KB", the same unit
    ''' as the target.
    ''' </summary>
    Private Shared Function HumanKb(bytes As Long) As String
        Return $"{CDbl(bytes) / 1024:0.0} KB"
    End Function

    ''' <summary>
    ''' Runs the whole batch. It validates the selection, creates the output folder, then processes
    ''' files one at a time, awaiting each compression on the thread pool so the window stays
    ''' responsive. Code after each Await resumes on the UI thread, so the controls are updated
    ''' there. A failing file is counted and listed, and the loop moves on to the next one.
    ''' </summary>
    Private Async Sub ReduceImagesAsync(sender As Object, e As RoutedEventArgs)
        If selectedImages.Count = 0 Then
            MessageBox.Show("Select one or more images first.", "Image Resize", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If cmbTargetKb.SelectedItem Is Nothing Then
            MessageBox.Show("Select a target between 30 and 100 KB.", "Image Resize", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim targetKb As Integer = CInt(cmbTargetKb.SelectedItem)
        ' Files deleted since selection are dropped quietly here and are not counted as failed.
        Dim filesToProcess As List(Of String) = selectedImages.Where(Function(f) File.Exists(f)).ToList()

        If filesToProcess.Count = 0 Then
            MessageBox.Show("Selected images are no longer available.", "Image Resize", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' The output folder sits beside the first remaining file, so every output of the batch
        ' goes into that one reduced_pic.
        Dim inputFolder As String = Path.GetDirectoryName(filesToProcess(0))
        currentOutputFolder = Path.Combine(inputFolder, "reduced_pic")
        ' The output folder is created before the buttons are disabled and before the Try block
        ' starts. A folder that cannot be created is reported, and nothing is processed.
        Try
            Directory.CreateDirectory(currentOutputFolder)
        Catch ex As Exception
            MessageBox.Show("Could not create the output folder." & Environment.NewLine & ex.Message, "Image Resize", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' Disabling the reduce button blocks a second batch from starting while this one awaits,
        ' since an Async Sub returns control to the dispatcher at each Await.
        btnReduce.IsEnabled = False
        btnOpenOutput.IsEnabled = False
        filesList.Items.Clear()
        progress.Minimum = 0
        ' The bar's maximum becomes the file count instead of the 100 set in BuildUi, so Value
        ' counts finished files.
        progress.Maximum = filesToProcess.Count
        progress.Value = 0

        Dim success As Integer = 0
        Dim failed As Integer = 0
        Dim writtenOutputs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' For example, a 30 KB target gives 30720 bytes; CLng makes the multiplication happen in
        ' Long.
        Dim targetBytes As Long = CLng(targetKb) * 1024
        StartResizeLoading(filesToProcess.Count, targetKb)

        Try
            For i As Integer = 0 To filesToProcess.Count - 1
                Dim sourceFile As String = filesToProcess(i)
                txtStatus.Text = $"Reducing {i + 1}/{filesToProcess.Count}: {Path.GetFileName(sourceFile)}"
                resizeLoadingDetail.Text = $"{i + 1} / {filesToProcess.Count} images  •  target {targetKb} KB"

                Try
                    ' Read before compression so the DONE row can show the source size next to the
                    ' output size.
                    Dim originalBytes = New FileInfo(sourceFile).Length

                    ' sourceFile is a fresh local in each iteration, so the lambda captures that
                    ' file's path; an exception thrown inside CompressFile comes back through the
                    ' Await and lands in the Catch below.
                    Dim result = Await Task.Run(Function() CompressFile(sourceFile, targetBytes))
                    ' Keeps the source base name and swaps the extension for .webp, so photo.png
                    ' becomes photo.webp.
                    Dim outPath As String = Path.Combine(currentOutputFolder, Path.GetFileNameWithoutExtension(sourceFile) & ".webp")

                    ' Prevent duplicate output names from overwriting each other.
                    If File.Exists(outPath) Then
                        ' A numeric suffix is added only when an earlier file in this batch wrote
                        ' this output name, compared case-insensitively. For example, photo.jpg
                        ' then photo.png gives photo.webp and photo_2.webp, where the suffix is
                        ' the 1-based position. A same-named file left from an earlier run is
                        ' overwritten.
                        If writtenOutputs.Contains(outPath) Then
                            outPath = Path.Combine(currentOutputFolder, Path.GetFileNameWithoutExtension(sourceFile) & "_" & (i + 1).ToString() & ".webp")
                        End If
                    End If

                    ' WriteAllBytes creates the file or replaces an existing one at outPath.
                    File.WriteAllBytes(outPath, result.Bytes)
                    ' Recorded only after a successful write, so only names produced earlier in
                    ' this batch trigger the numbered suffix.
                    writtenOutputs.Add(outPath)

                    ' The output size shown is read back from disk after writing.
                    Dim outInfo As New FileInfo(outPath)
                    success += 1
                    filesList.Items.Add($"DONE    {Path.GetFileName(sourceFile),-36} {HumanKb(originalBytes),9} -> {HumanKb(outInfo.Length),9}   {result.Width}x{result.Height}   Q{result.Quality}")
                Catch ex As Exception
                    failed += 1
                    filesList.Items.Add($"FAILED  {Path.GetFileName(sourceFile)}   {ex.Message}")
                End Try

                ' Set on both success and failure, so after the last file the bar reaches the file
                ' count.
                progress.Value = i + 1

                txtStats.Text =
                    $"Input: {inputFolder}" & vbCrLf &
                    $"Output: {currentOutputFolder}" & vbCrLf &
                    $"Target: {targetKb} KB" & vbCrLf &
                    $"Processed: {success}" & vbCrLf &
                    $"Failed: {failed}" & vbCrLf &
                    $"Remaining: {filesToProcess.Count - (i + 1)}"

                ' Returns control to the dispatcher so the list, stats and progress can redraw
                ' before the next file starts.
                Await Task.Yield()
            Next

            txtStatus.Text = $"Complete • {success} success • {failed} failed"
            ' Reached only when the loop completes; if an exception escapes it, Finally still
            ' re-enables the reduce button but the open button stays disabled.
            btnOpenOutput.IsEnabled = Directory.Exists(currentOutputFolder)
        Finally
            StopResizeLoading()
            btnReduce.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Opens currentOutputFolder through the shell, which with UseShellExecute shows the folder in
    ''' the system file browser; nothing happens before a batch has set the folder or after it is
    ''' removed.
    ''' </summary>
    Private Sub OpenOutputFolder(sender As Object, e As RoutedEventArgs)
        If Directory.Exists(currentOutputFolder) Then
            Process.Start(New ProcessStartInfo() With {
                .FileName = currentOutputFolder,
                .UseShellExecute = True
            })
        End If
    End Sub

End Class
