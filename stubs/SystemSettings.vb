' Stand-in for the Windows Mobile device's Microsoft.WindowsCE.Forms screen-orientation API.
' There is no device screen to turn here: the setting only keeps the value it was given.
Namespace Microsoft.WindowsCE.Forms

    Public Enum ScreenOrientation
        Angle0 = 0
        Angle90 = 90
    End Enum

    Public Class SystemSettings
        Public Shared Property ScreenOrientation As ScreenOrientation = ScreenOrientation.Angle0
    End Class

End Namespace
