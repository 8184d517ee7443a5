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

Friend Enum ToolButtonKind
    Primary = 0
    View = 1
    Quiet = 2
End Enum
