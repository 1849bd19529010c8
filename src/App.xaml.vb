Imports System
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading

Public Class App

    ''' <summary>
    ''' Installs the crash guard before the main window is shown, so any
    ''' failure during startup or at runtime is caught here instead of
    ''' the process silently exiting.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        ' Exceptions thrown on the UI thread (regular WPF/winforms crashes).
        AddHandler DispatcherUnhandledException, AddressOf OnDispatcherUnhandledException
        ' Exceptions thrown anywhere else (background threads, threadpool).
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandledException
        ' Exceptions in tasks nobody awaited (e.g. nobody saw what went wrong).
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException

        ' The handlers are attached before the base call, which creates the StartupUri window, so
        ' errors thrown while building the main window are caught too.
        MyBase.OnStartup(e)
    End Sub

    ''' <summary>
    ''' Last-chance handler for the UI thread. We record the details to crash.log
    ''' next to the executable, then show the user a message and mark the
    ''' exception as handled so the app keeps running where it still can.
    ''' </summary>
    Private Sub OnDispatcherUnhandledException(sender As Object,
                                               e As DispatcherUnhandledExceptionEventArgs)
        Dim logPath = WriteCrashLog("UI thread", e.Exception)
        ShowError(e.Exception, logPath, "The operation was stopped, but the application is still running.")
        ' Setting Handled stops WPF from ending the process, so the failed operation is dropped
        ' and the app carries on.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Handler for exceptions outside the UI thread. We can't really recover
    ''' from these; the process would end anyway, so we just log it and tell
    ''' the user before letting it go.
    ''' </summary>
    Private Sub OnDomainUnhandledException(sender As Object,
                                           e As UnhandledExceptionEventArgs)
        ' ExceptionObject is not always an Exception. TryCast then gives Nothing, and both the log
        ' writer and the dialog fall back to generic text.
        Dim ex = TryCast(e.ExceptionObject, Exception)
        Dim logPath = WriteCrashLog("background thread", ex)
        ' This event has no Handled flag, so the process still ends once the handler returns.
        ShowError(ex, logPath, "The application has to close.")
    End Sub

    ''' <summary>
    ''' A task that failed got discarded with nobody looking at the outcome.
    ''' Marking it observed keeps the runtime from escalating it, and logging
    ''' makes the problem visible.
    ''' </summary>
    Private Sub OnUnobservedTaskException(sender As Object,
                                          e As UnobservedTaskExceptionEventArgs)
        WriteCrashLog("unobserved task", e.Exception)
        ' Only logged, with no dialog, because this can fire at any point after the failed task is
        ' collected.
        e.SetObserved()
    End Sub

    ''' <summary>
    ''' Writes exception plus context to a crash.log. Tries several directories
    ''' so if one can't be written, we still don't crash the crash-writer.
    ''' </summary>
    Private Shared Function WriteCrashLog(source As String, ex As Exception) As String
        Dim sb As New StringBuilder()
        sb.AppendLine($"==== {DateTime.Now:yyyy-MM-dd HH:mm:ss}  ({source}) ====")
        sb.AppendLine(If(ex?.ToString(), "(no exception details)"))
        sb.AppendLine()

        ' The executable's folder is tried first and the temp folder second. The first directory
        ' that accepts the append wins.
        Dim directories As String() = {
            AppContext.BaseDirectory,
            Path.GetTempPath()
        }

        For Each dir As String In directories
            Try
                Dim logPath = Path.Combine(dir, "crash.log")
                File.AppendAllText(logPath, sb.ToString())
                Return logPath
            Catch
                ' Try the next directory.
            End Try
        Next

        ' Nothing means no directory could be written. ShowError then leaves out the "Details were
        ' saved" line.
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the error message. Wraps everything in its own guard so even
    ''' if the dialog creation blows up (rare but possible during startup),
    ''' we don't add a second crash on top of the first.
    ''' </summary>
    Private Sub ShowError(ex As Exception, logPath As String, outcome As String)
        Dim message = $"{If(ex?.Message, "An unexpected error occurred.")}" & vbCrLf & vbCrLf
        If logPath IsNot Nothing Then
            message &= $"Details were saved to: {logPath}" & vbCrLf
        End If
        message &= outcome

        Try
            ' Invoke moves the dialog onto the UI thread, since the domain handler can run on a
            ' background thread.
            Dispatcher.Invoke(
                Sub()
                    ' The main window is the owner only once it is loaded. During startup the
                    ' dialog gets no owner.
                    GlassMessageDialog.ShowMessage(
                        If(MainWindow IsNot Nothing AndAlso MainWindow.IsLoaded, MainWindow, Nothing),
                        message, "Unexpected error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Sub)
        Catch
            ' The crash log already has what it needs. Nothing more to do.
        End Try
    End Sub

End Class
