Option Strict Off
Option Explicit On

Namespace Support
    Partial Friend Class OffsetSettingsForm
        Inherits System.Windows.Forms.Form

    End Class
End Namespace
