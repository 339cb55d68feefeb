' Declares the WPF application class, which adds nothing to the inherited Application behavior.
Imports System.Windows
Imports System.Windows.Threading

Public Class App
    Inherits Application

End Class
