Option Explicit On
Option Infer Off
Option Strict On

Imports System.Drawing.Drawing2D

''' <summary>
''' Primary is 0, so an unassigned variable of this kind means Primary.
''' </summary>
Friend Enum LightButtonKind
    Primary = 0
    Secondary = 1
End Enum


Friend Module ControlHelpers
    ''' <summary>
    ''' 空欄のときに薄い案内文を出す（TextBox.PlaceholderText の代わり。.NET Framework と Mono には無い）。
    ''' もう一度呼ぶと文を差し替える。
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Friend Sub SetPlaceholder(box As TextBox, text As String)
        ' The cue label is found by its "cue" tag among the box's child controls, so a later call
        ' reuses it and only replaces the text.
        Dim cue As Label = box.Controls.OfType(Of Label)().FirstOrDefault(Function(l) "cue".Equals(l.Tag))
        If cue Is Nothing Then
            cue = New Label With {.Tag = "cue", .AutoSize = True, .Location = New Point(2, 2), .Cursor = Cursors.IBeam}
            box.Controls.Add(cue)
            Dim sync As Action = Sub()
                           cue.Font = box.Font
                           cue.BackColor = box.BackColor
                           ' Alpha 140 of 255 draws the text colour at about 55% opacity for the
                           ' faded look.
                           cue.ForeColor = Color.FromArgb(140, box.ForeColor)
                           ' The cue shows only while the box is empty and unfocused.
                           cue.Visible = box.TextLength = 0 AndAlso Not box.Focused
                       End Sub
            AddHandler box.TextChanged, Sub() sync()
            AddHandler box.GotFocus, Sub() sync()
            AddHandler box.LostFocus, Sub() sync()
            AddHandler box.BackColorChanged, Sub() sync()
            ' Clicking the label moves focus to the box, and GotFocus then hides the cue.
            AddHandler cue.Click, Sub() box.Focus()
            ' This runs once right away so the label matches the box before any event fires.
            sync()
        End If
        cue.Text = text
    End Sub
End Module

Friend Module ShellLauncher
    ''' <summary>
    ''' URL やフォルダーを既定のブラウザ・ファイラーで開く。Windows はシェル（UseShellExecute）、
    ''' それ以外（Mono）は xdg-open に渡す（Mono のシェル実行は URL を開けない）。
    ''' 開けなければ Win32Exception。
    ''' </summary>
    Friend Sub ShellOpen(target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' Double quotes around the target keep a path with spaces as a single xdg-open
            ' argument.
            Process.Start(New ProcessStartInfo("xdg-open", $"""{target}""") With {.UseShellExecute = False})
        Else
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
        End If
    End Sub
End Module
