''' <summary>
''' One resource in a list: logo, title, subtitle, tags, description, and a line of details.
''' </summary>
Public Class MyResourceItem
    Inherits Border

    ''' <summary>
    ''' Raised on each left-button release over the item, with the item as sender and the mouse
    ''' event args passed through.
    ''' </summary>
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>
    ''' These are public so owners can set the logo image and the detail labels directly; the logo's
    ''' 12-unit right margin keeps it off the texts.
    ''' </summary>
    Public ReadOnly PathLogo As New MyImage With {.Width = 48, .Height = 48, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Top}
    ''' <summary>
    ''' Version, download and time each end in an 18-unit gap before the next detail; LabSource,
    ''' shown last, has none.
    ''' </summary>
    Public ReadOnly LabVersion As New TextBlock With {.Margin = New Thickness(0, 0, 18, 0)}
    Public ReadOnly LabDownload As New TextBlock With {.Margin = New Thickness(0, 0, 18, 0)}
    Public ReadOnly LabTime As New TextBlock With {.Margin = New Thickness(0, 0, 18, 0)}
    Public ReadOnly LabSource As New TextBlock
    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 15, .FontWeight = FontWeights.Bold}
    Private ReadOnly LabSubTitle As New TextBlock With {.Margin = New Thickness(10, 0, 0, 0), .Foreground = Brushes.Gray, .VerticalAlignment = VerticalAlignment.Bottom}
    Private ReadOnly LabTags As New TextBlock With {.Foreground = Brushes.Gray, .Margin = New Thickness(0, 2, 0, 2)}
    ''' <summary>
    ''' Without wrapping, a long description stays on one line and is cut off with an ellipsis.
    ''' </summary>
    Private ReadOnly LabDescription As New TextBlock With {.TextTrimming = TextTrimming.CharacterEllipsis}

    ''' <summary>
    ''' Set when the owner handles Click itself, as there is no default action.
    ''' </summary>
    Public Property DisableDefaultClick As Boolean

    Public Sub New()
        Padding = New Thickness(12, 8, 12, 8)
        ' A transparent brush, unlike no background, makes the gaps between texts hit-testable, so
        ' clicks there still reach the item.
        Background = Brushes.Transparent
        Cursor = Cursors.Hand
        ' The details row is dimmed to 70% opacity.
        Dim Details As New StackPanel With {.Orientation = Orientation.Horizontal, .Opacity = 0.7}
        For Each Label In {LabVersion, LabDownload, LabTime, LabSource}
            Details.Children.Add(Label)
        Next
        Dim TitleLine As New StackPanel With {.Orientation = Orientation.Horizontal}
        TitleLine.Children.Add(LabTitle)
        TitleLine.Children.Add(LabSubTitle)
        Dim Texts As New StackPanel
        ' Lines stack from top to bottom: title with subtitle, then tags, description and details.
        For Each Line In New FrameworkElement() {TitleLine, LabTags, LabDescription, Details}
            Texts.Children.Add(Line)
        Next
        Dim Layout As New DockPanel
        Layout.Children.Add(PathLogo)
        Layout.Children.Add(Texts)
        Child = Layout
        ' With the logo docked left, Texts, the last child, fills the remaining width by the
        ' DockPanel default.
        DockPanel.SetDock(PathLogo, Dock.Left)
    End Sub

    Private Sub MyResourceItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        RaiseEvent Click(Me, e)
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(Value As String)
            LabTitle.Text = Value
        End Set
    End Property

    Public Property SubTitle As String
        Get
            Return LabSubTitle.Text
        End Get
        Set(Value As String)
            LabSubTitle.Text = Value
        End Set
    End Property

    Public Property Description As String
        Get
            Return LabDescription.Text
        End Get
        Set(Value As String)
            LabDescription.Text = Value
        End Set
    End Property

    Public WriteOnly Property Tags As List(Of String)
        Set(Value As List(Of String))
            ' For example, the tags Forge and Fabric show as "Forge / Fabric"; an empty list
            ' leaves the line blank.
            LabTags.Text = String.Join(" / ", Value)
        End Set
    End Property

End Class
