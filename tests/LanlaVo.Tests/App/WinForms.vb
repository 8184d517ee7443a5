Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>Window tests share the settings folder and the UI thread, so they run one at a time.</summary>
<CollectionDefinition(WinForms.Collection, DisableParallelization:=True)>
Public Class WindowsCollection
End Class

''' <summary>Helpers for driving the program's windows from a test.</summary>
Public Module WinForms
    Public Const Collection As String = "Program windows"

    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private _uiThread As Thread
    Private _uiFailure As ExceptionDispatchInfo

    ''' <summary>
    ''' Runs the action on the tests' STA thread and rethrows what it threw, or the first exception
    ''' the thread's message loop caught (which the program would report as a crash).
    ''' The thread is started once and kept: Mono's WindowsFormsSynchronizationContext sends every
    ''' await back to the first thread that used it, so a process has one UI thread, as the program has.
    ''' </summary>
    Public Sub RunSta(action As Action, Optional timeoutSeconds As Integer = 120)
        SyncLock Work
            If _uiThread Is Nothing Then
                _uiThread = New Thread(
                    Sub()
                        AddHandler Application.ThreadException,
                            Sub(s, e)
                                If _uiFailure Is Nothing Then _uiFailure = ExceptionDispatchInfo.Capture(e.Exception)
                            End Sub
                        For Each item In Work.GetConsumingEnumerable()
                            item()
                        Next
                    End Sub) With {.IsBackground = True, .Name = "UI"}
                _uiThread.SetApartmentState(ApartmentState.STA)
                _uiThread.Start()
            End If
        End SyncLock
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            Work.Add(Sub()
                         _uiFailure = Nothing
                         Try
                             action()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         End Try
                         If failure Is Nothing Then failure = _uiFailure
                         done.Set()
                     End Sub)
            If Not done.Wait(TimeSpan.FromSeconds(timeoutSeconds)) Then
                Throw New TimeoutException($"the UI action did not end within {timeoutSeconds} s")
            End If
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>Pumps this thread's messages until done() holds; fails after the timeout.</summary>
    Public Sub PumpUntil(done As Func(Of Boolean), what As String, Optional timeoutSeconds As Integer = 30)
        Dim until = Date.UtcNow.AddSeconds(timeoutSeconds)
        Do
            Application.DoEvents()
            If done() Then Return
            Thread.Sleep(20)
        Loop While Date.UtcNow < until
        Throw New TimeoutException("waited in vain for " & what)
    End Sub

    ''' <summary>Opens the main window as Program does once the licence check has passed.</summary>
    Friend Function ShowMainForm() As MainForm
        Dim form As New MainForm()
        form.Show()
        ' OnShown has run once its first log line is in the status bar.
        PumpUntil(Function() form.Visible AndAlso Controls(Of StatusStrip)(form).Single().Items(2).Text <> "", "the main window")
        Return form
    End Function

    ''' <summary>Closes the main window and pumps until its asynchronous shutdown has ended.</summary>
    Friend Sub CloseMainForm(form As MainForm)
        form.Close()
        PumpUntil(Function() form.IsDisposed, "the main window to close")
    End Sub

    Public Function AllControls(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function Controls(Of T As Control)(root As Control) As IEnumerable(Of T)
        Return AllControls(root).OfType(Of T)()
    End Function

    Public Function ControlWithText(Of T As Control)(root As Control, text As String) As T
        Return Controls(Of T)(root).Single(Function(c) c.Text = text)
    End Function

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
    End Function

    ''' <summary>
    ''' Calls open (which shows a modal T), and while that dialog is up calls stepper on each timer
    ''' tick until it returns True; the dialog is then closed unless it has closed itself.
    ''' </summary>
    Public Sub DriveDialog(Of T As Form)(open As Action, stepper As Func(Of T, Boolean), Optional timeoutSeconds As Integer = 30)
        Dim failure As Exception = Nothing
        Dim until = Date.UtcNow.AddSeconds(timeoutSeconds)
        Using timer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog = OpenForm(Of T)()
                    If dialog Is Nothing Then
                        If Date.UtcNow > until Then timer.Stop() : failure = New TimeoutException($"no {GetType(T).Name} opened")
                        Return
                    End If
                    Dim finished As Boolean
                    Try
                        finished = stepper(dialog)
                        If Not finished AndAlso Date.UtcNow > until Then Throw New TimeoutException($"{GetType(T).Name} did not reach its state")
                    Catch ex As Exception
                        failure = ex
                        finished = True
                    End Try
                    If finished Then
                        timer.Stop()
                        If Not dialog.IsDisposed AndAlso dialog.DialogResult = DialogResult.None Then dialog.Close()
                    End If
                End Sub
            timer.Start()
            open()
            timer.Stop()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>The program's log file of today.</summary>
    Public Function AppLogFile() As String
        Return Path.Combine(SettingsStore.Load().LogDirectory, $"App_{Date.Now:yyyyMMdd}.log")
    End Function

    Public Function AppLogLength() As Long
        Dim f As New FileInfo(AppLogFile())
        Return If(f.Exists, f.Length, 0L)
    End Function

    ''' <summary>The log lines written after the file had the given length.</summary>
    Public Function AppLogSince(length As Long) As String()
        Using s As New FileStream(AppLogFile(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            s.Position = length
            Using r As New StreamReader(s, Text.Encoding.UTF8)
                Return r.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            End Using
        End Using
    End Function
End Module
