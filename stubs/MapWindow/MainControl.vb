' Stand-in for MapWindow.MainControl, the GIS map control that Form1 hosts. The real control is a
' whole map engine from outside this project and is not rebuilt: this UserControl has only the
' members that Form1 and its designer use, and each method just writes its own name to standard
' output. The project's root namespace, MapWindow, holds it.
Public Class MainControl
    Inherits System.Windows.Forms.UserControl

    Public Property MapTooltipsAtLeastOneLayer As Boolean

    Public Sub SaveMap()
        System.Console.WriteLine("SaveMap")
    End Sub

    Public Sub KillPort()
        System.Console.WriteLine("KillPort")
    End Sub

    Public Sub ClearWMSTemp()
        System.Console.WriteLine("ClearWMSTemp")
    End Sub

    Public Sub KillProc()
        System.Console.WriteLine("KillProc")
    End Sub

End Class
