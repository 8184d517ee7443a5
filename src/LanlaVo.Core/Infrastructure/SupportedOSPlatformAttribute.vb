' net48 has no public SupportedOSPlatformAttribute; this one lets the platform note on
' IpatCredentialStore compile. It has no effect at run time.
Namespace Global.System.Runtime.Versioning
<AttributeUsage(AttributeTargets.All, AllowMultiple:=True, Inherited:=False)>
Friend NotInheritable Class SupportedOSPlatformAttribute
    Inherits Attribute

    Public ReadOnly Property PlatformName As String

    Public Sub New(platformName As String)
        _PlatformName = platformName
    End Sub
End Class
End Namespace
