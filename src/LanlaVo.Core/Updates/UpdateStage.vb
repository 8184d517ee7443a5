' Labels the stages of an update: downloading, verifying and applying.
Option Strict On
Option Explicit On

Namespace Updates
''' <summary>更新処理の段階。</summary>
Public Enum UpdateStage
    Downloading = 0
    Verifying = 1
    Applying = 2
End Enum
End Namespace
