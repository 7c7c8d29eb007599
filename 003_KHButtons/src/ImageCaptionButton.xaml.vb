' A WPF user control that shows an icon and a caption inside a border and behaves as a button,
' with its own enabled flag, hover and press styling, and a tooltip chosen by that flag. Grid
' mouse handlers track whether a press began on the control, so Click is raised only when a
' non-right button is released after a press that started here while enabled. SetEnabled dims the
' visuals and raises BtnDisabled, and visibility changes are passed on as BtnVisiblityChanged. The
' image and caption properties read and write the named child elements and swallow any exception.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ImageCaptionButton
    Inherits UserControl
    Implements KHBtn
#Region "EventRoutings"

    ''' <summary>
    ''' Raised only by Grid_MouseUp. It is a plain event, not a registered routed event, so handlers
    ''' attach with Handles or AddHandler.
    ''' </summary>
    Public Event Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    ''' <summary>
    ''' Raised on every SetEnabled call with Me as the argument, even when the state did not change.
    ''' </summary>
    Public Event BtnDisabled As KHBtn.BtnDisabledEventHandler Implements KHBtn.BtnDisabled

    ''' <summary>
    ''' Raised by MyVisibleChanged with the original sender and the mapped Visibility value.
    ''' </summary>
    Public Event BtnVisiblityChanged As KHBtn.BtnVisiblityChangedEventHandler Implements KHBtn.BtnVisiblityChanged

#End Region


#Region "Properties"

    ' ---- Disable stuff ----
    Private mbIsDisabled As Boolean = False

    ''' <summary>
    ''' Each time the mouse enters, GridMouseEnter picks one of these two texts based on
    ''' mbIsDisabled. A value of Nothing or an empty string clears the tooltip.
    ''' </summary>
    Private msDisabledTooltip As String
    Private msEnabledTooltip As String
    ''' <summary>
    ''' Set by Grid_MouseDown only while enabled and cleared by GridMouseLeave. Grid_MouseUp
    ''' requires it before it raises Click.
    ''' </summary>
    Private mbMouseDownOnMe As Boolean

    Public Property EnabledToolTip() As String
        Get
            EnabledToolTip = msEnabledTooltip
        End Get
        Set(ByVal Value As String)
            msEnabledTooltip = Value
        End Set
    End Property

    Public Property DisabledTooltip() As String
        Get
            DisabledTooltip = msDisabledTooltip
        End Get
        Set(ByVal Value As String)
            msDisabledTooltip = Value
        End Set
    End Property

    ''' <summary>
    ''' mbIsDisabled is this control's own flag and is separate from WPF IsEnabled. The mouse
    ''' handlers check it, while this method only changes opacity, to 0.5 when disabled.
    ''' </summary>
    Public Sub SetEnabled(ByVal bValue As Boolean)
        mbIsDisabled = Not bValue

        Try
            If bValue Then
                imgIcon.Opacity = 1
                lblCaption.Opacity = 1
            Else
                imgIcon.Opacity = 0.5
                lblCaption.Opacity = 0.5
            End If
        Catch
        End Try
        ' This runs outside the Try, so listeners are notified even if updating the opacity
        ' throws.
        RaiseEvent BtnDisabled(Me)
    End Sub

    Public Property ImageWidth() As Double
        Get
            Try
                ' If reading the child fails, the getter returns 0 instead of throwing.
                ImageWidth = imgIcon.Width
            Catch
                ImageWidth = 0
            End Try
        End Get
        Set(ByVal Value As Double)
            Try
                imgIcon.Width = Value
            Catch
            End Try
        End Set
    End Property

    Public Property ImageHeight() As Double
        Get
            Try
                ImageHeight = imgIcon.Height
            Catch
                ImageHeight = 0
            End Try
        End Get
        Set(ByVal Value As Double)
            Try
                imgIcon.Height = Value
            Catch
            End Try
        End Set
    End Property

    Public Property ImageSource() As ImageSource
        Get
            Try
                ImageSource = imgIcon.Source
            Catch
                ImageSource = Nothing
            End Try
        End Get
        Set(ByVal Value As ImageSource)
            Try
                imgIcon.Source = Value
            Catch
            End Try
        End Set
    End Property

    Public Property Caption() As String
        Get
            Try
                Caption = lblCaption.Text
            Catch
                Caption = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' Both Nothing and "" are written to the TextBlock as an empty string.
                If Value Is Nothing Then
                    lblCaption.Text = ""
                Else
                    If String.IsNullOrEmpty(Value) Then
                        lblCaption.Text = ""
                    Else
                        lblCaption.Text = Value
                    End If
                End If
            Catch
            End Try
        End Set
    End Property

    Private Sub GridMouseEnter(ByVal sender As Object, _
            ByVal e As System.Windows.Input.MouseEventArgs)
        Try
            ' The hover highlight appears only when enabled. The disabled branch changes only the
            ' tooltip.
            If Not mbIsDisabled Then
                bdrBtn.Background = Brushes.AliceBlue
                If msEnabledTooltip Is Nothing Then
                    Me.ToolTip = Nothing
                ElseIf String.IsNullOrEmpty(msEnabledTooltip) Then
                    Me.ToolTip = Nothing
                Else
                    Me.ToolTip = msEnabledTooltip
                End If
            Else
                If msDisabledTooltip Is Nothing Then
                    Me.ToolTip = Nothing
                ElseIf String.IsNullOrEmpty(msDisabledTooltip) Then
                    Me.ToolTip = Nothing
                Else
                    Me.ToolTip = msDisabledTooltip
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub GridMouseLeave(ByVal sender As Object, _
            ByVal e As System.Windows.Input.MouseEventArgs)
        ' For example, if the user presses, drags off and then comes back and releases inside, the
        ' flag is already False, so no Click is raised.
        mbMouseDownOnMe = False
        Try
            bdrBtn.Background = Brushes.Transparent
            lblCaption.FontWeight = FontWeights.Normal
        Catch
        End Try
    End Sub

    Private Sub Grid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not mbIsDisabled Then
            Try
                lblCaption.FontWeight = FontWeights.Bold
                ' This is the pressed look. The flag below is set outside the Try, so it is
                ' recorded even if the styling fails.
                bdrBtn.Background = New BrushConverter().ConvertFromString("#FFE0E8FF")
            Catch
            End Try
            mbMouseDownOnMe = True
        End If
    End Sub

    Private Sub Grid_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        'I've designated this so only a mousedown followed by a mouseup
        'within the control will trigger an actual mouse click.  If the user
        'mouses down on control, then drags off of the control, and then 
        'up the mouse up would not be within the control and not be considered an actual
        'click.  Note:  It's possible through code (not via actual drag from forst on
        'control and second on control) for the mouse to be within the control on the
        'mouse up without ever having had it within the control on the mousedown.
        If Not mbMouseDownOnMe Then Exit Sub

        'Disabled already in code?
        If Not mbIsDisabled Then

            'only alert if they released if it was the left mouse button that moused down!
            Try
                ' Only a right-button release is rejected, and e stays unhandled. Left and middle
                ' releases both raise Click.
                If e.ChangedButton = MouseButton.Right Then
                    Exit Sub
                End If
                ' Marking the event handled keeps ancestor elements from also acting on this
                ' release.
                e.Handled = True
                lblCaption.FontWeight = FontWeights.Normal
                'Pass the event on thatwe got
                RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent, e.Source))
            Catch
            End Try
        End If

    End Sub

    'Constructor
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MyVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        ' CBool(e.NewValue) maps True to Visible and False to Collapsed, so this event never
        ' reports Hidden.
        Dim oVis As Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
        RaiseEvent BtnVisiblityChanged(sender, oVis)
    End Sub
#End Region
End Class
