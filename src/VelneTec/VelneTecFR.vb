Namespace VelneTec
''' <summary>
''' A window type that the upload window only asks about: while one is open, closing the upload
''' window shows no new main window.
''' </summary>
Public Class VelneTecFR
    Inherits Form
End Class
End Namespace
