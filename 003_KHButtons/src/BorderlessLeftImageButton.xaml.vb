' Implements a borderless button made of an image and a caption, which handles mouse input itself
' instead of relying on a built-in click. A press marks the button as pressed and bolds the
' caption. A release raises Click only if the press began on this control, the button is enabled
' and the released button is not the right one. Leaving the control clears the press and restores
' the normal look. SetEnabled dims the parts, sets the flag that the mouse handlers read, then
' raises BtnDisabled through the KHBtn interface.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
''' <summary>
''' Interaction logic for BorderlessLeftImageButton.xaml
''' </summary>
Partial Public Class ImageCaptionButton2
	Implements KHBtn

#Region "EVENTS"

    'Change from default MouseEventHandler to anonymous ClickEventHandler
    'so that we have the ability to either pass up
    '  or not pass up the underlying event we're bubbling up
    Public Event Click(sender As Object, e As System.Windows.RoutedEventArgs)

#End Region

    ''' <summary>
    ''' Read by the enter, down and up handlers; false at start, so a new button behaves as enabled.
    ''' </summary>
    Private mbIsDisabled As Boolean = False

    Private msDisabledTooltip As String
    Private msEnabledTooltip As String

    Property EnabledToolTip() As String
        Get
            Return msEnabledTooltip
        End Get
        Set(ByVal value As String)
            msEnabledTooltip = value
        End Set
    End Property

    Property DisabledTooltip() As String
        Get
            Return msDisabledTooltip
        End Get
        Set(ByVal value As String)
            msDisabledTooltip = value
        End Set
    End Property

    ''' <summary>
    ''' Disabling only dims the parts and sets the flag; the shown code never changes IsEnabled, so
    ''' mouse events still arrive and each handler must check the flag itself.
    ''' </summary>
    Public Sub SetEnabled(ByVal bValue As Boolean)

        mbIsDisabled = Not bValue

        Try

            If bValue Then
                Me.imgIcon.Opacity = 1.0
                Me.lblCaption.Opacity = 1.0
            Else
                Me.imgIcon.Opacity = 0.5
                Me.lblCaption.Opacity = 0.5

            End If

        Catch ex As Exception

        End Try

        ' Raised on every call, for enabling as well as for disabling.
        RaiseEvent BtnDisabled(Me)

    End Sub

    ''' <summary>
    ''' If reaching the inner element throws, the getter returns 0 and the setter drops the value
    ''' silently; the other content properties below follow the same pattern.
    ''' </summary>
    Property ImageWidth() As Double
        Get
            Try
                Return imgIcon.Width
            Catch
                Return 0
            End Try
        End Get
        Set(ByVal value As Double)
            Try
                imgIcon.Width = value
            Catch
            End Try
        End Set
    End Property

    Property ImageHeight() As Double
        Get
            Try
                Return imgIcon.Height
            Catch
                Return 0
            End Try
        End Get
        Set(ByVal value As Double)
            Try
                imgIcon.Height = value
            Catch
            End Try
        End Set
    End Property

    Property ImageSource() As ImageSource
        Get
            Try
                Return imgIcon.Source
            Catch
                Return Nothing
            End Try
        End Get
        Set(ByVal value As ImageSource)
            Try
                imgIcon.Source = value
            Catch
            End Try
        End Set
    End Property

    Property Caption() As String
        Get
            Try
                Return lblCaption.Text
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' Nothing and an empty string both end up as an empty caption.
                If (value Is Nothing) Then
                    lblCaption.Text = ""
                ElseIf (String.IsNullOrEmpty(value)) Then
                    lblCaption.Text = ""
                Else
                    lblCaption.Text = value
                End If

            Catch
            End Try
        End Set
    End Property

    Private Sub GridMouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The tooltip is chosen again on each entry, so a change to either tooltip text or to the
        ' enabled state shows the next time the pointer enters. Nothing or empty text removes the
        ' tooltip instead of showing a blank one.
        Try
            If (Not mbIsDisabled) Then
                Me.bdrBtn.Background = Brushes.AliceBlue
                If (msEnabledTooltip Is Nothing) Then
                    Me.ToolTip = Nothing
                ElseIf (String.IsNullOrEmpty(msEnabledTooltip)) Then
                    Me.ToolTip = Nothing
                Else
                    Me.ToolTip = msEnabledTooltip
                End If
            Else
                If (msDisabledTooltip Is Nothing) Then
                    Me.ToolTip = Nothing
                ElseIf (String.IsNullOrEmpty(msDisabledTooltip)) Then
                    Me.ToolTip = Nothing
                Else
                    Me.ToolTip = msDisabledTooltip
                End If

            End If

        Catch
        End Try

    End Sub

    Private Sub GridMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Clearing the press here means a press that leaves the control never produces Click, even
        ' if it is released back over the button.
        mbMouseDownOnMe = False
        Try
            Me.bdrBtn.Background = Brushes.Transparent

            ' Undoes the bold set on press, because no release over this control will reset it.
            lblCaption.FontWeight = System.Windows.FontWeights.Normal
        Catch
        End Try

    End Sub

    Private Sub Grid_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If mbIsDisabled Then
            'Do nothing
        Else
            Try
                lblCaption.FontWeight = System.Windows.FontWeights.Bold
                bdrBtn.Background = New BrushConverter().ConvertFromString("#FFE0E8FF")
            Catch
            End Try

            mbMouseDownOnMe = True
        End If
    End Sub
    ''' <summary>
    ''' Set on press and cleared on leave; the release handler requires it, so a release whose press
    ''' began elsewhere is ignored.
    ''' </summary>
    Private mbMouseDownOnMe As Boolean

    Private Sub Grid_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If (mbMouseDownOnMe = False) Then
            'ignore, we started somewhere else
            Return
        ElseIf (mbIsDisabled) Then
            'Do nothing
        Else
            Try
                'Looks like the button is designed to capture the left-click only.
                'Otherwise when you right-click it *also* has the button image we're emulating
                'as a context menu - which breaks the look of the application.
                If (e.ChangedButton = MouseButton.Right) Then
                    Return
                End If

                lblCaption.FontWeight = System.Windows.FontWeights.Normal
                ' Listeners get new RoutedEventArgs built from the mouse event's routed event and
                ' source, not the mouse arguments themselves.
                RaiseEvent Click(Me, New System.Windows.RoutedEventArgs(e.RoutedEvent, e.Source))

            Catch
            End Try
        End If

    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Private Sub MyVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)

        ' The boolean new value is mapped to Visible or Collapsed, so false is always reported as
        ' Collapsed, and the sender is passed on unchanged.
        RaiseEvent BtnVisiblityChanged(sender, If(CBool(e.NewValue), System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed))

    End Sub

#Region "INTERFACES"

    Public Event BtnDisabled(ByVal oBtn As Object) Implements KHBtn.BtnDisabled

    Public Event BtnVisiblityChanged(ByVal oBtn As Object, ByVal oVis As System.Windows.Visibility) Implements KHBtn.BtnVisiblityChanged

#End Region

End Class
