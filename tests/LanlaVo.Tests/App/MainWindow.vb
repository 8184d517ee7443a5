Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports LanlaVo.App
Imports LanlaVo.Core.Settings

''' <summary>
''' The main window as Program.vb creates it after the licence check, against the JRA stand-in,
''' with default settings (and the ones <c>prepare</c> sets). Its private
''' controls are reached by name; protected input handlers stand in for mouse and keys.
''' </summary>
Friend NotInheritable Class MainWindow
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Friend ReadOnly Form As MainForm

    Friend Sub New(Optional prepare As Action(Of AppSettings) = Nothing)
        TestHosts.EnsureStarted()
        ' Default settings, but for the relay's address that TestHosts put in.
        Dim s As New AppSettings()
        s.Strategy.RelayUrl = If(TestHosts.Url("relay"), s.Strategy.RelayUrl)
        prepare?.Invoke(s)
        SettingsStore.Save(s, Nothing)
        Form = New MainForm()
        Form.Show()
        Form.WindowState = FormWindowState.Normal
        Form.Bounds = New Rectangle(0, 0, 1600, 1000)
    End Sub

    ''' <summary>A private field of the window (or of <paramref name="owner"/>).</summary>
    Friend Function Field(Of T)(name As String, Optional owner As Object = Nothing) As T
        owner = If(owner, Form)
        Dim type = owner.GetType()
        Do
            Dim f = type.GetField(name, Flags)
            If f IsNot Nothing Then Return CType(f.GetValue(owner), T)
            type = type.BaseType
        Loop While type IsNot Nothing
        Throw New MissingFieldException(owner.GetType().Name, name)
    End Function

    Friend Function Text(name As String) As String
        Dim item = Field(Of Object)(name)
        Return If(TypeOf item Is ToolStripItem, DirectCast(item, ToolStripItem).Text, DirectCast(item, Control).Text)
    End Function

    ''' <summary>Calls a protected or private method, such as OnMouseDown, with its arguments.</summary>
    Friend Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Dim m = target.GetType().GetMethods(Flags).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length AndAlso
                              x.GetParameters().Select(Function(p, i) args(i) Is Nothing OrElse p.ParameterType.IsInstanceOfType(args(i))).All(Function(ok) ok))
        Return m.Invoke(target, args)
    End Function

    Friend Shared Sub Click(c As Control, x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left)
        [Call](c, "OnMouseDown", New MouseEventArgs(button, 1, x, y, 0))
        [Call](c, "OnMouseUp", New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Friend Shared Sub Key(c As Control, k As Keys)
        [Call](c, "OnKeyDown", New KeyEventArgs(k))
    End Sub

    ''' <summary>Lets the window run (timers, posted work) until the condition holds.</summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 40)
        PumpUntil(condition, what, seconds)
    End Sub

    Friend Shared Sub Pump(seconds As Double)
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        While DateTime.UtcNow < until
            Application.DoEvents()
            Thread.Sleep(50)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot Form).ToList()
            f.Close()
        Next
        CloseMainForm(Form)
    End Sub
End Class
