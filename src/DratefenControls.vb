' The designer's own control classes: plain subclasses of the Windows Forms controls, on which it
' sets only what the base controls have.
Public Class DratefenTabControl
    Inherits System.Windows.Forms.TabControl
End Class

Public Class DratefenTabPage
    Inherits System.Windows.Forms.TabPage
End Class

Public Class DratefenGroupBox
    Inherits System.Windows.Forms.GroupBox
End Class

Public Class DratefenTrackBar
    Inherits System.Windows.Forms.TrackBar
End Class
