' Shows a modal message box window for OK or Yes/No messages and returns the chosen
' MessageBoxResult. ShowMessage creates the window, lets Configure fill in texts, the icon badge
' and buttons, then reads _answer after ShowDialog returns. Every button added by AddChoice, the
' close button and Escape go through Complete, which stores the answer before closing. OnClosing
' fills in OK for unanswered OK dialogs and refuses to close an unanswered Yes/No dialog, so a
' Yes/No result always comes from a button press.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Automation
Imports System.Windows.Controls

Partial Public Class GlassMessageDialog
    Inherits Window

    ''' <summary>
    ''' Stays None until Complete or OnClosing sets it; OnClosing relies on that to tell an
    ''' unanswered close.
    ''' </summary>
    Private _answer As MessageBoxResult = MessageBoxResult.None
    Private _buttons As MessageBoxButton
    Private _defaultButton As Button

    Public Shared Function ShowMessage(ByVal owner As Window, _
            ByVal message As String, ByVal caption As String, _
            ByVal buttons As MessageBoxButton, _
            ByVal icon As MessageBoxImage) As MessageBoxResult
        Dim dialog As New GlassMessageDialog()
        dialog.Configure(owner, message, caption, buttons, icon)
        dialog.ShowDialog()
        Return dialog._answer
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Configure(ByVal ownerWindow As Window, _
            ByVal message As String, ByVal caption As String, _
            ByVal buttons As MessageBoxButton, _
            ByVal icon As MessageBoxImage)
        Owner = ownerWindow
        Title = caption
        txtTitle.Text = caption
        txtMessage.Text = message
        _buttons = buttons
        ' The dialog keeps a 48-pixel margin inside the work area; width is clamped to 240..540,
        ' so a 1920-wide area gives 540 and a 250-wide area gives 240.
        MaxHeight = Math.Max(160.0, SystemParameters.WorkArea.Height - 48.0)
        Width = Math.Min(540.0, Math.Max(240.0, _
            SystemParameters.WorkArea.Width - 48.0))
        ' The automation name gives screen readers a label for the one-character badge; any other
        ' icon value hides the badge.
        Select Case icon
            Case MessageBoxImage.Error
                txtIcon.Text = ChrW(&HD7)
                AutomationProperties.SetName(iconBadge, "Error")
            Case MessageBoxImage.Warning
                txtIcon.Text = "!"
                AutomationProperties.SetName(iconBadge, "Warning")
            Case MessageBoxImage.Information
                txtIcon.Text = "i"
                AutomationProperties.SetName(iconBadge, "Information")
            Case MessageBoxImage.Question
                txtIcon.Text = "?"
                AutomationProperties.SetName(iconBadge, "Question")
            Case Else
                iconBadge.Visibility = Visibility.Collapsed
        End Select
        ' Other button sets throw here, before ShowDialog, so the exception reaches the caller of
        ' ShowMessage.
        Select Case buttons
            Case MessageBoxButton.OK
                AddChoice("_OK", MessageBoxResult.OK, True)
            Case MessageBoxButton.YesNo
                AddChoice("_Yes", MessageBoxResult.Yes, True)
                AddChoice("_No", MessageBoxResult.No, False)
                ' The close button is hidden because OnClosing will not let an unanswered Yes/No
                ' dialog close.
                btnClose.Visibility = Visibility.Collapsed
            Case Else
                Throw New NotSupportedException( _
                    "This dialog supports OK and Yes/No messages.")
        End Select
    End Sub

    Private Sub AddChoice(ByVal label As String, _
            ByVal answer As MessageBoxResult, ByVal isDefault As Boolean)
        Dim button As New Button()
        button.Content = label
        button.MinWidth = 88.0
        button.Height = 34.0
        button.Margin = New Thickness(8.0, 0.0, 0.0, 0.0)
        button.Style = CType(FindResource("btnGlass"), Style)
        button.IsDefault = isDefault
        ' Each lambda captures its own answer, so every button reports the result it was created
        ' with.
        AddHandler button.Click, Sub(sender, e) Complete(answer)
        buttonPanel.Children.Add(button)
        If isDefault Then
            _defaultButton = button
        End If
    End Sub

    ''' <summary>
    ''' Focus is set once the content has rendered, so the default button takes keyboard input from
    ''' the start.
    ''' </summary>
    Protected Overrides Sub OnContentRendered(ByVal e As EventArgs)
        MyBase.OnContentRendered(e)
        If _defaultButton IsNot Nothing Then
            _defaultButton.Focus()
        End If
    End Sub

    Private Sub Complete(ByVal answer As MessageBoxResult)
        _answer = answer
        Close()
    End Sub

    Private Sub Close_Click(ByVal sender As Object, _
            ByVal e As RoutedEventArgs)
        Complete(MessageBoxResult.OK)
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        If _answer = MessageBoxResult.None Then
            ' A Yes/No question must be answered with one of its buttons.
            If _buttons = MessageBoxButton.YesNo Then
                e.Cancel = True
            Else
                _answer = MessageBoxResult.OK
            End If
        End If
        MyBase.OnClosing(e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As KeyEventArgs)
        If e.Key = Key.Escape Then
            If _buttons = MessageBoxButton.OK Then
                Complete(MessageBoxResult.OK)
            End If
            e.Handled = True
        ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.C Then
            Try
                ' If the clipboard is busy and SetText throws, the copy is silently skipped.
                Clipboard.SetText(Title & Environment.NewLine & _
                    Environment.NewLine & txtMessage.Text)
            Catch ex As ExternalException
            End Try
            e.Handled = True
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(ByVal sender As Object, _
            ByVal e As MouseButtonEventArgs)
        ' DragMove requires the left button to be down, so the handler checks the button state
        ' first.
        If e.LeftButton = MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub
End Class
