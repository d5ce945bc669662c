Option Explicit On
Imports Modbus
Imports System.IO.Ports





Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form

End Class
